' Builds a landscape A4 PDF of one production line's orders whose STATO is blank and whose
' STATOORDINE is not F. Orders are grouped by year and week, with a subtotal row after each week,
' and the method returns the path of the written file. StampaReportPDF opens two ODBC connections
' and hands them to PDF. PDF adds a header, a repeating footer and a body whose nested table is
' filled by PDF_Body_Header, PDF_Body_Dati and PDF_Body_Dati_TotSettimana. The constructor fixes
' NumeroDecimali and MostraCommessa, which every row builder reads, so the three row layouts keep
' the same column widths. Errors are logged and rethrown up to StampaReportPDF, which returns
' Nothing.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel
Imports System.Globalization
Imports Siberix.Report

''' <summary>
''' Fields are assigned only in the constructor, and the report methods work on locals and pass
''' connections as arguments. So one instance can run StampaReportPDF several times, each run
''' building a fresh Siberix report.
''' </summary>
Public Class ReportLineaProduzioneConRifDistinta

    ''' <summary>
    ''' Supplies both connection strings (DBAziendaString and DBString) and the user name used when
    ''' the page header or footer logs an error. It is also handed to every PWKernel helper built in
    ''' the constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper used here for the output folder path, error logging, the line description
    ''' lookup, the date check and the language dictionary.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    Private Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Settings map read only in the constructor. Only the NUMERODECIMALI and MOSTRACOMMESSA keys
    ''' are looked at, and a missing key or a blank value leaves the default in place.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Second settings map, consulted only for NUMERODECIMALI. It is read after ListaParametri, so
    ''' its value takes precedence.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)

    ''' <summary>
    ''' Used in PDF_Body_Dati to fetch the packaging entries of each order. Only the first entry's
    ''' group code reaches the Imballo cell.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione

    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    ''' <summary>
    ''' Used in PDF_Body_Dati to follow each order row's links to requests and to load those
    ''' requests, which decides the C mark in the last column.
    ''' </summary>
    Private FunzioniRichieste As PWKernel.FunzioniRichieste
    ''' <summary>
    ''' Number of decimals in the Versata and Residua cells and in the weekly residual subtotal,
    ''' applied as format "N" followed by this number. For example, 2 gives "N2", which prints two
    ''' decimal places. It stays 0 unless a setting supplies a value.
    ''' </summary>
    Private NumeroDecimali As Integer = 0

    ''' <summary>
    ''' Chooses the page header in PDF. "SB" and "DORDAVIO" pick a PWKernel.Report header, and
    ''' anything else uses PDF_Header.
    ''' </summary>
    Private modStampa As String

    ''' <summary>
    ''' Holds a Boolean set in the constructor. When True, each header, data and subtotal row gets
    ''' an extra Commessa column of relative width 8, and the notes column narrows from 24 to 16 so
    ''' the row still sums to 100.
    ''' </summary>
    Private MostraCommessa

    ''' <summary>
    ''' Both dictionaries must be non-null, because ContainsKey is called on each one before any
    ''' check. IndirizzoDictionary is only passed on to Utility.GetDictionary with the language code
    ''' "it".
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal IndirizzoDictionary As String, ByVal modStampaVal As String)

        Login = LoginValue

        Utility = New TelnoVan.TelnoVan(Login)

        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        '--------
        modStampa = modStampaVal
        '--------
        If ListaParametri.ContainsKey("NUMERODECIMALI") = True AndAlso ListaParametri("NUMERODECIMALI").Trim <> "" Then
            ' Integer.Parse throws on text that is not a whole number. A bad NUMERODECIMALI value
            ' therefore makes the constructor fail rather than fall back to 0.
            NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
        End If
        ' This check runs after the ListaParametri one and overwrites its result. For example, "2"
        ' in ListaParametri and "3" in ListaFunzioni leave NumeroDecimali at 3.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") = True AndAlso ListaFunzioni("NUMERODECIMALI").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
        End If
        ' Defaults to False, so the Commessa column is hidden unless the setting is present and
        ' non-blank.
        MostraCommessa = False
        If ListaParametri.ContainsKey("MOSTRACOMMESSA") = True AndAlso ListaParametri("MOSTRACOMMESSA").Trim <> "" Then
            ' Boolean.Parse accepts only "True" or "False" in any letter case, after the Trim.
            ' Values such as "1" or "si" throw and abort construction.
            MostraCommessa = Boolean.Parse(ListaParametri("MOSTRACOMMESSA").Trim)
        End If
        ' Every PWKernel helper is built on the same Login as Utility, so they all work against
        ' the same company context.
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        ' The dictionary is always loaded for the fixed language code "it", whatever the user's
        ' settings are.
        Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
    End Sub

    ''' <summary>
    ''' The week and year filters apply only when both are non-blank, and a blank FiltraCommessa
    ''' applies no order-number filter. The result is the full PDF path on success or Nothing after
    ''' any logged error. The output name depends only on LineaProduzione, so two runs for the same
    ''' line target the same file name.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "") As String

        ' Both connections are created before the Try so the Finally block can inspect their State
        ' even when an Open call fails.
        Dim DBsys As New OdbcConnection
        Dim DBData As New OdbcConnection

        Try
            'Apertura DB
            DBsys.ConnectionString = Login.DBAziendaString
            ' This is opened before DBData. If it fails, DBData is never opened, and the Finally
            ' block finds both connections Closed and does nothing more.
            DBsys.Open()

            ' Opened on Login.DBString, the other database. PDF receives this connection as its
            ' first argument.
            DBData.ConnectionString = Login.DBString
            DBData.Open()

            'Creazione Path File
            Dim IndirizzoFile As String = Utility.CreatePath(TypePath.Generic, "GENERIC", "", "", 0, "") & "ReportLineaProduzione_" & LineaProduzione & ".pdf"

            ' Failures inside PDF and its helpers are logged there and rethrown. So this
            ' method returns Nothing when the file was not written or is incomplete, as it
            ' does for errors raised here, such as a failed Open.
            Me.PDF(DBData, DBsys, IndirizzoFile, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

            'Chiusura Db
            DBsys.Close()
            ' Closing here, before the return, lets the Finally checks see State Closed and skip a
            ' second Close on the success path.
            DBData.Close()

            ' Reached only when PDF finished without throwing, which includes the Publish call
            ' that writes the file.
            Return IndirizzoFile

        Catch ex As Exception
            ' Errors raised inside PDF and its helpers have already been logged at each level they
            ' passed through. Here the same exception is logged once more under the "PWNET" tag
            ' before Nothing is returned.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' Runs on both success and failure. It closes whatever the Try left open, for example
            ' DBsys when DBData.Open or the report build threw.
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

#Region "PDF"

    ''' <summary>
    ''' StampaReportPDF passes its DBData connection, opened on Login.DBString, as the first
    ''' argument. So inside this method DBsys holds that connection and DBData holds the one opened
    ''' on Login.DBAziendaString. Every call below uses them under these swapped names: PDF_Header
    ''' and PDF_Body get the Login.DBAziendaString connection, while the SB and DORDAVIO headers get
    ''' the Login.DBString one.
    ''' </summary>
    Private Sub PDF(ByRef DBsys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal IndirizzoFile As String, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")

        ' Sections are added in a fixed order: page header, footer, then the body container.
        ' Publish is the last step, so a failure in any earlier builder means no file is written.
        Try

            'Siberix
            Dim rep As New Siberix.Report.Report
            ' The report has a single section, and the header, footer, page numbering and body
            ' container all hang off it.
            Dim sec As Siberix.Report.Section.ISection = rep.AddSection
            sec.PageSize = Siberix.Report.PageSizes.A4
            ' Landscape orientation gives the body table its full page width, which the relative
            ' column widths of 100 per row share out.
            sec.PageOrientation = Siberix.Report.PageOrientation.Landscape


            ' SB and DORDAVIO draw their header through PWKernel.Report with DBsys; any other
            ' value, including an empty one, uses this class's own header on DBData.
            Select Case modStampa

                Case "SB"

                    Dim sbreport As New PWKernel.Report(Login)
                    ' The line code is the only real value passed to the SB header, and the three
                    ' trailing string arguments are left empty.
                    sbreport.SB_Header_O(DBsys, sec, LineaProduzione, "", "", "")

                Case "DORDAVIO"
                    Dim sbreport As New PWKernel.Report(Login)
                    ' The DORDAVIO header is called with the same argument pattern as the SB one:
                    ' the line code plus three empty strings.
                    sbreport.Dordavio_Header_O(DBsys, sec, LineaProduzione, "", "", "")

                Case Else

                    'Header  
                    PDF_Header(DBData, sec, LineaProduzione)

            End Select



            'Footer
            PDF_Footer(sec, LineaProduzione, FiltraCommessa)

            'Body
            Dim ContainerDati As Siberix.Report.IContainer = sec.AddContainer("ContainerDati")
            PDF_Body(DBData, ContainerDati, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

            'Esecuzione Scrittura
            rep.Publish(IndirizzoFile, Siberix.Report.FileFormat.PDF)


        Catch ex As Exception
            ' The exception is logged and rethrown unchanged, so StampaReportPDF logs it again and
            ' returns Nothing.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

#Region "Footer"

    ''' <summary>
    ''' Builds the repeating footer: one line of text naming the line, the optional order filter and
    ''' the print time, plus page numbering attached to the whole section.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String, Optional ByVal FiltraCommessa As String = "")

        Try

            'TITOLI
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Repeat makes the footer appear on every page. The height of 15 is shared between the
            ' text line and the page numbers drawn at OffsetY 10.
            Dim Section_Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Section_Footer.Repeat = True
            Section_Footer.Height = 15


            ' The text is placed at X 20 and Y -2.5 within the footer, a little above its top
            ' edge.
            Dim Testo As Siberix.Report.Text.IText = Section_Footer.AddText(20, -2.5)
            Testo.Style = StileTesto
            Testo.Alignment = Siberix.Report.TextAlignment.Left
            Testo.AddContent("Linea produzione " & LineaProduzione)
            ' The order number is added only when a filter was given. For example, line "L1" with
            ' filter "C7" reads "Linea produzione L1 - Commessa C7 -  Riservato e confidenziale -
            ' ...".
            If FiltraCommessa <> "" Then
                Testo.AddContent(" - Commessa " & FiltraCommessa)
            End If
            ' The date and time are taken once while the report is built, so every page shows the
            ' same timestamp. Date.Now is called twice, once for the date part and once for the
            ' hour part.
            Testo.AddContent(" -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & DateTime.Now.ToString("HH:mm"))


            Dim PageNumbering As New Siberix.Report.Section.PageNumbering()
            ' Siberix fills {0} with the current page and {1} with the page total, giving text
            ' such as "Pagina 2 di 5".
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StileTesto
            PageNumbering.OffsetY = 10
            PageNumbering.Continue = False ' Pagination resets for each new section
            ' With SkipFirst False the first page is numbered too. Continue False starts the count
            ' afresh for this section.
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            ' Unlike the body builders, which log under "PWNET", this method logs under the
            ' current user from Login.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

#Region "Header"

    ''' <summary>
    ''' Used only when modStampa is neither "SB" nor "DORDAVIO". It draws a title made of the line
    ''' code and its description, truncated so it fits the header area.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String)

        Try

            Dim StileTitolo As Siberix.Report.Text.Style
            ' The title uses 16-point bold Arial, and italic is switched on afterwards through the
            ' Font object.
            StileTitolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileTitolo.Font.Italic = True

            Dim StileBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileBase_Piccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)


            Dim Section_Header As Siberix.Report.Section.IHeader = Section.AddHeader
            ' The header repeats on every page with a fixed height of 50. The title sits at X 120
            ' and Y 20 inside it.
            Section_Header.Repeat = True
            Section_Header.Height = 50

            Dim Testo As Siberix.Report.Text.IText = Section_Header.AddText(120, 20)
            Testo.Style = StileTitolo
            Testo.Alignment = Siberix.Report.TextAlignment.Left

            ' The description is looked up in an_prz_linee, matching CODICE to the line code and
            ' returning DESCRIZIONE. Concatenating with "" turns a Nothing result into an empty
            ' string, so the title then reads "L1 - ".
            Dim Appoggio As String = LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            ' The combined text is capped at 25 characters plus "..". For example, "L1 - "
            ' followed by a 30-character description is 35 characters, so the first 25 are kept
            ' and ".." is appended.
            If Appoggio.Length > 25 Then
                Testo.AddContent("Linea produzione: " & Appoggio.Substring(0, 25) & "..")
            Else
                Testo.AddContent("Linea produzione: " & Appoggio)
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

#Region "Body"

    ''' <summary>
    ''' Wraps all order rows in an inner table that sits in the single full-width cell of an outer
    ''' table. The inner table gets its repeating column header first and then the data and subtotal
    ''' rows from PDF_Body_Dati, appended in the order those calls make them.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")

        Try


            Dim StileBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileBaseNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            ' Spacing applies to the outer table, which holds just one row with one cell, so it
            ' sets the gap around the inner table rather than between order rows.
            TablePrincipale.Spacings.Vertical = 18
            TablePrincipale.Spacings.Horizontal = 15

            Dim Table_Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim Table_Cella As Siberix.Report.Table.ICell = Table_Row.AddCell
            ' Relative width 100 on the only outer cell lets the inner table take the whole
            ' container width.
            Table_Cella.Width = New Siberix.Report.RelativeWidth(100)
            Dim Table_Cella_Table As Siberix.Report.Table.ITable = Table_Cella.AddTable
            ' Data and subtotal cells draw only top and left borders, plus a right border on the
            ' notes cell. This bottom border on the inner table closes the grid under its last
            ' row.
            Table_Cella_Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            '----

            Dim TableDivider As Siberix.Report.Table.IDivider = Table_Cella_Table.Divider
            ' The divider belongs to the inner table, is 15 high and is boxed on all sides. Its
            ' single cell carries the continuation notice aligned to the cell bottom.
            TableDivider.Height = New Siberix.Report.FixedHeight(15)
            TableDivider.Inner = True

            Dim Cella_Divider As Siberix.Report.Table.ICell = TableDivider.AddCell
            Cella_Divider.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella_Divider.Alignment.Vertical = Siberix.Report.Alignment.VerticalBottom

            Dim Testo As Siberix.Report.Text.IText = Cella_Divider.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            '-----

            'Header 
            PDF_Body_Header(Table_Cella_Table)

            'Dati 
            PDF_Body_Dati(DBData, Table_Cella_Table, LineaProduzione, FiltraSettimana, FiltraAnno, FiltraCommessa)

        Catch ex As Exception
            ' Logged under "PWNET" and rethrown, so PDF and then StampaReportPDF log the same
            ' exception again.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

#Region "Header "

    ''' <summary>
    ''' The inner table's header holds one cell containing a nested one-row table of column titles.
    ''' Its relative widths must match the data rows in PDF_Body_Dati and the subtotal rows in
    ''' PDF_Body_Dati_TotSettimana, or the columns will not line up.
    ''' </summary>
    Private Sub PDF_Body_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try

            Dim StileBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' All title cells except the last narrow one share this RGB 217, 152, 152 background
            ' brush.
            Dim Brush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))


            ' With Repeat set, the title row is drawn again at the top of each page that the inner
            ' table continues onto.
            TablePrincipale.Header.Repeat = True


            Dim Table_Cella As Siberix.Report.Table.ICell = TablePrincipale.Header.AddCell

            Dim Table_Cella_Table As Siberix.Report.Table.ITable = Table_Cella.AddTable
            ' Set only for the notes title cell, where it becomes 24 or 16 depending on
            ' MostraCommessa.
            Dim NumeroColonne As Integer = 0

            Dim Table_Row As Siberix.Report.Table.IRow = Table_Cella_Table.AddRow()
            '-----------------------------------------------------
            Dim Table_Table_Row_Cella As Siberix.Report.Table.ICell = Table_Row.AddCell
            ' Anno title, width 4. Each title cell draws only top and left borders; the notes
            ' title adds a right border to close the box.
            Table_Table_Row_Cella.Background.Brush = Brush
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim Table_Table_Row_Cella_Testo As Siberix.Report.Text.IText = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Anno")

            '-----------------------------------------------------
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Week title, width 4, the same as the week cell in the data rows.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Set.")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Order number title, width 6.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(6)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("N. Ord.")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Delivery date title, width 8, above the cell that shows DATACONSEGNARICHIESTA as
            ' dd/MM/yyyy.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Consegna")

            ' Added only when MostraCommessa is True. The data and subtotal rows add a width-8
            ' cell at the same position under the same condition, which keeps the columns aligned.
            If MostraCommessa Then

                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Background.Brush = Brush
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                Table_Table_Row_Cella_Testo.Style = StileBase
                Table_Table_Row_Cella_Testo.AddContent("Commessa")
            End If

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Product title, width 23, above the cell holding the code and description.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(23)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Prodotto")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Width 10 spans the data rows' UM cell (3) plus their quantity cell (7), so there is
            ' no separate unit title.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(10)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Quantità")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Versata title, width 7.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Versata")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Residua title, width 7.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Residua")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Imballo title, width 5.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(5)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent("Imballo")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Background.Brush = Brush
            ' Notes title width. Without Commessa the row sums to 4+4+6+8+23+10+7+7+5+24+2 = 100.
            ' With Commessa the extra 8 is offset by 24-8 = 16, and the total is again 100.
            NumeroColonne = 24
            If MostraCommessa Then
                NumeroColonne -= 8
            End If
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(NumeroColonne)

            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The right border is drawn only here, so the box closes at the notes column. The
            ' narrow column after it stays unframed.
            Table_Table_Row_Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent(" ")

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            ' Final width-2 column with no background and no borders, above the cell that can show
            ' the C mark.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(2)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle

            Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
            Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Table_Table_Row_Cella_Testo.Style = StileBase
            Table_Table_Row_Cella_Testo.AddContent(" ")

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

