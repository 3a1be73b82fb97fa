''' <summary>
''' Builds a landscape A4 PDF feasibility report for one production line, publishes it to the
''' publish folder and returns its path. StampaReportPDF opens an ODBC connection to the company
''' database and passes it to PDF. PDF puts a header and a footer on a single section, then hands a
''' container, the week and year filters and a fill brush to ST_ReportFattibilitaPerLinea.PDF_Body,
''' which draws the data. The constructor must run first because it creates Utility, the Language
''' labels used by the header and the body drawer. Header and footer errors are logged and
''' swallowed, while body or publish errors propagate to StampaReportPDF.
''' </summary>
Public Class LT_ReportFattibilitaPerLinea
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

        ' NumeroDecimali starts at 0 and is replaced by any non-blank NUMERODECIMALI entry.
        ' ListaFunzioni is checked last, so it wins: parameters "2" and functions "3" give 3.
        ' Appending "" makes a Nothing value an empty string, so Trim cannot fail. A non-numeric
        ' value makes Integer.Parse throw, and construction fails.
        NumeroDecimali = 0
        If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaParametri.Item("NUMERODECIMALI"))
        End If
        If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
            NumeroDecimali = Integer.Parse(ListaFunzioni.Item("NUMERODECIMALI"))
        End If

        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDistintaBase = New PWKernel.FunzioniDistintaBase(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniRichieste = New PWKernel.FunzioniRichieste(Login)
        ' Labels are loaded for the login language, lower-cased, from the "report" section at
        ' IndirizzoDictionary. PDF_Header reads keys from it and falls back to fixed Italian text
        ' when a key is absent.
        Language = Utility.GetDictionary(Login.Lingua.ToLower, IndirizzoDictionary, "report")
        ' The body drawer gets the same login, lists and dictionary path, so its number settings
        ' and labels come from the same inputs as this class.
        StandardReport = New GestioneOrdiniProduzione.ST_ReportFattibilitaPerLinea(Login, ListaParametri, ListaFunzioni, IndirizzoDictionary)
    End Sub

    ''' <summary>
    ''' Returns the published file path, or Nothing if opening the connection, building the path
    ''' or building and publishing the report throws. That exception is logged and not rethrown.
    ''' </summary>
    Public Function StampaReportPDF(ByVal LineaProduzione As String, FiltraSettimana As String, FiltraAnno As String) As String
        ' The connection is created outside the Try so that Finally can check its state whatever
        ' fails.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The file name embeds the line code, so different lines get different files, and
            ' repeated runs for the same line target the same path.
            Dim IndirizzoFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Publish, "GENERIC") & "ReportFattibilitaPerLineaProduzione_" & LineaProduzione & ".pdf"
            PDF(DBData, IndirizzoFilePDF, LineaProduzione, FiltraSettimana, FiltraAnno)

            DBData.Close()

            Return IndirizzoFilePDF
        Catch ex As Exception
            ' An error raised inside PDF has already been logged there before being rethrown, so
            ' it is recorded twice before Nothing is returned.
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            ' This closes the connection when an exception skipped the Close above, for example
            ' when PDF throws after Open succeeded.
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

            ' Header and footer are attached before the body container. Each catches its own
            ' errors, so a failed header or footer does not stop the body from being drawn and
            ' published.
            PDF_Header(DBData, iSection, LineaProduzione)
            PDF_Footer(iSection, LineaProduzione)

            'Container
            Dim iContainer = iSection.AddContainer("ContainerDati")
            ' This brush is the only PDF_Body argument that differs from the one
            ' SB_ReportFattibilitaPerLinea passes.
            Dim CustomColor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))
            StandardReport.PDF_Body(DBData, iContainer, LineaProduzione, FiltraSettimana, FiltraAnno, CustomColor)

            ' Publish is the only shown step that writes IndirizzoFile, so a failure earlier in
            ' this method leaves the path unwritten by this call.
            iReport.Publish(IndirizzoFile, Siberix.Report.FileFormat.PDF)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Rethrowing lets StampaReportPDF see the failure, close the connection and return
            ' Nothing.
            Throw
        End Try
    End Sub

    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal LineaProduzione As String)
        Try
            Dim Stile As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim iFooter As Siberix.Report.Section.IFooter = Section.AddFooter
            ' The footer repeats on every page. Its text, including the print date and time, is
            ' built once here, so every page shows the same timestamp.
            iFooter.Repeat = True
            iFooter.Height = 15
            Dim iText As Siberix.Report.Text.IText = iFooter.AddText(20, -2.5)
            iText.Style = Stile
            iText.Alignment = Siberix.Report.TextAlignment.Left
            iText.AddContent("Azienda Uno S.r.l. Linea produzione " & LineaProduzione & " -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))

            Dim iPageNumbering As New Siberix.Report.Section.PageNumbering
            ' {0} receives the current page number and {1} the total page count.
            iPageNumbering.Template = "Pagina {0} di {1}"
            iPageNumbering.Style = Stile
            iPageNumbering.OffsetY = 10
            iPageNumbering.Continue = False
            iPageNumbering.SkipFirst = False
            Section.PageNumbering = iPageNumbering
        Catch ex As Exception
            ' This logs under the user name rather than "PWNET". The report is still published,
            ' with no footer or a partly built one.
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

            ' The logo is optional: when the file is missing, the header is drawn without it and
            ' the other text keeps its fixed positions.
            Dim ImmaginePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Img, "GENERIC") & "LogoAzienda.png"

            'Logo
            If System.IO.File.Exists(ImmaginePath) Then
                Dim immagine As New Siberix.Graphics.Image(ImmaginePath)
                Dim iImage As Siberix.Report.IImage = iHeader.AddImage(immagine, 10, 10)
                iImage.Width = New Siberix.Report.FixedWidth(100)
                iImage.Height = New Siberix.Report.FixedHeight(35)
            End If

            'TITOLO
            Dim iText As Siberix.Report.Text.IText = iHeader.AddText(120, 20)
            iText.Style = StileTitolo
            iText.Alignment = Siberix.Report.TextAlignment.Left
            ' The title is the line code plus the DESCRIZIONE found in an_prz_linee by CODICE.
            Dim Titolo As String = LineaProduzione & " - " &
                Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE") & ""
            ' Titles longer than 25 characters are cut and marked with "..". For example, "L01 -
            ' Linea assemblaggio finale" (31 characters) prints as "L01 - Linea assemblaggio ..",
            ' while a title of exactly 25 characters is kept whole.
            If Titolo.Length > 25 Then
                iText.AddContent("Linea produzione: " & Titolo.Substring(0, 25) & "..")
            Else
                iText.AddContent("Linea produzione: " & Titolo)
            End If

            'Indirizzo azienda
            iText = iHeader.AddText(630, 12)
            iText.Style = StileTestoAzienda
            iText.Alignment = Siberix.Report.TextAlignment.Left
            iText.AddContent("Azienda Uno  S.r.l. ad unico socio")

            iText = iHeader.AddText(630, 22)
            iText.Style = StileTesto
            iText.Alignment = Siberix.Report.TextAlignment.Left
            Dim Indirizzo As String = ""
            ' Each address label comes from Language when the key exists, otherwise from the
            ' Italian default, while the address details that follow are fixed text.
            If Language.ContainsKey("htpdoc_sedelegale") Then
                Indirizzo &= Language.Item("htpdoc_sedelegale")
            Else
                Indirizzo &= "Sede Legale"
            End If
            Indirizzo &= ": Via Esempio, 1  00100  Città Alfa (XX)" & Environment.NewLine
            If Language.ContainsKey("htpdoc_sedeoperativa") Then
                Indirizzo &= Language.Item("htpdoc_sedeoperativa")
            Else
                Indirizzo &= "Sede Operativa"
            End If
            Indirizzo &= ": Via Modello, 2  00200  Città Beta (YY) " & Environment.NewLine & "Tel. +39/00/00000001" & Environment.NewLine
            If Language.ContainsKey("lt_ufamministrazione") Then
                Indirizzo &= Language.Item("lt_ufamministrazione")
            Else
                Indirizzo &= "Uff. Amministrazione"
            End If
            Indirizzo &= ": amministrazione@aziendauno.example" & Environment.NewLine
            iText.AddContent(Indirizzo)

            iText = iHeader.AddText(750, 28)
            iText.Style = StileTesto
            iText.Alignment = Siberix.Report.TextAlignment.Left
            Dim RagSociale As String = "Cap. soc. i.v. euro 10.000,00" & Environment.NewLine & "R.E.A. nr. XX-000001" & Environment.NewLine & "C.F. / P.IVA 00000000001"
            iText.AddContent(RagSociale)
        Catch ex As Exception
            ' Errors are logged and swallowed, so any header elements already added stay and the
            ' report continues.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
