' Builds a printable production sign for one production order as an A4 PDF, publishes it to a
' server folder and returns the value Utility.CryptData gives for the published path. Control runs
' from the public GeneraStampa overloads into GeneraDocumentoPDF, which loads the order and then
' fills the header, footer and data table in that order on one report section. Every method shares
' the Login, Utility and order helper created in the constructor, and all database reads in one
' call go through the same ODBC connection. Errors are handled per layer: the two GeneraStampa
' overloads log and return "", GeneraDocumentoPDF logs and rethrows, and the three section
' builders log and carry on.
Imports Siberix.Report

Public Class GALDANEX_CartellloProduzione

    ''' <summary>
    ''' The login supplies the company database connection string, the user recorded with every
    ''' logged error and the value each helper object is built from.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Dictionary(Of String, String)

    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' Every helper receives the same login value the caller passed, so paths, lookups and logging
    ''' all work for that user.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String))
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.Language = LanguageValue

        Me.FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Me.Login)
        Me.FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)
    End Sub

    ''' <summary>
    ''' Overload that owns its connection: it opens one from Login.DBAziendaString, delegates to the
    ''' connection overload and closes it. A failing open or connection string is logged and turns
    ''' into "", the same result as a failed build.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveOrdine As Integer) As String
        Dim DBData As New Data.Odbc.OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Contenuto As String = Me.GeneraStampa(DBData, ChiaveOrdine)

            DBData.Close()

            Return Contenuto
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)

            Return ""
        Finally
            ' The Finally closes the connection only when an exception skipped the normal Close,
            ' so it is never left open after a failure.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The connection must already be open and is left open for the caller. The file name comes
    ''' from the order key, so key 1542 gives "CartelloProduzione_1542.pdf", and printing the same
    ''' order again writes to the same name. The result is CryptData applied to the full path, or ""
    ''' on any error.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As Data.Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As String
        Try
            Dim NomeFile As String = "CartelloProduzione_" & ChiaveOrdine & ".pdf"
            ' The file name is appended straight to the CreatePath result, with no separator added
            ' here.
            Dim PathServer = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Socket, "GENERIC", "", "", 0, "") & NomeFile

            Dim RP As Siberix.Report.Report = New Siberix.Report.Report()

            ' The report is filled completely before Publish, and an exception rethrown from
            ' GeneraDocumentoPDF (such as an unknown order) jumps to the Catch, so no file is
            ' published in that case.
            Me.GeneraDocumentoPDF(DBData, RP, ChiaveOrdine)

            RP.Publish(PathServer, Siberix.Report.FileFormat.PDF)

            Return Utility.CryptData(PathServer)


        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The order is loaded first because the header uses its date and the table uses its key,
    ''' product code and number. Since this method logs and rethrows, one failure here is logged
    ''' twice, once here and once by GeneraStampa.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveOrdine As Integer)
        Try
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ModalitaA)
            ' A key of zero or less means the order was not found. This throw is caught a few
            ' lines below, logged and thrown again, so GeneraStampa returns "" without publishing.
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_OrdineProduzione")

            ' A single A4 portrait section holds everything; the header and footer attach to it
            ' and the data goes into a named container.
            Dim Section1 As Section.ISection = Report.AddSection()
            Section1.PageSize = PageSizes.A4
            Section1.PageOrientation = PageOrientation.Portrait

            ' The header and footer builders swallow their own errors, so a failure in either
            ' still lets the data table be built and the PDF be published.
            Me.GeneraDocumentoPDF_Header(DBData, Section1, OrdineProduzione)
            Me.GeneraDocumentoPDF_Footer(Section1)

            Dim Container As IContainer
            Container = Section1.AddContainer("ContainerDati")

            Me.GeneraDocumentoPDF_DatiDoc(DBData, Container, OrdineProduzione)
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds the repeating page header: up to three texts taken from a settings table, an optional
    ''' logo and a large title. Any error is logged and the rest of the document is still built.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Header(ByRef DBData As Data.Odbc.OdbcConnection, ByRef Section As Section.ISection, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim StyleT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleN As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleP As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 24, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim Parametro1 As String = ""
            Dim Parametro2 As String = ""
            Dim Parametro3 As String = ""

            ' Only rows of module HTPCARTELLOPROD dated on or before the order date are read,
            ' oldest first. Because the loop overwrites the three values on every row, the newest
            ' eligible row wins: with rows dated D1 < D2 < D3 and an order dated between D2 and
            ' D3, the D2 values are used. With no eligible row all three stay "".
            Dim StrSql As String = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPCARTELLOPROD' AND DATA<=?"
            StrSql = StrSql & " ORDER BY DATA ASC"
            Dim MyCmd As New Data.Odbc.OdbcCommand(StrSql, DBData)
            ' ODBC binds the "?" placeholders by position, so this parameter fills the single DATA
            ' placeholder whatever name it is given.
            MyCmd.Parameters.AddWithValue("@DATA", OrdineProduzione.DataOrdine)
            Dim Manager As Data.Odbc.OdbcDataReader = MyCmd.ExecuteReader()
            Try
            While Manager.Read
                Parametro1 = Manager("PARAMETRO1")

                Parametro2 = Manager("PARAMETRO2")
                Parametro3 = Manager("PARAMETRO3")
            End While
            Finally
            ' The reader is closed even if a read fails, before the same connection is used for
            ' the queries in GeneraDocumentoPDF_DatiDoc.
            Manager.Close()
            End Try

            ' Repeat makes the header print on every page; 60 units leaves room for the texts
            ' placed at y 20 and 35.
            Dim Header As Section.IHeader = Section.AddHeader
            Header.Repeat = True
            Header.Height = 60

            ' The logo is optional: when LogoAzienda.png is missing from that folder the header
            ' carries only text.
            Dim Path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GoogleDrive, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If System.IO.File.Exists(Path) Then
                Dim IM As New Siberix.Graphics.Image(Path)

                ' The logo is drawn at (10, 10) and forced to 110 by 73 whatever the image's own
                ' size.
                Dim IMC As IImage = Header.AddImage(IM, 10, 10)
                IMC.Width = New Siberix.Report.FixedWidth(110)
                IMC.Height = New Siberix.Report.FixedHeight(73)
            End If

            Dim Text As Siberix.Report.Text.IText

            ' The first line sits at y 20 and reads left to right: Parametro1 in bold at x 200,
            ' Parametro2 at 265, a dash at 310 and Parametro3 at 320, with fixed positions
            ' independent of the text lengths.
            Text = Header.AddText(200, 20)
            Text.Style = StyleT
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Parametro1)

            Text = Header.AddText(265, 20)
            Text.Style = StyleN
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Parametro2)

            Text = Header.AddText(310, 20)
            Text.Style = StyleN
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(" - ")

            Text = Header.AddText(320, 20)
            Text.Style = StyleN
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Parametro3)

            ' The 24-point bold title goes below the parameter line, at y 35.
            Text = Header.AddText(200, 35)
            Text.Style = StyleP
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("PRODUZIONE")

        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a 20-unit footer that repeats on every page and sets page numbering on the section from
    ''' the template "Pagina {0} di {1}". Continue is False and SkipFirst is False. Errors are
    ''' logged and ignored.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim StyleS As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20

            Dim Paginazione As New Section.PageNumbering
            Paginazione.Template = "Pagina {0} di {1}"
            Paginazione.Style = StyleS
            Paginazione.OffsetY = -3
            Paginazione.Continue = False
            Paginazione.SkipFirst = False
            Section.PageNumbering = Paginazione
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the two-column data table. Each pair of rows is a label row followed by a value row,
    ''' and every cell takes half the width. Label cells draw a top border and value cells do not,
    ''' so each pair forms one boxed block, closed at the end by the table's bottom border. Errors
    ''' are logged and swallowed, so the PDF is published with whatever rows were added before the
    ''' failure.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc(ByRef DBData As Data.Odbc.OdbcConnection, ByVal Container As IContainer, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            Dim StyleT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20), Siberix.Graphics.Brushes.Black)
            Dim StyleTGrande As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 32), Siberix.Graphics.Brushes.Black)

            Dim FunzioniProdotti = New PWKernel.FunzioniProdotti(Me.Login)

            Dim CentroLavoro As String = ""
            Dim Articolo As String = ""

            ' The work center comes from the order's stamping phase. When no phase is found (key
            ' zero or less) CentroLavoro stays "", which blanks both the "Pressa" label and its
            ' value further down.
            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBData, OrdineProduzione.Chiave)
            If Fase.Chiave > 0 Then
                CentroLavoro = Fase.CentroDiLavoroPrevisto
            End If


            ' The order's bill lines are scanned in the order returned, and the first product
            ' whose type is "ME" becomes Articolo; Exit For stops at that match. Each line costs
            ' one product lookup, and with no match Articolo stays "" and the Mescola block is
            ' left out.
            Dim ElencoDistinte As ArrayList = Me.FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave, "")
            For Each MyDis In ElencoDistinte
                Dim Distinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine = DirectCast(MyDis, PWKernel.FunzioniOrdiniProduzione.DistintaOrdine)
                Dim CodiceProdotto As String = Distinta.CodiceProdotto
                Dim TipoProdotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, CodiceProdotto, False, False)
                If TipoProdotto.TipoProdotto = "ME" Then
                    Articolo = CodiceProdotto
                    Exit For
                End If
            Next

            Dim Table As Siberix.Report.Table.ITable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' The table fills the container width, with 60 units above it, 20 units on each side
            ' and 5 below.
            Table = Container.AddTable()
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 60
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' First block: "Ora" and "Turno" labels. The value row below holds only a single space
            ' in the 32-point style, so it takes the height of a large line while printing
            ' nothing.
            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            Text.AddContent("Ora : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            Text.AddContent("Turno : ")

            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleTGrande
            Text.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleTGrande
            Text.AddContent(" ")

            ' Second block: the labels "Codice Articolo" and "Lotto", filled in the next row with
            ' the order's product code and order number, right-aligned in the large style.
            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            Text.AddContent("Codice Articolo : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            Text.AddContent("Lotto : ")

            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleTGrande
            Text.AddContent(OrdineProduzione.CodiceProdotto)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleTGrande
            Text.AddContent(OrdineProduzione.NumeroOrdine)

            ' The Mescola block is added only when the bill scan found an "ME" product, so the
            ' table has one pair of rows fewer when there is none.
            If (Articolo & "").Trim <> "" Then
                Row = Table.AddRow()

                Cell = Row.AddCell()
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Paddings.All = 10
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Text.Style = StyleT
                Text.AddContent("Mescola : ")

                Cell = Row.AddCell()
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Paddings.All = 10
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Text.Style = StyleT
                Text.AddContent("Lotto : ")

                Row = Table.AddRow()

                Cell = Row.AddCell()
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                ' This cell uses 2 units of horizontal padding instead of 10, leaving more width
                ' for a code and its description.
                Cell.Paddings.Vertical = 10
                Cell.Paddings.Horizontal = 2
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = StyleTGrande
                ' The text is the code, " - ", then the value GetCodeValue returns for Articolo
                ' from an_prod with the columns CODICE and DESCRIZIONE, so code X is shown as "X -
                ' " followed by that value.
                Text.AddContent(Articolo & " - " & Utility.GetCodeValue(DBData, "an_prod", Articolo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Paddings.All = 10
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = StyleTGrande
                Text.AddContent(" ")

            End If

            ' Last block: "Operatore" and "Pressa" labels. The operator value stays blank, and the
            ' press value is the work center found from the stamping phase.
            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            Text.AddContent("Operatore : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = StyleT
            ' The "Pressa" label appears only when a work center was found; otherwise its cell
            ' holds an empty text, matching the empty value below it.
            If (CentroLavoro & "").Trim <> "" Then
                Text.AddContent("Pressa : ")
            End If

            Row = Table.AddRow()

            Cell = Row.AddCell()
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleTGrande
            Text.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Paddings.All = 10
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Center

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = StyleTGrande
            ' When CentroLavoro is "" this right-hand value cell is empty as well.
            Text.AddContent(CentroLavoro)

        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
        End Try
    End Sub

End Class