#End Region

#Region "Dati"
    ''' <summary>
    ''' Loads the line's orders and the note filters, then writes one row per order into the inner
    ''' table. A subtotal row is inserted whenever the year or week changes, and once more after the
    ''' last order.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal LineaProduzione As String, ByVal FiltraSettimana As String, ByVal FiltraAnno As String, Optional ByVal FiltraCommessa As String = "")

        Try


            Dim Color_LightGray As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim Color_Bisque As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)

            Dim StileBaseNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' Reused for the notes cell width of each row: 24, or 16 when MostraCommessa is True.
            Dim NumeroColonne As Integer = 0
            ' Year and week of the previous row. Blank means no row has been written yet, which
            ' suppresses the subtotal before the first row.
            Dim SettimanaPrec As String = ""
            Dim AnnoPrec As String = ""
            ' Running sums for the current week group. They reset to zero after each subtotal row.
            Dim QuantitaInOrdineSet As Decimal = 0
            Dim QuantitaResiduaSet As Decimal = 0

            Dim Parametri As New List(Of String)
            ' The base filter keeps rows with empty STATO on the given line whose STATOORDINE is
            ' not F.
            Dim SqlString As String = "SELECT * FROM dt_ordprz WHERE STATO=''"
            SqlString &= " AND LINEAPRODUZIONE=?"
            ' ODBC binds "?" placeholders by position, so Parametri must be filled in exactly the
            ' order the placeholders appear in SqlString.
            Parametri.Add(LineaProduzione)
            SqlString &= " AND STATOORDINE<>'F'"
            ' Both filters must be non-blank. For FiltraSettimana 10 and FiltraAnno Y, the query
            ' keeps weeks up to 10 of year Y plus every week of years before Y, and drops later
            ' years. FiltraAnno is added twice because it fills two placeholders.
            If FiltraSettimana.Trim <> "" And FiltraAnno.Trim <> "" Then
                SqlString &= " AND ((SETTIMANA<=? AND ANNO=?) OR ANNO<?)"
                Parametri.Add(FiltraSettimana)
                Parametri.Add(FiltraAnno)
                Parametri.Add(FiltraAnno)
            End If

            ' A non-blank order number restricts rows to that exact CODICECOMMESSA.
            If FiltraCommessa.Trim <> "" Then
                SqlString &= " AND CODICECOMMESSA = ?"
                Parametri.Add(FiltraCommessa)
            End If
            ' Sorting by ANNO then SETTIMANA puts each week's orders next to each other, which the
            ' group-break test in the loop relies on.
            SqlString &= " ORDER BY ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE ASC"

            Dim MyDataAdapter As New OdbcDataAdapter(SqlString, DBData)
            For Each Parametro As String In Parametri
                MyDataAdapter.SelectCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim MyDataTable As New DataTable
            ' The connection is already open, so Fill runs on it and leaves it open for the
            ' per-row lookups that follow.
            MyDataAdapter.Fill(MyDataTable)

            ' The note filters for the line are loaded once and reused for every order row. With
            ' no rows here, every notes cell stays empty.
            SqlString = "SELECT * FROM dt_ordprz_detreport WHERE LINEAPRODUZIONE=?"
            MyDataAdapter = New OdbcDataAdapter(SqlString, DBData)
            MyDataAdapter.SelectCommand.Parameters.AddWithValue("?", LineaProduzione)
            Dim MyDataTableDet As New DataTable
            MyDataAdapter.Fill(MyDataTableDet)

            For Each Dati In MyDataTable.Rows
                ' Rows arrive sorted by ANNO, SETTIMANA, so a change of either ends a group and
                ' its subtotal row is written before the first row of the next group. The first
                ' row never triggers a subtotal because SettimanaPrec is still blank.
                If SettimanaPrec.Trim <> "" AndAlso (SettimanaPrec <> Dati("SETTIMANA") OrElse AnnoPrec <> (Dati("ANNO") & "")) Then
                    PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaPrec, QuantitaInOrdineSet, QuantitaResiduaSet)
                    QuantitaInOrdineSet = 0
                    QuantitaResiduaSet = 0
                End If
                Dim IsProgrammata As Boolean = False
                ' Both variables are reused across iterations, and the flag above is reset to
                ' False for each order row.
                Dim RigaLegame As FunzioniRichieste.RichiestaRigaOrdineLegame
                Dim RichiestaFlagProgrammata As FunzioniRichieste.Richiesta
                ' A row gets the "C" mark if any linked request with a positive key is of type
                ' Programmata; links with key 0 or less are skipped. A request that cannot be
                ' loaded throws. That ends the whole report build and no PDF is published.
                For Each RigaLegame In FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, Dati("CHIAVE"), TipoOrdine.OrdineProduzione)
                    If RigaLegame.ChiaveRichiesta > 0 Then
                        RichiestaFlagProgrammata = FunzioniRichieste.RecuperaRichiesta(DBData, RigaLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If RichiestaFlagProgrammata.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRichiesta")
                        End If
                        If RichiestaFlagProgrammata.TipoRichiesta = FunzioniRichieste.TipoRichiesta.Programmata Then
                            IsProgrammata = True
                        End If
                    End If
                Next


                ' The row is appended to the inner table after any subtotal written above, so each
                ' subtotal sits directly under its own week's orders.
                Dim Table_Row As Siberix.Report.Table.IRow = Table.AddRow()
                '-----------------------------------------------------
                Dim Table_Table_Row_Cella As Siberix.Report.Table.ICell = Table_Row.AddCell
                ' Data cells use the same widths as the title row, and each draws top and left
                ' borders only.
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                'Anno
                Dim Table_Table_Row_Cella_Testo As Siberix.Report.Text.IText = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                ' A DBNull year prints as an empty string, because DBNull.ToString returns "".
                Table_Table_Row_Cella_Testo.AddContent(Dati("ANNO").ToString)
                '-----------------------------------------------------
                'Settimana 
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                ' The week is printed as stored. The same field feeds SettimanaPrec for the group
                ' test at the end of the loop.
                Table_Table_Row_Cella_Testo.AddContent(Dati("SETTIMANA").ToString)

                '-----------------------------------------------------
                'numero ordine
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(6)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                ' The order number is printed as stored, with no formatting.
                Table_Table_Row_Cella_Testo.AddContent(Dati("NUMEROORDINE").ToString)

                '-----------------------------------------------------
                'data consegna
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                ' Only a value that Utility.IsDate accepts is formatted. ParseExact then needs
                ' exactly the yyyyMMdd pattern, and the result is printed as dd/MM/yyyy; otherwise
                ' the cell stays blank.
                If Utility.IsDate(Dati("DATACONSEGNARICHIESTA")) = True Then
                    Table_Table_Row_Cella_Testo.AddContent(Date.ParseExact(Dati("DATACONSEGNARICHIESTA"), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                End If

                '-----------------------------------------------------
                'commessa
                If MostraCommessa Then
                    Table_Table_Row_Cella = Table_Row.AddCell
                    Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
                    Table_Table_Row_Cella.Paddings.Vertical = 1
                    Table_Table_Row_Cella.Paddings.Horizontal = 1
                    Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                    Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                    Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                    Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                    ' Appending "" turns DBNull into an empty string before Trim, so an order
                    ' without a number gives an empty cell.
                    Table_Table_Row_Cella_Testo.AddContent((Dati("CODICECOMMESSA") & "").Trim.ToString)
                End If

                '-----------------------------------------------------
                'prodotto
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(23)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalLeft

                ' The text is the code, " - ", then DESCPROD. A missing description leaves the
                ' text ending in "code - ".
                Table_Table_Row_Cella_Testo.AddContent((Dati("CODICEPRODOTTO") & " - " & Dati("DESCPROD") & "").ToString)

                '-----------------------------------------------------
                'UM
                Table_Table_Row_Cella = Table_Row.AddCell
                ' Width-3 unit cell. Together with the quantity cell (7) it sits under the single
                ' width-10 Quantità title.
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(3)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                Table_Table_Row_Cella_Testo.AddContent((Dati("UM") & "").ToString)

                '-----------------------------------------------------
                'Quantità

                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight
                ' Format "N" uses the culture's default decimal count, not NumeroDecimali. An
                ' empty or DBNull QUANTITA gives "", which Decimal.Parse rejects, and the
                ' exception ends the report.
                Table_Table_Row_Cella_Testo.AddContent(Decimal.Parse(Dati("QUANTITA") & "").ToString("N"))
                ' The full ordered quantity is added to the week sum whether or not anything has
                ' been delivered.
                QuantitaInOrdineSet += Decimal.Parse(Dati("QUANTITA") & "")

                '-----------------------------------------------------
                'Quantità versata
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight
                ' A zero versata leaves the cell blank. A non-zero value is formatted with
                ' NumeroDecimali; for example, 12.5 with 2 decimals shows two decimal places.
                If Decimal.Parse(Dati("QUANTITAVERSATA")) <> 0 Then
                    Table_Table_Row_Cella_Testo.AddContent(Decimal.Parse(Dati("QUANTITAVERSATA")).ToString("N" & NumeroDecimali))
                End If

                '-----------------------------------------------------
                'Quantità residua
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight
                Dim QuantitaResidua As Decimal = 0


                ' The query already asks for STATOORDINE other than F. Here a trimmed F would also
                ' keep the residual at 0.
                If (Dati("STATOORDINE") & "").trim <> "F" Then
                    ' Residual equals QUANTITA minus QUANTITAVERSATA. For example, 100 - 40 = 60,
                    ' while 100 - 120 = -20 when more was delivered than ordered.
                    QuantitaResidua = Decimal.Parse(Dati("QUANTITA") - Dati("QUANTITAVERSATA"))
                End If
                ' Only positive residuals are printed, but zero and negative values are still
                ' added to the week sum below. Residuals of 60 and -20 give a subtotal of 40.
                If QuantitaResidua > 0 Then
                    Table_Table_Row_Cella_Testo.AddContent(QuantitaResidua.ToString("N" & NumeroDecimali))
                End If
                QuantitaResiduaSet += QuantitaResidua

                '-----------------------------------------------------
                'Imballo
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(5)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter

                '-----------------------------------------
                Dim ListaImballi As ArrayList = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, Dati("CHIAVE"), "")
                ' Only the first packaging entry's CodiceGruppoImballi is printed, even when an
                ' order has several. An empty list leaves the cell blank.
                If ListaImballi.Count > 0 Then
                    For Each ImballoConsolidato As FunzioniOrdiniProduzione.ImballoOrdine In ListaImballi
                        Table_Table_Row_Cella_Testo.AddContent(ImballoConsolidato.CodiceGruppoImballi)
                        Exit For
                    Next
                End If
                '---------------------------------

                '-----------------------------------------------------
                'Note


                Table_Table_Row_Cella = Table_Row.AddCell
                ' The notes width must match the title row: 24, or 16 with the Commessa column.
                NumeroColonne = 24
                If MostraCommessa Then
                    NumeroColonne -= 8
                End If
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(NumeroColonne)

                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Table_Table_Row_Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalLeft

                '------------------
                If MyDataTableDet.Rows.Count > 0 Then
                    Dim NoteText As String = ""


                    ' For every filter, one query runs per order row. With N orders and M filters
                    ' that makes N times M lookups.
                    For Each DatiDet In MyDataTableDet.Rows
                        SqlString = "SELECT * FROM dt_ordprz_dis WHERE" & " CHIAVEORDINE=" & Dati("CHIAVE") & " AND CODICEPRODOTTO LIKE ?"
                        MyDataAdapter = New OdbcDataAdapter(SqlString, DBData)
                        ' Appending "%" turns FILTRO into a prefix match, so FILTRO "AB" matches
                        ' product codes AB1, AB22 and so on in the order's dt_ordprz_dis rows.
                        MyDataAdapter.SelectCommand.Parameters.AddWithValue("?", DatiDet("FILTRO") & "%")
                        Dim MyDat As New DataTable
                        MyDataAdapter.Fill(MyDat)

                        If MyDat.Rows.Count > 0 Then
                            ' A filter with matches adds its DESCRIZIONE, then each matching code
                            ' followed by ", ". A filter without matches adds nothing.
                            NoteText &= DatiDet("DESCRIZIONE") & " "
                            For Each MyDir In MyDat.Rows
                                NoteText &= MyDir("CODICEPRODOTTO") & ", "
                            Next
                        End If
                        ' Only a group just added can end in ", ", since earlier groups already
                        ' end in a newline. Filter "X" with codes AB1 and AB2 becomes "X AB1, AB2"
                        ' plus a newline.
                        If NoteText.EndsWith(", ") = True Then
                            NoteText = NoteText.Remove(NoteText.Length - 2, 2)
                            NoteText &= Environment.NewLine
                        End If
                    Next
                    ' A note made only of whitespace is skipped, so the cell stays empty.
                    If NoteText.Trim <> "" Then
                        Table_Table_Row_Cella_Testo.AddContent(NoteText)
                    End If
                End If
                '-----------------------------------------------------

                Table_Table_Row_Cella = Table_Row.AddCell
                ' Narrow width-2 column without borders. It holds the C mark when a linked request
                ' is of type Programmata.
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(2)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle

                Table_Table_Row_Cella_Testo = Table_Table_Row_Cella.AddText
                Table_Table_Row_Cella_Testo.Style = StileBaseNoBold
                Table_Table_Row_Cella_Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
                If IsProgrammata = True Then
                    Table_Table_Row_Cella_Testo.AddContent("C")
                End If


                ' The group keys are updated after the row is written, so the next row is compared
                ' against this one. Rows for weeks 5, 5 and 6 give one subtotal before the week-6
                ' row.
                SettimanaPrec = Dati("SETTIMANA")
                AnnoPrec = Dati("ANNO") & ""
            Next

            ' Senza questo IF saltano tutti i totali sull'ultima settimana
            If SettimanaPrec.Trim <> "" Then
                ' When the query returns no rows, SettimanaPrec stays blank and no subtotal row is
                ' written, so the table holds only its title row.
                PDF_Body_Dati_TotSettimana(DBData, Table, SettimanaPrec, QuantitaInOrdineSet, QuantitaResiduaSet)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes a subtotal row with the same widths as the data rows. The label and quantity totals
    ''' are in bold, and the Versata cell is left empty.
    ''' </summary>
    Private Sub PDF_Body_Dati_TotSettimana(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal Settimana As String, ByVal QuantitaInOrdineSet As Decimal, ByVal QuantitaResiduaSet As Decimal)

        Try
            ' The regular style goes on the empty cells and the bold one on the label and totals.
            ' Both are 8-point Arial to match the data rows.
            Dim StileBaseNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Testo As Siberix.Report.Text.IText

            Dim Table_Row As Siberix.Report.Table.IRow = Table.AddRow
            '-----------------------------------------------------
            Dim Table_Table_Row_Cella As Siberix.Report.Table.ICell = Table_Row.AddCell
            ' The cells from Anno to Prodotto have only a top border and no left border, so that
            ' stretch reads as one band carrying the label.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            'Anno
            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Testo.AddContent("")
            '-----------------------------------------------------
            'Settimana 
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(4)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Testo.AddContent("")

            '-----------------------------------------------------
            'numero ordine
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(6)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            Testo.AddContent("")

            '-----------------------------------------------------
            'data consegna
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter

            ' The Commessa cell is added under the same condition as in the other rows, to keep
            ' the later cells under their titles.
            If MostraCommessa Then
                '-----------------------------------------------------
                'commessa
                Table_Table_Row_Cella = Table_Row.AddCell
                Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(8)
                Table_Table_Row_Cella.Paddings.Vertical = 1
                Table_Table_Row_Cella.Paddings.Horizontal = 1
                Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
                Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                Testo = Table_Table_Row_Cella.AddText
                Testo.Style = StileBaseNoBold
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter
            End If

            '-----------------------------------------------------
            'prodotto
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(23)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBase
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalLeft
            ' The label shows only the week number. Week 5 of two different years produces two
            ' rows that both read "Totale settimana 5".
            Testo.AddContent("Totale settimana " & Settimana)

            '-----------------------------------------------------
            'UM
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(3)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Left borders return from the UM cell onward, matching the framed quantity columns of
            ' the data rows.
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalCenter


            '-----------------------------------------------------
            'Quantità

            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBase
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight
            ' The ordered quantities are summed and formatted with "N", the same format as the
            ' data rows' quantity cells.
            Testo.AddContent(QuantitaInOrdineSet.ToString("N"))

            '-----------------------------------------------------
            'Quantità versata
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            ' No delivered total is kept, so this cell always stays empty.
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight

            '-----------------------------------------------------
            'Quantità residua
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(7)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBase
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight

            ' Only a positive week residual is shown. A sum cut to zero or below by over-delivered
            ' orders leaves the cell blank.
            If QuantitaResiduaSet > 0 Then
                Testo.AddContent(QuantitaResiduaSet.ToString("N" & NumeroDecimali))
            End If

            '-----------------------------------------------------
            'Imballo
            Table_Table_Row_Cella = Table_Row.AddCell
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(5)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Testo = Table_Table_Row_Cella.AddText
            Testo.Style = StileBaseNoBold
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.HorizontalRight

            '-----------------------------------------------------
            'Note

            Table_Table_Row_Cella = Table_Row.AddCell
            ' Same notes width rule as the other rows, so the row totals 100 with or without
            ' Commessa.
            Dim NumeroColonne2 As Integer = 24
            If MostraCommessa Then
                NumeroColonne2 -= 8
            End If
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(NumeroColonne2)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Table_Table_Row_Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Table_Table_Row_Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            '-----------------------------------------------------

            Table_Table_Row_Cella = Table_Row.AddCell
            ' Empty width-2 cell with no borders, so the subtotal row has as many columns as the
            ' data rows.
            Table_Table_Row_Cella.Width = New Siberix.Report.RelativeWidth(2)
            Table_Table_Row_Cella.Paddings.Vertical = 1
            Table_Table_Row_Cella.Paddings.Horizontal = 1
            Table_Table_Row_Cella.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle


        Catch ex As Exception
            ' Logged and rethrown, so PDF_Body_Dati and each caller above it log the same
            ' exception again.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try

    End Sub
#End Region

#End Region

#End Region


End Class
