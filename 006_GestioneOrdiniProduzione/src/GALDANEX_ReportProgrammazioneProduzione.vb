' Builds a landscape A4 production-scheduling PDF for a plant, month and year with Siberix.Report.
' StampaReportPDF opens one ODBC connection from the login's company database string and passes it
' to PDF. PDF creates a single section, adds the header and footer, then fills a data container
' through the ST_ReportProgrammazioneProduzione instance and publishes the file. Header and footer
' labels come from the language dictionary, and fall back to fixed text when a key is missing. The
' constructor must run first, because every later method relies on the Utility, Language and
' StandardReport objects it creates.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text

Public Class GALDANEX_ReportProgrammazioneProduzione
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Loaded once in the constructor. Every lookup in this class uses a lowercase key and checks
    ''' ContainsKey before reading.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)

    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    Private FunzioniRichieste As PWKernel.FunzioniRichieste

    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Draws part of the header and the whole body. It is built with the same login, lists and
    ''' dictionary path as this class.
    ''' </summary>
    Private StandardReport As ST_ReportProgrammazioneProduzione

    'Report
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue
        ' Defaults to 0. A blank or Nothing value in either list leaves the current value
        ' unchanged.
        NumeroDecimali = 0
        If ListaParametri.ContainsKey("NUMERODECIMALI") Then
            If (ListaParametri("NUMERODECIMALI") Is Nothing OrElse ListaParametri("NUMERODECIMALI").Trim = "") = False Then
                ' Integer.Parse throws on non-integer text such as "2,5", and that exception
                ' leaves the constructor.
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
        End If
        ' ListaFunzioni is read after ListaParametri, so it wins. For example, parameters "2" and
        ' functions "3" give 3.
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") Then
            If (ListaFunzioni("NUMERODECIMALI") Is Nothing OrElse ListaFunzioni("NUMERODECIMALI").Trim = "") = False Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
        End If
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        ' The dictionary is chosen by the lowercased login language and the "report" group.
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")

        StandardReport = New ST_ReportProgrammazioneProduzione(Login, ListaParametri, ListaFunzioni, IndirizzoDictionary)
    End Sub

    ''' <summary>
    ''' Returns the path of a temporary PDF, or Nothing when opening the connection, building
    ''' the path or writing the report throws. The connection is opened here and passed to both the header and the
    ''' body.
    ''' </summary>
    Public Function StampaReportPDF(ByVal Impianto As String, ByVal Mese As String, ByVal Anno As String) As String
        ' Created outside the Try so that the Finally block can still check its state.
        Dim DBdata As New OdbcConnection()
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Filename As String
            ' The file name is fixed, so every call writes to the same path inside the temporary
            ' folder.
            Filename = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathTemporanei, "GENERIC", "", "", 0, "") & "ReportAnalisiMaterialiInEntrata.pdf"

            Call PDF(DBdata, Filename, Impianto, Mese, Anno)

            ' Closed on success. The Finally block closes it again only when an exception left it
            ' open.
            DBdata.Close()

            Return Filename
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")

            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Private Sub PDF(ByRef DBData As OdbcConnection, ByVal IndirizzoFile As String, ByVal Impianto As String, ByVal Mese As String, ByVal Anno As String)
        Try
            Dim Report As New Siberix.Report.Report
            Dim Section As ISection

            ''''''''''''''''''''''''''''''''
            ' Standard Size
            ''''''''''''''''''''''''''''''''

            Section = Report.AddSection

            ' Pagine A4, Portrait default
            Section.PageSize = PageSizes.A4
            ' Landscape makes the long A4 side horizontal. The header places text at fixed X
            ' offsets of up to 750.
            Section.PageOrientation = PageOrientation.Landscape

            ''''''''''''''''''''''''''''''''
            ' Intestazione
            ''''''''''''''''''''''''''''''''

            Call PDF_Header(DBData, Section, Impianto, Mese, Anno)


            ''''''''''''''''''''''''''''''''
            ' Footer
            ''''''''''''''''''''''''''''''''

            Call PDF_Footer(Section)

            ''''''''''''''''''''''''''''''''
            ' Contenuto Report
            ''''''''''''''''''''''''''''''''

            Dim ContainerTest As IContainer = Section.AddContainer("ContainerDati")
            ' A light blue brush, RGB 128/191/231, passed to the body for its borders.
            Dim BorderColor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))

            'ST_ReportProgrammazioneProduzione
            StandardReport.PDF_Body(DBData, ContainerTest, BorderColor, Impianto, Mese, Anno)

            ''''''''''''''''''''''''''''''''
            ' Creazione report
            ''''''''''''''''''''''''''''''''

            Report.Publish(IndirizzoFile, FileFormat.Pdf)
        Catch ex As Exception
            ' Failures are logged and rethrown, so the caller can tell that Publish did not
            ' complete.
            Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    Private Sub PDF_Footer(ByRef Section As ISection)
        Try
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As IFooter = Section.AddFooter
            ' Repeat makes the footer appear on every page of the section.
            Footer.Repeat = True
            Footer.Height = 15

            ' The negative Y offset lifts the text slightly above the footer's top edge.
            Dim FooterText As IText = Footer.AddText(20, -2.5)
            FooterText.Style = Style
            FooterText.Alignment = TextAlignment.Left

            Dim NomeReport As String = ""
            ' Each label falls back when its key is absent. The report name falls back to the raw
            ' key, and the other labels fall back to Italian phrases.
            If Language.ContainsKey("reportprogrammazioneproduzione") Then
                NomeReport &= Language.Item("reportprogrammazioneproduzione")
            Else
                NomeReport &= "reportprogrammazioneproduzione"
            End If

            Dim Riservato As String = ""
            If Language.ContainsKey("riservatoeconfidenziale") Then
                Riservato &= Language.Item("riservatoeconfidenziale")
            Else
                Riservato &= "Riservato e confidenziale"
            End If

            Dim StampaDel As String = ""
            If Language.ContainsKey("stampadel") Then
                StampaDel &= Language.Item("stampadel")
            Else
                StampaDel &= "Stampa del"
            End If

            Dim Ora As String = ""
            If Language.ContainsKey("ora") Then
                Ora &= Language.Item("ora")
            Else
                Ora &= "ora"
            End If

            Dim DataOra As String
            ' Date.Now is read twice, once for the date and once for the time. The result has the
            ' form "Stampa del dd/MM/yyyy ora: HH:mm".
            DataOra = StampaDel & " " & Date.Now.ToString("dd/MM/yyyy") & " " & Ora & ": " & Date.Now.ToString("HH:mm")

            FooterText.AddContent("MiriVan S.r.l. " & NomeReport & " - " & Riservato & " - " & DataOra)

            ' adding page numbering
            Dim Numeration As New PageNumbering
            ' {0} is the current page and {1} is the total. Continue = False restarts numbering
            ' for this section, and SkipFirst = False numbers the first page too.
            Numeration.Template = "Pagina {0} di {1}"
            Numeration.Style = Style
            Numeration.OffsetY = 10
            Numeration.Continue = False

            Numeration.SkipFirst = False
            Section.PageNumbering = Numeration
        Catch ex As Exception
            ' Exceptions here are logged under the user name and swallowed, so the caller still
            ' goes on to build the body and publish.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Header(ByRef DBData As OdbcConnection, ByRef Section As ISection, ByVal Impianto As String, ByVal Mese As String, ByVal Anno As String)
        Try
            Dim TitleStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Set after construction, which makes the title 16-point bold italic.
            TitleStyle.Font.Italic = True
            Dim TitleStyleApp As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader
            ' Repeats on every page with a fixed height of 60. The Y offsets used below, up to 28
            ' plus text height, must fit inside it.
            Header.Repeat = True
            Header.Height = 60

            ' adding informative logo
            Dim PathImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathImmagini, "GENERIC", "", "", 0, "") + "LogoAzienda.png"
            ' When the logo file is absent, the header is simply built without an image and no
            ' error is raised.
            If System.IO.File.Exists(PathImmagine) Then

                Dim LogoGALDANEX As New Siberix.Graphics.Image((PathImmagine))
                Dim logo As Siberix.Report.IImage = Header.AddImage(LogoGALDANEX, 10, 10)

                ' The logo is forced to 51 by 35 whatever the image's own size is.
                logo.Width = New Siberix.Report.FixedWidth(51)
                logo.Height = New Siberix.Report.FixedHeight(35)
            End If

            'Titolo
            Dim HeaderText As IText
            ' Placed at X 200, to the right of the logo drawn at X 10 with width 51.
            HeaderText = Header.AddText(200, 20)
            HeaderText.Style = TitleStyle
            HeaderText.Alignment = TextAlignment.Left
            If Language.ContainsKey("reportprogrammazioneproduzione") Then
                HeaderText.AddContent(Language.Item("reportprogrammazioneproduzione"))
            Else
                HeaderText.AddContent("reportprogrammazioneproduzione")
            End If

            ' The items it adds go into the same Header, after the title and before the company
            ' text block.
            Call StandardReport.PDF_Header_Intestazione(DBData, Section, Header, Impianto, Mese, Anno)

            'Intestazione dati azienda (indirizzo e contatti)
            Dim HeaderApp1 As IText
            '
            'Ragione sociale
            '
            HeaderApp1 = Header.AddText(600, 12)
            HeaderApp1.Style = TitleStyleApp
            HeaderApp1.Alignment = TextAlignment.Left
            HeaderApp1.AddContent("MiriVan  S.r.l.")

            '
            'Indirizzo
            '
            HeaderApp1 = Header.AddText(600, 22)
            HeaderApp1.Style = Style
            HeaderApp1.Alignment = TextAlignment.Left
            ' Built as one multi-line string joined with Environment.NewLine. Each localized label
            ' has an Italian fallback, and the text after each label is fixed.
            Dim RagioneSociale As String = ""
            If Language.ContainsKey("htpdoc_sedelegale") Then
                RagioneSociale &= Language.Item("htpdoc_sedelegale")
            Else
                RagioneSociale &= "Sede Legale"
            End If
            RagioneSociale &= ": Via Esempio, 1 00000 Localita (XX)"
            RagioneSociale &= System.Environment.NewLine
            If Language.ContainsKey("htpdoc_sedeoperativa") Then
                RagioneSociale &= Language.Item("htpdoc_sedeoperativa")
            Else
                RagioneSociale &= "Sede Operativa"
            End If
            RagioneSociale &= ": Via Modello, 2 00000 Localita (XX)"
            RagioneSociale &= System.Environment.NewLine & "Tel. +39/000/1234567"
            RagioneSociale &= System.Environment.NewLine & "Fax. +39/000/7654321"
            RagioneSociale &= System.Environment.NewLine
            If Language.ContainsKey("htpdoc_uffcommerciale") Then
                RagioneSociale &= Language.Item("htpdoc_uffcommerciale")
            Else
                RagioneSociale &= "Uff. Commerciale"
            End If
            RagioneSociale &= ": sales@azienda.example"
            RagioneSociale &= System.Environment.NewLine
            If Language.ContainsKey("htpdoc_ufftecnico") Then
                RagioneSociale &= Language.Item("htpdoc_ufftecnico")
            Else
                RagioneSociale &= "Uff. Tecnico"
            End If
            RagioneSociale &= ": tech@azienda.example"

            HeaderApp1.AddContent(RagioneSociale)

            '
            'Caratteristiche fiscali
            '
            HeaderApp1 = Header.AddText(750, 28)
            HeaderApp1.Style = Style
            HeaderApp1.Alignment = TextAlignment.Left
            ' Fixed text, not localized, placed further right at X 750 and Y 28.
            Dim CarFisc As String = "Cap. soc. i.v. euro 10.000,00"
            CarFisc &= System.Environment.NewLine & "C.C.I.A.A. di Localita"
            CarFisc &= System.Environment.NewLine & "Registro Impese nr. 01234567890"
            CarFisc &= System.Environment.NewLine & "R.E.A. nr. 123456"
            CarFisc &= System.Environment.NewLine & "C.F. / P.IVA 01234567890"
            HeaderApp1.AddContent(CarFisc)

        Catch ex As Exception
            ' Logged under the user name and swallowed like the footer, so a partly built header
            ' does not stop publishing.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
