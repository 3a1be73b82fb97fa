' Builds a landscape A4 PDF of one month of simulated production load for a plant, laid out as a
' calendar grid of six Monday-to-Sunday weeks with weekly and monthly hour totals beneath it.
' StampaReportPDF opens the ODBC connection and hands it through PDF to the header, footer and
' body builders; the body has PDF_Body_Mese draw the grid, which calls PDF_Body_Mese_Giorno once
' per day cell. That per-day method advances the shared date and adds to the weekly and monthly
' totals through ByRef arguments, so the days must be drawn in calendar order and the totals rows
' built only after all of them. Labels come from the Language dictionary loaded in the
' constructor, and each lookup falls back to fixed text when its key is missing.
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports PWKernel.FunzioniOrdiniProduzione

''' <summary>
''' Holds the login, the kernel helpers and the translated labels for report calls; the helpers are
''' built once in the constructor and shared by every drawing method, while each StampaReportPDF
''' call opens its own connection.
''' </summary>
Public Class ST_ReportProgrammazioneProduzione
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translated labels keyed by lower-case text ids. Every lookup checks ContainsKey first, so a
    ''' missing key prints the key itself or an Italian default instead of throwing.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Report parameters; NUMERODECIMALI and CALENDARIOPERPRODOTTO are read from it. It must not be
    ''' Nothing, since the constructor calls ContainsKey on it directly.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Second settings source, read after ListaParametri, so its NUMERODECIMALI wins when both set
    ''' one.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    Private FunzioniRichieste As PWKernel.FunzioniRichieste
    Private FunzioniCalendario As PWKernel.FunzioniCalendario
    ''' <summary>
    ''' Decimal places taken from the settings; stays 0 when neither source gives a non-blank value.
    ''' </summary>
    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Copies the login and settings, resolves NumeroDecimali, builds each kernel helper on the
    ''' same login and loads the report labels from IndirizzoDictionary for the login's language in
    ''' lower case.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin,
                   ByVal ListaParametriValue As Generic.Dictionary(Of String, String),
                   ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String),
                   ByVal IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        NumeroDecimali = 0
        ' With "2" in ListaParametri and "3" in ListaFunzioni, NumeroDecimali ends as 3. A missing
        ' key, a Nothing value or blank text leaves the earlier value; any other text that is not
        ' an integer makes Integer.Parse throw out of the constructor.
        If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso
           If(ListaParametri.Item("NUMERODECIMALI"), "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
        End If
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso
          If(ListaFunzioni.Item("NUMERODECIMALI"), "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
        End If
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        FunzioniCalendario = New PWKernel.FunzioniCalendario(Login)
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")
    End Sub

    ''' <summary>
    ''' Returns the full path of the published PDF, or Nothing when the connection, the path or the
    ''' report object fails. Mese may be given with or without a leading zero, since it is padded to
    ''' two digits before being parsed with Anno as yyyyMMdd.
    ''' </summary>
    Public Function StampaReportPDF(ByVal Impianto As String,
                                    ByVal Mese As String,
                                    ByVal Anno As String) As String
        ' Created outside the Try so that Finally can still close it after a failure.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The file name is fixed and placed under the generic path from Utility, so each call
            ' publishes to the same file and returns the same path.
            Dim FilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "ReportAnalisiMaterialiInEntrata.pdf"
            ' PDF logs its own errors and passes them on, so Nothing is returned when opening
            ' the connection, building the path or publishing throws.
            PDF(DBData, FilePDF, Impianto, Mese, Anno)
            ' Closed here on success; Finally checks the state again for the failure paths.
            DBData.Close()

            Return FilePDF
        Catch ex As Exception
            ' Logged under the "PWNET" tag, while the header and footer builders log under the
            ' login's user.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If (DBData.State) <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Assembles the document in one section: header and footer first, then the body in a
    ''' container, then publishes to IndirizzoFile. Header, footer and body each catch and log their
    ''' own errors, so a failure inside them leaves that part missing or partial and the PDF is
    ''' still published. Only errors from the report object or from Publish reach the rethrow here
    ''' and make StampaReportPDF return Nothing.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection,
                      ByVal IndirizzoFile As String,
                      ByVal Impianto As String,
                      ByVal Mese As String,
                      ByVal Anno As String)
        Try
            Dim Report As New Siberix.Report.Report

            Dim Section As Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Landscape

            PDF_Header(DBData, Section, Impianto, Mese, Anno)
            PDF_Footer(Section)

            Dim Container As IContainer = Section.AddContainer("ContainerDati")

            Dim BrushHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))
            PDF_Body(DBData, Container, BrushHeader, Impianto, Mese, Anno)

            ' Runs after every part is added, so the published file holds whatever the helpers
            ' managed to draw.
            Report.Publish(IndirizzoFile, Siberix.Report.FileFormat.PDF)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a footer repeated on every page with one text line and sets the section's page
    ''' numbering. Without translations the line reads the title key, " - Riservato e confidenziale
    ''' - Stampa del", the date as dd/MM/yyyy and "ora: " with the time as HH:mm. Errors are logged
    ''' under the login's user and not thrown, so the report goes on without a footer.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim Stile As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 15

            Dim Text As IText = Footer.AddText(20, -2.5)
            Text.Style = Stile
            Text.Alignment = TextAlignment.Left
            Dim ContenutoMessaggio As String = ""
            ' The title falls back to its own key text, while the other parts fall back to Italian
            ' phrases.
            If Language.ContainsKey("reportprogrammazioneproduzione") Then
                ContenutoMessaggio = ContenutoMessaggio & Language("reportprogrammazioneproduzione")
            Else
                ContenutoMessaggio = ContenutoMessaggio & "reportprogrammazioneproduzione"
            End If
            ContenutoMessaggio = ContenutoMessaggio & " - "
            If Language.ContainsKey("riservatoeconfidenziale") Then
                ContenutoMessaggio = ContenutoMessaggio & Language("riservatoeconfidenziale")
            Else
                ContenutoMessaggio = ContenutoMessaggio & "Riservato e confidenziale"
            End If
            ContenutoMessaggio = ContenutoMessaggio & " - "
            If Language.ContainsKey("stampadel") Then
                ContenutoMessaggio = ContenutoMessaggio & Language("stampadel")
            Else
                ContenutoMessaggio = ContenutoMessaggio & "Stampa del"
            End If
            ' Date.Now is read once for the date and again for the time, each with a fixed pattern
            ' independent of the culture.
            ContenutoMessaggio = ContenutoMessaggio & " " & Date.Now.ToString("dd/MM/yyyy") & " "
            If Language.ContainsKey("ora") Then
                ContenutoMessaggio = ContenutoMessaggio & Language("ora")
            Else
                ContenutoMessaggio = ContenutoMessaggio & "ora"
            End If
            ContenutoMessaggio = ContenutoMessaggio & ": " & Date.Now.ToString("HH:mm")
            Text.AddContent(ContenutoMessaggio)

            ' Numbering is set on the section, not on the footer; the report library fills {0} and
            ' {1} in the template, whose text is not translated. SkipFirst False keeps the first
            ' page numbered as well.
            Dim PageNumbering As New Section.PageNumbering
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = Stile
            PageNumbering.OffsetY = 10
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header of height 60 repeated on every page, with the title at x 200, y 20, then has
    ''' PDF_Header_Intestazione add the plant, period and author lines at y 40 in the same header.
    ''' Errors are logged and swallowed, so a failure here still yields a report with no header or a
    ''' partial one.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As Odbc.OdbcConnection,
                           ByRef Section As Section.ISection,
                           ByVal Impianto As String,
                           ByVal Mese As String,
                           ByVal Anno As String)
        Try
            Dim StileTitolo As New Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Italic is set on the font after the style is built, so the title ends up bold and
            ' italic.
            StileTitolo.Font.Italic = True

            Dim StileSubTitolo As New Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileSpazio As New Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim Header As Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            Dim Text As IText = Header.AddText(200, 20)
            Text.Style = StileTitolo
            Text.Alignment = TextAlignment.Left

            If Language.ContainsKey("reportprogrammazioneproduzione") Then
                Text.AddContent(Language("reportprogrammazioneproduzione"))
            Else
                Text.AddContent("reportprogrammazioneproduzione")
            End If

            ' Called last so that its text block is added to this same Header object below the
            ' title.
            PDF_Header_Intestazione(DBData, Section, Header, Impianto, Mese, Anno)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes two lines in 8-point text: the plant label and code with the month label and year,
    ''' then the simulation label with the current date and time and the name of the logged-in user.
    ''' The name comes from a lookup on Login.DBString, a different connection string from the one
    ''' behind DBData.
    ''' </summary>
    Public Sub PDF_Header_Intestazione(ByRef DBData As Odbc.OdbcConnection,
                                       ByRef Section As Section.ISection,
                                       ByRef Header As Section.IHeader,
                                       ByVal Impianto As String,
                                       ByVal Mese As String,
                                       ByVal Anno As String)
        Try
            Dim StileTitolo As New Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileTitolo.Font.Italic = True

            Dim StileSubTitolo As New Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileSpazio As New Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim StileContenuto As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Title As IText = Header.AddText(200, 40)
            Title.Style = StileContenuto
            Title.Alignment = TextAlignment.Left

            If Language.ContainsKey("impianto") Then
                Title.AddContent(Language("impianto"))
            Else
                Title.AddContent("impianto")
            End If
            ' Spaces on both sides keep the plant code apart from the labels around it; an empty
            ' Impianto leaves two spaces.
            Title.AddContent(" " & Impianto & " ")
            ' The month label key is zero-padded, so "3" and "03" both look up "mese03". A
            ' missing key prints the key itself.
            If Language.ContainsKey("mese" & Mese.PadLeft(2, "0")) Then
                Title.AddContent(Language("mese" & Mese.PadLeft(2, "0")))
            Else
                Title.AddContent("mese" & Mese.PadLeft(2, "0"))
            End If
            Title.AddContent(" " & Anno)
            Title.AddContent(Environment.NewLine)
            If Language.ContainsKey("simulazione") Then
                Title.AddContent(Language("simulazione"))
            Else
                Title.AddContent("simulazione")
            End If
            ' This timestamp puts a dot between hours and minutes, unlike the colon in the footer.
            Title.AddContent(" " & Date.Now.ToString("dd/MM/yyyy HH.mm") & " ")
            If Language.ContainsKey("dallutente") Then
                Title.AddContent(Language("dallutente"))
            Else
                Title.AddContent("dallutente")
            End If
            ' Reads an_utenti where CODICE equals the login user and returns NOME and COGNOME
            ' joined by a space. ToString is called on the result, so a Nothing result throws
            ' before AddContent, is logged, and the line ends after the "dallutente" label.
            Title.AddContent(" " & Utility.GetCodeValue(Login.DBString, "an_utenti", Login.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "").ToString)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an outer table with one full-width cell holding the grid table, checks the requested
    ''' month and loads the year's holidays, then has PDF_Body_Header add the weekday header and
    ''' PDF_Body_Mese fill the weeks. Any failure is logged and leaves the body empty or partial
    ''' while the rest of the PDF is still published.
    ''' </summary>
    Public Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection,
                        ByRef Container As IContainer,
                        BrushHeader As Siberix.Graphics.SolidColorBrush,
                        ByVal Impianto As String,
                        ByVal Mese As String,
                        ByVal Anno As String)
        Try
            Dim StileCorpoBold As New Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileCorpo As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileCorpoSmall As New Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' The outer table only supplies spacing around the grid; every row is added to the
            ' nested Table created in its single cell.
            Dim TablePrincipale As Table.ITable = Container.AddTable()
            TablePrincipale.Spacings.Vertical = 10
            TablePrincipale.Spacings.Horizontal = 15

            Dim Row As Table.IRow = TablePrincipale.AddRow()
            Dim Cell As Table.ICell = Row.AddCell()
            Cell.Width = New RelativeWidth(100)
            Dim Table As Table.ITable = Cell.AddTable()

            Dim o_SimulazioneProgProd As Object = FunzioniOrdiniProduzione.RecuperaSimulazioneProgProd(DBData, 1)
            Dim SimulazioneProgProd As SimulazioneProgProd
            If o_SimulazioneProgProd Is Nothing Then
                SimulazioneProgProd = New SimulazioneProgProd
            Else
                SimulazioneProgProd = DirectCast(o_SimulazioneProgProd, SimulazioneProgProd)
            End If

            Dim Giorno As Integer = 1
            ' Anno, the zero-padded Mese and day "01" form an eight-character yyyyMMdd string:
            ' Mese "3" becomes "03", giving Anno followed by "0301". A month or year that does not
            ' parse makes ParseExact throw, which skips the whole grid.
            Dim DataPrimo As Date = Date.ParseExact(Anno & Mese.ToString.PadLeft(2, "0") & Giorno.ToString.PadLeft(2, "0"), "yyyyMMdd", New Globalization.DateTimeFormatInfo)

            Dim ListaFestivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(DBData, Anno)
            ' Nothing means the holiday lookup failed; the thrown message is a text id, and the
            ' body is abandoned after logging. The list is for Anno only and is reused for every
            ' grid day, including days of the adjacent months.
            If ListaFestivita Is Nothing Then Throw New Exception("er_RecuperaFestivitaCalendario")

            Dim GiorniMese As Integer = Date.DaysInMonth(DataPrimo.Year, DataPrimo.Month)

            Dim PrimoDaStampare As Date = Date.ParseExact(DataPrimo.Year & DataPrimo.Month.ToString.PadLeft(2, "0") & "01", "yyyyMMdd", New Globalization.DateTimeFormatInfo)

            Dim DataInizioSettimana As Date
            Select Case PrimoDaStampare.DayOfWeek
                Case DayOfWeek.Sunday
                    DataInizioSettimana = PrimoDaStampare.AddDays(-6)
                Case Else
                    DataInizioSettimana = PrimoDaStampare.AddDays(-(Integer.Parse(PrimoDaStampare.DayOfWeek) - 1))
            End Select

            ' Added before any week row so the weekday labels sit in the grid's repeated header.
            PDF_Body_Header(Table, BrushHeader, Impianto, Mese)

            PDF_Body_Mese(DBData, Table, Impianto, DataPrimo, ListaFestivita)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeated header to the grid table with one nested row of eight columns: a week column
    ''' of relative width 2 and seven weekday columns of 14 each, 2 + 7×14 = 100. These widths must
    ''' match the week rows in PDF_Body_Mese or the labels will not line up with the day cells.
    ''' </summary>
    Private Sub PDF_Body_Header(ByRef TablePrincipale As Table.ITable,
                                BrushHeader As Siberix.Graphics.SolidColorBrush,
                                ByVal Impianto As String,
                                ByVal Mese As String)
        Try
            Dim StileCorpoSmall As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Repeat makes the weekday labels appear again at the top of each page the grid spans.
            TablePrincipale.Header.Repeat = True

            Dim Cell As Table.ICell = TablePrincipale.Header.AddCell()

            Dim Table As Table.ITable = Cell.AddTable()

            Dim Row As Table.IRow = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(2)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Dim Text As IText = Cell.AddText()
            Text.Style = StileCorpoSmall
            ' Every cell below follows this pattern with only the width and key changing; a
            ' missing key prints the key itself, such as "lunedi".
            If Language.ContainsKey("sett") Then
                Text.AddContent(Language("sett"))
            Else
                Text.AddContent("sett")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("lunedi") Then
                Text.AddContent(Language("lunedi"))
            Else
                Text.AddContent("lunedi")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("martedi") Then
                Text.AddContent(Language("martedi"))
            Else
                Text.AddContent("martedi")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("mercoledi") Then
                Text.AddContent(Language("mercoledi"))
            Else
                Text.AddContent("mercoledi")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("giovedi") Then
                Text.AddContent(Language("giovedi"))
            Else
                Text.AddContent("giovedi")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("venerdi") Then
                Text.AddContent(Language("venerdi"))
            Else
                Text.AddContent("venerdi")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("sabato") Then
                Text.AddContent(Language("sabato"))
            Else
                Text.AddContent("sabato")
            End If

            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Left
            Text = Cell.AddText()
            Text.Style = StileCorpoSmall
            If Language.ContainsKey("domenica") Then
                Text.AddContent(Language("domenica"))
            Else
                Text.AddContent("domenica")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Draws six week rows starting on the Monday on or before the 1st, so 42 days are shown
    ''' whatever the month, then a spacer row and two label-and-totals row pairs for done and
    ''' remaining hours. The totals are filled as a side effect of the 42 calls to
    ''' PDF_Body_Mese_Giorno, which receive the two SortedLists and the two month totals ByRef.
    ''' </summary>
    Private Sub PDF_Body_Mese(ByRef DBData As Odbc.OdbcConnection,
                              ByRef Table As Table.ITable,
                              ByVal Impianto As String,
                              ByVal DataSelezionata As Date,
                              ByVal ListaFestivita As ArrayList)

        Try
            Dim ColorBrushPrimoDelMese As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim ColorBrushAltroMese As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)

            Dim StileCorpo As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileFont7 As New Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Gray)
            Dim StileColorato As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Gray)
            Dim StileFont6 As New Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' Keyed by the week number from Utility.WeekOfYear with the summed hours as value;
            ' SortedList keeps keys in numeric order, not grid order.
            Dim HashTotSettimanaEffettuate As New SortedList
            Dim HashTotSettimanaResidue As New SortedList
            Dim TotMeseEffettuate As Decimal = 0
            Dim TotMeseResidue As Decimal = 0

            Dim GiorniMese As Integer = Date.DaysInMonth(DataSelezionata.Year, DataSelezionata.Month)

            ' DataSelezionata is already the 1st, so this yields the same day; it is the start for
            ' the first Monday and the month reference for each day cell.
            Dim PrimoDaStampare As Date = Date.ParseExact(DataSelezionata.Year & DataSelezionata.Month.ToString.PadLeft(2, "0") & "01", "yyyyMMdd", New Globalization.DateTimeFormatInfo)

            Dim ListaIDGiorni As String = ""
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As IText
            'Ciclo di ogni settimana del mese "DataSelezionata"
            Dim NonPrimaSettimana As Boolean = True
            Dim DataInizioSettimana As Date
            Dim PrimoLunedi As Date
            ' Six rows cover the widest case: a 31-day month starting on Sunday touches six Monday
            ' weeks. A 28-day month starting on Monday fills four, and the last two rows show days
            ' of the next month.
            For i As Integer = 1 To 6
                ' True only on the first pass; later rows reuse DataInizioSettimana as left by the
                ' day calls. DayOfWeek counts Sunday as 0, so a Sunday steps back 6 days and any
                ' other day steps back its number minus 1: a Wednesday (3) goes back 2 days to
                ' Monday.
                If NonPrimaSettimana Then
                    Select Case PrimoDaStampare.DayOfWeek
                        Case DayOfWeek.Sunday
                            DataInizioSettimana = PrimoDaStampare.AddDays(-6)
                        Case Else
                            DataInizioSettimana = PrimoDaStampare.AddDays(-(Integer.Parse(PrimoDaStampare.DayOfWeek) - 1))
                    End Select
                    ' Keeps the grid's first Monday for ordering the weekly totals after the loop.
                    PrimoLunedi = DataInizioSettimana
                    NonPrimaSettimana = False
                End If
                'Ciclo di ogni giorno della settimana
                Row = Table.AddRow()

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(2)
                Cell.Alignment.Vertical = Alignment.Middle
                Cell.Alignment.Horizontal = Alignment.Right
                Text = Cell.AddText()
                Text.Style = StileColorato
                ' Taken from the row's Monday, before the seven day calls move the date on.
                Text.AddContent(Utility.WeekOfYear(DataInizioSettimana))

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                ' Each call draws one day and moves DataInizioSettimana one day on through the
                ' ByRef date, so these seven calls cover Monday to Sunday and leave it on the next
                ' Monday for the following row.
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)

                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Alignment.Vertical = Alignment.Top
                Cell.Alignment.Horizontal = Alignment.Left
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                ' Only the Sunday cell gets a right border, closing the row's grid lines.
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Gray)
                Me.PDF_Body_Mese_Giorno(DBData, Cell, DataInizioSettimana, PrimoDaStampare, ListaFestivita, ListaIDGiorni, Impianto, HashTotSettimanaEffettuate, HashTotSettimanaResidue, TotMeseEffettuate, TotMeseResidue)
            Next
            'Rimuovo l'ultima virgola
            If ListaIDGiorni.EndsWith(",") Then ListaIDGiorni = ListaIDGiorni.Remove(ListaIDGiorni.Length - 1, 1)

            ' Spacer row with the same 2 + 7×14 widths as the week rows; the Monday cell has no
            ' left border.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(2)
            Cell.Paddings.All = 1
            Text = Cell.AddText()
            Text.Style = StileColorato
            Text.AddContent(Environment.NewLine)
            For i As Integer = 1 To 7
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Paddings.All = 1
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Gray)
                If i > 1 Then
                    Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                End If
                Text = Cell.AddText()
                Text.Style = StileColorato
                Text.AddContent(Environment.NewLine)
            Next
            'Ore effettuate settimana
            Row = Table.AddRow()
            ' The label cell is 16 wide, covering the week column and the Monday column, followed
            ' by six blank bordered cells: 16 + 6×14 = 100.
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(16)
            Cell.Paddings.All = 1
            Text = Cell.AddText()
            Text.Style = StileColorato
            If Language.ContainsKey("oreeffettuate") Then
                Text.AddContent(Language("oreeffettuate"))
            Else
                Text.AddContent("Ore effettuate")
            End If
            For i As Integer = 1 To 6
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Paddings.All = 1
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Text = Cell.AddText()
                Text.Style = StileColorato
                Text.AddContent(" ")
            Next

            Dim Testo As String = ""

            ' The grid's weeks in the order of its rows, one Monday after another: across a year
            ' end, week 52 or 53 comes before week 1.
            Dim OrdineSettimane As New ArrayList
            ' Offsets 0 to 35 are the six grid Mondays. A week is listed only if at least one of
            ' its days got as far as adding its key, which happens after the load lookup; if every
            ' day of a row failed before that, the week drops out of both totals rows.
            For g As Integer = 0 To 35 Step 7
                If HashTotSettimanaEffettuate.ContainsKey(Utility.WeekOfYear(PrimoLunedi.AddDays(g))) Then OrdineSettimane.Add(Utility.WeekOfYear(PrimoLunedi.AddDays(g)))
            Next

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(2)
            Cell.Paddings.Top = 1
            Cell.Alignment.Vertical = Alignment.Top
            Dim PrimaVolta As Boolean = False
            ' There is one cell per grid week, in the order of the grid's rows. With six grid
            ' weeks the row width is 2 + 6×14 + 14 for the month total = 100, matching the
            ' grid. PrimaVolta is False only for the first week, so that cell has no left
            ' border.
            For Each Settimana As Integer In OrdineSettimane
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Alignment.Top
                If PrimaVolta Then
                    Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                End If
                Text = Cell.AddText()
                Text.Style = StileColorato
                Text.Alignment.Horizontal = Alignment.Center
                If Language.ContainsKey("settimana") Then
                    Testo = Language("settimana")
                Else
                    Testo = "Sett."
                End If
                ' The boxed total is turned into text and parsed back to Decimal, then N2 prints
                ' two decimals with the current culture's separators, so 12.5 hours show as 12.50
                ' where the culture uses a dot.
                Testo = Testo & " " & Settimana & Environment.NewLine & Decimal.Parse(HashTotSettimanaEffettuate(Settimana)).ToString("N2")

                Text.AddContent(Testo)
                PrimaVolta = True
            Next
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Right
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
            Text = Cell.AddText()
            Text.Style = StileColorato
            Text.Alignment.Horizontal = Alignment.Center
            If Language.ContainsKey("totmese") Then
                Testo = Language("totmese")
            Else
                Testo = "Tot mese"
            End If
            ' Counts only days inside the selected month, so it can be smaller than the sum of the
            ' weekly cells.
            Testo = Testo & Environment.NewLine & Decimal.Parse(TotMeseEffettuate).ToString("N2")
            Text.AddContent(Testo)

            'Ore residue settimana
            Row = Table.AddRow()
            ' Same layout as the done-hours label row, so the two blocks line up.
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(16)
            Cell.Paddings.All = 1
            Text = Cell.AddText()
            Text.Style = StileColorato
            If Language.ContainsKey("oreresidue") Then
                Text.AddContent(Language("oreresidue"))
            Else
                Text.AddContent("Ore residue")
            End If
            For i As Integer = 1 To 6
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Paddings.All = 1
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                Text = Cell.AddText()
                Text.Style = StileColorato
                Text.AddContent(" ")
            Next

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(2)
            Cell.Paddings.Top = 1
            Cell.Alignment.Vertical = Alignment.Top
            ' Reset so the first week cell of the remaining-hours row again has no left border.
            PrimaVolta = False
            For Each Settimana As Integer In OrdineSettimane
                Cell = Row.AddCell()
                Cell.Width = New RelativeWidth(14)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Alignment.Vertical = Alignment.Top
                If PrimaVolta Then
                    Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
                End If
                Text = Cell.AddText()
                Text.Style = StileColorato
                Text.Alignment.Horizontal = Alignment.Center
                If Language.ContainsKey("settimana") Then
                    Testo = Language("settimana")
                Else
                    Testo = "Sett."
                End If
                ' Same week order as the done-hours row, so the two totals rows line up column by
                ' column.
                Testo = Testo & " " & Settimana & Environment.NewLine & Decimal.Parse(HashTotSettimanaResidue(Settimana)).ToString("N2")

                Text.AddContent(Testo)
                PrimaVolta = True
            Next
            Cell = Row.AddCell()
            Cell.Width = New RelativeWidth(14)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Cell.Alignment.Horizontal = Alignment.Right
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Gray)
            Text = Cell.AddText()
            Text.Style = StileColorato
            Text.Alignment.Horizontal = Alignment.Center
            If Language.ContainsKey("totmese") Then
                Testo = Language("totmese")
            Else
                Testo = "Tot mese"
            End If
            Testo = Testo & Environment.NewLine & Decimal.Parse(TotMeseResidue).ToString("N2")
            Text.AddContent(Testo)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Fills one day cell: picks its background from the day's load against its working hours, the
    ''' day type and today's date, writes the day number and hours, then one row per load entry, and
    ''' adds the entry hours to the running totals. The date, the SortedLists and the month totals
    ''' are ByRef so the caller's state carries from one call to the next; PrimoDelMese only decides
    ''' whether the day counts for the selected month.
    ''' </summary>
    Private Sub PDF_Body_Mese_Giorno(ByRef DBData As Odbc.OdbcConnection,
                                     ByRef CellPrincipale As Table.ICell,
                                     ByRef DataGiorno As Date,
                                     ByVal PrimoDelMese As Date,
                                     ByVal ListaFestivita As ArrayList,
                                     ByRef ListaIDGiorni As String,
                                     ByVal Impianto As String,
                                     ByRef HashTotSettimanaEffettuate As SortedList,
                                     ByRef HashTotSettimanaResidue As SortedList,
                                     ByRef TotMeseEffettuate As Decimal,
                                     ByRef TotMeseResidue As Decimal)
        Try
            Dim ColorBrushBianco As New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.White)
            Dim ColorBrushBiancoPeso As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(233, 233, 233))

            Dim ColorBrushSelect As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(190, 181, 204))
            Dim ColorBrushFestivita As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(147, 222, 255))
            Dim ColorBrushReperibilita As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(174, 255, 174))
            Dim ColorBrushSuperato As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(245, 139, 173))
            Dim ColorBrushResiduo As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(246, 243, 141))
            Dim ColorBrushEffettuato As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(122, 219, 108))
            Dim ColorBrushPianificato As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(98, 148, 255))
            Dim ColorBrushNonPianificato As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(245, 51, 51))
            Dim ColorBrushPianificazione As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(85, 85, 85))

            Dim StileCorpo As New Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim StileCorpoSmall As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileCorpoXSmall As New Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim StileCorpoSmallWhite As New Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.White)
            Dim StileCorpoXSmallWhite As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.White)
            Dim StileCorpoXXSmallWhite As New Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.White)

            Dim StileFont8 As New Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Gray)
            Dim StileFont7 As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Gray)
            Dim StileFont6 As New Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Gray)


            ' Load entries for this plant and day, keyed by the date as yyyyMMdd. An empty list
            ' gives a total of 0; a Nothing list makes For Each throw, which is logged, and the
            ' date still advances.
            Dim o_CaricoProduzione As ArrayList = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneSimulatoImpianto(DBData, Impianto, DataGiorno.ToString("yyyyMMdd"))
            Dim CaricoProd As CaricoProduzione
            Dim TempoTotaleCarico As Decimal = 0
            For Each CaricoProd In o_CaricoProduzione
                TempoTotaleCarico = TempoTotaleCarico + CaricoProd.TempoTotale
            Next

            ' Both lists get a 0 entry for the week before any hours are added, so later reads
            ' never miss and a week with no load still shows 0.00.
            Dim IDSettimana As Integer = Me.Utility.WeekOfYear(DataGiorno)

            If Not HashTotSettimanaEffettuate.ContainsKey(IDSettimana) Then HashTotSettimanaEffettuate.Add(IDSettimana, 0)
            If Not HashTotSettimanaResidue.ContainsKey(IDSettimana) Then HashTotSettimanaResidue.Add(IDSettimana, 0)

            ' The day type starts as a working day. A production-calendar record for this day and
            ' plant (Chiave above 0) decides it; otherwise the holiday list is scanned and the
            ' first match wins.
            Dim TipoGiorno As PWKernel.FunzioniCalendario.TipoGiornoCalendario = PWKernel.FunzioniCalendario.TipoGiornoCalendario.LAVORATIVO
            Dim RecuperaGiorno As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBData, DataGiorno.ToString("yyyyMMdd"), Impianto)
            If RecuperaGiorno.Chiave > 0 Then
                TipoGiorno = RecuperaGiorno.TipoGiorno
            Else
                Dim Festivita As PWKernel.FunzioniCalendario.Festivita
                For Each Festivita In ListaFestivita
                    ' NonSpecificato entries match by day and month only, so they recur every
                    ' year. Other entries must match the full yyyyMMdd date, and only Festivita
                    ' and Reperibilita change the day type; a dated entry of another type is
                    ' passed over and the scan continues.
                    If Festivita.Tipo = PWKernel.FunzioniCalendario.TipoFestivita.NonSpecificato Then
                        If DataGiorno.Day = Festivita.Giorno AndAlso DataGiorno.Month = Festivita.Mese Then
                            TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.FESTIVO
                            Exit For
                        End If
                    Else
                        If Festivita.Data = DataGiorno.ToString("yyyyMMdd") Then
                            If Festivita.Tipo = PWKernel.FunzioniCalendario.TipoFestivita.Festivita Then
                                TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.FESTIVO
                                Exit For
                            ElseIf Festivita.Tipo = PWKernel.FunzioniCalendario.TipoFestivita.Reperibilita Then
                                TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.REPERIBILITA
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            CellPrincipale.Alignment.Vertical = Alignment.Top
            ' Checked in order, first match wins. Overloaded: a plant is given, the day is today
            ' or later, and either there is load on a day the calendar record marks as not
            ' working, or load exceeds working hours by at least 0.3: with 8 working hours, 8.5
            ' hours of load qualifies and 8.2 does not. This test reads the calendar record's
            ' TipoGiorno, not the one from the holiday list. The yyyyMMdd strings compare
            ' correctly as text because they have fixed width.
            If Impianto <> "" AndAlso
              ((TempoTotaleCarico > 0 AndAlso RecuperaGiorno.TipoGiorno <> PWKernel.FunzioniCalendario.TipoGiornoCalendario.LAVORATIVO) OrElse (TempoTotaleCarico - RecuperaGiorno.OreLavorative >= 0.3)) AndAlso
              DataGiorno.ToString("yyyyMMdd") >= Date.Now.ToString("yyyyMMdd") Then
                CellPrincipale.Background.Brush = ColorBrushSuperato
            ElseIf Impianto <> "" AndAlso
                   (RecuperaGiorno.Data > Date.Now.ToString("yyyyMMdd") AndAlso
                    RecuperaGiorno.TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.LAVORATIVO) AndAlso
                   (RecuperaGiorno.OreLavorative - TempoTotaleCarico >= 0.3) Then
                ' Spare capacity: the calendar record's date is strictly after today, so today
                ' never qualifies; the day must be a working day with at least 0.3 hours free: 8
                ' working hours with 6 of load leaves 2 and qualifies.
                CellPrincipale.Background.Brush = ColorBrushResiduo
            ElseIf DataGiorno.ToString("yyyyMMdd") = Date.Now.ToString("yyyyMMdd") Then
                ' Today is highlighted only when neither load colour applied.
                CellPrincipale.Background.Brush = ColorBrushSelect
            ElseIf TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.FESTIVO Then
                CellPrincipale.Background.Brush = ColorBrushFestivita
            ElseIf TipoGiorno = PWKernel.FunzioniCalendario.TipoGiornoCalendario.REPERIBILITA Then
                CellPrincipale.Background.Brush = ColorBrushReperibilita
            Else
                ' Plain days of the selected month get one fill and days of the adjacent months
                ' another, so the spill-over days stand apart.
                If DataGiorno.Month = PrimoDelMese.Month Then
                    CellPrincipale.Background.Brush = ColorBrushBianco
                Else
                    CellPrincipale.Background.Brush = ColorBrushBiancoPeso
                End If
            End If

            ' The day's content goes into a table nested in the cell: a first row with the day
            ' number and working hours, then one row per load entry.
            Dim TablePrincipale As Table.ITable = CellPrincipale.AddTable

            Dim Row As Table.IRow = TablePrincipale.AddRow()
            Dim Cell As Table.ICell = Row.AddCell()
            Cell.Paddings.All = 1
            Cell.Spacings.All = 1
            Dim Text As IText = Cell.AddText()
            Text.Style = StileFont7
            Text.AddContent(DataGiorno.Day.ToString)

            Cell = Row.AddCell()
            Cell.Paddings.All = 1
            Cell.Spacings.All = 1
            ' Hours are shown only when the day has working hours, as in "8h "; a day with 0 hours
            ' shows just its number.
            If RecuperaGiorno.OreLavorative > 0 Then
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Right
                Text.Style = StileFont6
                Text.AddContent(RecuperaGiorno.OreLavorative & "h ")
            End If


            Dim ColBrush As Siberix.Graphics.Brush
            For Each CaricoProd In o_CaricoProduzione
                ' Each entry is joined to its production order for its label. A missing order
                ' throws, which is logged and drops this and the remaining entries of the day,
                ' together with their hours in the totals, while the date still advances.
                Dim Ordine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CaricoProd.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                If Not (Ordine.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                ' Impegnato entries take the ColorBrushPianificazione fill and Sviluppato entries
                ' the ColorBrushPianificato fill; any other type keeps ColorBrushNonPianificato.
                ColBrush = ColorBrushNonPianificato

                If CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Impegnato Then
                    ColBrush = ColorBrushPianificazione
                ElseIf CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Pianificazione Then
                    ColBrush = ColorBrushEffettuato
                ElseIf CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Sviluppato Then
                    ColBrush = ColorBrushPianificato
                End If

                Row = TablePrincipale.AddRow()
                Cell = Row.AddCell()

                ' Spacing joins an entry spanning several days into one bar: Pianificazione uses
                ' the phase start and end, other types the programmed start and end. A day
                ' strictly inside the range gets no side spacing, the last day 5 on the right, the
                ' first day 5 on the left, and a single-day entry 5 on both, so over three days
                ' the cells get left 5, none, right 5.
                If CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Pianificazione Then
                    If CaricoProd.Data > CaricoProd.DataInizioFase AndAlso CaricoProd.Data < CaricoProd.DataFineFase Then
                        Cell.Spacings.Right = 0
                        Cell.Spacings.Left = 0
                    ElseIf CaricoProd.Data > CaricoProd.DataInizioFase AndAlso CaricoProd.Data = CaricoProd.DataFineFase Then
                        Cell.Spacings.Right = 5
                    ElseIf CaricoProd.Data < CaricoProd.DataFineFase AndAlso CaricoProd.Data = CaricoProd.DataInizioFase Then
                        Cell.Spacings.Left = 5
                    Else
                        Cell.Spacings.Right = 5
                        Cell.Spacings.Left = 5
                    End If
                Else
                    If CaricoProd.Data > CaricoProd.DataInizioProgr AndAlso CaricoProd.Data < CaricoProd.DataFineProgr Then
                        Cell.Spacings.Right = 0
                        Cell.Spacings.Left = 0
                    ElseIf CaricoProd.Data > CaricoProd.DataInizioProgr AndAlso CaricoProd.Data = CaricoProd.DataFineProgr Then
                        Cell.Spacings.Right = 5
                    ElseIf CaricoProd.Data < CaricoProd.DataFineProgr AndAlso CaricoProd.Data = CaricoProd.DataInizioProgr Then
                        Cell.Spacings.Left = 5
                    Else
                        Cell.Spacings.Right = 5
                        Cell.Spacings.Left = 5
                    End If
                End If

                'Salvo le ore per settimana
                If CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Impegnato Then
                    ' Impegnato (recorded, OR) rows count as done hours and every other type as remaining.
                    ' Weekly totals take every day shown, including days of adjacent months,
                    ' while month totals take only days of the selected month. If the 1st is a
                    ' Wednesday, Monday's and Tuesday's load enter the first week's total but
                    ' not the month's.
                    HashTotSettimanaEffettuate(IDSettimana) = HashTotSettimanaEffettuate(IDSettimana) + CaricoProd.TempoTotale
                    'Calcolo il totale ore effettuate nel mese
                    If DataGiorno.Month = PrimoDelMese.Month Then
                        TotMeseEffettuate = TotMeseEffettuate + CaricoProd.TempoTotale
                    End If
                Else
                    HashTotSettimanaResidue(IDSettimana) = HashTotSettimanaResidue(IDSettimana) + CaricoProd.TempoTotale
                    'Calcolo il totale ore residue nel mese
                    If DataGiorno.Month = PrimoDelMese.Month Then
                        TotMeseResidue = TotMeseResidue + CaricoProd.TempoTotale
                    End If
                End If

                ' Pianificazione entries are drawn with a grey border and grey text on the day's
                ' background; other entries get the coloured fill with white text.
                Row.Spacings.Top = 3
                Row.Spacings.Bottom = 3
                If CaricoProd.TipoRiga = TipoRigaCaricoProduzione.Pianificazione Then
                    Cell.Borders.All = New Border(Siberix.Graphics.Pens.Gray)
                    Text = Cell.AddText()
                    Text.Style = StileFont7
                Else
                    Cell.Background.Brush = ColBrush
                    Text = Cell.AddText()
                    Text.Style = StileCorpoXSmallWhite
                End If
                Text.Alignment.Horizontal = Alignment.Center

                ' The product code is shown when CALENDARIOPERPRODOTTO reads as True, otherwise
                ' the order number. Text other than True or False in any case makes Boolean.Parse
                ' throw and ends the day's drawing.
                If ListaParametri.ContainsKey("CALENDARIOPERPRODOTTO") AndAlso
                   ListaParametri.Item("CALENDARIOPERPRODOTTO") <> "" AndAlso
                   Boolean.Parse(ListaParametri.Item("CALENDARIOPERPRODOTTO")) Then
                    Text.AddContent(Ordine.CodiceProdotto)
                Else
                    Text.AddContent(Ordine.NumeroOrdine)
                End If

                ' Non-Impegnato entries with no time, or with more time than the day's working
                ' hours, are marked with **A** and aligned right: with 8 working hours a 9-hour
                ' entry is marked, and on a day with 0 working hours every entry with time is
                ' marked.
                If ((CaricoProd.TempoTotale = 0 OrElse CaricoProd.TempoTotale > RecuperaGiorno.OreLavorative) AndAlso CaricoProd.TipoRiga <> TipoRigaCaricoProduzione.Impegnato) Then
                    Text.Alignment.Horizontal = Alignment.Right
                    Text.AddContent("          **A**")
                End If
            Next

            ' Blank rows keep day cells from collapsing: an empty day gets four, a day with one or
            ' two entries gets two, three or more get none. An empty day and a two-entry day thus
            ' both have four rows below the date, a one-entry day three.
            If o_CaricoProduzione.Count <= 2 Then
                Row = TablePrincipale.AddRow()
                Cell = Row.AddCell()

                Text = Cell.AddText()
                Text.AddContent(" ")

                Row = TablePrincipale.AddRow()
                Cell = Row.AddCell()

                Text = Cell.AddText()
                Text.AddContent(" ")

                If o_CaricoProduzione.Count = 0 Then
                    Row = TablePrincipale.AddRow()
                    Cell = Row.AddCell()

                    Text = Cell.AddText()
                    Text.AddContent(" ")

                    Row = TablePrincipale.AddRow()
                    Cell = Row.AddCell()

                    Text = Cell.AddText()
                    Text.AddContent(" ")
                End If
            End If


        Catch ex As Exception
            ' Logged and not rethrown, so a failing day leaves its cell partial and the grid
            ' carries on with the next day.
            Utility.LogRecord(ex, "PWNET")
        Finally
            ' The caller never advances its own date, so the next cell's day is set here also
            ' when this cell failed.
            DataGiorno = DataGiorno.AddDays(1)
        End Try
    End Sub

End Class
