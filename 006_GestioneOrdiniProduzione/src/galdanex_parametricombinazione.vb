' Builds an A4 landscape PDF that lists the parameters stored for one combination key. It writes
' the file under a generic folder and returns the path after passing it through Utility.CryptData.
' The GeneraStampa overloads store the key in ChiaveCombinazione and reset ErroreRighe. The
' private builders then run in order: section with page numbering and footer, main table with a
' repeating title, and a nested bordered table. That nested table gets a repeating column header,
' one row per parameter and an inner divider, all read over the same ODBC connection.
' ChiaveCombinazione and ErroreRighe are instance fields shared between the entry point and the
' row builder, so overlapping prints on one instance would share them.
Imports TelnoVan.TelnoVan
Imports TelnoVan.PDFReportRenrano
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche
Imports System.Web
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report

Public Class GALDANEX_ParametriCombinazione

    ''' <summary>
    ''' Supplies the company connection string for the first overload and the user name passed to
    ''' every LogRecord call.
    ''' </summary>
    Dim Login As StrutturaLogin
    ''' <summary>
    ''' Builds the output folder, looks up parameter descriptions, encrypts the returned path and
    ''' logs every caught exception.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Set by GeneraStampa before building; read only by the row builder, which takes no key
    ''' parameter of its own.
    ''' </summary>
    Private ChiaveCombinazione As String = ""
    ''' <summary>
    ''' Reset at each GeneraStampa call and set only in the Catch of the row builder; GeneraStampa
    ''' checks it before publishing.
    ''' </summary>
    Private ErroreRighe As Boolean = False

    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniProdotti As FunzioniProdotti

    ''' <summary>
    ''' All helper objects are created from the same login, so they share its connection string and
    ''' user.
    ''' </summary>
    Sub New(ByVal LoginValue As StrutturaLogin)

        Login = LoginValue

        Utility = New TelnoVan.TelnoVan(Login)

        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)

        FunzioniProdotti = New FunzioniProdotti(Login)

    End Sub

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, delegates to the two-argument overload
    ''' and closes the connection. Returns "" if the connection cannot be opened. The inner overload
    ''' catches its own exceptions and returns "", so a failed build after a good Open comes back as
    ''' "" without reaching this Catch.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveCombinazioneValue As String) As String
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Two arguments select the overload that takes a connection; its result is the
            ' encrypted path or "".
            GeneraStampa = GeneraStampa(DBData, ChiaveCombinazioneValue)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        Finally
            ' Covers every exit path; a connection that never opened is already Closed, so nothing
            ' more happens.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For a caller that already holds an open connection; this overload neither opens nor closes
    ''' it. Result is Utility.CryptData of the full PDF path, or "" when the rows failed or anything
    ''' threw.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveCombinazioneValue As String) As String
        Try

            ' Stored in a field because the row builder reads it from there rather than as an
            ' argument.
            ChiaveCombinazione = ChiaveCombinazioneValue
            ' Without this reset, one failed print would make every later call on the same
            ' instance return "".
            ErroreRighe = False

            Dim NomeFile As String = "ParametriCombinazione_"
            ' The name carries only the day (format yyyyMMdd), so two prints on the same day get
            ' the same file name and the same path.
            NomeFile = NomeFile & DateTime.Now.ToString("yyyyMMdd") & ".pdf"

            ' The file name is concatenated directly onto what CreatePath returns, with no
            ' separator added here.
            Dim pathFile As String = Utility.CreatePath(TypePath.GENERIC, "GENERIC", "", "", 0, "")
            pathFile = pathFile & NomeFile

            Dim Report As New Siberix.Report.Report()
            ' Every builder below catches and logs its own exceptions. A failure while building
            ' the rows is recorded, so Publish does not run and an empty string comes back.
            GeneraPDFParametriCombinazione_GALDANEX(DBData, Report)
            ' Only the row builder sets the flag; failures in the footer, title or column header
            ' builders are logged but Publish still runs.
            If ErroreRighe Then Return ""

            ' The report is written to disk only here, after every builder has finished adding
            ' content.
            Report.Publish(pathFile, Siberix.Report.FileFormat.PDF)

            ' The caller receives the encrypted form of the path, not the plain path.
            GeneraStampa = Utility.CryptData(pathFile)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        End Try
    End Function

    ''' <summary>
    ''' Adds the single section, attaches page numbering and footer to it, then one container whose
    ''' table carries all data; any exception here is only logged.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_GALDANEX(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report)
        Try

            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection()
            Sezione.PageSize = Siberix.Report.PageSizes.A4
            Sezione.PageOrientation = Siberix.Report.PageOrientation.Landscape

            GeneraPDFParametriCombinazione_Footer_GALDANEX(Sezione)

            Dim Container As Siberix.Report.IContainer = Sezione.AddContainer("ContainerDati")

            GeneraPDFParametriCombinazione_DatiDoc_GALDANEX(DBData, Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Dati Documento"

    ''' <summary>
    ''' Sets page numbering and a repeating footer with the print time, both in 8-point Arial black.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_Footer_GALDANEX(ByRef Section As Siberix.Report.Section.ISection)
        Try

            Dim PieDiPaginaStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            PageNumbering.Template = "Pagina {0} di {2}"
            PageNumbering.Style = PieDiPaginaStyle
            ' Same value 13 as Footer.Height below.
            PageNumbering.OffsetY = 13
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering

            ' AGGIUNGO IL PIEDE DI PAGINA NEL QUALE INSERIRò IL NUMERO DI PAGINA
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            ' Repeat puts the print time on every page, not just the first.
            Footer.Repeat = True
            Footer.Height = 13

            Dim pieDiPagina1 As Siberix.Report.Text.IText = Footer.AddText(15, 0)
            pieDiPagina1.Style = PieDiPaginaStyle
            pieDiPagina1.Alignment = Siberix.Report.TextAlignment.Left
            ' Time taken while building, in dd/MM/yyyy and HH:mm, so it marks when the report was
            ' assembled rather than when Publish wrote it.
            pieDiPagina1.AddContent("Stampato il " & DateTime.Now.ToString("dd/MM/yyyy") & " alle " & DateTime.Now.ToString("HH:mm"))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the main table in the container, then fills its header with the title and adds the
    ''' row holding the parameter table; both builders write into the same TablePrincipale.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_GALDANEX(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer)
        Try

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            TablePrincipale.Spacings.All = 10

            ' INTESTAZIONE
            GeneraPDFParametriCombinazione_DatiDoc_Intestazione_GALDANEX(TablePrincipale, DBData)

            ' RIGHE DOCUMENTO
            GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_GALDANEX(DBData, TablePrincipale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Title header: one header cell containing a one-row nested table with the bold 10-point
    ''' title, spanning the full width (RelativeWidth 100).
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_Intestazione_GALDANEX(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByRef DBData As Odbc.OdbcConnection)
        Try

            Dim Testostyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim TestataTablePrincipale As Siberix.Report.Table.IHeader = TablePrincipale.Header

            ' Aggiungo la cella principale  
            Dim objCella As Siberix.Report.Table.ICell = TestataTablePrincipale.AddCell()

            Dim objTable As Siberix.Report.Table.ITable = objCella.AddTable()
            objTable.Spacings.All = 0

            Dim objRow As Siberix.Report.Table.IRow = objTable.AddRow()

            Dim objCell As Siberix.Report.Table.ICell = objRow.AddCell()
            objCell.Width = New Siberix.Report.RelativeWidth(100)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim objText As Siberix.Report.Text.IText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            objText.Style = Testostyle
            objText.AddContent("ELENCO PARAMETRI COMBINAZIONE")

            ' Repeat makes the title reappear on every page the main table spans.
            TablePrincipale.Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one main-table row whose single cell holds the nested parameter table; header, data
    ''' rows and divider are then attached to that nested table in this order. The nested table gets
    ''' left, right and bottom borders, while its top line comes from the header cells' top borders.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_GALDANEX(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim RowMaster As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            Dim objCella As Siberix.Report.Table.ICell = RowMaster.AddCell()

            ' Aggiungo la tabella per le righe 
            Dim objTable As Siberix.Report.Table.ITable = objCella.AddTable()

            objTable.Spacings.Vertical = 1
            objTable.Stretch = True

            objTable.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objTable.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objTable.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Header_GALDANEX(objTable)
            GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Dati_GALDANEX(DBData, objTable)
            GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Divider_GALDANEX(DBData, objTable)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column header of the nested table: five cells at RelativeWidth 20 each (5 × 20 = 100), so
    ''' the columns share the width equally. Labels, order and widths must match the five cells
    ''' added per row by the data builder, or values land under the wrong heading.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Header_GALDANEX(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim Testostyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Regular), Siberix.Graphics.Brushes.Black)
            ' LightGray fill shared by all five header cells.
            Dim ColorBrush1 As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(System.Drawing.Color.LightGray))

            ' AGGIUNGO L'HEADER E POI DEFINISCO LE COLONNE 
            Dim objHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat carries the column labels onto each page the parameter rows spill over.
            objHeader.Repeat = True

            Dim objCella As Siberix.Report.Table.ICell = objHeader.AddCell()

            Dim objTable As Siberix.Report.Table.ITable = objCella.AddTable()
            objTable.Spacings.All = 0

            Dim objRow As Siberix.Report.Table.IRow = objTable.AddRow()

            Dim objCell As Siberix.Report.Table.ICell = objRow.AddCell()
            objCell.Background.Brush = ColorBrush1
            objCell.Width = New Siberix.Report.RelativeWidth(20)
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim objText As Siberix.Report.Text.IText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            objText.Style = Testostyle
            objText.AddContent("Parametro")

            objCell = objRow.AddCell()
            objCell.Background.Brush = ColorBrush1
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Width = New Siberix.Report.RelativeWidth(20)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            objText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            objText.Style = Testostyle
            objText.AddContent("Tipo")

            objCell = objRow.AddCell()
            objCell.Background.Brush = ColorBrush1
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Width = New Siberix.Report.RelativeWidth(20)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            objText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            objText.Style = Testostyle
            objText.AddContent("UM")

            objCell = objRow.AddCell()
            objCell.Background.Brush = ColorBrush1
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Width = New Siberix.Report.RelativeWidth(20)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            objText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            objText.Style = Testostyle
            objText.AddContent("Valore")

            ' Last column has no right border because the nested table's own right border closes
            ' the row.
            objCell = objRow.AddCell()
            objCell.Background.Brush = ColorBrush1
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Width = New Siberix.Report.RelativeWidth(20)
            objCell.Paddings.Vertical = 1
            objCell.Paddings.Horizontal = 3
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            objText = objCell.AddText()
            objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            objText.Style = Testostyle
            objText.AddContent("Tolleranza")

            objHeader.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Divider of the nested table: Inner = True and one cell with a top border and the continue
    ''' text in 8-point brown, set apart from the black data text.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Divider_GALDANEX(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim TestoStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Brown)

            'AGGIUNGO IL DIVIDER IN CASO CI SIANO PIU' RIGHE CON RELATIVE LEGATURE ETC, 
            'IN MODO CHE NON VENGA SPEZZATE 
            Dim objDivider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            objDivider.Inner = True

            Dim objCella As Siberix.Report.Table.ICell = objDivider.AddCell()

            Dim objTable As Siberix.Report.Table.ITable = objCella.AddTable()
            objTable.Spacings.All = 0

            Dim objRow As Siberix.Report.Table.IRow = objTable.AddRow()

            Dim objCell As Siberix.Report.Table.ICell = objRow.AddCell()
            objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            objCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim objText As Siberix.Report.Text.IText = objCell.AddText()
            objText.Style = TestoStyle
            objText.Alignment = Siberix.Report.TextAlignment.Center
            objText.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Loads the parameters for ChiaveCombinazione and adds one row per parameter with five cells
    ''' in header order. An empty list leaves only the column header. Any exception, from the load,
    ''' the description lookup or formatting, sets ErroreRighe, so GeneraStampa returns "" and the
    ''' rows built so far are never published.
    ''' </summary>
    Private Sub GeneraPDFParametriCombinazione_DatiDoc_RigheDoc_Dati_GALDANEX(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable)

        Try

            Dim FunzioniCommessa As New PWKernel.FunzioniCommessa(Login)
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)

            Dim TestoStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' This local shadows the class field of the same name, so the call below uses a fresh
            ' instance built from the same login.
            Dim FunzioniOrdiniProduzione As New PWKernel.FunzioniOrdiniProduzione(Login)
            Dim Parametri As List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBData, ChiaveCombinazione)

            For Each Valore In Parametri

                Dim objRow As Siberix.Report.Table.IRow = Table.AddRow
                Dim objCell As Siberix.Report.Table.ICell

                objCell = objRow.AddCell()
                objCell.Width = New Siberix.Report.RelativeWidth(20)
                objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Paddings.Vertical = 1
                objCell.Paddings.Horizontal = 3
                objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Dim objText As Siberix.Report.Text.IText = objCell.AddText()
                objText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                objText.Style = TestoStyle
                ' Code, " - ", then the DESCRIZIONE found in an_spetec by CODICE; e.g. code P01
                ' with description Pressione prints "P01 - Pressione". If the lookup returned
                ' Nothing, ToString would throw and end in the Catch below.
                objText.AddContent(Valore.Parametro & " - " & Utility.GetCodeValue(DBData, "an_spetec", Valore.Parametro, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                objCell = objRow.AddCell()
                objCell.Width = New Siberix.Report.RelativeWidth(20)
                objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Paddings.Vertical = 1
                objCell.Paddings.Horizontal = 3
                objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                objText = objCell.AddText()
                objText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                objText.Style = TestoStyle
                ' Readable label of the parameter type; a type outside these four cases leaves the
                ' cell empty.
                Select Case Valore.TipoSpecificaTecnica
                    Case TipoSpecificaTecnica.descrittivo
                        objText.AddContent("descrittivo")
                    Case TipoSpecificaTecnica.booleana
                        objText.AddContent("booleana")
                    Case TipoSpecificaTecnica.valorepredefinito
                        objText.AddContent("valore predefinito")
                    Case TipoSpecificaTecnica.numerica
                        objText.AddContent("numerico")
                End Select

                objCell = objRow.AddCell()
                objCell.Width = New Siberix.Report.RelativeWidth(20)
                objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Paddings.Vertical = 1
                objCell.Paddings.Horizontal = 3
                objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                objText = objCell.AddText()
                objText.Alignment.Horizontal = Siberix.Report.Alignment.Center
                objText.Style = TestoStyle
                ' The unit of measure is shown only for numeric parameters; the other types leave
                ' this cell blank.
                If Valore.TipoSpecificaTecnica = TipoSpecificaTecnica.numerica Then
                    objText.AddContent(Valore.UM)
                End If

                objCell = objRow.AddCell()
                objCell.Width = New Siberix.Report.RelativeWidth(20)
                objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Paddings.Vertical = 1
                objCell.Paddings.Horizontal = 3
                objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                objText = objCell.AddText()
                objText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                objText.Style = TestoStyle

                ' The three non-numeric types print their text value as is; numeric ones build a
                ' comparison string from the "N" format with Decimali digits.
                Select Case Valore.TipoSpecificaTecnica
                    Case TipoSpecificaTecnica.descrittivo
                        objText.AddContent(Valore.ValoreTestuale)
                    Case TipoSpecificaTecnica.booleana
                        objText.AddContent(Valore.ValoreTestuale)
                    Case TipoSpecificaTecnica.valorepredefinito
                        objText.AddContent(Valore.ValoreTestuale)
                    Case TipoSpecificaTecnica.numerica
                        ' Separators follow the current culture; e.g. compresotra with 10 and 20
                        ' and Decimali 1 gives "compresotra : 10.0 e 20.0" under en-US. A
                        ' comparison type outside these four cases leaves the cell empty.
                        Select Case Valore.TipoConfrontoParametro
                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.uguale
                                objText.AddContent("uguale : " & Valore.ValoreNumerico1.ToString("N" & Valore.Decimali))
                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.minore
                                objText.AddContent("minore : " & Valore.ValoreNumerico1.ToString("N" & Valore.Decimali))
                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.maggiore
                                objText.AddContent("maggiore : " & Valore.ValoreNumerico1.ToString("N" & Valore.Decimali))
                            Case PWKernel.FunzioniAnagrafiche.TipoConfronto.compresotra
                                objText.AddContent("compresotra : " & Valore.ValoreNumerico1.ToString("N" & Valore.Decimali) & " e " & Valore.ValoreNumerico2.ToString("N" & Valore.Decimali))
                        End Select
                End Select

                ' Last column mirrors the header: no right border, since the nested table's right
                ' border closes the row.
                objCell = objRow.AddCell()
                objCell.Width = New Siberix.Report.RelativeWidth(20)
                objCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                objCell.Paddings.Vertical = 1
                objCell.Paddings.Horizontal = 3
                objCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                objText = objCell.AddText()
                objText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                objText.Style = TestoStyle
                ' Tolerance only for numeric parameters, prefixed by its sign; e.g. piùmeno with
                ' Tolleranza 0.5 and Decimali 2 gives " ± 0.50" under en-US. Any other tolerance
                ' type leaves the cell empty.
                If Valore.TipoSpecificaTecnica = TipoSpecificaTecnica.numerica Then
                    Select Case Valore.TipoTolleranza
                        Case PWKernel.FunzioniOrdiniProduzione.TipoTolleranza.menomeno
                            objText.AddContent(" - " & Valore.Tolleranza.ToString("N" & Valore.Decimali))
                        Case PWKernel.FunzioniOrdiniProduzione.TipoTolleranza.piùpiù
                            objText.AddContent(" + " & Valore.Tolleranza.ToString("N" & Valore.Decimali))
                        Case PWKernel.FunzioniOrdiniProduzione.TipoTolleranza.piùmeno
                            objText.AddContent(" ± " & Valore.Tolleranza.ToString("N" & Valore.Decimali))
                    End Select
                End If

            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' This flag is the only signal GeneraStampa sees; it stops Publish and makes the call
            ' return "".
            ErroreRighe = True
        End Try
    End Sub

#End Region


End Class
