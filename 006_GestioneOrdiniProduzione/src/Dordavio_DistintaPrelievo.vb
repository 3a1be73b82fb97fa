' Builds a printable component withdrawal list for a single production order as a PDF and returns
' the encrypted path of the published file. GeneraStampa opens the company and system ODBC
' connections, loads the order, and hands a new Siberix report to PDF. PDF adds one A4 portrait
' section and fills, in order, its repeating page header, a body container and its page footer.
' The body is one outer table: its table header holds a blank date/time/shift grid, its single row
' holds the nested component table followed by the production cycle phases, and its table footer
' holds an inspection grid. Every builder catches and logs its own exceptions, so a failing part
' leaves the rest of the document in place and the file is still published; only failures inside
' GeneraStampa itself produce an empty string.
Imports Siberix.Report
Imports PWKernel
Imports TelnoVan.TelnoVan

''' <summary>
''' One instance holds the login, the label dictionary and the configuration read at construction.
''' GeneraStampa can be called more than once on the same object, and CheckBackgroundRiga is the
''' only field whose value changes between calls.
''' </summary>
Public Class Dordavio_DistintaPrelievo
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label translations keyed by lowercase identifiers such as "codice" or "quantita". Every
    ''' lookup in this class checks ContainsKey first and prints the key itself when the translation
    ''' is missing, so an incomplete dictionary yields untranslated keys rather than an exception.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function and parameter settings of the GestioneOrdiniProduzione module, read once in the
    ''' constructor. For NUMERODECIMALI, ListaFunzioni takes precedence over ListaParametri, while
    ''' ESCLUDIUBIDASTAMPA is read from ListaParametri only.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    Private FunzioniElementi As FunzioniElementi
    ''' <summary>
    ''' Decimal places for the quantity, weight and coefficient columns, used as the precision of
    ''' the "N" format specifier. With 2, a coefficient of 0.5 prints as 0.50 and 1234 as 1,234.00
    ''' under a culture that groups thousands with commas.
    ''' </summary>
    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Alternating-row flag, flipped after each component row in PDF_Body_Righe_Body; while it is
    ''' True, that row's cells get the light grey brush. As an instance field, it carries its last
    ''' value into the next GeneraStampa call on the same object, so a later print may begin with a
    ''' shaded first row.
    ''' </summary>
    Private CheckBackgroundRiga As Boolean = False

    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As FunzioniAnagrafiche
    Private FunzioniCicliProduzione As FunzioniCicliProduzione

    ''' <summary>
    ''' Builds the helper objects from the login and resolves NumeroDecimali in three steps: a
    ''' non-blank NUMERODECIMALI function value wins, otherwise a non-blank parameter value,
    ''' otherwise 0. Nothing here catches exceptions, so a present but non-numeric value makes
    ''' Integer.Parse throw out of the constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue

        FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
        FunzioniCicliProduzione = New FunzioniCicliProduzione(Login)

        ListaFunzioni = Utility.GetFunctions("GestioneOrdiniProduzione", "", True, False)
        ListaParametri = Utility.GetParameters("GestioneOrdiniProduzione", "", True)

        ' Appending "" turns a Nothing dictionary value into an empty string before Trim. A key
        ' that exists with a null or blank value therefore falls through to the next source
        ' instead of throwing.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
        Else
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            Else
                NumeroDecimali = 0
            End If
        End If

        FunzioniElementi = New FunzioniElementi(Login)

    End Sub

    ''' <summary>
    ''' Entry point. It returns the encrypted full path of the generated PDF, or an empty string
    ''' when opening a connection, loading the order, building the path or publishing fails.
    ''' ChiaveOrdine is the order key passed to RecuperaRigaOrdineProduzione. Both connections live
    ''' only for this call and are closed in Finally whatever the outcome.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveOrdine As Integer) As String
        Dim DB As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            ' The system connection is needed only by the page header, which reads the company
            ' header from it; order, stock and cycle data all come through DB.
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Dim ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione

            ObjOrdPrz = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DB, ChiaveOrdine, False, 0)
            ' A returned key of zero or less counts as "order not found". The message carries the
            ' requested key and reaches the log through the Catch below, so the caller sees only
            ' the empty string.
            If ObjOrdPrz.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)

            ' The name depends only on the order number, so printing the same order again targets
            ' the same file name in the folder returned by CreatePath.
            Dim NomeFile As String = "DstOrdPrz_" & ObjOrdPrz.NumeroOrdine & ".pdf"
            Dim FullName As String
            FullName = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NomeFile

            ' A fresh report object is created for every call; nothing from a previous print is
            ' reused apart from the row-shading flag.
            Dim Report As New Siberix.Report.Report()

            ' PDF swallows its own exceptions. After this call the report is therefore published
            ' even when some sections were left partly built.
            PDF(DB, DBSys, Report, ObjOrdPrz)

            Report.Publish(FullName)

            ' The path is handed back through CryptData. The empty string from the Catch below is
            ' the failure signal the caller has to check for.
            Return Utility.CryptData(FullName)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' The state is tested because Open may have failed before one or both connections were
            ' opened. Close is called only on connections that are not already closed.
            If DB.State <> ConnectionState.Closed Then DB.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

