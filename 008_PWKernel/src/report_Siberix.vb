Imports Siberix.Report
Imports Siberix.Report.Section
Imports System.IO
Imports Siberix.Graphics
Imports Siberix.Report.Text
Imports Siberix.Report.Table

Partial Public Class Report

#Region "Intestazione e Piede di pagina Evtebex Europe"

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo dell'intestazione per del portale fornitori per la EVTEBEX_EUROPE
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    Public Function EvtebexEurope_Header_V(ByRef Section As ISection, ByRef DBSys As Odbc.OdbcConnection, _
                                           ByVal TitoloReport As String, ByVal SottoTitolo As String) As Section.IHeader
        ' Builds the repeating header with the HEADER.png logo, checks that the company header of
        ' Login.Azienda can be read, then adds the title and subtitle.
        Try
            Dim StyTestoTitolo As New Text.Style(New Graphics.Font("Arial", 12, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyTestoSottotitolo As New Text.Style(New Graphics.Font("Arial", 10), Graphics.Brushes.Black)
            Dim txt As Text.IText

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER.png"
            ' A missing image file is skipped silently; the header is still built and returned.
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Header.AddImage(Image, 20, 0)
                IImmagine.Width = New FixedWidth(592)
                IImmagine.Height = New FixedHeight(80)
            End If

            Dim FHome As New PWKernel.FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FHome.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' This runs after the header and its logo are already on the section. On failure the
            ' section keeps a logo-only header while the method returns Nothing. Trim maps a
            ' Nothing code to "", so that fails the check too. No field of the company data is
            ' drawn; only the check matters.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" + Login.Azienda)

            ' The title at y 80 starts where the 80-high logo placed at y 0 ends. The subtitle
            ' follows 15 lower, at y 95.
            txt = Header.AddText(20, 80)
            txt.Style = StyTestoTitolo
            txt.Alignment = TextAlignment.Left
            ' The title and subtitle are added even when blank, unlike the _O headers, which skip
            ' empty text.
            txt.AddContent(TitoloReport)

            txt = Header.AddText(20, 95)
            txt.Style = StyTestoSottotitolo
            txt.Alignment = TextAlignment.Left
            txt.AddContent(SottoTitolo)

            Return Header

        Catch ex As Exception
            ' Every failure, including a missing company header, is logged under Login.Utente and
            ' becomes a Nothing return. Callers must test for Nothing before using the header.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo del piede di pagina per del portale fornitori per la EVTEBEX_EUROPE
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    ''' <param name="Page">Potrebbe essere necessario riportare il parametro con cui è stato chiamato alla procedura</param>
    ''' <param name="CodLingua">Codice della lingua da passare a Recupera Dicitura</param>
    ''' <param name="Dicitura">Dicitura da inserire nella sezione Footer</param>
    ''' <param name="AnnoDefinitiva">Anno della definitiva (Usato per stampe provvisorie). Viene utilizzato per far vedere quante sono le pagine totali del report.</param>
    Public Function EvtebexEurope_Footer_V(ByRef DBSys As Odbc.OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                           ByVal CodLingua As String, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        ' Adds a repeating footer with the FOOTER.png image and an optional note, then installs
        ' page numbering on the section. It returns Nothing after logging if any step throws.
        Try
            Dim StyTesto As New Text.Style(New Graphics.Font("Verdana", 6), Graphics.Brushes.Black)
            Dim StyNumeriPag As New Text.Style(New Graphics.Font("Verdana", 8), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75
            Dim FHome As New FunzioniPegasoWeb(Login)

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "FOOTER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                ' Relative to the footer origin, the image starts 15 above the top and, at height
                ' 120, reaches 105. That is 30 past the footer's Height of 75.
                IImmagine = Footer.AddImage(Image, 10, -15)
                IImmagine.Width = New FixedWidth(631)
                IImmagine.Height = New FixedHeight(120)
            End If

            ' Trim turns Nothing into "", so a Nothing or blank note adds no table.
            If (Trim(Dicitura) <> "") Then
                ' The note sits 20 above the footer origin, 5 above the image's top at -15.
                Dim table As ITable = Footer.AddTable(18, -20)
                table.Width = New FixedWidth(570)
                Dim rowT As IRow = table.AddRow()
                Dim cellT As ICell = rowT.AddCell()
                cellT.Width = New RelativeWidth(80)
                Dim txt As Text.IText = cellT.AddText
                txt.Alignment.Horizontal = Alignment.Left
                txt.Alignment.Vertical = Alignment.Middle
                txt.Style = StyTesto
                txt.AddContent(Dicitura)
            End If

            ' Page is ByRef, and Visual Basic names are case-insensitive, so page is the parameter
            ' itself. When Nothing arrives, the new PageNumbering is handed back to the caller as
            ' well as set on the section.
            If page Is Nothing Then page = New Siberix.Report.Section.PageNumbering

            Dim template = ""


            ' Any code other than exactly "IT" gets English words. That includes "EN", "JP-S",
            ' "JP-K", lower-case "it" and Nothing, which Visual Basic compares as an empty string.
            If CodLingua <> "IT" Then
                template &= "Page"
            Else
                template &= "Pagina"
            End If
            template &= " {0} "
            ' A value above zero replaces the {1} slot with that fixed number. For example, "IT"
            ' with 0 gives "Pagina {0} di {1} ", and "EN" with N gives "Page {0} /N". Zero and
            ' negative values both take the "of"/"di" form.
            If AnnoDefinitiva > 0 Then
                template &= "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    template &= "of"
                Else
                    template &= "di"
                End If
                template &= " {1} "
            End If
            ' These properties are written onto the caller's object when one is passed. Its
            ' earlier Template, Style, OffsetY, Continue and SkipFirst values are always
            ' overwritten with the footer's own.
            page.Template = template
            page.Style = StyNumeriPag
            page.OffsetY = 9
            page.Continue = False
            page.SkipFirst = False
            Section.PageNumbering = page


            Return Footer

        Catch ex As Exception
            ' Page may already have been replaced with a new instance when this runs. The caller
            ' then holds that object, even though Nothing is returned.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo del piede di pagina per del portale fornitori per la EVTEBEX_EUROPE
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    Public Function EvtebexEurope_Footer_O(ByRef DBSys As Odbc.OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                           ByVal CodLingua As String, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        ' Same layout, note and numbering rules as EvtebexEurope_Footer_V.
        Try
            Dim StyTesto As New Text.Style(New Graphics.Font("Verdana", 6), Graphics.Brushes.Black)
            Dim StyNumeriPag As New Text.Style(New Graphics.Font("Verdana", 8), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim FHome As New FunzioniPegasoWeb(Login)

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "FOOTER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Footer.AddImage(Image, 10, -15)
                IImmagine.Width = New FixedWidth(631)
                IImmagine.Height = New FixedHeight(120)
            End If

            If (Trim(Dicitura) <> "") Then
                Dim table As ITable = Footer.AddTable(18, -20)
                table.Width = New FixedWidth(570)
                Dim rowT As IRow = table.AddRow()
                Dim cellT As ICell = rowT.AddCell()
                cellT.Width = New RelativeWidth(80)
                Dim txt As Text.IText = cellT.AddText
                txt.Alignment.Horizontal = Alignment.Left
                txt.Alignment.Vertical = Alignment.Middle
                txt.Style = StyTesto
                txt.AddContent(Dicitura)
            End If

            ' Same rule as in the _V footer: a Nothing Page is replaced and handed back through
            ' ByRef.
            If page Is Nothing Then page = New Siberix.Report.Section.PageNumbering

            Dim template = ""

            If CodLingua <> "IT" Then
                template &= "Page"
            Else
                template &= "Pagina"
            End If
            template &= " {0} "
            If AnnoDefinitiva > 0 Then
                template &= "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    template &= "of"
                Else
                    template &= "di"
                End If
                template &= " {1} "
            End If

            page.Template = template
            page.Style = StyNumeriPag
            page.OffsetY = 9
            page.Continue = False
            page.SkipFirst = False
            Section.PageNumbering = page

            Return Footer

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the header with the HEADER_O.png logo and optional title and subtitle. Unlike the _V
    ''' header, it reads no company data, so it needs no database connection.
    ''' </summary>
    Public Function EvtebexEurope_Header_O(ByRef Section As ISection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        Try
            Dim StyTitolo As New Text.Style(New Graphics.Font("Arial", 14, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StySottotitolo As New Text.Style(New Graphics.Font("Arial", 10, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim txt As Text.IText = Nothing
            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER_O.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                ' The logo box starts at x 270 and is 552 wide, spanning 270 to 822. That leaves
                ' 30 to 270 free for the title text at x 30.
                IImmagine = Header.AddImage(Image, 270, 10)
                IImmagine.Width = New FixedWidth(552)
                IImmagine.Height = New FixedHeight(73)
            End If

            ' Titolo.Trim throws on Nothing. The Catch then logs it and returns Nothing, though
            ' the header with its logo is already on the section.
            If Titolo.Trim <> "" Then
                txt = Header.AddText(30, 30)
                txt.Style = StyTitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            ' The subtitle sits 18 below the title, at y 48. It is added independently, so a
            ' subtitle can appear without a title.
            If SottoTitolo.Trim <> "" Then
                txt = Header.AddText(30, 48)
                txt.Style = StySottotitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region "Intestazione e Piede di pagina Evtebex Inflatables"

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo dell'intestazione per del portale fornitori per la EVTEBEX_INFLATABLES
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    Public Function EvtebexInflatables_Header_V(ByRef Section As ISection, ByRef DBSys As Odbc.OdbcConnection, _
                                           ByVal TitoloReport As String, ByVal SottoTitolo As String) As Section.IHeader
        ' Same steps and layout as EvtebexEurope_Header_V, including the company check between
        ' the logo and the texts.
        Try
            Dim StyTestoTitolo As New Text.Style(New Graphics.Font("Arial", 12, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyTestoSottotitolo As New Text.Style(New Graphics.Font("Arial", 10), Graphics.Brushes.Black)

            Dim txt As Text.IText

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Header.AddImage(Image, 20, 0)
                IImmagine.Width = New FixedWidth(592)
                IImmagine.Height = New FixedHeight(80)
            End If

            Dim FHome As New PWKernel.FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FHome.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' A failure here leaves a logo-only header on the section and returns Nothing.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" + Login.Azienda)

            txt = Header.AddText(20, 80)
            txt.Style = StyTestoTitolo
            txt.Alignment = TextAlignment.Left
            txt.AddContent(TitoloReport)

            txt = Header.AddText(20, 95)
            txt.Style = StyTestoSottotitolo
            txt.Alignment = TextAlignment.Left
            txt.AddContent(SottoTitolo)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo del piede di pagina per del portale fornitori per la EVTEBEX_INFLATABLES
    ''' </summary>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="Page">Potrebbe essere necessario riportare il parametro con cui è stato chiamato alla procedura</param>
    ''' <param name="CodLingua">Codice della lingua 'IT', 'EN', 'JP-S', 'JP-K'.</param>
    ''' <param name="Dicitura">Dicitura da inserire nella sezione Footer</param>
    ''' <param name="AnnoDefinitiva">Anno della definitiva (Usato per stampe provvisorie). Viene utilizzato per far vedere quante sono le pagine totali del report.</param>
    Public Function EvtebexInflatables_Footer_V(ByRef DBSys As Odbc.OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                           ByVal CodLingua As String, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        ' Same footer layout, note position and page-numbering rules as the Evtebex Europe
        ' footers.
        Try
            Dim StyTesto As New Text.Style(New Graphics.Font("Verdana", 6), Graphics.Brushes.Black)
            Dim StyNumeriPag As New Text.Style(New Graphics.Font("Verdana", 8), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage


            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim FHome As New FunzioniPegasoWeb(Login)

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "FOOTER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Footer.AddImage(Image, 10, -15)
                IImmagine.Width = New FixedWidth(631)
                IImmagine.Height = New FixedHeight(120)
            End If

            If (Trim(Dicitura) <> "") Then
                Dim table As ITable = Footer.AddTable(18, -20)
                table.Width = New FixedWidth(570)
                Dim rowT As IRow = table.AddRow()
                Dim cellT As ICell = rowT.AddCell()
                cellT.Width = New RelativeWidth(80)
                Dim txt As Text.IText = cellT.AddText
                txt.Alignment.Horizontal = Alignment.Left
                txt.Alignment.Vertical = Alignment.Middle
                txt.Style = StyTesto
                txt.AddContent(Dicitura)
            End If

            ' A Nothing Page is replaced and returned to the caller through ByRef.
            If page Is Nothing Then page = New Siberix.Report.Section.PageNumbering

            Dim template = ""

            If CodLingua <> "IT" Then
                template &= "Page"
            Else
                template &= "Pagina"
            End If
            template &= " {0} "
            ' With N above zero the template ends in "/N"; otherwise it ends in "of {1} " or "di
            ' {1} ".
            If AnnoDefinitiva > 0 Then
                template &= "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    template &= "of"
                Else
                    template &= "di"
                End If
                template &= " {1} "
            End If

            page.Template = template
            page.Style = StyNumeriPag
            page.OffsetY = 9
            page.Continue = False
            page.SkipFirst = False
            Section.PageNumbering = page

            Return Footer

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo dell'intestazione per del portale fornitori per la EVTEBEX_INFLATABLES
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    Public Function EvtebexInflatables_Header_O(ByRef Section As ISection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        ' Same logo box as EvtebexEurope_Header_O: x 270 to 822, with title and subtitle at x 30.
        Try
            Dim StyTitolo As New Text.Style(New Graphics.Font("Arial", 14, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StySottotitolo As New Text.Style(New Graphics.Font("Arial", 10, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim txt As Text.IText = Nothing
            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER_O.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Header.AddImage(Image, 270, 10)
                IImmagine.Width = New FixedWidth(552)
                IImmagine.Height = New FixedHeight(73)
            End If

            ' Blank titles are skipped; a Nothing title throws, is logged, and gives a Nothing
            ' return.
            If Titolo.Trim <> "" Then
                txt = Header.AddText(30, 30)
                txt.Style = StyTitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            If SottoTitolo.Trim <> "" Then
                txt = Header.AddText(30, 48)
                txt.Style = StySottotitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo del piede di pagina per del portale fornitori per la EVTEBEX
    ''' </summary>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="Page">Potrebbe essere necessario riportare il parametro con cui è stato chiamato alla procedura</param>
    ''' <param name="CodLingua">Codice della lingua 'IT', 'EN', 'JP-S', 'JP-K'.</param>
    ''' <param name="Dicitura">Dicitura da inserire nella sezione Footer</param>
    ''' <param name="AnnoDefinitiva">Anno della definitiva (Usato per stampe provvisorie). Viene utilizzato per far vedere quante sono le pagine totali del report.</param>
    Public Function EvtebexInflatables_Footer_O(ByRef DBSys As Odbc.OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                           ByVal CodLingua As String, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        ' Identical in layout and numbering to EvtebexInflatables_Footer_V.
        Try
            Dim StyTesto As New Text.Style(New Graphics.Font("Verdana", 6), Graphics.Brushes.Black)
            Dim StyNumeriPag As New Text.Style(New Graphics.Font("Verdana", 8), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim FHome As New FunzioniPegasoWeb(Login)

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "FOOTER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Footer.AddImage(Image, 10, -15)
                IImmagine.Width = New FixedWidth(631)
                IImmagine.Height = New FixedHeight(120)
            End If

            If (Trim(Dicitura) <> "") Then
                Dim table As ITable = Footer.AddTable(18, -20)
                table.Width = New FixedWidth(570)
                Dim rowT As IRow = table.AddRow()
                Dim cellT As ICell = rowT.AddCell()
                cellT.Width = New RelativeWidth(80)
                Dim txt As Text.IText = cellT.AddText
                txt.Alignment.Horizontal = Alignment.Left
                txt.Alignment.Vertical = Alignment.Middle
                txt.Style = StyTesto
                txt.AddContent(Dicitura)
            End If

            If page Is Nothing Then page = New Siberix.Report.Section.PageNumbering

            Dim template = ""


            If CodLingua <> "IT" Then
                template &= "Page"
            Else
                template &= "Pagina"
            End If
            template &= " {0} "
            If AnnoDefinitiva > 0 Then
                template &= "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    template &= "of"
                Else
                    template &= "di"
                End If
                template &= " {1} "
            End If
            page.Template = template
            page.Style = StyNumeriPag
            page.OffsetY = 9
            page.Continue = False
            page.SkipFirst = False
            Section.PageNumbering = page

            Return Footer

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Intestazione e Piede di pagina Evtebex Service"

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo dell'intestazione per del portale fornitori per la EVTEBEX_SERVICE
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    Public Function EvtebexService_Header_V(ByRef Section As ISection, ByRef DBSys As Odbc.OdbcConnection) As Section.IHeader
        ' This header carries only the logo and the company check; it takes no title or subtitle.
        Try
            Dim StyTestoNomeAzienda As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyTestoIndirizzoAzienda As New Text.Style(New Graphics.Font("Arial", 6), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                ' The logo is placed at (20,10) with size 552x73, not the 592x80 box at y 0 used
                ' by the other _V headers.
                IImmagine = Header.AddImage(Image, 20, 10)
                IImmagine.Width = New FixedWidth(552)
                IImmagine.Height = New FixedHeight(73)
            End If

            Dim FHome As New PWKernel.FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FHome.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' On failure the section keeps the logo-only header and the method returns Nothing.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" + Login.Azienda)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo del piede di pagina per del portale fornitori per la EVTEBEX_SERVICE
    ''' </summary>
    ''' <param name="DBSys">Connessione al DB di sistema</param>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    ''' <param name="Page">Potrebbe essere necessario riportare il parametro con cui è stato chiamato alla procedura</param>
    ''' <param name="CodLingua">Codice della lingua 'IT', 'EN', 'JP-S', 'JP-K'.</param>
    ''' <param name="Dicitura">Dicitura da inserire nella sezione Footer</param>
    ''' <param name="AnnoDefinitiva">Anno della definitiva (Usato per stampe provvisorie). Viene utilizzato per far vedere quante sono le pagine totali del report.</param>
    Public Function EvtebexService_Footer_V(ByRef DBSys As Odbc.OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                           ByVal CodLingua As String, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        ' Unlike the other footers, this one checks the company header of Login.Azienda before
        ' adding anything beyond the empty footer.
        Try
            Dim StyTesto As New Text.Style(New Graphics.Font("Verdana", 6), Graphics.Brushes.Black)
            Dim StyNumeriPag As New Text.Style(New Graphics.Font("Verdana", 8), Graphics.Brushes.Black)

            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim FHome As New FunzioniPegasoWeb(Login)

            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FHome.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' The check runs before the image, note and numbering. A failure leaves an empty
            ' footer on the section, and the caller's Page stays as it was passed.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" + Login.Azienda)

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "FOOTER.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                IImmagine = Footer.AddImage(Image, 10, -15)
                IImmagine.Width = New FixedWidth(631)
                IImmagine.Height = New FixedHeight(120)
            End If

            If (Trim(Dicitura) <> "") Then
                ' The note is placed at y 0 here, not at -20 as in the other footers. It therefore
                ' starts 15 below the image's top at -15.
                Dim table As ITable = Footer.AddTable(18, 0)
                table.Width = New FixedWidth(570)
                Dim rowT As IRow = table.AddRow()
                Dim cellT As ICell = rowT.AddCell()
                cellT.Width = New RelativeWidth(80)
                Dim txt As Text.IText = cellT.AddText
                txt.Alignment.Horizontal = Alignment.Left
                txt.Alignment.Vertical = Alignment.Middle
                txt.Style = StyTesto
                txt.AddContent(Dicitura)
            End If

            ' A Nothing Page is replaced and returned through ByRef; this step runs only after the
            ' company check has passed.
            If page Is Nothing Then page = New Siberix.Report.Section.PageNumbering

            Dim template = ""

            If CodLingua <> "IT" Then
                template &= "Page"
            Else
                template &= "Pagina"
            End If
            template &= " {0} "
            ' For example, "IT" with 0 gives "Pagina {0} di {1} ", and "IT" with N gives "Pagina
            ' {0} /N".
            If AnnoDefinitiva > 0 Then
                template &= "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    template &= "of"
                Else
                    template &= "di"
                End If
                template &= " {1} "
            End If

            page.Template = template
            page.Style = StyNumeriPag
            page.OffsetY = 9
            page.Continue = False
            page.SkipFirst = False
            Section.PageNumbering = page

            Return Footer

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Metodo che crea la struttura dello sviluppo dell'intestazione per del portale fornitori per la EVTEBEX_SERVICE
    ''' </summary>
    ''' <param name="Section">Elemento di tipo <see cref="Report.ISection"/></param>
    Public Function EvtebexService_Header_O(ByRef Section As ISection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        ' Builds the header with the HEADER_O.png logo and optional title and subtitle, with no
        ' database access.
        Try
            Dim StyTitolo As New Text.Style(New Graphics.Font("Arial", 14, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StySottotitolo As New Text.Style(New Graphics.Font("Arial", 10, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim txt As Text.IText = Nothing
            Dim PathImage As String
            Dim Image As Siberix.Graphics.Image
            Dim IImmagine As IImage

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            PathImage = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.RootImg, "GENERIC") + "HEADER_O.png"
            If System.IO.File.Exists(PathImage) Then
                Image = New Siberix.Graphics.Image(PathImage)
                ' Same logo box as the other _O headers: x 270 to 822, leaving 30 to 270 free for
                ' the title point (30,30) and subtitle point (30,48).
                IImmagine = Header.AddImage(Image, 270, 10)
                IImmagine.Width = New FixedWidth(552)
                IImmagine.Height = New FixedHeight(73)
            End If

            ' Blank texts are skipped. A Nothing title or subtitle throws on Trim, which is logged
            ' and gives a Nothing return after the header is already on the section.
            If Titolo.Trim <> "" Then
                txt = Header.AddText(30, 30)
                txt.Style = StyTitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            If SottoTitolo.Trim <> "" Then
                txt = Header.AddText(30, 48)
                txt.Style = StySottotitolo
                txt.Alignment = TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If

            Return Header

        Catch ex As Exception
            ' All failures end here, logged under Login.Utente. The caller receives Nothing and
            ' must check for it.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


End Class
