Imports System.Data.Odbc
Imports System.IO
Imports Siberix.Report
Imports Siberix.Graphics

''' <summary>
''' Holds only the login and helper objects built from it, so one instance can produce any number of
''' sheets. Every call builds its own Report, table and text objects, and no report state is kept
''' between calls.
''' </summary>
Public Class GALDANEX_SchedaProduzione

    ''' <summary>
    ''' Supplies the company connection string, the user name passed with every LogRecord call, and
    ''' ParametriAziendali, which gives the warehouse key used when picks are fetched.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper for paths, CryptData, LogRecord, IsDate and the GetCodeValue lookups of
    ''' descriptions and names. It is built from the same Login as the other helpers.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Every lookup tied to the order goes through this one instance: the order row, production
    ''' phase, component list, press/mold combination, schedule, hour records and lot-change
    ''' records.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' All helpers are built from the same LoginValue, so they share one user and company. No
    ''' connection is opened here; each GeneraStampa call either opens one or is given one.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
    End Sub

    ''' <summary>
    ''' Convenience entry point that owns its connection. It opens the connection, delegates to the
    ''' overload that takes a connection, and closes the connection on every path. The result is the
    ''' inner overload's return value, or "" when setting up, opening or closing the connection
    ''' throws.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveOrdine As Integer) As String
        Dim DBData As New OdbcConnection
        Try

            ' The connection string comes from the login, so the sheet is always read from the
            ' company database of the user who built this object.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As String

            ' The inner overload catches its own exceptions and returns "", so a failed report
            ' arrives here as an empty string rather than as an exception.
            Risultato = GeneraStampa(DBData, ChiaveOrdine)

            ' The connection is closed before returning. The Finally block then finds it closed
            ' and does not close it again.
            DBData.Close()

            Return Risultato
        Catch ex As Exception
            ' Exceptions reaching this handler come from the connection work, because the inner
            ' overload never rethrows. The caller receives "" as the failure marker in both cases.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Covers the paths where Open succeeded but a later step threw. The State check avoids
            ' closing a connection that never opened.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The connection must already be open. It is used for every query in the report and left open
    ''' for the caller, even though it is passed ByRef; it is never reassigned here. Errors anywhere
    ''' in building or publishing are passed to LogRecord and turned into a "" result.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer) As String
        Try
            ' The name depends only on the order key. For key 42 it is "SchedaProduzione_42.pdf",
            ' and the same key gives the same name on every call.
            Dim NomeFile As String = "SchedaProduzione_" & ChiaveOrdine & ".pdf"

            ' NomeFile is appended directly to whatever Utility.CreatePath returns for the
            ' Temporary/"GENERIC" location. No separator is added here.
            Dim PathFinale As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporary, "GENERIC", "", "", 0, "") & NomeFile

            Dim report As New Report()
            ' GeneraDocumentoPDF logs its errors and passes them on, so Publish does not run
            ' after a failure.
            GeneraDocumentoPDF(DBData, report, ChiaveOrdine)
            ' This is reached only if GeneraDocumentoPDF returned normally, so the PDF at
            ' PathFinale always holds a section with an order whose key was positive.
            report.Publish(PathFinale, FileFormat.PDF)

            ' The caller gets the result of Utility.CryptData applied to the full path, not the
            ' raw path itself.
            Return Utility.CryptData(PathFinale)

        Catch ex As Exception
            ' A failure in Publish or CryptData ends here as well. Any failure inside
            ' GeneraDocumentoPDF has already been logged once by that method, and this handler
            ' passes it to LogRecord a second time.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fills the given Report for one order in a fixed order. First the order lookup, then the
    ''' section, then the header and footer, and last the data container. The header and footer may
    ''' fail silently, but an order lookup failure or a data failure propagates to the caller.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef Report As Report, ByVal ChiaveOrdine As Integer)
        Try
            ' Fetches the order row with the flags shown. Its DataOrdine filters the header's
            ' company data, and its key, quantities, dates and codes feed the whole data section.
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SingolaSenzaVerificaCautelativa)
            ' A key of zero or less means the order was not found. The throw is logged below
            ' and passed on, so no report is published.
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' Only one section is created, so all pages share the A4 portrait setup, the repeating
            ' header and the page numbering.
            Dim Section As Section.ISection
            Section = Report.AddSection()
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            ' The header and footer builders catch and log their own exceptions. A failure there
            ' produces a sheet without a header or without page numbers, but the report is still
            ' published.
            GeneraDocumentoPDF_Header(DBData, Section, OrdineProduzione)
            GeneraDocumentoPDF_Footer(Section)

            Dim Container As IContainer
            ' Both tables of the sheet are added to this single container, one after the other.
            Container = Section.AddContainer("ContainerDati")

            GeneraDocumentoPDF_DatiDoc(DBData, Container, OrdineProduzione)

        Catch ex As Exception
            ' Errors are logged and passed on, so the caller publishes no empty report.
            Utility.LogRecord(ex, Login.Utente)
            ' Throw with no argument rethrows the original exception, so the outer GeneraStampa
            ' receives it with its stack intact and returns "".
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Adds the page header: an optional logo, a line of company text read from galdanex_detreport,
    ''' and the title. Every error is logged and swallowed, so the report continues without a
    ''' header.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Header(ByRef DBData As OdbcConnection, ByRef Section As Section.ISection, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' StyleH is 8 pt bold for the first company field, StyleD is 8 pt regular for the
            ' other fields, and StyleI is 16 pt bold for the title.
            Dim StyleH As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleD As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleI As New Text.Style(New Font("Arial", 16, FontStyle.Bold), Brushes.Black)

            ' These stay empty when no galdanex_detreport row qualifies. In that case the header
            ' prints empty texts and the " - " separator.
            Dim RagioneSociale As String = ""
            Dim RagioneSociale2 As String = ""
            Dim Indirizzo As String = ""

            Dim cn As OdbcCommand
            Dim dr As OdbcDataReader

            'Recupero dati azienda
            Dim SQLString As String = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPSCHPRODUZIONE' AND DATA<=?"
            SQLString = SQLString & " ORDER BY DATA"
            cn = New OdbcCommand(SQLString, DBData)
            ' ODBC binds "?" markers by position, so this single parameter fills the only marker
            ' in the query. The name given here plays no part in the binding.
            cn.Parameters.AddWithValue("@DATA", OrdineProduzione.DataOrdine)
            dr = cn.ExecuteReader()
            Try
                ' Each row overwrites the previous values instead of appending to them. This
                ' relies on the ORDER BY, which leaves the latest row last.
                Do While dr.Read()
                    RagioneSociale = dr("PARAMETRO1")
                    RagioneSociale2 = dr("PARAMETRO2")
                    Indirizzo = dr("PARAMETRO3")
                Loop
            Finally
                ' The reader is closed even when a field read throws. This frees the shared
                ' connection for the many queries the data builder runs later on it.
                dr.Close()
            End Try

            Dim Header As Section.IHeader
            ' With Repeat set, the header is drawn on every page of the section, 60 units tall.
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            'LOGO AZIENDA
            Dim PathLogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Relative, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' A missing logo file is not an error. The header is simply drawn without an image.
            If System.IO.File.Exists(PathLogoAzienda) = True Then

                Dim ImageLogoAzienda As New Image(PathLogoAzienda)
                ' The image is anchored at 10,10 and forced to 110 by 73, regardless of the file's
                ' own pixel size.
                Dim itmLogoAzienda As IImage = Header.AddImage(ImageLogoAzienda, 10, 10)
                itmLogoAzienda.Width = New FixedWidth(110)
                itmLogoAzienda.Height = New FixedHeight(73)
            End If

            Dim itmTextH As Text.IText
            ' The company line uses fixed x positions on y 20: the first field at 200, the second
            ' at 265, the separator at 310 and the third field at 320. Widening any of them means
            ' shifting the ones after it.
            itmTextH = Header.AddText(200, 20)
            itmTextH.Style = StyleH
            itmTextH.Alignment = TextAlignment.Left
            itmTextH.AddContent(RagioneSociale)

            itmTextH = Header.AddText(265, 20)
            itmTextH.Style = StyleD
            itmTextH.Alignment = TextAlignment.Left
            itmTextH.AddContent(RagioneSociale2)

            itmTextH = Header.AddText(310, 20)
            itmTextH.Style = StyleD
            itmTextH.Alignment = TextAlignment.Left
            itmTextH.AddContent(" - ")

            itmTextH = Header.AddText(320, 20)
            itmTextH.Style = StyleD
            itmTextH.Alignment = TextAlignment.Left
            itmTextH.AddContent(Indirizzo)

            ' The title sits below the company line at y 35, in the 16 pt bold style.
            itmTextH = Header.AddText(200, 35)
            itmTextH.Style = StyleI
            itmTextH.Alignment = TextAlignment.Left
            itmTextH.AddContent("SCHEDA DI PRODUZIONE")

        Catch ex As Exception
            ' The exception is not rethrown, so GeneraDocumentoPDF goes on to the footer and data
            ' even when the header query or logo load failed.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up a repeating 20-unit footer and attaches page numbering to the section. Errors are
    ''' logged and swallowed, so the report is still produced without numbering.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim Style As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim Footer As Section.IFooter
            Footer = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20

            Dim PageNumbering As New Section.PageNumbering()
            ' The two placeholders in the template are filled by the report library with the page
            ' values when the PDF is rendered.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = Style
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            ' The numbering is assigned to the section rather than to the footer object. The
            ' footer only reserves the 20 units of space at the bottom of each page.
            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the two data tables. The first holds order figures as pairs of rows, a small label
    ''' row followed by a larger, centered value row. The second lists, for each DistinteOrdine
    ''' entry, its lots and its recorded lot changes. All lookups run on the caller's connection.
    ''' Any exception ends the section and propagates.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As IContainer, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' The numbers in the names do not match the point sizes. Style10 is Arial 8, Style12
            ' is Arial 10 and Style16 is Arial 12.
            Dim Style10 As New Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim Style12 As New Text.Style(New Font("Arial", 10), Brushes.Black)
            Dim Style16 As New Text.Style(New Font("Arial", 12), Brushes.Black)

            ' This local instance, built from the same Login, shadows the class field within this
            ' method. All product lookups below go through it.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            Dim FasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            ' The phase's Chiave selects the production schedule below, and its QuantitaProdotta
            ' gives the "N. stampate prodotte" figure.
            FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBData, OrdineProduzione.Chiave)

            Dim DistinteOrdine As ArrayList
            ' The same list drives two passes. The first below derives Coeff, Prodotto and Peso,
            ' and the second, in the lot table, produces one group of rows per entry.
            DistinteOrdine = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave, "")

            Dim CombPresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine
            CombPresseStampiMescole = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, OrdineProduzione.Chiave)
            ' If() turns a Nothing code into "", so the DistinteOrdine comparison below and the
            ' Pressa cell never see Nothing.
            Dim Stampo As String = If(CombPresseStampiMescole.Stampo, "")
            Dim Pressa As String = If(CombPresseStampiMescole.Pressa, "")
            Dim Mescola As String = If(CombPresseStampiMescole.Mescola, "")

            ' In VB, assigning Nothing to a Decimal gives 0. Coeff and Peso therefore start at
            ' zero and stay zero when no entry sets them.
            Dim Coeff As Decimal = Nothing

            Dim Peso As Decimal = Nothing
            Dim UMPeso As String = ""

            ' Prodotto is assigned only inside the loop, when an entry's CodiceProdotto equals
            ' Mescola. The weight rows further down read its units and ratio.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto

            ' The Chiave of this record gates all Stampo-related rows. Its NumeroPosizioni is the
            ' divisor for stampate and the multiplier for the per-stampata weight.
            Dim DettagliStampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(DBData, CombPresseStampiMescole.ChiaveDettaglioStampo)

            ' Becomes True after the first entry whose product is of type "PR" and class "PM".
            ' After that, no further product lookups are made for Peso.
            Dim ElaboratoPMD As Boolean = False
            For Each DB As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                ' Every entry whose code equals Mescola reloads Prodotto and recomputes Coeff.
                ' With duplicates, the last matching entry decides the values.
                If DB.CodiceProdotto = Mescola Then
                    Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Mescola, False, False)
                    ' A product lookup that returns a blank Codice aborts the whole data section,
                    ' and with it the report.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                    ' Coeff is converted only when the entry's unit differs from the product's
                    ' technical unit. For example, a Coefficiente of 0.5 with a
                    ' RapportoUnitaMisura of 1000 gives a Coeff of 500. With matching units, Coeff
                    ' stays 0.5.
                    If DB.UnitaMisura <> Prodotto.UnitaMisuraTecnica Then
                        Coeff = (DB.Coefficiente * Prodotto.RapportoUnitaMisura)
                    Else
                        Coeff = DB.Coefficiente
                    End If
                Else
                    ' Entries other than Mescola are fetched only until the first "PR"/"PM"
                    ' product is found. If none qualifies, Peso stays 0 and UMPeso stays "".
                    If ElaboratoPMD <> True Then
                        Dim DistOrdPM As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, DB.CodiceProdotto, False, False)
                        If DistOrdPM.TipoProdotto = "PR" AndAlso DistOrdPM.ClasseMerceologica = "PM" Then
                            Peso = DistOrdPM.Peso
                            UMPeso = DistOrdPM.UnitaMisuraPeso
                            ElaboratoPMD = True
                        End If
                    End If
                End If
            Next

            ' Holds the schedule start as a yyyyMMdd number, or 0 when there is no schedule entry.
            ' The "Data inizio produzione" cell tests it first.
            Dim DataProgramma As Integer = 0
            Dim ProgrammaProduzione As ArrayList
            ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBData, FasediProduzione.Chiave)
            ' Only the first entry of the returned list is used. Its DataInizio is formatted as
            ' yyyyMMdd digits, and VB converts that string implicitly to the Integer.
            If ProgrammaProduzione.Count > 0 Then
                Dim PP As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = Nothing
                PP = ProgrammaProduzione(0)
                DataProgramma = PP.DataInizio.ToString("yyyyMMdd")
            End If

            Dim Tabella As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim itmText As Siberix.Report.Text.IText
            ' The first table spans the full container width, with 20 units of space above and at
            ' the sides and a light gray bottom border. The border closes off the last value row,
            ' which has no bottom border of its own.
            Tabella = Container.AddTable()
            Tabella.Width = New RelativeWidth(100)
            Tabella.Spacings.Top = 20
            Tabella.Spacings.Right = 20
            Tabella.Spacings.Left = 20
            Tabella.Spacings.Bottom = 5
            Tabella.Borders.Bottom = New Border(Pens.LightGray)

            ' Each field is a pair of rows. The label row carries a top border and the value row
            ' does not, so the label and its value read as one boxed block. The left cell of each
            ' row adds the left border, and every cell draws its right border.
            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("Data inizio produzione : ")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("Data fine produzione : ")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            ' The start date is taken from the first source that passes Utility.IsDate, in this
            ' order: the schedule start, the order's actual start, then its planned start. When
            ' none passes, a single space keeps the cell's height.
            If Utility.IsDate(DataProgramma) Then
                ' DataProgramma's digits are parsed as yyyyMMdd with a fresh DateTimeFormatInfo
                ' and printed as dd/MM/yyyy. The two order dates below are handled the same way.
                itmText.AddContent(Date.ParseExact(DataProgramma, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            ElseIf Utility.IsDate(OrdineProduzione.DataInizioProdEffettiva) Then
                itmText.AddContent(Date.ParseExact(OrdineProduzione.DataInizioProdEffettiva, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            ElseIf Utility.IsDate(OrdineProduzione.DataInizioProdPrevista) Then
                itmText.AddContent(Date.ParseExact(OrdineProduzione.DataInizioProdPrevista, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                itmText.AddContent(" ")
            End If

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            ' The end date has no fallback. Only the order's actual end date is shown, otherwise a
            ' blank.
            If Utility.IsDate(OrdineProduzione.DataFineProdEffettiva) Then
                itmText.AddContent(Date.ParseExact(OrdineProduzione.DataFineProdEffettiva, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                itmText.AddContent(" ")
            End If

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("Codice Articolo : ")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent(" ")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            ' The value under "Codice Articolo" is the order's own product code. The right-hand
            ' cell of the pair is left as a space.
            itmText.AddContent(OrdineProduzione.CodiceProdotto)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(" ")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("Lotto : ")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent(" ")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            ' The value printed under the "Lotto" label is the order's NumeroOrdine.
            itmText.AddContent(OrdineProduzione.NumeroOrdine)

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(" ")

            ' The eight row pairs for N Stampo/Pressa, Posizioni, stampate da produrre and
            ' stampate prodotte appear only when a Stampo detail record was found, meaning its
            ' Chiave is positive.
            If DettagliStampo.Chiave > 0 Then
                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("N Stampo : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("Pressa : ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(DettagliStampo.NumeroStampo)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                ' Pressa comes from the press/mold combination, already turned from Nothing into
                ' "".
                itmText.AddContent(Pressa)

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("Posizioni : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent(" ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(DettagliStampo.NumeroPosizioni)

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(" ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("N. stampate da produrre : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                ' Divides the ordered quantity by the number of positions and prints it rounded to
                ' a whole number with "N0". For example, 1000 pieces on 6 positions gives 166.67,
                ' printed as "167". With zero positions, the cell is left empty.
                If DettagliStampo.NumeroPosizioni <> 0 Then
                    itmText.AddContent(Decimal.Divide(OrdineProduzione.Quantita, DettagliStampo.NumeroPosizioni).ToString("N0"))
                End If

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(" ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("N. stampate prodotte : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent(" ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                If DettagliStampo.NumeroPosizioni <> 0 Then
                    ' Same division as above, but using the phase's QuantitaProdotta. For example,
                    ' 300 produced pieces on 4 positions prints "75".
                    itmText.AddContent(Decimal.Divide(FasediProduzione.QuantitaProdotta, DettagliStampo.NumeroPosizioni).ToString("N0"))
                End If

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(" ")
            End If

            ' The piece counts are printed whether or not a Stampo detail exists. "N" uses the
            ' current culture's default number of decimals.
            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("N. pezzi da produrre : ")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(OrdineProduzione.Quantita.ToString("N"))

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(" ")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("N. pezzi prodotti : ")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Near
            itmText.Style = Style10
            itmText.AddContent("")

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(OrdineProduzione.QuantitaProdotta.ToString("N"))

            Cella = Riga.AddCell()
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent(" ")

            ' The weight rows need the Stampo record for NumeroPosizioni. They also read Prodotto,
            ' which was set in the loop above only when an entry matched Mescola.
            If DettagliStampo.Chiave > 0 Then
                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("Peso stampata : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("Peso lordo unitario")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                ' The per-stampata weight is Coeff times the positions. When the product's
                ' UnitaMisura differs from its technical unit, the result is divided back by the
                ' ratio and labelled with the technical unit. For example, a Coeff of 500 on 4
                ' positions with a ratio of 1000 prints "2.0000" (with the culture's separator).
                If Prodotto.UnitaMisura <> Prodotto.UnitaMisuraTecnica Then
                    itmText.AddContent(Prodotto.UnitaMisuraTecnica & " " & ((Coeff * DettagliStampo.NumeroPosizioni) / Prodotto.RapportoUnitaMisura).ToString("N4"))
                Else
                    itmText.AddContent(Prodotto.UnitaMisura & " " & (Coeff * DettagliStampo.NumeroPosizioni).ToString("N4"))
                End If

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                ' The unit weight uses the same rule without the positions factor. For example, a
                ' Coeff of 500 with a ratio of 1000 prints "0.5000" after the technical unit.
                If Prodotto.UnitaMisura <> Prodotto.UnitaMisuraTecnica Then
                    itmText.AddContent(Prodotto.UnitaMisuraTecnica & " " & ((Coeff) / Prodotto.RapportoUnitaMisura).ToString("N4"))
                Else
                    itmText.AddContent(Prodotto.UnitaMisura & " " & (Coeff).ToString("N4"))
                End If

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent("Peso PM : ")

                Cella = Riga.AddCell()
                Cella.Borders.Top = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Near
                itmText.Style = Style10
                itmText.AddContent(" ")

                Riga = Tabella.AddRow()
                Cella = Riga.AddCell()
                Cella.Borders.Left = New Border(Pens.LightGray)
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                ' Shows the weight of the first "PR"/"PM" entry found earlier. When there is none,
                ' this prints a lone space followed by 0 in "N" format.
                itmText.AddContent(UMPeso & " " & Peso.ToString("N"))

                Cella = Riga.AddCell()
                Cella.Borders.Right = New Border(Pens.LightGray)
                Cella.Width = New RelativeWidth(50)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                itmText = Cella.AddText()
                itmText.Alignment.Horizontal = Alignment.Center
                itmText.Style = Style16
                itmText.AddContent(" ")

            End If

            ' The second table has four columns with relative widths of 50, 16, 12 and 22, which
            ' add up to 100. Cells in later rows must repeat these widths to stay aligned with
            ' this heading row.
            Tabella = Container.AddTable()
            Tabella.Width = New RelativeWidth(100)
            Tabella.Spacings.Top = 20
            Tabella.Spacings.Right = 20
            Tabella.Spacings.Left = 20
            Tabella.Spacings.Bottom = 5
            Tabella.Borders.Bottom = New Border(Pens.LightGray)

            Riga = Tabella.AddRow()
            Cella = Riga.AddCell()
            Cella.Borders.Left = New Border(Pens.LightGray)
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(50)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent("Codice MP Impiegata")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(16)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent("Lotto")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(12)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent("Da ciclo n.")

            Cella = Riga.AddCell()
            Cella.Borders.Top = New Border(Pens.LightGray)
            Cella.Borders.Right = New Border(Pens.LightGray)
            Cella.Width = New RelativeWidth(22)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            itmText = Cella.AddText()
            itmText.Alignment.Horizontal = Alignment.Center
            itmText.Style = Style16
            itmText.AddContent("Firma")

            Dim RilevazioniCambioLottoComponenteGALDANEX As ArrayList
            ' Both lists are fetched once for the order and then scanned for every component, so
            ' their size multiplies the loop work below.
            RilevazioniCambioLottoComponenteGALDANEX = FunzioniOrdiniProduzione.RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(DBData, OrdineProduzione.Chiave)

            Dim RilevazioniOre As List(Of PWKernel.FunzioniOrdiniProduzione.RilevazioneOre)
            RilevazioniOre = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveOrdine(DBData, OrdineProduzione.Chiave)

            Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

            ' For each entry, rows are added in two groups. First come the picked lots not covered
            ' by a lot-change record, each with "0" in the cycle column. Then comes every
            ' lot-change record for that entry. For example, picks from L1 and L2 plus a change
            ' record for L2 at stampata 150 give the row L1 with 0, then the row L2 with 150.
            For Each Componente As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                Dim ElaboraComponente As Boolean = False
                ' This only decides whether the entry has any lot-change record at all. When it
                ' has none, every picked lot is printed.
                For Each CLL In RilevazioniCambioLottoComponenteGALDANEX
                    Dim RilevazioneCambioLottoComponenteGALDANEX As PWKernel.FunzioniOrdiniProduzione.RilevazioneCambioLottoComponenteGALDANEX = CLL
                    If RilevazioneCambioLottoComponenteGALDANEX.Componente = Componente.Chiave Then
                        ElaboraComponente = True
                    End If
                Next
                Dim Lotti As New Hashtable
                ' Fetches the production picks for this entry's key, using the warehouse taken
                ' from the MAGAZZINOTRANSITOPRODUZIONE company parameter and 0 as the final
                ' argument.
                Dim Prelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.Produzione, Componente.Chiave, Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE"), 0)
                For Each Prelievo As PWKernel.FunzioniControlloQualita.Prelievo In Prelievi
                    ' A pick whose lot record cannot be loaded, meaning its Chiave is not
                    ' positive, aborts the whole report.
                    Dim Giac As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, Prelievo.ChiaveLottoPrelievo)
                    If Giac.Chiave <= 0 Then Throw New Exception("er_RecuraGiacenzaLotto")
                    ' Several picks from the same lot give only one row, because lots are keyed by
                    ' their Chiave.
                    If Lotti.ContainsKey(Giac.Chiave) <> True Then
                        Lotti.Add(Giac.Chiave, Giac)
                    End If
                Next
                ' A Hashtable does not keep insertion order, so lot rows may appear in a different
                ' order from the picks.
                For Each LT In Lotti
                    Dim Lotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = DirectCast(LT, DictionaryEntry).Value
                    If Lotto.Chiave <= 0 Then Throw New Exception("er_GiacenzaLotto")

                    Dim ElaboraLotto As Boolean = False
                    If ElaboraComponente = True Then
                        Dim Trovato As Boolean = False
                        For Each CLL In RilevazioniCambioLottoComponenteGALDANEX
                            Dim RilevazioneCambioLottoComponenteGALDANEX As PWKernel.FunzioniOrdiniProduzione.RilevazioneCambioLottoComponenteGALDANEX = CLL
                            ' This matches the lot number against the lot-change records of
                            ' the current component only.
                            If RilevazioneCambioLottoComponenteGALDANEX.Componente = Componente.Chiave AndAlso RilevazioneCambioLottoComponenteGALDANEX.NumeroLottoInterno = Lotto.LottoInterno Then
                                Trovato = True
                            End If
                        Next
                        If Trovato = False Then
                            ElaboraLotto = True
                        End If
                    Else
                        ElaboraLotto = True
                    End If

                    ' The lot row shows the code with its description from an_prod, the lot's
                    ' LottoInterno, "0" as the starting cycle, and a name in the Firma column.
                    If ElaboraLotto = True Then
                        Riga = Tabella.AddRow()
                        Cella = Riga.AddCell()
                        Cella.Borders.Left = New Border(Pens.LightGray)
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(50)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Near
                        itmText.Style = Style12
                        itmText.AddContent(Componente.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", Componente.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(16)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        itmText.AddContent(Lotto.LottoInterno)

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(12)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        itmText.AddContent("0")

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(22)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        ' The Firma name is taken from the first hour record of the order that has
                        ' a non-blank CodiceDipendente, looked up as RAGIONE in an_enti. Every lot
                        ' row of the order therefore shows the same name, or stays empty when no
                        ' hour record has a code.
                        Dim CodiceDipendente As String = ""
                        For Each Rilevazione In RilevazioniOre
                            If (Rilevazione.CodiceDipendente & "").Trim <> "" Then
                                CodiceDipendente = Rilevazione.CodiceDipendente
                                Exit For
                            End If
                        Next
                        If (CodiceDipendente & "").Trim <> "" Then
                            itmText.AddContent((Utility.GetCodeValue(DBData, "an_enti", CodiceDipendente, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString.Trim)
                        End If
                    End If
                Next
                ' The list is scanned again, and each record for this entry adds a row in the
                ' list's own order. This happens even for lots that were never picked.
                For Each CLL In RilevazioniCambioLottoComponenteGALDANEX
                    Dim RilevazioneCambioLottoComponenteGALDANEX As PWKernel.FunzioniOrdiniProduzione.RilevazioneCambioLottoComponenteGALDANEX = CLL
                    If RilevazioneCambioLottoComponenteGALDANEX.Componente = Componente.Chiave Then
                        Riga = Tabella.AddRow()
                        Cella = Riga.AddCell()
                        Cella.Borders.Left = New Border(Pens.LightGray)
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(50)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Near
                        itmText.Style = Style12
                        itmText.AddContent(Componente.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", Componente.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(16)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        itmText.AddContent(RilevazioneCambioLottoComponenteGALDANEX.NumeroLottoInterno)

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(12)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        ' The cycle column shows the record's NumeroStampata, which marks where
                        ' that lot took over.
                        itmText.AddContent(RilevazioneCambioLottoComponenteGALDANEX.NumeroStampata)

                        Cella = Riga.AddCell()
                        Cella.Borders.Top = New Border(Pens.LightGray)
                        Cella.Borders.Right = New Border(Pens.LightGray)
                        Cella.Width = New RelativeWidth(22)
                        Cella.Paddings.Vertical = 3
                        Cella.Paddings.Horizontal = 3
                        Cella.Alignment.Vertical = Alignment.Middle
                        itmText = Cella.AddText()
                        itmText.Alignment.Horizontal = Alignment.Center
                        itmText.Style = Style12
                        ' The Firma column shows the RAGIONE in an_enti of the user stored on the
                        ' change record, or is left empty when that field is blank.
                        If (RilevazioneCambioLottoComponenteGALDANEX.Utente & "").Trim <> "" Then
                            itmText.AddContent((Utility.GetCodeValue(DBData, "an_enti", RilevazioneCambioLottoComponenteGALDANEX.Utente, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString.Trim)
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            ' Any error ends the data section at that point, and is logged and passed on so
            ' that no partial report is published.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

End Class