#Region " PDF GENERATOR "

    ''' <summary>
    ''' Lays out the whole document in one A4 portrait section. The page header and page footer are
    ''' attached to the section directly, while the body goes into a named container. Each of the
    ''' three builders logs its own failures, so an error in the header does not stop the body or
    ''' the footer from being built.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim ReportSection As Section.ISection = Report.AddSection()
            ReportSection.PageSize = PageSizes.A4
            ReportSection.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' ContainerDati receives only the body table; header and footer content never enters
            ' this container.
            Dim Container As IContainer = ReportSection.AddContainer("ContainerDati")

            PDF_Header(DBData, DBSys, ReportSection, ObjOrdPrz)

            PDF_Body(DBData, Container, ObjOrdPrz)

            PDF_Footer(ReportSection, ObjOrdPrz)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating page header: an optional logo, a title table, and a grey data table.
    ''' The data table shows order number and date, first lot, requested delivery date, product code
    ''' and quantity, product description and weight, and the notes marked for printing. Any
    ''' exception is logged and the function returns Nothing. The header is added to the section
    ''' before the first database lookup, so a failure leaves a partly filled header on every page.
    ''' </summary>
    Public Function PDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Section As Section.ISection, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione) As Siberix.Report.Section.IHeader

        Try
            ' Two italic Arial styles are used: the 15-point one for titles and the 10-point one
            ' only for the notes text at the bottom.
            Dim BoldTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 15, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' The light grey (242, 242, 242) brush fills every cell of the data table; the same
            ' colour is used for shaded component rows in the body.
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))
            Dim BoldTextStyle10 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)


            ' Repeat puts the header on every page. Its height of 80 equals the top spacing given
            ' to the body table in PDF_Body, so change both values together.
            Dim ReportSectionHeader As Section.IHeader = Section.AddHeader()
            ReportSectionHeader.Repeat = True
            ReportSectionHeader.Height = 80

            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            ' The company header is fetched only to check that it exists. A blank Codice aborts
            ' the rest of the header with an error that names Login.Azienda, and none of its
            ' fields are printed here.
            If (FunzioniPegasoWeb.RecuperaIntestazioneAzienda(DBsys, Login.Azienda).Codice & "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim percorso As String
            ' The logo is optional. When LogoAzienda.png is absent from the folder returned by
            ' CreatePath, the header is drawn without it and no error is raised.
            percorso = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If IO.File.Exists(percorso) Then
                ' The logo is placed at x 20, y 8 and forced to 90 by 45, so it spans x 20 to 110.
                ' This leaves a gap before the title table, which starts at x 135.
                Dim logo As New Siberix.Graphics.Image(percorso)
                Dim logoImage = ReportSectionHeader.AddImage(logo, 20, 8)

                logoImage.Height = New Siberix.Report.FixedHeight(45)
                logoImage.Width = New Siberix.Report.FixedWidth(90)
            End If

            Dim Intestazione As Siberix.Report.Text.IText = Nothing
            Intestazione = ReportSectionHeader.AddText(740, 20)
            Intestazione.Style = BoldTextStyle
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            ' The title table sits beside the logo. Each of its two rows has one 445-wide cell
            ' with a black top rule: the first holds the fixed title, the second the production
            ' line description.
            Dim TableOddC As Siberix.Report.Table.ITable = ReportSectionHeader.AddTable(135, 8)

            TableOddC.Paddings.Left = 5
            TableOddC.Paddings.Right = 5

            Dim RowOddC As Siberix.Report.Table.IRow = TableOddC.AddRow()
            ' A fixed row height of 20 keeps the two title rows the same size whatever their
            ' content.
            RowOddC.Height = New Siberix.Report.FixedHeight(20)

            Dim CellOddC As Siberix.Report.Table.ICell = RowOddC.AddCell()

            CellOddC.Width = New Siberix.Report.FixedWidth(445)
            CellOddC.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Intestazione = CellOddC.AddText()
            Intestazione.Style = BoldTextStyle
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left
            Intestazione.AddContent("DISTINTA DI PRELIEVO")

            RowOddC = TableOddC.AddRow()

            'Intestazione Ordini di prelievo
            RowOddC.Height = New Siberix.Report.FixedHeight(20)

            CellOddC = RowOddC.AddCell()

            CellOddC.Width = New Siberix.Report.FixedWidth(445)
            CellOddC.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Intestazione = CellOddC.AddText()
            Intestazione.Style = BoldTextStyle
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            'MEV OW-162

            Dim LineaProduzione As FunzioniAnagrafiche.LineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(DBData, ObjOrdPrz.LineaProduzione)
            ' The second title row stays empty when the production line lookup returns no
            ' description, so an order without a production line still prints.
            If LineaProduzione.Descrizione <> "" Then Intestazione.AddContent("ORDINI PRODUZIONE " & LineaProduzione.Descrizione)

            ' chiave is a scratch string reused for the text of every data-table cell below; each
            ' cell assigns it before calling AddContent.
            Dim chiave As String = ""

            'Tabella successiva - DATI TESTATA 
            TableOddC = ReportSectionHeader.AddTable(10, 70)
            ' The data table starts at x 10, y 70 with a fixed width of 575. Its cells use
            ' relative widths, so each cell's share of the row is its value over the row total; in
            ' the first row 17+13+5+13+10+10+17+15 = 100.
            TableOddC.Spacings.Left = 5
            TableOddC.Spacings.Right = 5
            TableOddC.Width = New Siberix.Report.FixedWidth(575)


            'riga numero ordine  data 
            RowOddC = TableOddC.AddRow()

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            ' Every label in this file follows the same pattern: the translation from Language
            ' when the key exists, otherwise the key itself.
            If Language.ContainsKey("ordinenumero") Then chiave = Language("ordinenumero") Else chiave = "ordinenumero"
            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(13)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            If (ObjOrdPrz.NumeroOrdine & "").Trim <> "" Then chiave = ObjOrdPrz.NumeroOrdine.ToString

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(5)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("del") Then chiave = Language("del") Else chiave = "del"

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(13)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            ' DataOrdine is read as eight digits in year, month, day order. The slices at offsets
            ' 6, 4 and 0 rearrange them into day/month/year. A shorter value makes Substring
            ' throw, which ends PDF_Header through its Catch.
            If (ObjOrdPrz.DataOrdine & "").Trim <> "" Then chiave = ObjOrdPrz.DataOrdine.ToString.Substring(6, 2) & "/" & ObjOrdPrz.DataOrdine.ToString.Substring(4, 2) & "/" & ObjOrdPrz.DataOrdine.ToString.Substring(0, 4)

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(10)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("lotto") Then chiave = Language("lotto") Else chiave = "lotto"

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(10)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
            ' Lots are looked up by the order key with the production-order origin type. A Nothing
            ' result is an error that aborts the header, while an empty list just leaves the lot
            ' cell empty.
            Dim ArrayTestate As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBData, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineLavorazione, 0, ObjOrdPrz.Chiave)
            If ArrayTestate Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_" & ObjOrdPrz.Chiave)
            chiave = ""
            ' The loop exits after its first pass, so when several lots exist only the first one's
            ' trimmed LottoInterno is printed.
            For Each Testata As FunzioniControlloQualita.TestataLotto In ArrayTestate
                chiave = (Testata.LottoInterno & "").Trim
                Exit For
            Next
            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("datarichiesta") Then chiave = Language("datarichiesta") Else chiave = "datarichiesta"

            Intestazione.AddContent(chiave)


            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(15)
            CellOddC.Background.Brush = Background


            Intestazione = CellOddC.AddText()
            ' The requested delivery date goes through the same digit rearrangement as the order
            ' date and has the same eight-digit requirement.
            If (ObjOrdPrz.DataConsegnaRichiesta & "").Trim <> "" Then chiave = ObjOrdPrz.DataConsegnaRichiesta.ToString.Substring(6, 2) & "/" & ObjOrdPrz.DataConsegnaRichiesta.ToString.Substring(4, 2) & "/" & ObjOrdPrz.DataConsegnaRichiesta.ToString.Substring(0, 4)

            Intestazione.AddContent(chiave)

            'riga codice descrizione quantita
            RowOddC = TableOddC.AddRow()

            ' The second row holds product code and quantity and is closed by a bottom rule. Its
            ' widths 17, 51, 17 and 15 again total 100.
            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background
            CellOddC.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("codarticolo") Then chiave = Language("codarticolo") Else chiave = "codarticolo"

            Intestazione.AddContent(chiave)


            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(51)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left
            CellOddC.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            Intestazione = CellOddC.AddText()
            ' CodiceProdotto is printed only when non-blank; the same code decides below whether
            ' product details are read.
            If (ObjOrdPrz.CodiceProdotto & "").Trim <> "" Then chiave = ObjOrdPrz.CodiceProdotto

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left
            CellOddC.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("quantita") Then chiave = Language("quantita") Else chiave = "quantita"

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(15)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left
            CellOddC.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Intestazione = CellOddC.AddText()
            ' Quantita is formatted with NumeroDecimali places; with 3, a quantity of 12.5 prints
            ' as 12.500.
            If (ObjOrdPrz.Quantita & "").Trim <> "" Then chiave = ObjOrdPrz.Quantita.ToString("N" & NumeroDecimali)

            Intestazione.AddContent(chiave)


            'MEV OW-23 
            Dim objProdottoFP As New FunzioniProdotti.Prodotto
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            ' The product is read only when the order has a code; otherwise objProdottoFP stays a
            ' fresh, empty instance. The description and weight cells below test its Codice before
            ' reading any other field, and print empty cells when it is blank.
            If (ObjOrdPrz.CodiceProdotto & "").Trim <> "" Then objProdottoFP = objFunzioniProdotti.PrelevaProdotto(DBData, ObjOrdPrz.CodiceProdotto, False, False)

            'MEV OWE-57
            RowOddC = TableOddC.AddRow()

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("descrizione") Then chiave = Language("descrizione") Else chiave = "descrizione"

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(53)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            Intestazione = CellOddC.AddText()
            chiave = ""
            ' chiave is reset to empty just above, so a product that was not found leaves this
            ' cell blank instead of repeating the previous label.
            If (objProdottoFP.Codice & "").Trim <> "" Then chiave = objProdottoFP.Descrizione

            Intestazione.AddContent(chiave)


            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(53)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Right

            Intestazione = CellOddC.AddText()
            chiave = ""
            ' The product weight uses the same NumeroDecimali precision as the quantities.
            If (objProdottoFP.Codice & "").Trim <> "" Then chiave = objProdottoFP.Peso.ToString("N" & NumeroDecimali)

            Intestazione.AddContent(chiave)
            'Fine MEV OWE-57


            'MEV OWE -28
            RowOddC = TableOddC.AddRow()
            ' The notes row pairs a 17-wide label cell with an 83-wide text cell, totalling 100.
            ' The text uses the smaller 10-point italic style so that several notes fit.
            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(17)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            Intestazione = CellOddC.AddText()
            If Language.ContainsKey("nota") Then chiave = Language("nota") Else chiave = "nota"

            Intestazione.AddContent(chiave)

            CellOddC = RowOddC.AddCell()
            CellOddC.Width = New Siberix.Report.RelativeWidth(83)
            CellOddC.Background.Brush = Background
            Intestazione.Alignment = Siberix.Report.TextAlignment.Left

            Intestazione = CellOddC.AddText()
            Intestazione.Style = BoldTextStyle10

            Dim ChiaveNote As String = ""

            ' A note is appended only when two conditions hold. Its RIPORTASUORDINE code field,
            ' trimmed, must equal "true". Its TIPONOTA, prefixed with "0" so that a blank type
            ' becomes "0", must differ from the STAMPADISTINTAPRELIEVOORDINIPRODUZIONE type. Every
            ' other note falls into the empty Then branch and is skipped.
            Dim ArrayDistinte As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteRigaOrdine(DBData, ObjOrdPrz.Chiave, 0)
            For Each Nota As FunzioniCommenti.Nota In ArrayDistinte
                If (Nota.CampiCodice.Item("RIPORTASUORDINE") & "").Trim <> "true" OrElse ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim = FunzioniCommenti.TipoNota.STAMPADISTINTAPRELIEVOORDINIPRODUZIONE Then
                Else
                    ' Each kept note ends with a newline, so the notes print one per line, in the
                    ' order RecuperaNoteRigaOrdine returns them.
                    ChiaveNote &= Nota.Nota & Environment.NewLine
                End If
            Next

            ' When no note qualifies, an empty string is added and the notes cell stays blank.
            Intestazione.AddContent(ChiaveNote)

            ' The section already holds this header, so the returned reference is informational
            ' only.
            PDF_Header = ReportSectionHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals that the header was not completed; the partly built header remains
            ' attached to the section.
            PDF_Header = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets page numbering on the section in 8-point Arial with a vertical offset of 13. It then
    ''' adds a repeating footer band 13 high containing a left-aligned text block at x 15.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal Allestimento As FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            Dim FooterTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            '-- Numerazione delle pagine
            Dim PageNumberingStyle As New Siberix.Report.Section.PageNumbering()
            ' The {0} and {2} placeholders are filled in by the report library's page numbering,
            ' not by this code.
            PageNumberingStyle.Template = "Pagina {0} di {2}"
            PageNumberingStyle.Style = FooterTextStyle
            PageNumberingStyle.OffsetY = 13
            PageNumberingStyle.Continue = False
            PageNumberingStyle.SkipFirst = False

            ' Numbering is assigned to the section object itself; the footer band added next only
            ' carries a text block.
            Section.PageNumbering = PageNumberingStyle

            Dim SectionFooter As Section.IFooter = Section.AddFooter()
            SectionFooter.Repeat = True
            SectionFooter.Height = 13

            Dim Piede As Siberix.Report.Text.IText = SectionFooter.AddText(15, 0)
            Piede.Style = FooterTextStyle
            Piede.Alignment = Siberix.Report.TextAlignment.Left

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the outer table inside the container and fills it in three steps: the table header
    ''' with its blank handwriting grid, the rows with the component table and production cycle, and
    ''' the table footer with the inspection grid. All three calls work on the same TablePrincipale.
    ''' The last call also resets Header.Repeat, so their order decides the final header setting.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim TablePrincipale As Table.ITable = Container.AddTable()
            ' Spacings.All sets every side to 10, and the next line raises only the top to 80, the
            ' height of the page header. Swapping the two lines would put the top back to 10.
            TablePrincipale.Spacings.All = 10
            TablePrincipale.Spacings.Top = 80

            PDF_Body_Intestazione(TablePrincipale, DBData, ObjOrdPrz)
            PDF_Body_Righe(DBData, TablePrincipale, ObjOrdPrz)
            PDF_Body_Footer(TablePrincipale, DBData, ObjOrdPrz)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the outer table's header with one cell of relative width 60. That cell holds a grid: a
    ''' bold label row for date, time, shift, produced quantity, operator, signature and printed
    ''' quantity, followed by three empty bordered rows. The widths 10, 10, 15, 15, 20, 20 and 10
    ''' total 100 in the label row and in each blank row, so the columns line up.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByRef DBData As Odbc.OdbcConnection, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            Dim BoldTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim NoBoldTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11), Siberix.Graphics.Brushes.Black)

            '----- INTESTAZIONE SEZIONE 
            Dim HeaderGroup As Table.IHeader = TablePrincipale.Header

            Dim Cell_L_L As Table.ICell

            Cell_L_L = HeaderGroup.AddCell()
            Cell_L_L.Width = New RelativeWidth(60)

            Dim ChiaveAgg As String = ""

            Dim Table_L_L_L As Table.ITable

            ' The grid is nested two levels deep: a cell table whose single cell (padded 3
            ' horizontally, top-aligned) contains the bordered grid table itself at full relative
            ' width.
            Table_L_L_L = Cell_L_L.AddTable()

            Dim Row_L_L_L_L As Table.IRow = Table_L_L_L.AddRow()

            Dim CellDistintaB As Siberix.Report.Table.ICell = Row_L_L_L_L.AddCell()
            CellDistintaB.Paddings.Horizontal = 3
            CellDistintaB.Alignment.Vertical = Alignment.Top
            Dim TextL_L_L_L_R = CellDistintaB.AddText()

            Dim Table_L_L_L_L As Table.ITable = CellDistintaB.AddTable()
            Table_L_L_L_L.Width = New RelativeWidth(100)

            Dim Row_L_L_L_L_L As Table.IRow = Table_L_L_L_L.AddRow()

            ' Every grid cell gets all four borders, which turns the seven columns into closed
            ' boxes.
            Dim Cell_L_L_L_L_L_L As Table.ICell = Row_L_L_L_L_L.AddCell()

            Dim Text_L_L_L_L_L_L As Text.IText = Cell_L_L_L_L_L_L.AddText()
            Text_L_L_L_L_L_L.Style = BoldTextStyle
            Text_L_L_L_L_L_L.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_L_L.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_L.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_L.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_L.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_L.Width = New RelativeWidth(10)

            If Language.ContainsKey("data") Then
                ChiaveAgg = Language("data")
            Else
                ChiaveAgg = "data"
            End If

            Text_L_L_L_L_L_L.AddContent(ChiaveAgg.ToUpper)

            Dim Cell_L_L_L_L_L_R As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_L_R.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_R.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_R.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_L_R.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_L_R As Text.IText = Cell_L_L_L_L_L_R.AddText()
            Text_L_L_L_L_L_R.Style = BoldTextStyle
            Text_L_L_L_L_L_R.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_L_R.Width = New RelativeWidth(10)

            If Language.ContainsKey("ora") Then
                ChiaveAgg = Language("ora")
            Else
                ChiaveAgg = "ora"
            End If

            Text_L_L_L_L_L_R.AddContent(ChiaveAgg.ToUpper)

            Dim Cell_L_L_L_L_R_L As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_R_L.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_L.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_L.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_L.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_R_L As Text.IText = Cell_L_L_L_L_R_L.AddText()
            Text_L_L_L_L_R_L.Style = BoldTextStyle
            Text_L_L_L_L_R_L.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_R_L.Width = New RelativeWidth(15)

            If Language.ContainsKey("turno") Then
                ChiaveAgg = Language("turno")
            Else
                ChiaveAgg = "turno"
            End If

            Text_L_L_L_L_R_L.AddContent(ChiaveAgg.ToUpper)

            Dim Cell_L_L_L_L_R_R As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_R_R.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_R.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_R.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_R.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_R_R As Text.IText = Cell_L_L_L_L_R_R.AddText()
            Text_L_L_L_L_R_R.Style = BoldTextStyle
            Text_L_L_L_L_R_R.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_R_R.Width = New RelativeWidth(15)

            If Language.ContainsKey("qtaprod") Then
                ChiaveAgg = Language("qtaprod")
            Else
                ChiaveAgg = "qtaprod"
            End If

            ' Most labels in this grid are uppercased with ToUpper; qtaprod and operatore are
            ' added exactly as stored in Language.
            Text_L_L_L_L_R_R.AddContent(ChiaveAgg)

            Dim Cell_L_L_L_L_R_E As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_R_E.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_E.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_E.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_E.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_R_E As Text.IText = Cell_L_L_L_L_R_E.AddText()
            Text_L_L_L_L_R_E.Style = BoldTextStyle
            Text_L_L_L_L_R_E.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_R_E.Width = New RelativeWidth(20)

            If Language.ContainsKey("operatore") Then
                ChiaveAgg = Language("operatore")
            Else
                ChiaveAgg = "operatore"
            End If

            Text_L_L_L_L_R_E.AddContent(ChiaveAgg)

            Dim Cell_L_L_L_L_R_S As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_R_S.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_S.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_S.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_S.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_R_S As Text.IText = Cell_L_L_L_L_R_S.AddText()
            Text_L_L_L_L_R_S.Style = BoldTextStyle
            Text_L_L_L_L_R_S.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_R_S.Width = New RelativeWidth(20)

            If Language.ContainsKey("firma") Then
                ChiaveAgg = Language("firma")
            Else
                ChiaveAgg = "firma"
            End If
            Text_L_L_L_L_R_S.AddContent(ChiaveAgg.ToUpper)

            Dim Cell_L_L_L_L_R_Q As Table.ICell = Row_L_L_L_L_L.AddCell()
            Cell_L_L_L_L_R_Q.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_Q.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_Q.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell_L_L_L_L_R_Q.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            Dim Text_L_L_L_L_R_Q As Text.IText = Cell_L_L_L_L_R_Q.AddText()
            Text_L_L_L_L_R_Q.Style = BoldTextStyle
            Text_L_L_L_L_R_Q.Alignment.Horizontal = Alignment.Middle
            Cell_L_L_L_L_R_Q.Width = New RelativeWidth(10)

            If Language.ContainsKey("qtastampata") Then
                ChiaveAgg = Language("qtastampata")
            Else
                ChiaveAgg = "qtastampata"
            End If

            Text_L_L_L_L_R_Q.AddContent(ChiaveAgg.ToUpper)

            For I As Integer = 0 To 2

                Row_L_L_L_L_L = Table_L_L_L_L.AddRow()

                Cell_L_L_L_L_L_L = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_L_L.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_L.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_L.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_L.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_L.Width = New RelativeWidth(10)

                Text_L_L_L_L_L_L = Cell_L_L_L_L_L_L.AddText()
                Text_L_L_L_L_L_L.AddContent(" ")

                Cell_L_L_L_L_L_R = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_L_R.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_R.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_R.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_R.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_L_R.Width = New RelativeWidth(10)

                Text_L_L_L_L_L_R = Cell_L_L_L_L_L_R.AddText()
                Text_L_L_L_L_L_R.AddContent(" ")

                Cell_L_L_L_L_R_L = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_R_L.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_L.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_L.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_L.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_L.Width = New RelativeWidth(15)

                Text_L_L_L_L_R_L = Cell_L_L_L_L_R_L.AddText()
                Text_L_L_L_L_R_L.AddContent(" ")

                Cell_L_L_L_L_R_R = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_R_R.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_R.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_R.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_R.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_R.Width = New RelativeWidth(15)

                Text_L_L_L_L_R_R = Cell_L_L_L_L_R_R.AddText()
                Text_L_L_L_L_R_R.AddContent(" ")


                Cell_L_L_L_L_R_E = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_R_E.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_E.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_E.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_E.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_E.Width = New RelativeWidth(20)

                Text_L_L_L_L_R_E = Cell_L_L_L_L_R_E.AddText()
                Text_L_L_L_L_R_E.AddContent(" ")

                Cell_L_L_L_L_R_S = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_R_S.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_S.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_S.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_S.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_S.Width = New RelativeWidth(20)

                Text_L_L_L_L_R_S = Cell_L_L_L_L_R_S.AddText()
                Text_L_L_L_L_R_S.AddContent(" ")

                Cell_L_L_L_L_R_Q = Row_L_L_L_L_L.AddCell()
                Cell_L_L_L_L_R_Q.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_Q.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_Q.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_Q.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                Cell_L_L_L_L_R_Q.Width = New RelativeWidth(10)

                Text_L_L_L_L_R_Q = Cell_L_L_L_L_R_Q.AddText()
                Text_L_L_L_L_R_Q.AddContent(" ")

            Next

            Dim CodiceStampo As String = ""
            If (CodiceStampo & "").Trim <> "" Then
                Cell_L_L = HeaderGroup.AddCell()
                Cell_L_L.Width = New RelativeWidth(40)

                ChiaveAgg = ""

                Table_L_L_L = Cell_L_L.AddTable()

                Row_L_L_L_L = Table_L_L_L.AddRow()

                CellDistintaB = Row_L_L_L_L.AddCell()
                CellDistintaB.Paddings.Horizontal = 3
                CellDistintaB.Alignment.Vertical = Alignment.Top

                Dim StampoSplittato As String = Utility.GetCodeValue(DBData, "an_prod_attr", CodiceStampo, "CODICEPRODOTTO", "NUMEROATTREZZO", True, Nothing, "", -1) & ""

                Table_L_L_L_L = CellDistintaB.AddTable()
                Table_L_L_L_L.Width = New RelativeWidth(100)

                Row_L_L_L_L_L = Table_L_L_L_L.AddRow()

                Cell_L_L_L_L_L_L = Row_L_L_L_L_L.AddCell()

                Text_L_L_L_L_L_L = Cell_L_L_L_L_L_L.AddText()
                Text_L_L_L_L_L_L.Style = NoBoldTextStyle
                Text_L_L_L_L_L_L.Alignment.Horizontal = Alignment.Right
                Cell_L_L_L_L_L_L.Width = New RelativeWidth(70)

                If Language.ContainsKey("stampo") Then
                    ChiaveAgg = Language("stampo")
                Else
                    ChiaveAgg = "stampo"
                End If

                ChiaveAgg = ChiaveAgg & ":"

                Text_L_L_L_L_L_L.AddContent(ChiaveAgg.ToUpper)

                Cell_L_L_L_L_L_R = Row_L_L_L_L_L.AddCell()

                Text_L_L_L_L_L_R = Cell_L_L_L_L_L_R.AddText()
                Text_L_L_L_L_L_R.Style = BoldTextStyle
                Text_L_L_L_L_L_R.Alignment.Horizontal = Alignment.Right
                Cell_L_L_L_L_L_R.Width = New RelativeWidth(30)
                If (CodiceStampo & "").Trim <> "" Then Text_L_L_L_L_L_R.AddContent(StampoSplittato)

                If ObjOrdPrz.TempoTotalePrevisto > 0 Then

                    Row_L_L_L_L_L = Table_L_L_L_L.AddRow()

                    Cell_L_L_L_L_L_L = Row_L_L_L_L_L.AddCell()

                    Text_L_L_L_L_L_L = Cell_L_L_L_L_L_L.AddText()
                    Text_L_L_L_L_L_L.Style = NoBoldTextStyle
                    Text_L_L_L_L_L_L.Alignment.Horizontal = Alignment.Right
                    Cell_L_L_L_L_L_L.Width = New RelativeWidth(70)

                    If Language.ContainsKey("ciclo") Then
                        ChiaveAgg = Language("ciclo")
                    Else
                        ChiaveAgg = "ciclo"
                    End If

                    ChiaveAgg = ChiaveAgg & ":"

                    Text_L_L_L_L_L_L.AddContent(ChiaveAgg.ToUpper)

                    Cell_L_L_L_L_L_R = Row_L_L_L_L_L.AddCell()

                    Text_L_L_L_L_L_R = Cell_L_L_L_L_L_R.AddText()
                    Text_L_L_L_L_L_R.Style = BoldTextStyle
                    Text_L_L_L_L_L_R.Alignment.Horizontal = Alignment.Right
                    Cell_L_L_L_L_L_R.Width = New RelativeWidth(30)

                    Dim TempoSec As Decimal = If(ObjOrdPrz.Quantita > 0, (ObjOrdPrz.TempoTotalePrevisto * 3600) / ObjOrdPrz.Quantita, 0D)

                    If TempoSec > 0 Then

                        Text_L_L_L_L_L_R.AddContent(TempoSec.ToString("N0") & " sec")


                        Row_L_L_L_L_L = Table_L_L_L_L.AddRow()

                        Cell_L_L_L_L_L_L = Row_L_L_L_L_L.AddCell()

                        Text_L_L_L_L_L_L = Cell_L_L_L_L_L_L.AddText()
                        Text_L_L_L_L_L_L.Style = NoBoldTextStyle
                        Text_L_L_L_L_L_L.Alignment.Horizontal = Alignment.Right
                        Cell_L_L_L_L_L_L.Width = New RelativeWidth(70)

                        If Language.ContainsKey("pezziora") Then
                            ChiaveAgg = Language("pezziora")
                        Else
                            ChiaveAgg = "pezziora"
                        End If

                        ChiaveAgg = ChiaveAgg & ":"

                        Text_L_L_L_L_L_L.AddContent(ChiaveAgg.ToUpper)

                        Cell_L_L_L_L_L_R = Row_L_L_L_L_L.AddCell()

                        Text_L_L_L_L_L_R = Cell_L_L_L_L_L_R.AddText()
                        Text_L_L_L_L_L_R.Style = BoldTextStyle
                        Text_L_L_L_L_L_R.Alignment.Horizontal = Alignment.Right
                        Cell_L_L_L_L_L_R.Width = New RelativeWidth(30)

                        Dim TempoOrario As Decimal = 3600 / TempoSec
                        If TempoSec > 0 Then
                            Text_L_L_L_L_L_R.AddContent(TempoOrario.ToString("N0"))
                        End If

                    End If

                    Row_L_L_L_L_L = Table_L_L_L_L.AddRow()

                    Cell_L_L_L_L_L_L = Row_L_L_L_L_L.AddCell()

                    Text_L_L_L_L_L_L = Cell_L_L_L_L_L_L.AddText()
                    Text_L_L_L_L_L_L.Style = NoBoldTextStyle
                    Text_L_L_L_L_L_L.Alignment.Horizontal = Alignment.Right
                    Cell_L_L_L_L_L_L.Width = New RelativeWidth(70)

                    If Language.ContainsKey("tempoprevisto") Then
                        ChiaveAgg = Language("tempoprevisto")
                    Else
                        ChiaveAgg = "tempoprevisto"
                    End If

                    ChiaveAgg = ChiaveAgg & ":"

                    Text_L_L_L_L_L_L.AddContent(ChiaveAgg.ToUpper)

                    Cell_L_L_L_L_L_R = Row_L_L_L_L_L.AddCell()

                    Text_L_L_L_L_L_R = Cell_L_L_L_L_L_R.AddText()
                    Text_L_L_L_L_L_R.Style = BoldTextStyle
                    Text_L_L_L_L_L_R.Alignment.Horizontal = Alignment.Right
                    Cell_L_L_L_L_L_R.Width = New RelativeWidth(30)

                    Text_L_L_L_L_L_R.AddContent(ObjOrdPrz.TempoTotalePrevisto.ToString("N2").Split(",")(0) & " h " & ObjOrdPrz.TempoTotalePrevisto.ToString("N2").Split(",")(1) & " min")
                End If

            End If
            ' Header repetition is switched on here, but PDF_Body_Footer later sets the same
            ' property to False on the same table. The later assignment is the one the published
            ' report keeps.
            TablePrincipale.Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a single row to the outer table, whose only cell holds the component table. That inner
    ''' table gets its own repeating column header, the component and cycle rows, a divider, and a
    ''' final row that contains nothing but a stretcher. Stretch is enabled on the inner table and a
    ''' black bottom border closes it.
    ''' </summary>
    Private Sub PDF_Body_Righe(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ''CORPO - RIGHE ORDINE

            Dim RowB As Table.IRow = TablePrincipale.AddRow()

            Dim CellB As Table.ICell = RowB.AddCell()
            Dim TableCorpoB As Table.ITable = CellB.AddTable()
            ' A vertical spacing of 1 keeps the 30-high component rows close together.
            TableCorpoB.Spacings.Vertical = 1
            TableCorpoB.Stretch = True
            TableCorpoB.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)

            ' The column header must be built before the rows, because its cell widths define the
            ' columns that PDF_Body_Righe_Body repeats row by row.
            PDF_Body_Righe_Header(TableCorpoB)

            'Stampa righe ordine 'Estrazione righe ordine

            PDF_Body_Righe_Body(DBData, TableCorpoB, ObjOrdPrz)


            ' The divider is a property of the inner table, so calling it after the rows still
            ' applies to the whole table.
            PDF_Body_Righe_Divider(TableCorpoB)

            'Vuoto di chiusura
            Dim RowD As Table.IRow = TableCorpoB.AddRow()

            Dim CellD As Table.ICell = RowD.AddCell()

            CellD.Width = New RelativeWidth(100)
            Dim GroupD As IGroup = CellD.AddGroup()

            Dim StretcherD As IStretcher = GroupD.AddStretcher()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the repeating column header of the component table: eight 8-point columns with bottom
    ''' rules for code, description, lots, unit, unit quantity, quantity to pick, stock and scrap.
    ''' Their relative widths 12, 32, 8, 4, 12, 12, 8 and 12 total 100. They equal the cell widths
    ''' used for each row in PDF_Body_Righe_Body, which keeps headings above their values.
    ''' </summary>
    Private Sub PDF_Body_Righe_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim TextStyleHead = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Regular), Siberix.Graphics.Brushes.Black)
            Dim RigaBackgroundTestata As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim Header As Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            Dim CellAH As Table.ICell = Header.AddCell()
            Dim TableAH As Table.ITable = CellAH.AddTable()

            Dim RowAH_T As Table.IRow = TableAH.AddRow()
            ' The heading row is fixed at 20 high, and each cell aligns its text to the bottom so
            ' labels sit on the rule.
            RowAH_T.Height = New FixedHeight(20)

            Dim CellAH_people As Table.ICell = RowAH_T.AddCell()
            CellAH_people.Width = New RelativeWidth(12)
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)

            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            Dim TextAH_people As Text.IText = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Left
            TextAH_people.Style = TextStyleHead

            If Language.ContainsKey("codice") Then
                TextAH_people.AddContent(Language("codice"))
            Else
                TextAH_people.AddContent("codice")
            End If

            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(32)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Left
            TextAH_people.Style = TextStyleHead

            If Language.ContainsKey("descrizione") Then
                TextAH_people.AddContent(Language("descrizione"))
            Else
                TextAH_people.AddContent("descrizione")
            End If

            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(8)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead

            If Language.ContainsKey("lotti") Then
                TextAH_people.AddContent(Language("lotti"))
            Else
                TextAH_people.AddContent("lotti")
            End If

            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(4)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead
            If Language.ContainsKey("um") Then
                TextAH_people.AddContent(Language("um"))
            Else
                TextAH_people.AddContent("um")
            End If
            'MEV OW-176
            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(12)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead
            If Language.ContainsKey("qtaunit") Then
                TextAH_people.AddContent(Language("qtaunit"))
            Else
                TextAH_people.AddContent("qtaunit")
            End If
            'Fine MEV OW-176
            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(12)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead
            If Language.ContainsKey("qtaprel") Then
                TextAH_people.AddContent(Language("qtaprel"))
            Else
                TextAH_people.AddContent("qtaprel")
            End If
            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(8)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead

            If Language.ContainsKey("giacenza") Then
                TextAH_people.AddContent(Language("giacenza"))
            Else
                TextAH_people.AddContent("giacenza")
            End If
            CellAH_people = RowAH_T.AddCell()
            CellAH_people.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellAH_people.Width = New RelativeWidth(12)
            CellAH_people.Paddings.Vertical = 1
            CellAH_people.Paddings.Horizontal = 3
            CellAH_people.Alignment.Vertical = Alignment.Bottom
            TextAH_people = CellAH_people.AddText()
            TextAH_people.Alignment.Horizontal = Alignment.Middle
            TextAH_people.Style = TextStyleHead

            If Language.ContainsKey("scarto") Then
                TextAH_people.AddContent(Language("scarto"))
            Else
                TextAH_people.AddContent("scarto")
            End If

            Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one row per bill-of-materials line of the order. Then, when the finished product has
    ''' a production cycle, it adds a titled list of the phases valid on the order date. For each
    ''' line it loads the total stock, the quality parameters and the stock by location, and checks
    ''' whether the product is among the order's missing items, which turns that row's text dark
    ''' red. An exception anywhere stops the remaining rows but keeps the ones already added,
    ''' because the Catch only logs.
    ''' </summary>
    Private Sub PDF_Body_Righe_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Dim SQLCmd As Odbc.OdbcCommand = Nothing

        Try
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim Codicenote As New Hashtable

            Dim BoldTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim BoldTextStyle10 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim BoldTextStyle8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim BoldTextStyle8marcatura As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim NoBoldStyle8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.DarkRed)
            Dim NoBoldTextStyleRed As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.DarkRed)
            ' Same light grey as the page header's data table; applied only to rows reached while
            ' CheckBackgroundRiga is True.
            Dim RigaBackground As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            Dim ChiaveAgg As String = ""
            Dim Posizione As Integer = 0

            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)

            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
            Dim CommessaStampo As String = ""

            ' The lines are read for the order key with an empty filter string and are printed in
            ' the order they are returned.
            Dim Distinte As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, ObjOrdPrz.Chiave, "")

            Dim FunzioniLogistica As New FunzioniLogistica(Login)
            ' Missing items are loaded once for the whole order. A Nothing result aborts before
            ' any row is written, so the body then shows only the column header, the divider and
            ' the closing row.
            Dim ListaMancanti As List(Of FunzioniLogistica.Mancante) = FunzioniLogistica.RecuperaListaMancantiOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.OrdinePrduzione, 0, ObjOrdPrz.Chiave)
            If ListaMancanti Is Nothing Then Throw New Exception("er_RecuperaListaMancantiOrdine_" & ObjOrdPrz.Chiave)

            Dim ProdottoMancante As Boolean = False
            Dim DistintaCorrente As FunzioniOrdiniProduzione.DistintaOrdine

            For Each Distinta As FunzioniOrdiniProduzione.DistintaOrdine In Distinte

                DistintaCorrente = Distinta
                'carica giacenza prodotto a magazzino (totale)
                Dim GiacenzaProdotto As FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DBData, DistintaCorrente.Magazzino, DistintaCorrente.CodiceProdotto, Nothing, Nothing, Nothing, False)

                'carica ubicazione (se esiste)
                Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, DistintaCorrente.CodiceProdotto)
                Dim UbiPrinc As String = ""
                Dim Giacenzequalita As Hashtable = FunzioniMagazzino.RecuperaGiacenzeProdottoUbicazione(DBData, DistintaCorrente.CodiceProdotto, DistintaCorrente.Magazzino, 0, 0, "", TelnoVan.TelnoVan.BooleanFilter.None, True, ParametriControlloQualita.Tracciabilita, "")
                ' A Nothing result is an error that stops the current and all later rows; UbiPrinc
                ' stays empty only in the non-error cases below.
                If Giacenzequalita Is Nothing Then Throw New Exception("ER_RecuperaGiacenzeProdottoUbicazione_" & DistintaCorrente.CodiceProdotto)

                ' The result is keyed by product code. A product without an entry is not an error
                ' and prints no location, while an entry that maps to Nothing is an error.
                If Giacenzequalita.ContainsKey(DistintaCorrente.CodiceProdotto) Then
                    Dim Giac As ArrayList = Giacenzequalita(DistintaCorrente.CodiceProdotto)
                    If Giac Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdottoUbicazione_" & DistintaCorrente.CodiceProdotto)

                    For Each GiacU As FunzioniMagazzino.GiacenzaUbicazione In Giac
                        ' The exclusion test splits the ESCLUDIUBIDASTAMPA value on "," or ";"
                        ' and matches whole list items. With the value "A10,B20", location "A10"
                        ' is skipped, while "A1" and "20" are not. The
                        ' first location that is not excluded is printed. If every location is
                        ' excluded, the location line stays blank.
                        If Not (ListaParametri.ContainsKey("ESCLUDIUBIDASTAMPA") AndAlso Array.IndexOf(Array.ConvertAll((ListaParametri("ESCLUDIUBIDASTAMPA") & "").Split({","c, ";"c}), Function(s As String) s.Trim()), GiacU.Ubicazione) >= 0) Then
                            UbiPrinc = GiacU.Ubicazione
                            Exit For
                        End If
                    Next
                End If

                ' Each component row is fixed at 30 high; the code cell stacks two texts, the code
                ' above and the chosen location below.
                Row = Table.AddRow()
                Row.Height = New FixedHeight(30)

                ' The first missing item with the same product code marks the row and is removed
                ' from ListaMancanti, so each missing entry colours only one line. If a product
                ' appears on two lines but only once among the missing items, only the first line
                ' is red. Exit For right after Remove stops the enumeration over the changed list.
                ProdottoMancante = False
                For Each mancante As FunzioniLogistica.Mancante In ListaMancanti
                    If mancante.CodiceProdotto = DistintaCorrente.CodiceProdotto Then
                        ProdottoMancante = True
                        ListaMancanti.Remove(mancante)
                        Exit For
                    End If
                Next

                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(12)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                'colonna codice
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                ' Missing products use dark red regular 10-point text. The others use
                ' BoldTextStyle10, which is the bold style, while BoldTextStyle is the regular
                ' one.
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                Text.AddContent(DistintaCorrente.CodiceProdotto)

                'sotto codice ubicazione 

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top

                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10

                Text.AddContent(UbiPrinc)

                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(32)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                Text.AddContent(DistintaCorrente.DescrizioneProdotto)


                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Horizontal = 2
                Text = Cell.AddText()
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                Cell.Alignment.Vertical = Alignment.Top

                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top


                ' The lots column stays blank apart from a single space. Products with
                ' traceability get a bottom rule in it; the others get none.
                If ParametriControlloQualita.Tracciabilita Then
                    Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                End If
                Text.AddContent(" ")

                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(4)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                'colonna um
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                Text.AddContent(DistintaCorrente.UnitaMisura)

                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(12)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                'MEV OW-176
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                ' Coefficiente is the component quantity per unit of finished product; the next
                ' column multiplies it by the order quantity.
                Text.AddContent(DistintaCorrente.Coefficiente.ToString("N" & NumeroDecimali))

                'fine MEV OW-176
                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(12)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                'colonna QTAPRELE
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                ' Quantity to pick = Coefficiente × order Quantita. For example, 0.25 × 400 = 100,
                ' printed as 100.00 when NumeroDecimali is 2.
                Text.AddContent((DistintaCorrente.Coefficiente * ObjOrdPrz.Quantita).ToString("N" & NumeroDecimali))

                'colonna giacenza
                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top
                If ProdottoMancante Then Text.Style = NoBoldTextStyleRed Else Text.Style = BoldTextStyle10
                ' The stock column shows the warehouse total, not the quantity at the printed
                ' location.
                Text.AddContent(GiacenzaProdotto.Quantita.ToString("N" & NumeroDecimali))

                ' The scrap column has no content, only a bottom rule. Its style is regular
                ' 10-point whether or not the product is missing.
                Cell = Row.AddCell()
                If CheckBackgroundRiga Then Cell.Background.Brush = RigaBackground 'MEV OW-176
                Cell.Width = New RelativeWidth(12)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Middle
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = BoldTextStyle

                ' Flipped after every row, so shading alternates. When the flag starts False, rows
                ' 1, 3, 5 are plain and rows 2, 4, 6 are grey.
                CheckBackgroundRiga = Not (CheckBackgroundRiga)

            Next

            ' Stampo La lavorazione
            Dim ArrayCicli As ArrayList = FunzioniCicliProduzione.RecuperaCicloProdotto(DBData, ObjOrdPrz.CodiceProdotto, "")

            ' Nothing or an empty list skips the whole cycle block, including its title.
            If Not ArrayCicli Is Nothing AndAlso ArrayCicli.Count > 0 Then
                ' The title row is set 20 below the last component row, and its single cell spans
                ' the full width of 100.
                Row = Table.AddRow()
                Row.Height = New FixedHeight(30)
                Row.Spacings.Top = 20

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(100)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = BoldTextStyle10
                If Language.ContainsKey("cicliproduzione") Then
                    Text.AddContent(Language("cicliproduzione"))
                Else
                    Text.AddContent("cicliproduzione")
                End If

                ' The heading row splits the width 10 to 90, sequence and phase; each phase row
                ' below uses the same split.
                Row = Table.AddRow()
                Row.Height = New FixedHeight(20)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = BoldTextStyle8marcatura
                If Language.ContainsKey("sequenza") Then
                    Text.AddContent(Language("sequenza"))
                Else
                    Text.AddContent("sequenza")
                End If

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(90)
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Alignment.Top
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = BoldTextStyle8marcatura
                If Language.ContainsKey("faseproduzione") Then
                    Text.AddContent(Language("faseproduzione"))
                Else
                    Text.AddContent("faseproduzione")
                End If

                For Each Fase As FunzioniCicliProduzione.FaseCicloProduzione In ArrayCicli
                    ' A phase prints only when the order date lies within its validity: DataInizio
                    ' <= DataOrdine and DataFine not before DataOrdine, with both bounds included.
                    ' For a phase valid from S to E, an order dated S or E is listed, while one
                    ' dated the day after E is not.
                    If Fase.DataInizio <= ObjOrdPrz.DataOrdine AndAlso Not Fase.DataFine < ObjOrdPrz.DataOrdine Then
                        Row = Table.AddRow()

                        Cell = Row.AddCell()
                        Cell.Width = New RelativeWidth(10)
                        Cell.Paddings.Horizontal = 2
                        Cell.Alignment.Vertical = Alignment.Top
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Alignment.Left
                        Text.Alignment.Vertical = Alignment.Top
                        Text.Style = BoldTextStyle8
                        Text.AddContent(Fase.Sequenza)

                        Cell = Row.AddCell()
                        Cell.Width = New RelativeWidth(90)
                        Cell.Paddings.Horizontal = 2
                        Cell.Alignment.Vertical = Alignment.Top
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Alignment.Left
                        Text.Alignment.Vertical = Alignment.Top
                        Text.Style = BoldTextStyle8
                        ' The phase code is shown together with its description, looked up in
                        ' an_prz_fasi by CODICE. The trailing & "" turns a Nothing description
                        ' into an empty string, which leaves just "code - ".
                        Dim ValoreFP As String = Fase.FaseProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_fasi", Fase.FaseProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        Text.AddContent(ValoreFP)
                    End If
                Next

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Fills the outer table's footer with a full-width inspection section: an underlined title, a
    ''' caption line, a blank line, a bordered label row and six empty bordered rows. The label row
    ''' has nine columns: date/time, planned quantity, pieces checked, container number, outcome
    ''' with OK/NO, scrap quantity, weight, notes and supervisor signature. It ends by switching off
    ''' header repetition of the outer table.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByRef DBData As Odbc.OdbcConnection, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            Dim BoldTextStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim NoBoldStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11), Siberix.Graphics.Brushes.Black)

            '----- FOOTER SEZIONE 
            Dim FooterGroup As Table.IFooter = TablePrincipale.Footer

            Dim CellFooterPrincipale As Table.ICell
            ' One footer cell at relative width 100 holds a nested table whose padded cell
            ' contains the actual inspection grid.
            CellFooterPrincipale = FooterGroup.AddCell()
            CellFooterPrincipale.Width = New RelativeWidth(100)

            Dim ChiaveAgg As String = ""
            Dim TableFooterPrincipale As Table.ITable
            TableFooterPrincipale = CellFooterPrincipale.AddTable()

            Dim RowFooterPrincipale As Table.IRow = TableFooterPrincipale.AddRow()

            Dim CellDistintaFooter As Siberix.Report.Table.ICell = RowFooterPrincipale.AddCell()
            CellDistintaFooter.Paddings.Horizontal = 3
            CellDistintaFooter.Alignment.Vertical = Alignment.Top
            Dim TextFooterPrincipale As Siberix.Report.Text.IText = CellDistintaFooter.AddText()

            Dim TableFooterCadenza As Table.ITable = CellDistintaFooter.AddTable()
            TableFooterCadenza.Width = New RelativeWidth(100)

            Dim RowFooterCadenza As Table.IRow = TableFooterCadenza.AddRow()

            Dim CellFooterCadenza As Table.ICell = RowFooterCadenza.AddCell()
            Dim TextFooterCadenza As Text.IText = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            ' Underline is set for the title here and cleared again at the blank third row below.
            TextFooterCadenza.Style.Font.Underline = True
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle

            CellFooterCadenza.Width = New RelativeWidth(100)


            If Language.ContainsKey("cadenzaecontrolli") Then
                ChiaveAgg = Language("cadenzaecontrolli")
            Else
                ChiaveAgg = "cadenzaecontrolli"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            ' The caption row repeats the title's bold style and centring but carries the
            ' dicituraboxcontrolli text.
            RowFooterCadenza = TableFooterCadenza.AddRow()
            CellFooterCadenza = RowFooterCadenza.AddCell()
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(100)

            If Language.ContainsKey("dicituraboxcontrolli") Then
                ChiaveAgg = Language("dicituraboxcontrolli")
            Else
                ChiaveAgg = "dicituraboxcontrolli"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            RowFooterCadenza = TableFooterCadenza.AddRow()
            CellFooterCadenza = RowFooterCadenza.AddCell()
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(100)

            ' A single space gives the blank spacer row a text element between the caption and the
            ' grid.
            TextFooterCadenza.AddContent(" ")
            TextFooterCadenza.Style.Font.Underline = False

            RowFooterCadenza = TableFooterCadenza.AddRow()
            CellFooterCadenza = RowFooterCadenza.AddCell()
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Width = New RelativeWidth(10)

            If Language.ContainsKey("data") Then
                ChiaveAgg = Language("data")
            Else
                ChiaveAgg = "data"
            End If

            ' The first label joins two translations with a slash; when both keys are missing from
            ' Language, ToUpper produces "DATA/ORA".
            ChiaveAgg = ChiaveAgg & "/"
            If Language.ContainsKey("ora") Then
                ChiaveAgg &= Language("ora")
            Else
                ChiaveAgg &= "ora"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)
            If Language.ContainsKey("qprogrammata") Then
                ChiaveAgg = Language("qprogrammata")
            Else
                ChiaveAgg = "qprogrammata"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)
            If Language.ContainsKey("pzcontrollati") Then
                ChiaveAgg = Language("pzcontrollati")
            Else
                ChiaveAgg = "pzcontrollati"
            End If
            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)

            If Language.ContainsKey("contennr") Then
                ChiaveAgg = Language("contennr")
            Else
                ChiaveAgg = "contennr"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)

            If Language.ContainsKey("esito") Then
                ChiaveAgg = Language("esito")
            Else
                ChiaveAgg = "esito"
            End If
            ' The outcome label gets a second line with OK and NO spaced apart, so the cell shows
            ' both choices under the label.
            ChiaveAgg &= Environment.NewLine
            ChiaveAgg &= " OK    NO "

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)

            If Language.ContainsKey("qscarti") Then
                ChiaveAgg = Language("qscarti")
            Else
                ChiaveAgg = "qscarti"
            End If

            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)
            If Language.ContainsKey("peso") Then
                ChiaveAgg = Language("peso")
            Else
                ChiaveAgg = "peso"
            End If
            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(20)
            If Language.ContainsKey("note") Then
                ChiaveAgg = Language("note")
            Else
                ChiaveAgg = "note"
            End If
            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            CellFooterCadenza = RowFooterCadenza.AddCell()
            CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            TextFooterCadenza = CellFooterCadenza.AddText()
            TextFooterCadenza.Style = BoldTextStyle
            TextFooterCadenza.Alignment.Horizontal = Alignment.Middle
            CellFooterCadenza.Width = New RelativeWidth(10)
            If Language.ContainsKey("firmaresp") Then
                ChiaveAgg = Language("firmaresp")
            Else
                ChiaveAgg = "firmaresp"
            End If
            TextFooterCadenza.AddContent(ChiaveAgg.ToUpper)

            For I As Integer = 0 To 5

                RowFooterCadenza = TableFooterCadenza.AddRow()

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(5)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(5)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(20)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")

                CellFooterCadenza = RowFooterCadenza.AddCell()
                CellFooterCadenza.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellFooterCadenza.Width = New RelativeWidth(10)

                TextFooterCadenza = CellFooterCadenza.AddText()
                TextFooterCadenza.AddContent(" ")


            Next

            ' This runs after PDF_Body_Intestazione has set Repeat to True, so the outer table's
            ' header finishes with repetition off.
            TablePrincipale.Header.Repeat = False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Defines the inner component table's divider: Inner is enabled and a single cell with a black
    ''' top rule holds centred 8-point brown text saying the list continues on the next page.
    ''' Because the divider belongs to the table, it is configured once here and not per row.
    ''' </summary>
    Private Sub PDF_Body_Righe_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim DivText As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Brown)

            Dim Divider As Table.IDivider = TablePrincipale.Divider
            Divider.Inner = True

            Dim CellDA As Table.ICell = Divider.AddCell()


            Dim TableDA As Table.ITable = CellDA.AddTable()
            ' Spacing 0 keeps the divider's own table from adding space around the continuation
            ' notice.
            TableDA.Spacings.All = 0

            Dim Row As Table.IRow = TableDA.AddRow
            Dim Cell As Table.ICell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Alignment.Bottom

            Dim Text As Text.IText = Cell.AddText()
            Text.Style = DivText
            Text.Alignment = TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub
#End Region

End Class
