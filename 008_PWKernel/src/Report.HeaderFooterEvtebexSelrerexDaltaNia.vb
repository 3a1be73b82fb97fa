' Builds the repeating page headers and footers of Siberix report sections in several layouts.
' Each function adds one header or footer to the section it is given. It places an image from the
' common resources folder when that file exists, then adds text: titles, the company heading read
' through FunzioniPegasoWeb.RecuperaIntestazioneAzienda, or a note plus a page-number template.
' The footer functions also attach a PageNumbering object to the section, creating one when the
' caller passes Nothing. Every function catches any exception, logs it with Utility.LogRecord for
' Me.Login.Utente and returns Nothing, so callers must test the result before using it.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Drawing.Drawing2D
Imports System.IO
Imports Siberix
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Web
Imports OfficeOpenXml


Partial Public Class Report

    ''' <summary>
    ''' Adds a repeating footer 75 high with the FOOTER.png image, an optional note and page
    ''' numbering, and returns it. Unlike the two EvtebexDesignHub footers, it first checks the
    ''' company record, and it places the note table at y 0 rather than -20.
    ''' </summary>
    Public Function EvtebexService_Footer_O(ByRef DBSys As OdbcConnection, _
                                    ByRef Section As ISection, _
                                    ByRef Page As PageNumbering, _
                                    ByVal CodLingua As String, _
                                    Optional ByVal Dicitura As String = "", _
                                    Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter

        Dim Footer As IFooter
        Dim Image As Siberix.Report.IImage
        Dim TableDicitura As Siberix.Report.Table.ITable
        Dim RowDicitura As Siberix.Report.Table.IRow
        Dim CellDicitura As Siberix.Report.Table.ICell
        Dim TextDicitura As Siberix.Report.Text.IText

        Dim TextPageNumbering As String
        Dim StylePagine As Siberix.Report.Text.Style

        Try
            ' Two Verdana styles are used: size 6 for the note text and size 8 for the page-number
            ' line.
            Dim StyleDicitura As New Siberix.Report.Text.Style(New Font("Verdana", 6), Brushes.Black)

            StylePagine = New Siberix.Report.Text.Style(New Font("Verdana", 8), Brushes.Black)

            Footer = Section.AddFooter()
            ' Repeat is set so the footer repeats across the section's pages. Height 75 is the
            ' band that the image, note and numbering share.
            Footer.Repeat = True
            Footer.Height = 75

            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            'leggo l'intestazione dell'azienda
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            ' The record is fetched only to confirm that the logged-in company exists, and none of
            ' its fields is printed in this footer. A blank Codice throws, so the Catch returns
            ' Nothing and the caller gets no footer.
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)


            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "FOOTER.png"
            ' The image is optional. When FOOTER.png is missing, the footer still gets its note
            ' and numbering. The image is drawn at (10, -15) with a fixed 631 by 120 size, which
            ' is taller than the 75 footer height set above.
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Image = Footer.AddImage(ImageStradale, 10, -15)
                Image.Width = New FixedWidth(631)
                Image.Height = New FixedHeight(120)
            End If


            ' Trim treats Nothing as empty, so a Nothing or blank Dicitura adds no table at all.
            ' Otherwise a table 570 wide at (18, 0), with one row and one cell, holds the note,
            ' aligned left and bottom in the size 6 style.
            If Trim(Dicitura) <> "" Then
                TableDicitura = Footer.AddTable(18, 0)
                TableDicitura.Width = New FixedWidth(570)

                RowDicitura = TableDicitura.AddRow()
                CellDicitura = RowDicitura.AddCell()
                CellDicitura.Width = New RelativeWidth(80)
                TextDicitura = CellDicitura.AddText()
                TextDicitura.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextDicitura.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextDicitura.Style = StyleDicitura
                TextDicitura.AddContent(Dicitura)
            End If

            ' Page is ByRef. When the caller passes Nothing, a new PageNumbering is created and
            ' also handed back through the argument, so the caller holds the same object that is
            ' attached to the section.
            If Page Is Nothing Then
                Page = New PageNumbering()
            End If


            ' Only a code equal to "IT" yields Italian words, and any other value, Nothing
            ' included, yields English. Trace for CodLingua "IT" with AnnoDefinitiva 0: "Pagina",
            ' then " {0} ", then "di", then " {1} ", which gives "Pagina {0} di {1} ".
            TextPageNumbering = ""
            If CodLingua <> "IT" Then
                TextPageNumbering = TextPageNumbering & "Page"
            Else
                TextPageNumbering = TextPageNumbering & "Pagina"
            End If
            TextPageNumbering = TextPageNumbering & " {0} "

            ' A positive AnnoDefinitiva replaces the "of"/"di" and {1} part with "/" followed by
            ' the number itself, so no {1} placeholder is emitted. Example: CodLingua "EN" with
            ' AnnoDefinitiva 3 gives "Page {0} /3". Zero or negative values take the else branch.
            If AnnoDefinitiva > 0 Then
                TextPageNumbering = TextPageNumbering & "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    TextPageNumbering = TextPageNumbering & "of"
                Else
                    TextPageNumbering = TextPageNumbering & "di"
                End If
                TextPageNumbering = TextPageNumbering & " {1} "
            End If

            ' The template keeps {0} and {1} as literal placeholders for PageNumbering. Template,
            ' Style, OffsetY, Continue and SkipFirst are all overwritten, so a Page object reused
            ' from an earlier call does not keep its old settings.
            Page.Template = TextPageNumbering
            Page.Style = StylePagine
            Page.OffsetY = 9
            Page.Continue = False
            Page.SkipFirst = False

            ' The numbering is set on the section rather than on the footer object. The footer
            ' that is returned holds only the image and the note.
            Section.PageNumbering = Page
            Return Footer
        Catch ex As Exception
            ' Any failure, including a missing company record, is logged under the current user
            ' and reaches the caller only as Nothing. Parts already added to Section before the
            ' failure are not removed here.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a repeating header 60 high with HEADER.png and two left-aligned lines: TitoloReport in
    ''' bold Arial 12 at (20, 80) and SottoTitolo in Arial 10 at (20, 95). The company record is
    ''' read only as a check, and a missing company makes the method log and return Nothing.
    ''' </summary>
    Public Function EvtebexDesignHub_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal TitoloReport As String, ByVal SottoTitolo As String) As Section.IHeader

        Dim Header As IHeader
        Dim Text As Siberix.Report.Text.IText


        Try
            Dim StyleTesto As New Siberix.Report.Text.Style(New Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
            Dim StyleTesto2 As New Siberix.Report.Text.Style(New Font("Arial", 10), Brushes.Black)

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60


            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "HEADER.png"

            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                ' The image sits at (20, 0) with a fixed 592 by 80 size. The title line below
                ' starts at y 80, where the image's bottom edge lies (0 + 80).
                Dim Image As IImage = Header.AddImage(ImageStradale, 20, 0)
                Image.Width = New FixedWidth(592)
                Image.Height = New FixedHeight(80)
            End If


            'leggo l'intestazione dell'azienda
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            ' The check runs after the image has been placed. A blank Codice throws, leaving the
            ' image already added to the header that is then not returned.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)

            ' Unlike EvtebexDesignHub_Header_O, this method adds the title and subtitle even when
            ' they are empty, so both text items are always created.
            Text = Header.AddText(20, 80)
            Text.Style = StyleTesto
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(TitoloReport)

            Text = Header.AddText(20, 95)
            Text.Style = StyleTesto2
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(SottoTitolo)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same layout and page numbering as EvtebexService_Footer_O, except the note table starts at
    ''' y -20. It does not read the company record, so a missing company does not stop the footer.
    ''' </summary>
    Public Function EvtebexDesignHub_Footer_V(ByRef DBSys As OdbcConnection, _
                                    ByRef Section As ISection, _
                                    ByRef Page As PageNumbering, _
                                    ByVal CodLingua As String, _
                                    Optional ByVal Dicitura As String = "", _
                                    Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter

        Dim Footer As IFooter
        Dim Image As Siberix.Report.IImage
        Dim TableDicitura As Siberix.Report.Table.ITable
        Dim RowDicitura As Siberix.Report.Table.IRow
        Dim CellDicitura As Siberix.Report.Table.ICell
        Dim TextDicitura As Siberix.Report.Text.IText

        Dim TextPageNumbering As String
        Dim StylePagine As Siberix.Report.Text.Style

        ' The layout matches EvtebexService_Footer_O: Verdana 6 for the note, Verdana 8 for the
        ' numbering, and a repeating band 75 high.
        Try
            Dim StyleDicitura As New Siberix.Report.Text.Style(New Font("Verdana", 6), Brushes.Black)

            StylePagine = New Siberix.Report.Text.Style(New Font("Verdana", 8), Brushes.Black)

            Footer = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "FOOTER.png"
            ' The image is resolved from the common resources folder on each call. If FOOTER.png
            ' is absent, only the note and the numbering are produced.
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Image = Footer.AddImage(ImageStradale, 10, -15)
                Image.Width = New FixedWidth(631)
                Image.Height = New FixedHeight(120)
            End If


            ' A Nothing or blank Dicitura skips the table, because Trim returns an empty string
            ' for both.
            If Trim(Dicitura) <> "" Then
                TableDicitura = Footer.AddTable(18, -20)
                TableDicitura.Width = New FixedWidth(570)

                RowDicitura = TableDicitura.AddRow()
                CellDicitura = RowDicitura.AddCell()
                CellDicitura.Width = New RelativeWidth(80)
                TextDicitura = CellDicitura.AddText()
                TextDicitura.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextDicitura.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextDicitura.Style = StyleDicitura
                TextDicitura.AddContent(Dicitura)
            End If

            ' As in the other footers, a Nothing Page is replaced by a new object, and the caller
            ' receives that object through the ByRef argument.
            If Page Is Nothing Then
                Page = New PageNumbering()
            End If


            TextPageNumbering = ""
            If CodLingua <> "IT" Then
                TextPageNumbering = TextPageNumbering & "Page"
            Else
                TextPageNumbering = TextPageNumbering & "Pagina"
            End If
            TextPageNumbering = TextPageNumbering & " {0} "

            ' Example: CodLingua "IT" with AnnoDefinitiva 7 gives "Pagina {0} /7". With 0, the
            ' same code gives "Pagina {0} di {1} ".
            If AnnoDefinitiva > 0 Then
                TextPageNumbering = TextPageNumbering & "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    TextPageNumbering = TextPageNumbering & "of"
                Else
                    TextPageNumbering = TextPageNumbering & "di"
                End If
                TextPageNumbering = TextPageNumbering & " {1} "
            End If

            ' Overwriting all five PageNumbering settings means a Page object passed in from
            ' another section always leaves with the same values.
            Page.Template = TextPageNumbering
            Page.Style = StylePagine
            Page.OffsetY = 9
            Page.Continue = False
            Page.SkipFirst = False

            ' The numbering object is stored on the section, so the Footer returned carries no
            ' page-number text of its own.
            Section.PageNumbering = Page
            Return Footer
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Identical in layout and numbering to EvtebexDesignHub_Footer_V; any change to one should be
    ''' weighed against the other.
    ''' </summary>
    Public Function EvtebexDesignHub_Footer_O(ByRef DBSys As OdbcConnection, _
                                    ByRef Section As ISection, _
                                    ByRef Page As PageNumbering, _
                                    ByVal CodLingua As String, _
                                    Optional ByVal Dicitura As String = "", _
                                    Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter

        Dim Footer As IFooter
        Dim Image As Siberix.Report.IImage
        Dim TableDicitura As Siberix.Report.Table.ITable
        Dim RowDicitura As Siberix.Report.Table.IRow
        Dim CellDicitura As Siberix.Report.Table.ICell
        Dim TextDicitura As Siberix.Report.Text.IText

        Dim TextPageNumbering As String
        Dim StylePagine As Siberix.Report.Text.Style

        Try
            Dim StyleDicitura As New Siberix.Report.Text.Style(New Font("Verdana", 6), Brushes.Black)

            StylePagine = New Siberix.Report.Text.Style(New Font("Verdana", 8), Brushes.Black)

            Footer = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "FOOTER.png"
            ' When FOOTER.png exists, it is drawn at (10, -15) with a size of 631 by 120, the same
            ' as in the other two footers.
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Image = Footer.AddImage(ImageStradale, 10, -15)
                Image.Width = New FixedWidth(631)
                Image.Height = New FixedHeight(120)
            End If


            If Trim(Dicitura) <> "" Then
                ' The note table is 570 wide at (18, -20), with one row and a single cell of
                ' relative width 80, holding left- and bottom-aligned text.
                TableDicitura = Footer.AddTable(18, -20)
                TableDicitura.Width = New FixedWidth(570)

                RowDicitura = TableDicitura.AddRow()
                CellDicitura = RowDicitura.AddCell()
                CellDicitura.Width = New RelativeWidth(80)
                TextDicitura = CellDicitura.AddText()
                TextDicitura.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextDicitura.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextDicitura.Style = StyleDicitura
                TextDicitura.AddContent(Dicitura)
            End If

            If Page Is Nothing Then
                Page = New PageNumbering()
            End If


            TextPageNumbering = ""
            ' For CodLingua "EN" with AnnoDefinitiva 0, this builds "Page {0} of {1} ". For "IT",
            ' it builds "Pagina {0} di {1} ".
            If CodLingua <> "IT" Then
                TextPageNumbering = TextPageNumbering & "Page"
            Else
                TextPageNumbering = TextPageNumbering & "Pagina"
            End If
            TextPageNumbering = TextPageNumbering & " {0} "

            If AnnoDefinitiva > 0 Then
                TextPageNumbering = TextPageNumbering & "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    TextPageNumbering = TextPageNumbering & "of"
                Else
                    TextPageNumbering = TextPageNumbering & "di"
                End If
                TextPageNumbering = TextPageNumbering & " {1} "
            End If

            Page.Template = TextPageNumbering
            Page.Style = StylePagine
            Page.OffsetY = 9
            Page.Continue = False
            Page.SkipFirst = False

            ' Whatever Page the caller passed, or the newly created one, ends up attached to
            ' Section before the footer is returned.
            Section.PageNumbering = Page
            Return Footer
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a repeating header 60 high with HEADER_O.png, sized 552 by 73 at (270, 10), and an
    ''' optional title and subtitle at x 30. No database connection is taken and no company record
    ''' is read.
    ''' </summary>
    Public Function EvtebexDesignHub_Header_O(ByRef Section As ISection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As Siberix.Report.Text.Style
        Dim StyleSottoTitolo As Siberix.Report.Text.Style
        Dim Text As Siberix.Report.Text.IText = Nothing

        Try
            StyleTitolo = New Siberix.Report.Text.Style(New Font("Arial", 14, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
            StyleSottoTitolo = New Siberix.Report.Text.Style(New Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Brushes.Black)

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "HEADER_O.png"
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Dim Image As IImage = Header.AddImage(ImageStradale, 270, 10)
                Image.Width = New FixedWidth(552)
                Image.Height = New FixedHeight(73)
            End If

            'titolo
            If Titolo.Trim <> "" Then
                ' Titolo.Trim is the String method, so a Nothing title throws before this point
                ' and the Catch returns Nothing. A blank title only skips the bold Arial 14 line
                ' at (30, 30).
                Text = Header.AddText(30, 30)
                Text.Style = StyleTitolo
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo)
            End If

            If SottoTitolo.Trim <> "" Then
                ' The subtitle sits 18 below the title, at y 48, in bold Arial 10. It is added at
                ' the same position whether or not the title was skipped.
                Text = Header.AddText(30, 48)
                Text.Style = StyleSottoTitolo
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(SottoTitolo)
            End If

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Adds a repeating header 75 high with LogoAzienda.png, sized 50 by 65 at (250, 10). To its
    ''' right, at x 370, it adds the company RagioneSociale in bold dark-blue Arial 9 and an Arial 8
    ''' rich-text block of Recapito2, phones, PartitaIva, Mail1 and Web.
    ''' </summary>
    Public Function Selrerex_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, _
                                     ByVal Titolo1 As String) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.DarkBlue)
        Dim StyleSottoTitolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.DarkBlue)
        Dim Text As Siberix.Report.Text.IText = Nothing


        Try
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "LogoAzienda.png"
            ' A missing logo file only drops the image. The company text is still written at the
            ' same x 370.
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Dim Image As IImage = Header.AddImage(ImageStradale, 250, 10)
                Image.Width = New FixedWidth(50)
                Image.Height = New FixedHeight(65)
            End If


            'leggo l'intestazione dell'azienda
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            ' The company record is read after the logo has been placed. A blank Codice throws,
            ' and the header ends with a Nothing return.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)


            ' The name is placed at y 10 and the details block at y 20, 10 units lower. The block
            ' itself opens with a NewLine, so it starts with a line break.
            Text = Header.AddText(370, 10)
            Text.Style = StyleTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(370, 20)
            Text.Style = StyleSottoTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim TestoSedeOperativa As String
            'riga intestazione azienda
            TestoSedeOperativa = System.Environment.NewLine
            TestoSedeOperativa = TestoSedeOperativa & "<i>Sede Operativa:</i> " & System.Environment.NewLine & IntestazioneAzienda.Recapito2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.PartitaIva
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Mail1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Web

            ' Each NewLine becomes <BR> before HtmlDecode, so the <i> and <BR> tags reach
            ' AddRichContent as markup. Entities stored in the company fields come out as
            ' characters. Example: a NewLine, then "<i>Sede Operativa:</i> ", a NewLine and "A
            ' &amp; B" becomes "<BR><i>Sede Operativa:</i> <BR>A & B".
            Text.AddRichContent(HttpUtility.HtmlDecode(TestoSedeOperativa.Replace(System.Environment.NewLine, "<BR>")))

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A left-aligned variant of Selrerex_Header_V. It builds a header 60 high with an 80 by 100
    ''' logo at x 20 and the company text at x 110. SpacingTopAggiuntivo is added to the y of the
    ''' logo and of both text items, so with 15 the logo and name start at y 25 and the block at y
    ''' 35.
    ''' </summary>
    Public Function Selrerex_Header_V_SX(ByRef Section As ISection, ByRef DBSys As OdbcConnection, _
                                     ByVal Titolo1 As String, _
                                     Optional ByVal SpacingTopAggiuntivo As Integer = 0) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.DarkBlue)
        Dim StyleSottoTitolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.DarkBlue)
        Dim Text As Siberix.Report.Text.IText = Nothing


        Try
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "LogoAzienda.png"
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Dim Image As IImage = Header.AddImage(ImageStradale, 20, 10 + SpacingTopAggiuntivo)
                Image.Width = New FixedWidth(80)
                Image.Height = New FixedHeight(100)
            End If


            'leggo l'intestazione dell'azienda
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            ' As in Selrerex_Header_V, a blank Codice stops the method after the logo has already
            ' been added.
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)


            Text = Header.AddText(110, 10 + SpacingTopAggiuntivo)
            Text.Style = StyleTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(110, 20 + SpacingTopAggiuntivo)
            Text.Style = StyleSottoTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim TestoSedeOperativa As String
            'riga intestazione azienda
            TestoSedeOperativa = System.Environment.NewLine
            ' This builds the same block as Selrerex_Header_V, except that no space follows the
            ' label before its line break.
            TestoSedeOperativa = TestoSedeOperativa & "<i>Sede Operativa:</i>" & System.Environment.NewLine & IntestazioneAzienda.Recapito2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.PartitaIva
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Mail1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Web


            ' The same NewLine-to-<BR> conversion and HtmlDecode as in Selrerex_Header_V apply, so
            ' the <i> label reaches AddRichContent as markup.
            Text.AddRichContent(HttpUtility.HtmlDecode(TestoSedeOperativa.Replace(System.Environment.NewLine, "<BR>")))

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Like Selrerex_Header_V_SX, but with a larger logo at x 40, text at x 170 and a base offset of
    ''' 20. It also shows the registered address before the operating one.
    ''' </summary>
    Public Function Selrerex_Header_V_SX_NEW(ByRef Section As ISection, ByRef DBSys As OdbcConnection, _
                                     Optional ByVal Titolo1 As String = "", _
                                     Optional ByVal SpacingTopAggiuntivo As Integer = 0) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.DarkBlue)
        Dim StyleSottoTitolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.DarkBlue)
        Dim Text As Siberix.Report.Text.IText = Nothing


        Try
            Header = Section.AddHeader()
            Header.Repeat = True
            ' The header height is 50 here, while the logo alone is 145 high and starts at y 20 or
            ' lower.
            Header.Height = 50

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "LogoAzienda.png"
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                ' Example: with SpacingTopAggiuntivo 10, the logo sits at (40, 30), the name at
                ' (170, 30) and the details block at (170, 40).
                Dim Image As IImage = Header.AddImage(ImageStradale, 40, 20 + SpacingTopAggiuntivo)
                Image.Width = New FixedWidth(120)
                Image.Height = New FixedHeight(145)
            End If


            'leggo l'intestazione dell'azienda
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)


            Text = Header.AddText(170, 20 + SpacingTopAggiuntivo)
            Text.Style = StyleTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(170, 30 + SpacingTopAggiuntivo)
            Text.Style = StyleSottoTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim TestoSedeOperativa As String
            'riga intestazione azienda
            TestoSedeOperativa = System.Environment.NewLine
            ' Recapito1 is followed by a NewLine, and the next line starts with another one, so an
            ' empty line separates the two address sections. The result reads
            ' "...Recapito1<BR><BR><i>Sede Operativa:</i><BR>Recapito2...".
            TestoSedeOperativa = TestoSedeOperativa & "<i>Sede Legale:</i>" & System.Environment.NewLine & IntestazioneAzienda.Recapito1 & System.Environment.NewLine
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & "<i>Sede Operativa:</i>" & System.Environment.NewLine & IntestazioneAzienda.Recapito2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Telefono2
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.PartitaIva
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Mail1
            TestoSedeOperativa = TestoSedeOperativa & System.Environment.NewLine & IntestazioneAzienda.Web


            ' Entities stored in Recapito1 and the other fields are decoded to characters here,
            ' just like the markup of the two labels.
            Text.AddRichContent(HttpUtility.HtmlDecode(TestoSedeOperativa.Replace(System.Environment.NewLine, "<BR>")))

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a repeating header 60 high: LogoAzienda.png, sized 88 by 50 at (10, 10), on the left,
    ''' and two plain-text columns of company details at x 350 and x 470. The company record is read
    ''' before the logo or any text is added, so a missing company stops the call before anything is
    ''' drawn.
    ''' </summary>
    Public Function Selrerex_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As New Siberix.Report.Text.Style(New Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
        Dim SyleSottoTitolo1 As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
        Dim StyleSottoTitolo2 As New Siberix.Report.Text.Style(New Font("Arial", 7, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
        Dim StyleSottoTitolo3 As New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)
        Dim StyleSottoTitolo4 As New Siberix.Report.Text.Style(New Font("Arial", 7), Brushes.Black)
        Dim StyleSottoTitolo5TitoloSpecifico As New Siberix.Report.Text.Style(New Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Brushes.Black)

        Dim Text As Siberix.Report.Text.IText = Nothing

        Try

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            'leggo l'intestazione dell'azienda
            Dim PegasoWeb As New FunzioniPegasoWeb(Me.Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBsys, Me.Login.Azienda)
            If Trim(IntestazioneAzienda.Codice) = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Me.Login.Azienda)

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "LogoAzienda.png"
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Dim Image As IImage = Header.AddImage(ImageStradale, 10, 10)
                Image.Width = New FixedWidth(88)
                Image.Height = New FixedHeight(50)
            End If

            'SEDE OPERATIVA:
            Text = Nothing
            ' The name is set in bold Arial 9 at (350, 15). The three address lines below it start
            ' 12 units lower, at y 27, in Arial 7.
            Text = Header.AddText(350, 15)
            Text.Style = StyleSottoTitolo5TitoloSpecifico
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(350, 27)
            Text.Style = StyleSottoTitolo4
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' Plain AddContent is used, with no <BR> conversion or HtmlDecode. Each NewLine is
            ' passed as is, and any entity stored in these fields is printed unchanged.
            Text.AddContent(IntestazioneAzienda.Recapito1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Recapito2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Recapito3)

            ' The second column starts at y 22 with a leading NewLine, so its first line is empty.
            ' The fields then follow one per line: Telefono1, Telefono2, Mail1, CapSociale and
            ' CodiceFiscale.
            Text = Header.AddText(470, 22)
            Text.Style = StyleSottoTitolo4
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.CapSociale)
            ' The fixed prefix is glued to the value. A CodiceFiscale of "X" prints as "P.I./X",
            ' and an empty one leaves "P.I./" alone on the last line.
            Text.AddContent(System.Environment.NewLine & "P.I./" & IntestazioneAzienda.CodiceFiscale)

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a repeating header 80 high holding only LogoAziendaCAR.png, sized 552 by 73 at (20,
    ''' 10). Without that file, it returns a header with no content. No company record is read and
    ''' no text is added.
    ''' </summary>
    Public Function DaltaNia_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, _
                                     ByVal Titolo1 As String) As Section.IHeader
        Dim Header As IHeader
        Dim StyleTitolo As New Siberix.Report.Text.Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
        Dim StyleSottoTitolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

        Try
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 80

            'inserisco l'immagine
            Dim NomeImmagine As String = Utility.CreatePath(TypePath.Risorse_Comune) & "LogoAziendaCAR.png"
            If File.Exists(NomeImmagine) Then
                Dim ImageStradale As New Siberix.Graphics.Image(NomeImmagine)
                Dim Image As IImage = Header.AddImage(ImageStradale, 20, 10)
                Image.Width = New FixedWidth(552)
                Image.Height = New FixedHeight(73)
            End If


            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try


    End Function

End Class
