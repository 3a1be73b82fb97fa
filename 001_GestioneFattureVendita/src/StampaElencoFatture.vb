' Builds an A4 landscape PDF that lists invoice headers from dt_fatven_head, filtered by optional
' criteria, and returns Utility.CryptData of the file path, or an empty string on failure.
' GeneraStampa opens the company and system ODBC connections and passes them down a fixed chain: a
' letterhead chosen by print mode, a page-number footer, nested tables, the column header, one of
' two row loaders, a divider, a blank band and a totals row. Four Decimal totals start at zero and
' travel ByRef from the loader, which adds or subtracts each invoice by its causale type, to the
' totals row. Each private helper logs its own exceptions, so a partial document still reaches
' Publish.
Imports System
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Graphics
Imports Siberix.Report.Section
''' <summary>
''' Each instance keeps the login, label dictionary and settings given to the constructor, and
''' GeneraStampa is the only public entry point. Every other method is a step in building one
''' report, and they run in the order that GeneraStampa and GeneraDocumentoPDF call them.
''' </summary>
Public Class StampaElencoFatture

    ''' <summary>
    ''' Login is shared by every step. DBAziendaString and DBString open the two connections,
    ''' Azienda filters rows by DITTA, and Utente tags every logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Utility is built from the same Login and is the single route for the output path, the
    ''' returned value, exception logging and the code-to-name lookups on an_enti.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan


    ''' <summary>
    ''' Column labels and the report title are looked up here by fixed lowercase keys. When a key is
    ''' missing, the key itself is printed, so a missing translation shows as, for example,
    ''' "numerofattura" rather than failing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Only the GRUPMAGAABILITATI_CICLOATTIVO entry is read, and only by the default row loader, to
    ''' restrict invoices to those with rows in enabled warehouse groups.
    ''' </summary>
    Private ListaFunzioniImpostazioniPegaso As Dictionary(Of String, String)

    ''' <summary>
    ''' Number of decimals for every amount, used as the "N" format precision. It stays 0 when the
    ''' parameter is absent or blank, so amounts then print with no decimal places.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Used by both row loaders to turn the INDIRIZZOCLIESPED id into a printable address.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' Supplies the causale dictionary for the default row loader. The GERM/GARROREL loader builds
    ''' its own instance from the same Login.
    ''' </summary>
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche


    ''' <summary>
    ''' Stores the context and builds the kernel helpers once, so every report generated by this
    ''' instance shares them. ListaParametriValue is read only for NUMERODECIMALIVALORI and is not
    ''' kept.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniImpostazioniPegasoValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        ListaFunzioniImpostazioniPegaso = ListaFunzioniImpostazioniPegasoValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(LoginValue)


        ' The value is stored only when the key exists and is not blank. The string is converted
        ' implicitly to Integer, so "2" gives 2 and amounts then print as N2.
        If ListaParametriValue.ContainsKey("NUMERODECIMALIVALORI") AndAlso ListaParametriValue("NUMERODECIMALIVALORI").Trim <> "" Then
            NumeroDecimaliValori = ListaParametriValue("NUMERODECIMALIVALORI")
        End If
    End Sub

    ''' <summary>
    ''' HashFiltri holds optional filter values keyed by lowercase names, such as datafatturada or
    ''' numeroa, and ModalitaStampa selects the letterhead and the row loader. The caller receives
    ''' the CryptData result of the PDF path, not the raw path, or "" if anything not caught by the
    ''' helpers fails.
    ''' </summary>
    Public Function GeneraStampa(ByVal HashFiltri As Hashtable, ByVal ModalitaStampa As String) As String
        ' Both connections are created before the Try, unopened, so the Finally block can test
        ' their state even when opening the first one throws.
        Dim myDBData As New OdbcConnection
        Dim myDBSys As New OdbcConnection

        Try

            ' Invoices are read from the company database (DBAziendaString). Letterheads read from
            ' the system database (DBString); the VELVORO letterhead takes both.
            myDBData.ConnectionString = Login.DBAziendaString
            ' The company connection is opened first. If it fails, the system connection is never
            ' opened, and the Finally block then closes only what is open.
            myDBData.Open()
            myDBSys.ConnectionString = Login.DBString
            myDBSys.Open()
            ' The file name is fixed, so any difference between the paths of successive calls
            ' comes only from the folder that CreatePath returns.
            Dim NomeFilePDF As String = "ElencoFatt.pdf"
            ' The file name is concatenated directly onto the CreatePath result, with no separator
            ' added here.
            Dim PathFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.download, "GENERIC", "", "", 0, "") & NomeFilePDF
            Dim Report As New Siberix.Report.Report
            ' The whole report is built in memory before anything is written. Errors inside the
            ' builder are logged there and not rethrown, so Publish still runs on whatever was
            ' added.
            GeneraDocumentoPDF(myDBData, myDBSys, Report, HashFiltri, ModalitaStampa)
            Report.Publish(PathFilePDF, 0)
            ' Reached only if Publish succeeded, so a non-empty return always corresponds to a
            ' file that was written.
            Return Utility.CryptData(PathFilePDF)


        Catch ex As Exception
            ' Catches failures in opening connections, building the path, publishing or CryptData.
            ' The caller sees only the empty string, and the exception details go to the log under
            ' the current user.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' This block runs on both the success and the failure path, so the connections are
            ' closed even after the path has already been returned.
            If myDBData.State <> ConnectionState.Closed Then
                myDBData.Close()
            End If
            If myDBSys.State <> ConnectionState.Closed Then
                myDBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates the single section of the report and fills it in a fixed order: letterhead, footer,
    ''' then the data container. The title text passed to the letterhead comes from the
    ''' "elencofatture" label.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal HashFiltri As Hashtable, ByVal ModalitaStampa As String)
        Try
            'Creo la Sezione
            Dim MySection As Siberix.Report.Section.ISection = Report.AddSection()
            'Setto il PageSize 
            MySection.PageSize = Siberix.Report.PageSizes.A4
            'Orientation (Portrait o Landscape) di default la sezione è Portrait
            MySection.PageOrientation = Siberix.Report.PageOrientation.Landscape

            Dim MyText As String = ""

            ' The title falls back to the key text when no translation exists, the same rule used
            ' for the column labels.
            If Language.ContainsKey("elencofatture") Then
                MyText = Language("elencofatture")
            Else
                MyText = "elencofatture"
            End If


            ' The letterhead builders come from a report helper created for this call. Each
            ' receives the section and the title; only VELVORO also receives the company
            ' connection.
            Dim KRep As New PWKernel.Report(Login)
            Dim Container As Siberix.Report.IContainer
            ' Appending "" turns a Nothing mode into an empty string before Trim, so a missing
            ' mode does not throw. Matching is on the exact trimmed text: " TAM " selects TAM,
            ' while an unknown or empty mode adds no letterhead and the footer and data are still
            ' built.
            Select Case (ModalitaStampa + "").Trim
                Case "GERM"
                    KRep.Germ_Header_O(DBSys, MySection, MyText)
                Case "GARROREL"
                    KRep.Garrorel_Header_O(DBSys, MySection, MyText)
                Case "VELVORO"
                    KRep.VelvoroEtrade_Header_O(DBData, DBSys, MySection, MyText)
                Case "DORVAVIA"
                    KRep.Jalvevio_Header_O(DBSys, MySection, MyText)
                Case "WELDAREL"
                    KRep.WELDAREL_Header_O(DBSys, MySection, MyText)
                Case "MELLEVIA"
                    KRep.Mellevia_Header_O(DBSys, MySection, MyText)
                Case "OLMOEC"
                    KRep.MelleviaEC_Header_O(DBSys, MySection, MyText)
                Case "DORDAVIO"
                    KRep.Dordavio_Header_O(DBSys, MySection, MyText)
                Case "TAM"
                    KRep.TAM_Header_O(DBSys, MySection, MyText)
            End Select

            ' The footer and page numbering are attached to the section before the data container
            ' is added.
            GeneraDocumentoPDF_Footer(MySection)

            ' All invoice rows and totals go into this one container, under the nested tables
            ' built by GeneraDocumentoPDF_DatiDoc.
            Container = MySection.AddContainer("ContainerDati")
            GeneraDocumentoPDF_DatiDoc(DBData, Container, HashFiltri, ModalitaStampa)
        Catch ex As Exception
            ' A failure here is logged and swallowed, so GeneraStampa goes on to publish a section
            ' that may lack its letterhead, footer or data.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a footer that repeats on every page, with page numbering in an 8-point regular Arial
    ''' style.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try

            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter


            Footer = Section.AddFooter()
            Footer.Repeat = True
            ' The footer band height is fixed at 10, and the page number text is offset by -3
            ' within it.
            Footer.Height = 10

            Dim NumberSeq As New Siberix.Report.Section.PageNumbering
            ' The template text is fixed Italian and is not taken from the Language dictionary,
            ' unlike the column labels. The two placeholders are filled by the library's page
            ' numbering.
            NumberSeq.Template = "Pagina {0} di {1}"
            NumberSeq.Style = MyStyle
            NumberSeq.OffsetY = -3
            NumberSeq.Continue = False
            NumberSeq.SkipFirst = False
            Section.PageNumbering = NumberSeq

        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the outer full-width table with 20-unit spacing on the top, right and left, and no
    ''' bottom spacing. It puts one row and one cell in it and nests a zero-spacing table there,
    ''' which becomes the container for the rows, header and totals.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal HashFiltri As Hashtable, ByVal ModalitaStampa As String)
        Try

            Dim TablePrincipale As Siberix.Report.Table.ITable

            TablePrincipale = Container.AddTable()
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20


            Dim RowPrincipale As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            RowPrincipale = TablePrincipale.AddRow()
            Cell = RowPrincipale.AddCell()
            Dim HeaderTable As Siberix.Report.Table.ITable
            HeaderTable = Cell.AddTable()
            HeaderTable.Spacings.All = 0

            ' The four totals start at zero here, so each report sums only its own rows. They are
            ' passed ByRef so that the loader can accumulate them and the totals writer can read
            ' the final values.
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImposte As Decimal = 0
            Dim TotaleScPag As Decimal = 0
            Dim Totale As Decimal = 0
            GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, HeaderTable, HashFiltri, TotaleImponibile, TotaleImposte, TotaleScPag, Totale, ModalitaStampa)
        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the body in a fixed order: repeating column header, invoice rows from the loader
    ''' chosen by mode, divider definition, an empty bordered band, then the totals row built from
    ''' the ByRef accumulators.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal HashFiltri As Hashtable, ByRef TotaleImponibile As Decimal, ByRef TotaleImposte As Decimal, ByRef TotaleScPag As Decimal, ByRef Totale As Decimal, ByVal ModalitaStampa As String)
        Try
            Dim RowPrincipale As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            RowPrincipale = TablePrincipale.AddRow()
            Cell = RowPrincipale.AddCell()
            Dim TableDatiProdotto As Siberix.Report.Table.ITable
            TableDatiProdotto = Cell.AddTable()
            ' The inner product table gets vertical spacing of 3 and a light-gray top border. The
            ' header, every data row, the blank band and the totals row all live in this table.
            TableDatiProdotto.Spacings.Vertical = 3
            TableDatiProdotto.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'AggiungiTitolo
            GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TableDatiProdotto)
            ' GERM and GARROREL use the variant without the warehouse-group filter. Every other mode,
            ' including an empty one, uses the default.
            Select Case (ModalitaStampa + "").Trim
                Case "GERM", "GARROREL"
                    ' Both loaders accumulate into the same four ByRef totals, so the totals row
                    ' below shows whichever loader ran.
                    GeneraDocumentoPDF_GARROREL_DatiDoc_RigheDoc_Dati(DBData, TableDatiProdotto, HashFiltri, TotaleImponibile, TotaleImposte, TotaleScPag, Totale)
                Case Else
                    GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TableDatiProdotto, HashFiltri, TotaleImponibile, TotaleImposte, TotaleScPag, Totale)
            End Select

            'AggiungiDivider
            GeneraDocumentoPDF_Divider(TableDatiProdotto)

            ' An empty row whose nine cells use the column widths 6, 8, 18, 22, 14, 8, 6, 8 and
            ' 10. These add up to 100, the same as the header, data and totals rows, so all the
            ' vertical borders line up.
            RowPrincipale = TableDatiProdotto.AddRow

            Cell = RowPrincipale.AddCell
            Cell.Width = New RelativeWidth(6)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            ' The first cell of the blank row holds a group with a stretcher of clearance 70. The
            ' other eight cells carry only borders and padding.
            Dim grupStamp As Siberix.Report.IGroup = Cell.AddGroup()
            Dim sret As Siberix.Report.IStretcher = grupStamp.AddStretcher()
            sret.Clearance = 70

            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5

            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(18)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5


            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(22)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5

            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5


            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5

            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(6)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5

            Cell = RowPrincipale.AddCell()
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5


            'TOTALE
            Cell = RowPrincipale.AddCell()
            ' The last column of the blank row, under the computed invoice total, is left empty
            ' like the others.
            Cell.Width = New RelativeWidth(10)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 5


            'AggiungiTotaliSx
            GeneraDocumentoPDF_DatiDoc_RigheDoc_Totale(TableDatiProdotto, TotaleImponibile, TotaleImposte, TotaleScPag, Totale)

        Catch ex As System.Exception
            ' Exceptions from the loaders are caught inside the loaders themselves, so this
            ' handler sees only failures in the table, divider, blank row or totals calls.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the table header with one cell that holds a nested one-row table of nine labelled
    ''' cells. The header repeats on each page, and its widths must stay in step with the data and
    ''' totals rows.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' Labels use bold 8-point Arial; data rows use the same size without bold.
            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim SubHeader As Siberix.Report.Table.IHeader
            Dim Cell As Siberix.Report.Table.ICell
            ' The header belongs to the passed table itself, so rows that the loaders add later
            ' appear under it.
            SubHeader = TablePrincipale.Header
            SubHeader.Repeat = True

            Cell = SubHeader.AddCell()
            Dim TableHead As Siberix.Report.Table.ITable
            TableHead = Cell.AddTable()
            TableHead.Spacings.All = 0
            Dim RowTableHead As Siberix.Report.Table.IRow = TableHead.AddRow()

            Dim CellTableHead As Siberix.Report.Table.ICell

            ' First column: the invoice number. It is the only cell with a left border, which
            ' closes the left edge of the grid; every row builder repeats this for its first cell.
            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(6)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Left = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            ' Each label is looked up in Language by a fixed key and falls back to the key text
            ' when missing.
            Dim Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            If Language.ContainsKey("numerofattura") Then
                Text.AddContent(Language("numerofattura"))
            Else
                Text.AddContent("numerofattura")
            End If

            CellTableHead = RowTableHead.AddCell

            CellTableHead.Width = New RelativeWidth(8)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            If Language.ContainsKey("datafattura") Then
                Text.AddContent(Language("datafattura"))
            Else
                Text.AddContent("datafattura")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(18)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            ' Holder column, matched in the data rows by INTESTATARIO printed as code and name.
            If Language.ContainsKey("intestatario") Then
                Text.AddContent(Language("intestatario"))
            Else
                Text.AddContent("intestatario")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(22)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            ' Shipping-client column, matched by RIFCLIESPED in the data rows.
            If Language.ContainsKey("clientesped") Then
                Text.AddContent(Language("clientesped"))
            Else
                Text.AddContent("clientesped")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(14)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            If Language.ContainsKey("indirizzosped") Then
                Text.AddContent(Language("indirizzosped"))
            Else
                Text.AddContent("indirizzosped")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(8)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5

            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            ' This column shows each row's TOTALE field, and that same field feeds
            ' TotaleImponibile.
            If Language.ContainsKey("totale") Then
                Text.AddContent(Language("totale"))
            Else
                Text.AddContent("totale")
            End If


            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(6)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            ' Shows VASCONTOPAG, which feeds TotaleScPag.
            If Language.ContainsKey("scpag") Then
                Text.AddContent(Language("scpag"))
            Else
                Text.AddContent("scpag")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(8)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            If Language.ContainsKey("imposte") Then
                Text.AddContent(Language("imposte"))
            Else
                Text.AddContent("imposte")
            End If

            CellTableHead = RowTableHead.AddCell
            CellTableHead.Width = New RelativeWidth(10)
            CellTableHead.Borders.Right = New Border(Pens.LightGray)
            CellTableHead.Borders.Bottom = New Border(Pens.LightGray)
            CellTableHead.Paddings.Vertical = 3
            CellTableHead.Paddings.Horizontal = 3
            CellTableHead.Alignment.Vertical = 5
            Text = CellTableHead.AddText
            Text.Alignment.Horizontal = 1
            Text.Style = MyStyle
            ' The last column holds a value computed per row rather than read from a single field;
            ' see the total cell in the loaders.
            If Language.ContainsKey("totalefattura") Then
                Text.AddContent(Language("totalefattura"))
            Else
                Text.AddContent("totalefattura")
            End If

            SubHeader.Repeat = True


        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Default loader, used for every mode except GERM and GARROREL. It builds a parameterised
    ''' query from the filters, loads all matching heads into a DataTable, writes one nine-cell row
    ''' per invoice and updates the four totals. Credit-note causali are subtracted, and other
    ''' causali are added.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal HashFiltri As Hashtable, ByRef TotaleImponibile As Decimal, ByRef TotaleImposte As Decimal, ByRef TotaleScPag As Decimal, ByRef Totale As Decimal)
        Try

            ' The style is created once and shared by every text cell of every row.
            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim RowSottoTable As Siberix.Report.Table.IRow
            Dim CellSottoTable As Siberix.Report.Table.ICell
            Dim MyText As String = ""
            ' The causale dictionary is loaded once per call and is keyed by causale code. Each
            ' row then reads its type and inversion flag from it without further queries.
            Dim HashCausali As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBData, "")
            Dim MyTextRow As Siberix.Report.Text.IText

            'SELECT Records

            Dim ComandoSelect As New OdbcCommand("", DBData)
            ' Base condition: rows whose DITTA is empty, null or equal to the login company, and
            ' whose STATO is empty or null. Every filter below is appended after it with AND.
            Dim Sqlstring As String = "SELECT * FROM dt_fatven_head where ( DITTA IS NULL OR  DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            ' ODBC binds "?" markers by position, not by name. Each filter therefore appends its
            ' clause and its parameter together, so that the parameter order always matches the
            ' marker order in the text.
            ComandoSelect.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' A filter applies only when its key exists and its value is non-blank after trimming.
            ' For example, numeroda "10" and numeroa "20" append NUMEROFATTURA>=? and
            ' NUMEROFATTURA<=? and bind "10" then "20". All values are bound as trimmed strings.
            If HashFiltri.ContainsKey("datafatturada") AndAlso (HashFiltri("datafatturada") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATAFATTURA>=?"
                ComandoSelect.Parameters.AddWithValue("DATAFATTURADA", (HashFiltri("datafatturada") & "").Trim)
            End If
            If HashFiltri.ContainsKey("datafatturaa") AndAlso (HashFiltri("datafatturaa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATAFATTURA<=?"
                ComandoSelect.Parameters.AddWithValue("DATAFATTURAA", (HashFiltri("datafatturaa") & "").Trim)
            End If

            ' The competence-date range works the same way as the invoice-date range, and each
            ' bound is optional on its own.
            If HashFiltri.ContainsKey("datacompetenzada") AndAlso (HashFiltri("datacompetenzada") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATACOMPETENZA>=?"
                ComandoSelect.Parameters.AddWithValue("DATACOMPETENZADA", (HashFiltri("datacompetenzada") & "").Trim)
            End If
            If HashFiltri.ContainsKey("datacompetenzaa") AndAlso (HashFiltri("datacompetenzaa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATACOMPETENZA<=?"
                ComandoSelect.Parameters.AddWithValue("DATACOMPETENZAA", (HashFiltri("datacompetenzaa") & "").Trim)
            End If

            If HashFiltri.ContainsKey("numeroda") AndAlso (HashFiltri("numeroda") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND NUMEROFATTURA>=?"
                ComandoSelect.Parameters.AddWithValue("NUMERODA", (HashFiltri("numeroda") & "").Trim)
            End If
            If HashFiltri.ContainsKey("numeroa") AndAlso (HashFiltri("numeroa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND NUMEROFATTURA<=?"
                ComandoSelect.Parameters.AddWithValue("NUMEROA", (HashFiltri("numeroa") & "").Trim)
            End If

            ' An exact match on the causale code.
            If HashFiltri.ContainsKey("reportcausale") AndAlso (HashFiltri("reportcausale") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND CAUSALE=?"
                ComandoSelect.Parameters.AddWithValue("CAUSALE", (HashFiltri("reportcausale") & "").Trim)
            End If

            ' Three client filters check different columns: holder (INTESTATARIO), billing client
            ' (CLIENTEFATTURAZIONE) and shipping client (RIFCLIESPED). Any combination may apply
            ' at once.
            If HashFiltri.ContainsKey("findclieint") AndAlso (HashFiltri("findclieint") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND INTESTATARIO=?"
                ComandoSelect.Parameters.AddWithValue("INTESTATARIO", (HashFiltri("findclieint") & "").Trim)
            End If
            If HashFiltri.ContainsKey("findcliefatt") AndAlso (HashFiltri("findcliefatt") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND CLIENTEFATTURAZIONE=?"
                ComandoSelect.Parameters.AddWithValue("CLIENTEFATTURAZIONE", (HashFiltri("findcliefatt") & "").Trim)
            End If
            If HashFiltri.ContainsKey("findcliesped") AndAlso (HashFiltri("findcliesped") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND RIFCLIESPED=?"
                ComandoSelect.Parameters.AddWithValue("RIFCLIESPED", (HashFiltri("findcliesped") & "").Trim)
            End If

            If HashFiltri.ContainsKey("prefattura") AndAlso (HashFiltri("prefattura") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND PREFATTURA=?"
                ComandoSelect.Parameters.AddWithValue("PREFATTURA", (HashFiltri("prefattura") & "").Trim)
            End If

            ' Applies only when the setting exists and is non-blank. It keeps heads that have at
            ' least one row in dt_fatven_rows whose warehouse belongs to an enabled group for this
            ' company.
            If ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") + "").Trim <> "" Then
                ' The comma-separated setting becomes a quoted IN list inside the SQL text: "A,B"
                ' is turned into A','B and wrapped in quotes as IN ('A','B'). This list is part of
                ' the command text and not a bound parameter.
                Sqlstring = Sqlstring & " AND CHIAVE IN (SELECT CHIAVE FROM dt_fatven_rows WHERE MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICEGRUPPO IN ('" & Utility.ValidateString((ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") + "").Trim.Replace(",", "','")) & "')))"
                ' This parameter is added last because its "?" inside the subquery is the last
                ' marker in the text, after every filter added above.
                ComandoSelect.Parameters.AddWithValue("DITTAMAGAZZINO", Login.Azienda & "")
            End If

            ' Highest invoice numbers come first.
            Sqlstring = Sqlstring & " ORDER BY NUMEROFATTURA DESC"

            ComandoSelect.CommandText = Sqlstring
            ' Fill loads every matching head into memory before any row is drawn. The connection
            ' was opened by GeneraStampa, and Fill leaves an already open connection open.
            Dim reader_MasterOrdini As New OdbcDataAdapter(ComandoSelect)
            Dim tabella_testata_doc As New DataTable
            reader_MasterOrdini.Fill(tabella_testata_doc)
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita
            For Each RowDoc As DataRow In tabella_testata_doc.Rows

                ' If the row's CAUSALE is not a key in the dictionary, the indexer throws. The
                ' catch at the end then stops the loop, and rows and totals added so far stay in
                ' the report.
                Causale = HashCausali(RowDoc("CAUSALE") & "".Trim)

                ' A causale whose code is blank is reported with an error text carrying the row's
                ' CAUSALE. It ends the loop the same way as a missing key.
                If Causale.Codice.Trim = "" Then
                    Throw New Exception("er_RecuperoCausaleVen_" & RowDoc("CAUSALE"))
                End If

                ' Each invoice becomes one row of nine cells, in the same order and widths as the
                ' header.
                RowSottoTable = Table.AddRow

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(6)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Borders.Left = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 0
                MyTextRow.Style = MyStyle
                ' A numeric number is printed through a Decimal conversion, so a text value such as
                ' "00123" shows as 123; a number with letters (FT-00001) is printed as it is.
                If RowDoc("NUMEROFATTURA") & "".Trim <> "" Then
                    MyTextRow.AddContent(If(IsNumeric(RowDoc("NUMEROFATTURA")), CType(RowDoc("NUMEROFATTURA") & "", Decimal).ToString, RowDoc("NUMEROFATTURA") & ""))
                Else
                    MyTextRow.AddContent("")
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 1
                MyTextRow.Style = MyStyle
                ' Only values that Utility.IsDate accepts are parsed, as eight-digit yyyyMMdd
                ' text, and then shown in the short date format of the current culture. Any other
                ' value leaves the cell empty.
                If Utility.IsDate(RowDoc("DATAFATTURA")) Then
                    MyTextRow.AddContent(System.DateTime.ParseExact(RowDoc("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToShortDateString)
                Else
                    MyTextRow.AddContent("")
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(18)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 0
                MyTextRow.Style = MyStyle
                MyText = ""

                ' The holder is shown as its code, " - ", and the RAGIONE read from an_enti by
                ' CODICE. A blank code leaves the cell empty and skips the lookup.
                If RowDoc("INTESTATARIO") & "".Trim <> "" Then
                    MyText = RowDoc("INTESTATARIO") & " - " & Utility.GetCodeValue(DBData, "an_enti", RowDoc("INTESTATARIO"), "CODICE", "RAGIONE") & "" & ""
                End If
                MyTextRow.AddContent(MyText)

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(22)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 0
                MyTextRow.Style = MyStyle
                MyText = ""
                ' The shipping client uses the same code-and-name format and the same lookup.
                If RowDoc("RIFCLIESPED") & "".Trim <> "" Then
                    MyText = RowDoc("RIFCLIESPED") & " - " & Utility.GetCodeValue(DBData, "an_enti", RowDoc("RIFCLIESPED"), "CODICE", "RAGIONE") & "" & ""
                End If
                MyTextRow.AddContent(MyText)

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(14)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 0
                MyTextRow.Style = MyStyle
                MyText = ""
                ' The address is fetched only for a non-blank id greater than zero, so 0 means no
                ' shipping address and leaves the cell empty.
                If (RowDoc("INDIRIZZOCLIESPED") & "").Trim <> "" AndAlso RowDoc("INDIRIZZOCLIESPED") & "".Trim > 0 Then
                    Dim MyAnInd As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, RowDoc("INDIRIZZOCLIESPED"))
                    ' The address is assembled as Via, a comma, Civico, then CAP, Localita and
                    ' Provincia separated by spaces.
                    MyText = MyAnInd.Via & "," & MyAnInd.Civico & " " & MyAnInd.CAP & " " & MyAnInd.Localita & " " & MyAnInd.Provincia
                End If
                MyTextRow.AddContent(MyText)


                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 2
                MyTextRow.Style = MyStyle
                MyText = ""

                ' When the causale inverts amount and tax, this cell gets a single space and
                ' TOTALE is left out of TotaleImponibile altogether.
                If HashCausali(RowDoc("CAUSALE") & "" & "").InvertiImportoImposta Then

                    MyTextRow.AddContent(" ")
                Else
                    ' Amounts use the "N" format with NumeroDecimaliValori decimals and group
                    ' separators, so 1234.5 with two decimals prints as 1,234.50 under a culture
                    ' that uses comma grouping.
                    MyTextRow.AddContent(CDec(RowDoc("TOTALE")).ToString("N" + CStr(NumeroDecimaliValori)))
                    ' A credit note is printed with its stored sign but subtracted from the
                    ' running total. For example, an invoice of 100 and a credit note of 30 give a
                    ' total of 70.
                    If HashCausali(RowDoc("CAUSALE") & "" & "").TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        TotaleImponibile = TotaleImponibile - Decimal.Parse(RowDoc("TOTALE"))
                    Else
                        'Sommare
                        TotaleImponibile = TotaleImponibile + Decimal.Parse(RowDoc("TOTALE"))
                    End If

                End If



                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(6)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 2
                MyTextRow.Style = MyStyle
                MyText = ""
                ' A zero payment discount leaves the cell empty. It is still passed to the total
                ' below, where adding zero has no effect.
                If RowDoc("VASCONTOPAG") <> 0 Then
                    MyTextRow.AddContent(CDec(RowDoc("VASCONTOPAG")).ToString("N" + CStr(NumeroDecimaliValori)))
                Else
                    MyTextRow.AddContent("")
                End If

                ' The payment discount follows the same sign rule as the other totals here.
                If HashCausali(RowDoc("CAUSALE") & "" & "").TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                    'Sottrare
                    TotaleScPag -= RowDoc("VASCONTOPAG")
                Else
                    'Sommare
                    TotaleScPag += RowDoc("VASCONTOPAG")
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 2
                MyTextRow.Style = MyStyle
                MyText = ""
                ' The tax is always printed and always accumulated, whatever the inversion flag,
                ' with the credit-note sign.
                MyTextRow.AddContent(CDec(RowDoc("TOTALEIMPOSTE")).ToString("N" + CStr(NumeroDecimaliValori)))
                If HashCausali(RowDoc("CAUSALE") & "" & "").TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                    'Sottrare
                    TotaleImposte = TotaleImposte - Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                Else
                    'Sommare
                    TotaleImposte = TotaleImposte + Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(10)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextRow = CellSottoTable.AddText
                MyTextRow.Alignment.Horizontal = 2
                MyTextRow.Style = MyStyle
                MyText = ""

                ' The last column is the tax alone when the causale inverts amount and tax.
                ' Otherwise it is tax plus TOTALE minus VASCONTOPAG.
                If HashCausali(RowDoc("CAUSALE") & "" & "").InvertiImportoImposta Then
                    MyTextRow.AddContent(CDec(RowDoc("TOTALEIMPOSTE")).ToString("N" + CStr(NumeroDecimaliValori)))
                    If HashCausali(RowDoc("CAUSALE") & "" & "").TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        Totale = Totale - Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                    Else
                        'Sommare

                        Totale = Totale + Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                    End If
                Else
                    ' Example: TOTALE 100, TOTALEIMPOSTE 22 and VASCONTOPAG 2 print 120. A credit
                    ' note with the same figures subtracts 120 from Totale.
                    MyTextRow.AddContent((CDec(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))).ToString("N" + CStr(NumeroDecimaliValori)))
                    If HashCausali(RowDoc("CAUSALE") & "" & "").TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        Totale = Totale - Decimal.Parse(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))
                    Else
                        'Sommare
                        Totale = Totale + Decimal.Parse(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))
                    End If
                End If

            Next

        Catch ex As System.Exception
            ' Any exception ends the loop at the failing invoice. The caller still adds the
            ' divider, the blank band and the totals from whatever was accumulated up to that
            ' point.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Data loader for the GERM and GARROREL modes. It uses the same filters, order and columns as the
    ''' default loader but has no warehouse-group filter. It also adds VASCONTOPAG to TotaleScPag
    ''' for every row, without the credit-note sign used on the other totals.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_GARROREL_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal HashFiltri As Hashtable, ByRef TotaleImponibile As Decimal, ByRef TotaleImposte As Decimal, ByRef TotaleScPag As Decimal, ByRef Totale As Decimal)
        Try
            ' A local helper is built from the same Login, and the causale dictionary is read
            ' through it rather than through the shared field.
            Dim MyKFatVen As New PWKernel.FunzioniAnagrafiche(Login)
            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim RowSottoTable As Siberix.Report.Table.IRow
            Dim CellSottoTable As Siberix.Report.Table.ICell
            Dim MyTextNode As Siberix.Report.Text.IText
            Dim MyText As String = ""
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = New PWKernel.FunzioniAnagrafiche.CausaleVendita
            ' The dictionary is loaded once per call and keyed by causale code, as in the default
            ' loader.
            Dim HashCausali As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.CausaleVendita) = MyKFatVen.RecuperaHashCausaliVendita(DBData, "")
            Dim ComandoSelect As New OdbcCommand("", DBData)
            ' The base query and each optional filter are the same as in the default loader, with
            ' parameters appended in the same positional order.
            Dim Sqlstring As String = "SELECT * FROM dt_fatven_head where ( DITTA IS NULL OR  DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            ComandoSelect.Parameters.AddWithValue("DITTA", Login.Azienda & "")


            If HashFiltri.ContainsKey("datafatturada") AndAlso (HashFiltri("datafatturada") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATAFATTURA>=?"
                ComandoSelect.Parameters.AddWithValue("DATAFATTURADA", (HashFiltri("datafatturada") & "").Trim)
            End If
            If HashFiltri.ContainsKey("datafatturaa") AndAlso (HashFiltri("datafatturaa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATAFATTURA<=?"
                ComandoSelect.Parameters.AddWithValue("DATAFATTURAA", (HashFiltri("datafatturaa") & "").Trim)
            End If

            If HashFiltri.ContainsKey("datacompetenzada") AndAlso (HashFiltri("datacompetenzada") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATACOMPETENZA>=?"
                ComandoSelect.Parameters.AddWithValue("DATACOMPETENZADA", (HashFiltri("datacompetenzada") & "").Trim)
            End If
            If HashFiltri.ContainsKey("datacompetenzaa") AndAlso (HashFiltri("datacompetenzaa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND DATACOMPETENZA<=?"
                ComandoSelect.Parameters.AddWithValue("DATACOMPETENZAA", (HashFiltri("datacompetenzaa") & "").Trim)
            End If

            If HashFiltri.ContainsKey("numeroda") AndAlso (HashFiltri("numeroda") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND NUMEROFATTURA>=?"
                ComandoSelect.Parameters.AddWithValue("NUMERODA", (HashFiltri("numeroda") & "").Trim)
            End If
            If HashFiltri.ContainsKey("numeroa") AndAlso (HashFiltri("numeroa") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND NUMEROFATTURA<=?"
                ComandoSelect.Parameters.AddWithValue("NUMEROA", (HashFiltri("numeroa") & "").Trim)
            End If

            If HashFiltri.ContainsKey("reportcausale") AndAlso (HashFiltri("reportcausale") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND CAUSALE=?"
                ComandoSelect.Parameters.AddWithValue("CAUSALE", (HashFiltri("reportcausale") & "").Trim)
            End If

            If HashFiltri.ContainsKey("findclieint") AndAlso (HashFiltri("findclieint") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND INTESTATARIO=?"
                ComandoSelect.Parameters.AddWithValue("INTESTATARIO", (HashFiltri("findclieint") & "").Trim)
            End If
            If HashFiltri.ContainsKey("findcliefatt") AndAlso (HashFiltri("findcliefatt") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND CLIENTEFATTURAZIONE=?"
                ComandoSelect.Parameters.AddWithValue("CLIENTEFATTURAZIONE", (HashFiltri("findcliefatt") & "").Trim)
            End If
            If HashFiltri.ContainsKey("findcliesped") AndAlso (HashFiltri("findcliesped") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND RIFCLIESPED=?"
                ComandoSelect.Parameters.AddWithValue("RIFCLIESPED", (HashFiltri("findcliesped") & "").Trim)
            End If

            If HashFiltri.ContainsKey("prefattura") AndAlso (HashFiltri("prefattura") & "").Trim <> "" Then
                Sqlstring = Sqlstring & " AND PREFATTURA=?"
                ComandoSelect.Parameters.AddWithValue("PREFATTURA", (HashFiltri("prefattura") & "").Trim)
            End If

            ' Only the number ordering follows the filters here. No "?" is added after the
            ' filters, so the parameter list ends with the last filter that applied.
            Sqlstring = Sqlstring & " ORDER BY NUMEROFATTURA DESC"

            ComandoSelect.CommandText = Sqlstring
            Dim reader_MasterOrdini As New OdbcDataAdapter(ComandoSelect)
            Dim tabella_testata_doc As New DataTable
            ' All matching heads are loaded before any drawing starts.
            reader_MasterOrdini.Fill(tabella_testata_doc)

            For Each RowDoc As DataRow In tabella_testata_doc.Rows
                ' A causale missing from the dictionary throws here. The catch at the end stops
                ' the loop, keeping earlier rows and totals.
                Causale = HashCausali(RowDoc("CAUSALE") & "".Trim)

                If Causale.Codice.Trim = "" Then
                    Throw New Exception("er_RecuperoCausaleVen_" & RowDoc("CAUSALE"))
                End If

                RowSottoTable = Table.AddRow

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(6)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Borders.Left = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 0
                MyTextNode.Style = MyStyle
                If RowDoc("NUMEROFATTURA") & "".Trim <> "" Then
                    ' Unlike the default loader, the number is always converted to Decimal, with
                    ' no IsNumeric check. A value that is not numeric throws and ends the list at
                    ' that row.
                    MyTextNode.AddContent(CType(RowDoc("NUMEROFATTURA") & "", Decimal).ToString)
                Else
                    MyTextNode.AddContent("")
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 1
                MyTextNode.Style = MyStyle
                ' Dates are parsed as yyyyMMdd only after Utility.IsDate accepts them, and an
                ' unaccepted value leaves the cell empty.
                If Utility.IsDate(RowDoc("DATAFATTURA")) Then
                    MyTextNode.AddContent(System.DateTime.ParseExact(RowDoc("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToShortDateString)
                Else
                    MyTextNode.AddContent("")
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(18)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 0
                MyTextNode.Style = MyStyle
                MyText = ""

                If RowDoc("INTESTATARIO") & "".Trim <> "" Then

                    MyText = RowDoc("INTESTATARIO") & " - " & Utility.GetCodeValue(DBData, "an_enti", RowDoc("INTESTATARIO"), "CODICE", "RAGIONE") & "" & ""


                End If
                MyTextNode.AddContent(MyText)

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(22)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 0
                MyTextNode.Style = MyStyle
                MyText = ""
                If RowDoc("RIFCLIESPED") & "".Trim <> "" Then
                    MyText = RowDoc("RIFCLIESPED") & " - " & Utility.GetCodeValue(DBData, "an_enti", RowDoc("RIFCLIESPED"), "CODICE", "RAGIONE") & "" & ""
                End If
                MyTextNode.AddContent(MyText)

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(14)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center

                MyTextNode = CellSottoTable.AddText

                MyTextNode.Alignment.Horizontal = 0
                MyTextNode.Style = MyStyle
                MyText = ""
                ' The shipping address is fetched only for an id greater than zero.
                If (RowDoc("INDIRIZZOCLIESPED") & "").Trim <> "" AndAlso RowDoc("INDIRIZZOCLIESPED") & "".Trim > 0 Then

                    Dim MyAnInd As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, RowDoc("INDIRIZZOCLIESPED"))
                    MyText = MyAnInd.Via & "," & MyAnInd.Civico & " " & MyAnInd.CAP & " " & MyAnInd.Localita & " " & MyAnInd.Provincia

                End If

                MyTextNode.AddContent(MyText)

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText

                MyTextNode.Alignment.Horizontal = 2
                MyTextNode.Style = MyStyle
                MyText = ""


                ' The causale fetched at the top of the loop is reused here. The inversion rule
                ' matches the default loader: a blank cell, with nothing added to
                ' TotaleImponibile.
                If Causale.InvertiImportoImposta Then
                    MyTextNode.AddContent(" ")
                Else
                    MyTextNode.AddContent(CDec(RowDoc("TOTALE")).ToString("N" + CStr(NumeroDecimaliValori)))
                    If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        TotaleImponibile = TotaleImponibile - Decimal.Parse(RowDoc("TOTALE"))
                    Else
                        'Sommare
                        TotaleImponibile = TotaleImponibile + Decimal.Parse(RowDoc("TOTALE"))
                    End If
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(6)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 2
                MyTextNode.Style = MyStyle
                MyText = ""
                If RowDoc("VASCONTOPAG") <> 0 Then
                    MyTextNode.AddContent(CDec(RowDoc("VASCONTOPAG")).ToString("N" + CStr(NumeroDecimaliValori)))
                Else
                    MyTextNode.AddContent("")
                End If

                TotaleScPag += RowDoc("VASCONTOPAG")


                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(8)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 2
                MyTextNode.Style = MyStyle
                MyText = ""
                MyTextNode.AddContent(CDec(RowDoc("TOTALEIMPOSTE")).ToString("N" + CStr(NumeroDecimaliValori)))
                ' The tax total uses the credit-note sign, unlike the discount total just above.
                If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                    'Sottrare
                    TotaleImposte = TotaleImposte - Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                Else
                    'Sommare
                    TotaleImposte = TotaleImposte + Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                End If

                CellSottoTable = RowSottoTable.AddCell
                CellSottoTable.Width = New RelativeWidth(10)
                CellSottoTable.Borders.Right = New Border(Pens.LightGray)
                CellSottoTable.Paddings.Vertical = 3
                CellSottoTable.Paddings.Horizontal = 3
                CellSottoTable.Alignment.Vertical = Siberix.Report.Alignment.Center
                MyTextNode = CellSottoTable.AddText
                MyTextNode.Alignment.Horizontal = 2
                MyTextNode.Style = MyStyle
                MyText = ""

                ' The last column is the tax alone for inverting causali. Otherwise it is tax plus
                ' TOTALE minus VASCONTOPAG, signed by causale type.
                If Causale.InvertiImportoImposta Then
                    MyTextNode.AddContent(CDec(RowDoc("TOTALEIMPOSTE")).ToString("N" + CStr(NumeroDecimaliValori)))
                    If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        Totale = Totale - Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                    Else
                        'Sommare

                        Totale = Totale + Decimal.Parse(RowDoc("TOTALEIMPOSTE"))
                    End If
                Else
                    MyTextNode.AddContent((CDec(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))).ToString("N" + CStr(NumeroDecimaliValori)))
                    If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NOTACREDITO Then
                        'Sottrare
                        Totale = Totale - Decimal.Parse(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))
                    Else
                        'Sommare
                        Totale = Totale + Decimal.Parse(RowDoc("TOTALEIMPOSTE") + RowDoc("TOTALE") - RowDoc("VASCONTOPAG"))
                    End If
                End If

            Next

        Catch ex As System.Exception
            ' This logs the first failing row and leaves the partially filled table and totals for
            ' the caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Defines the inner table's divider: a fixed 20-unit band with a light-gray top border and
    ''' centred text saying the list continues on the next page.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim divider As Siberix.Report.Table.IDivider
            divider = TablePrincipale.Divider
            divider.Height = New FixedHeight(20)

            ' Inner is set so the library uses the divider within the table, between its parts,
            ' rather than only at its outer edges.
            divider.Inner = True


            Dim CellDivider As Siberix.Report.Table.ICell

            CellDivider = divider.AddCell
            Dim TableDivider As Siberix.Report.Table.ITable
            TableDivider = CellDivider.AddTable
            TableDivider.Spacings.All = 0
            TableDivider.Paddings.All = 0
            Dim RowTable As Siberix.Report.Table.IRow
            RowTable = TableDivider.AddRow
            CellDivider = RowTable.AddCell
            CellDivider.Borders.Top = New Border(Pens.LightGray)
            CellDivider.Alignment.Vertical = 5

            Dim Text = CellDivider.AddText
            Text.Style = MyStyle
            Text.Alignment = Siberix.Report.TextAlignment.Center

            ' The text is fixed Italian and is not taken from the Language dictionary.
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")


        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the final row with the same nine widths. The bold "TOT." label goes in the address
    ''' column, and the four totals go under their columns.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc_RigheDoc_Totale(ByRef Table As Siberix.Report.Table.ITable, ByRef TotaleImponibile As Decimal, ByRef TotaleImposte As Decimal, ByRef TotaleScPag As Decimal, ByRef Totale As Decimal)
        Try
            Dim MyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim RowTable As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            RowTable = Table.AddRow
            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(6)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4

            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4


            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(18)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4


            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(22)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4

            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(14)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4
            Dim MyTextRow = Cell.AddText
            MyTextRow.Alignment.Horizontal = 2
            MyTextRow.Style = MyStyle
            ' The label sits in the fifth column, next to the first total, because the first four
            ' columns stay empty.
            MyTextRow.AddContent("TOT.")

            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4
            MyTextRow = Cell.AddText
            MyTextRow.Alignment.Horizontal = 2
            MyTextRow.Style = MyStyle
            ' A total of exactly zero prints as an empty cell rather than 0. This happens with no
            ' rows, and also when invoices and credit notes cancel out.
            If Not TotaleImponibile = 0 Then
                ' The Decimal is passed through Decimal.Parse and then formatted with the same "N"
                ' precision as the row amounts.
                MyTextRow.AddContent(Decimal.Parse(TotaleImponibile).ToString("N" + CStr(NumeroDecimaliValori)))
            Else
                MyTextRow.AddContent("")
            End If

            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(6)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4
            MyTextRow = Cell.AddText
            MyTextRow.Alignment.Horizontal = 2
            MyTextRow.Style = MyStyle
            ' For GERM and GARROREL this total was summed without the credit-note sign, so it can
            ' differ from the default loader's total for the same invoices.
            If Not TotaleScPag = 0 Then
                MyTextRow.AddContent(Decimal.Parse(TotaleScPag).ToString("N" + CStr(NumeroDecimaliValori)))
            Else
                MyTextRow.AddContent("")
            End If

            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(8)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4
            MyTextRow = Cell.AddText
            MyTextRow.Alignment.Horizontal = 2
            MyTextRow.Style = MyStyle
            If Not TotaleImposte = 0 Then
                MyTextRow.AddContent(Decimal.Parse(TotaleImposte).ToString("N" + CStr(NumeroDecimaliValori)))
            Else
                MyTextRow.AddContent("")
            End If


            Cell = RowTable.AddCell
            Cell.Width = New RelativeWidth(10)
            Cell.Borders.Bottom = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = 4
            MyTextRow = Cell.AddText
            MyTextRow.Alignment.Horizontal = 2
            MyTextRow.Style = MyStyle
            ' This shows the signed sum of the last column of the rows, for example 120 minus 30
            ' gives 90.
            If Not Totale = 0 Then
                MyTextRow.AddContent(Decimal.Parse(Totale).ToString("N" + CStr(NumeroDecimaliValori)))
            Else
                MyTextRow.AddContent("")
            End If


        Catch ex As System.Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
