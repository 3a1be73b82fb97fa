''' <summary>
''' Produces the same per-line feasibility PDF as LT_ReportFattibilitaPerLinea and returns its
''' published path, or Nothing on failure. StampaReportPDF opens the company ODBC connection, and
''' PDF assembles the header, the footer and the body from ST_ReportFattibilitaPerLinea.PDF_Body,
''' then publishes. It differs only in the brush given to the body, the logo width and the company
''' details printed in the header and footer. The constructor has to run before StampaReportPDF,
''' since it creates Utility, Language and the body drawer.
''' </summary>
Public Class SB_ReportFattibilitaPerLinea
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility as telnovan.telnovan
    Private Language As Dictionary(Of String, String)

    Private ListaParametri As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDistintaBase As PWKernel.FunzioniDistintaBase
    Private FunzioniRichieste As PWKernel.FunzioniRichieste
    Private NumeroDecimali As Integer

    Private StandardReport As GestioneOrdiniProduzione.ST_ReportFattibilitaPerLinea


    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal IndirizzoDictionary As String)
        Login = LoginValue
        Utility = New TelnoVan.telnoVan(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue

        ' When both lists hold a non-blank NUMERODECIMALI, the ListaFunzioni value is applied
        ' second and is kept, and a value of "" or Nothing leaves 0. Non-numeric text makes
        ' Integer.Parse throw out of the constructor.
        NumeroDecimali = 0
        If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
        End If
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
        End If

        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = new PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        ' The lower-cased login language selects the label set from the "report" section, and
        ' PDF_Header falls back to Italian text for any key not found.
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")
        StandardReport = New GestioneOrdiniProduzione.ST_ReportFattibilitaPerLinea(Login, ListaParametri, ListaFunzioni, IndirizzoDictionary)
    End Sub

    ''' <summary>
    ''' Returns the published file path, or Nothing when opening the connection, building the path
    ''' or building and publishing the PDF throws. The exception is logged only.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String) As String
        ' The connection is declared before the Try so that Finally can close it on every exit
        ' path.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The line code is part of the file name, so each production line has its own output
            ' path and a rerun for a line reuses it.
            Dim IndirizzoFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Publish, "GENERIC") & "ReportFattibilitaPerLineaProduzione_" & LineaProduzione & ".pdf"
            PDF(DBData, IndirizzoFilePDF, LineaProduzione, FiltraSettimana, FiltraAnno)

            DBData.Close()

            Return IndirizzoFilePDF
        Catch ex As Exception
            ' Failures from PDF arrive here already logged once, and the caller receives Nothing
            ' instead of an exception.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' This covers exceptions thrown after Open, which bypass the Close inside the Try.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#Region "PDF"
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByVal IndirizzoFile As String, ByVal LineaProduzione As String,
                    ByVal FiltraSettimana As String, ByVal FiltraAnno As String)
        Try
            Dim iReport As New Siberix.Report.Report
            Dim iSection As Siberix.Report.Section.ISection = iReport.AddSection()
            iSection.PageSize = Siberix.Report.PageSizes.A4
            iSection.PageOrientation = Siberix.Report.PageOrientation.Landscape

            ' Header and footer swallow their own errors, so the body is still drawn and published
            ' if either fails.
            PDF_Header(DBData, iSection, LineaProduzione)
            PDF_Footer(iSection, LineaProduzione)

            'Container
            Dim iContainer = iSection.AddContainer("ContainerDati")
            ' This is the fill brush passed to PDF_Body, and it is the only body argument that
            ' differs from LT_ReportFattibilitaPerLinea.
            Dim CustomColor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))
            StandardReport.PDF_Body(DBData, iContainer, LineaProduzione, FiltraSettimana, FiltraAnno, CustomColor)

            ' Publish writes IndirizzoFile as PDF, and nothing shown earlier in this method writes
            ' it.
            iReport.Publish(IndirizzoFile, Siberix.Report.FileFormat.PDF)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Logging before rethrowing means StampaReportPDF logs the same exception again.
            Throw
        End Try
    End Sub

    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String)
        Try
            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim iFooter As Siberix.Report.Section.IFooter = Section.AddFooter
            ' The footer is repeated on all pages with a date and time captured once while the
            ' report is built.
            iFooter.Repeat = True
            iFooter.Height = 15
            Dim iText As Siberix.Report.Text.IText = iFooter.AddText(20, -2.5)
            iText.Style = Stile
            iText.Alignment = Siberix.Report.TextAlignment.Left
            iText.AddContent("Azienda Due S.r.l. Linea produzione " & LineaProduzione & " -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))

            Dim iPageNumbering As New Siberix.Report.Section.PageNumbering
            iPageNumbering.Template = "Pagina {0} di {1}"
            iPageNumbering.Style = Stile
            iPageNumbering.OffsetY = 10
            iPageNumbering.Continue = False
            iPageNumbering.SkipFirst = False
            Section.PageNumbering = iPageNumbering
        Catch ex As Exception
            ' The footer error is logged under Login.Utente and ignored, so publishing goes ahead.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String)
        Try
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileTitolo.Font.Italic = True
            Dim StileTestoAzienda As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim iHeader As Siberix.Report.Section.IHeader = Section.AddHeader
            iHeader.Repeat = True
            iHeader.Height = 50

            Dim ImmaginePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Img, "GENERIC") & "LogoAzienda.png"

            'Logo
            If System.IO.File.Exists(ImmaginePath) Then
                Dim immagine As New Siberix.Graphics.Image(ImmaginePath)
                Dim iImage As Siberix.Report.IImage = iHeader.AddImage(immagine, 10, 10)
                iImage.Width = New Siberix.Report.FixedWidth(63)
                iImage.Height = New Siberix.Report.FixedHeight(35)
            End If

            'TITOLO
            Dim iText As Siberix.Report.Text.IText = iHeader.AddText(120, 20)
            iText.Style = StileTitolo
            iText.Alignment = Siberix.Report.TextAlignment.Left
            Dim Titolo As String = LineaProduzione & " - " &
                Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE") & ""
            ' For example, code "L02" with description "Reparto verniciatura e finitura" gives a
            ' 37-character title, printed as its first 25 characters plus "..".
            If Titolo.Length > 25 Then
                iText.AddContent("Linea produzione: " & Titolo.Substring(0, 25) & "..")
            Else
                iText.AddContent("Linea produzione: " & Titolo)
            End If

            'Indirizzo azienda
            iText = iHeader.AddText(700, 12)
            iText.Style = StileTestoAzienda
            iText.Alignment = Siberix.Report.TextAlignment.Left
            iText.AddContent("Azienda Due S.r.l")

            iText = iHeader.AddText(700, 22)
            iText.Style = StileTesto
            iText.Alignment = Siberix.Report.TextAlignment.Left
            Dim Indirizzo As String = ""
            ' Only the legal-seat label is localised through Language, and the remaining address
            ' and contact lines are fixed text.
            If Language.ContainsKey("htpdoc_sedelegale") Then
                Indirizzo &= Language.Item("htpdoc_sedelegale")
            Else
                Indirizzo &= "Sede Legale"
            End If
            Indirizzo &= ": Via Campione, 3 00300 Città Gamma" & Environment.NewLine & "C.F. e P.IVA: 00000000002" & Environment.NewLine & "Tel:  +39/00/00000002" & Environment.NewLine & "Fax:  +39/00/00000003" & Environment.NewLine & "Mail: amministrazione@aziendadue.example"
            iText.AddContent(Indirizzo)

            iText = iHeader.AddText(750, 28)
            iText.Style = StileTesto
            iText.Alignment = Siberix.Report.TextAlignment.Left
            Dim RagSociale As String = "Cap. soc. i.v. euro 10.000,00" & Environment.NewLine & "R.E.A. nr. XX-000001" & Environment.NewLine & "C.F. / P.IVA 00000000001"
            iText.AddContent(RagSociale)
        Catch ex As Exception
            ' The error is swallowed, so a partial header stays on the report.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
