' Builds the repeating page headers and footers for Siberix reports, one method per layout
' variant, each adding its band to the ISection the caller passes in. Most variants fetch the
' company heading record through FunzioniPegasoWeb.RecuperaIntestazioneAzienda for Login.Azienda,
' and they stop when its Codice is blank. Where a logo is drawn, it is read from the folder
' returned by Utility.CreatePath and skipped without error when the file is absent. The three
' footer methods also set page numbering on the parent section. Every method catches its own
' exceptions, logs them against Login.Utente through Utility.LogRecord and returns Nothing, so
' callers must test the result before using it.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Sort
Imports Siberix.Report.Table
Imports Siberix.Graphics
Imports System.Data.OleDb

Partial Public Class Report


    ''' <summary>
    ''' Adds a 40-unit repeating header with a small logo at the left and the company heading in two
    ''' text columns, starting at x 350 and x 470. The company lookup runs before any drawing of
    ''' text, so a failed lookup returns Nothing. By then the header has already been requested from
    ''' Section.
    ''' </summary>
    Public Function DaltaNia_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String) As Siberix.Report.Section.IHeader
        Try
            Dim Style1 As Style = New Style(New Siberix.Graphics.Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Dim Style2 As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style3 As Style = New Style(New Siberix.Graphics.Font("Arial", 7, FontStyle.Bold), Brushes.Black)
            Dim Style3S As Style = New Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)
            Dim Style4 As Style = New Style(New Siberix.Graphics.Font("Arial", 7), Brushes.Black)
            Dim Style5 As Style = New Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)

            ' The band is obtained from the caller's section first, and everything below is
            ' positioned inside it with coordinates relative to the band.
            Dim Section1 As Siberix.Report.Section.IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 40


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            ' The record is looked up on the DBsys connection by Login.Azienda, so Login must
            ' already be set on this Report instance before any builder that reads the company
            ' heading is called.
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            ' Concatenating with an empty string turns a Nothing Codice into "", so Trim cannot
            ' throw. A blank or all-space code is treated as a failed lookup: the exception
            ' carries the company code in its message and lands in the Catch below, which returns
            ' Nothing.
            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' The logo name is appended straight onto the string returned by CreatePath, so that
            ' path must already end with a directory separator for the file to be found.
            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAziendaCAR.png"

            ' A missing logo is not an error: the header is built without an image and nothing is
            ' logged.
            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 10, 10)
                ' Fixed width and height force the image into an 88 by 50 box at (10,10), whatever
                ' the proportions of the file itself.
                Image.Width = New FixedWidth(88)
                Image.Height = New FixedHeight(50)
            End If

            Dim Text1 As Siberix.Report.Text.IText = Nothing

            ' Company name in 9-point bold at x 350, with the address block placed just below it
            ' at y 27 in 7-point text so the two stack in one column.
            Text1 = Section1.AddText(350, 15)
            Text1.Style = Style5
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.RagioneSociale)

            Text1 = Section1.AddText(350, 27)
            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            ' Recapito2 and Recapito3 each get their own line through the prefixed NewLine; an
            ' empty value still leaves its blank line, so the block always spans three lines.
            Text1.AddContent(Intestazione.Recapito1)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito2)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito3)

            ' The second column starts with a NewLine, so its first line is blank and the
            ' telephone drops one line below y 20, next to the address block rather than the
            ' company name.
            Text1 = Section1.AddText(470, 20)

            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Environment.NewLine & Intestazione.Telefono1)
            Text1.AddContent(Environment.NewLine & Intestazione.Mail1)
            Text1.AddContent(Environment.NewLine & Intestazione.CapSociale)
            ' Worked example: with a CodiceFiscale of ABC the last line reads "P.I./ABC", the
            ' fifth line of this column after the blank line, telephone, mail and share capital.
            Text1.AddContent(Environment.NewLine & "P.I./" & Intestazione.CodiceFiscale)

            Return Section1
        Catch ex As Exception
            ' Any failure, including the blank-Codice throw above, is logged against Login.Utente
            ' and turned into Nothing; callers must check for Nothing before using the header.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws only a banner logo in an 80-unit band. No company record is read, so a blank Codice
    ''' cannot make this variant return Nothing; if the logo file is absent the header is an empty
    ''' band.
    ''' </summary>
    Public Function PELTEZA_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As Siberix.Report.Section.IHeader
        '''''''''''''''''''''''''''''''''''''''''''''''''
        ' Crea Header nelle varie sezioni del documento '
        '                 (Verticale)                   '
        '''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            ' Stili Utilizzati 
            Dim StyleMedium As Style = New Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim Section1 As IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 80

            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAziendaPELTEZA.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 20, 10)
                ' At x 20 with a fixed width of 552, the banner spans out to x 572; height is
                ' fixed at 73 whatever the image's own proportions.
                Image.Width = New FixedWidth(552)
                Image.Height = New FixedHeight(73)
            End If
            
            Return Section1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same layout and failure rules as DaltaNia_Header_O; only the logo file differs.
    ''' </summary>
    Public Function PELTEZA_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String) As Siberix.Report.Section.IHeader
        Try
            Dim Style1 As Style = New Style(New Siberix.Graphics.Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Dim Style2 As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style3 As Style = New Style(New Siberix.Graphics.Font("Arial", 7, FontStyle.Bold), Brushes.Black)
            Dim Style3S As Style = New Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)
            Dim Style4 As Style = New Style(New Siberix.Graphics.Font("Arial", 7), Brushes.Black)
            Dim Style5 As Style = New Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 40


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAziendaPELTEZA.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 10, 10)
                Image.Width = New FixedWidth(88)
                Image.Height = New FixedHeight(50)
            End If

            Dim Text1 As Siberix.Report.Text.IText = Nothing

            Text1 = Section1.AddText(350, 15)
            Text1.Style = Style5
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.RagioneSociale)

            Text1 = Section1.AddText(350, 27)
            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.Recapito1)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito2)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito3)

            Text1 = Section1.AddText(470, 20)

            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Environment.NewLine & Intestazione.Telefono1)
            Text1.AddContent(Environment.NewLine & Intestazione.Mail1)
            Text1.AddContent(Environment.NewLine & Intestazione.CapSociale)
            Text1.AddContent(Environment.NewLine & "P.I./" & Intestazione.CodiceFiscale)

            Return Section1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 60-unit header with a centred logo above a horizontal rule. The rule is drawn as
    ''' the bottom border of a one-row, one-cell table rather than as a separate line object.
    ''' </summary>
    Public Function JALNENEX_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As Siberix.Report.Section.IHeader
        '''''''''''''''''''''''''''''''''''''''''''''''''
        ' Crea Header nelle varie sezioni del documento '
        '                 (Verticale)                   '
        '''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            ' Stili Utilizzati 
            Dim StyleMedium As Style = New Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            Dim Section1 As IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 60

            ' This pen is used only for the cell's bottom border below, which is what draws the
            ' rule.
            Dim myPen As Siberix.Graphics.Pen = New Siberix.Graphics.Pen(Siberix.Graphics.Colors.Black)

            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAzienda.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                ' At x 200 with width 160 the logo covers x 200 to 360, and from y 20 with height
                ' 35 it reaches y 55, just above the table at y 60.
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 200, 20)
                Image.Width = New FixedWidth(160)
                Image.Height = New FixedHeight(35)
            End If

            ' The table starts at y 60, the same value as the header height, with 20 units of
            ' spacing on each side.
            Dim Table1 As ITable = Section1.AddTable(20, 60)
            Table1.Spacings.Right = 20
            Table1.Spacings.Left = 20

            Dim Row1 As IRow = Table1.AddRow()

            Dim Cell11 As ICell = Row1.AddCell()

            ' RelativeWidth(100) gives the single cell the full width of the table, so its bottom
            ' border runs across the table between the side spacings.
            Cell11.Width = New RelativeWidth(100)
            Cell11.Borders.Bottom = New Border(myPen)

            Dim Text11 As IText = Cell11.AddText()

            ' The cell holds only a line break, which gives it one empty text line of height; that
            ' height sets how far below y 60 the border is drawn.
            Text11.AddContent(Environment.NewLine)

            Return Section1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow, coordinates and failure rules as DaltaNia_Header_O; only the logo file differs,
    ''' using the LogoAzienda.png that the Zensavex methods read too.
    ''' </summary>
    Public Function JALNENEX_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String) As Siberix.Report.Section.IHeader
        Try
            Dim Style1 As Style = New Style(New Siberix.Graphics.Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Dim Style2 As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style3 As Style = New Style(New Siberix.Graphics.Font("Arial", 7, FontStyle.Bold), Brushes.Black)
            Dim Style3S As Style = New Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)
            Dim Style4 As Style = New Style(New Siberix.Graphics.Font("Arial", 7), Brushes.Black)
            Dim Style5 As Style = New Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 40


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAzienda.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 10, 10)
                Image.Width = New FixedWidth(88)
                Image.Height = New FixedHeight(50)
            End If

            Dim Text1 As Siberix.Report.Text.IText = Nothing

            Text1 = Section1.AddText(350, 15)
            Text1.Style = Style5
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.RagioneSociale)

            Text1 = Section1.AddText(350, 27)
            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.Recapito1)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito2)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito3)

            Text1 = Section1.AddText(470, 20)

            Text1.Style = Style4
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Environment.NewLine & Intestazione.Telefono1)
            Text1.AddContent(Environment.NewLine & Intestazione.Mail1)
            Text1.AddContent(Environment.NewLine & Intestazione.CapSociale)
            Text1.AddContent(Environment.NewLine & "P.I./" & Intestazione.CodiceFiscale)

            Return Section1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 50-unit footer holding one centred contact line, and installs page numbering on
    ''' Section itself rather than on the footer band. Because of that, the numbering setting
    ''' replaces whatever the section held before.
    ''' </summary>
    Public Function JALNENEX_Footer_V(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByVal CodLingua As String) As Siberix.Report.Section.IFooter

        '''''''''''''''''''''''''''''''''''''''''''''''''
        '    Crea Footer nelle varie sezioni del        '
        '                 documento (Verticale)         '
        '''''''''''''''''''''''''''''''''''''''''''''''''
        ' CodLingua : IT= documento italiano, EN=documento inglese
        Try
            Dim StyleSmall As Style = New Style(New Siberix.Graphics.Font("Verdana", 6), Brushes.Black)
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Verdana", 8), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IFooter = Section.AddFooter()
            Section1.Repeat = True
            Section1.Height = 50

            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' Worked example: with Telefono2 empty the line still prints "Fax " followed directly
            ' by " C.F./P.IVA", because the labels are literal and the values are concatenated
            ' without checks.
            Dim Text1 As Siberix.Report.Text.IText = Section1.AddText(20, 11)
            Text1.Style = StyleSmall
            Text1.Alignment = TextAlignment.Center
            Text1.AddContent(Intestazione.RagioneSociale & " " & Intestazione.Recapito1 & " Tel. " & Intestazione.Telefono1 & " Fax " & Intestazione.Telefono2 & " C.F./P.IVA " & Intestazione.PartitaIva)
            Dim PageNumbering As PageNumbering = New PageNumbering
            Dim Number As String = ""
            ' The same test runs once for each word: any code other than IT, including Nothing or
            ' an empty string, selects the English text.
            If CodLingua <> "IT" Then
                Number = Number & "page"
            Else
                Number = Number & "Pagina"
            End If
            Number = Number & " {0} "
            If CodLingua <> "IT" Then
                Number = Number & "of"
            Else
                Number = Number & "di"
            End If
            ' With "IT" the template becomes "Pagina {0} di {1} ", trailing space included. Any
            ' other code gives "page {0} of {1} ", lowercase here, unlike the Zensavex footers.
            Number = Number & " {1} "
            PageNumbering.Template = Number
            PageNumbering.Style = StyleNormal
            PageNumbering.OffsetY = 9
            ' OffsetY, Continue and SkipFirst carry the same values in all three footer builders,
            ' so they number pages alike apart from the template text and style.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            ' Assigned to the parent section, so when more than one footer builder is called for
            ' the same section, the last call's template stays in force.
            Section.PageNumbering = PageNumbering

            Return Section1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 110-unit header: the logo sits at the top left, then the report title and subtitle
    ''' passed by the caller appear below it, from y 80.
    ''' </summary>
    Public Function Zensavex_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal TitoloReport As String, ByVal SottoTitolo As String) As Siberix.Report.Section.IHeader
        '''''''''''''''''''''''''''''''''''''''''''''''''
        ' Crea Header nelle varie sezioni del documento '
        '                 (Verticale)                   '
        '''''''''''''''''''''''''''''''''''''''''''''''''

        Try
            ' Stili Utilizzati 
            Dim StyleLarge As Style = New Style(New Siberix.Graphics.Font("Arial", 12, FontStyle.Bold), Brushes.Black)
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Arial", 10), Brushes.Black)

            Dim Section1 As IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 110

            ' Disegno Logo aziendale e posiziono in Alto a Sinistra nella sezione Header
            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAzienda.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                ' The logo is placed at y 0 with height 50, which leaves the band from 50 to 80
                ' empty above the title.
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 20, 0)
                Image.Width = New FixedWidth(165)
                Image.Height = New FixedHeight(50)

            End If

            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            ' Only the Codice check below uses this record; none of its fields are printed in this
            ' header. Even so, a blank Codice still makes the method return Nothing.
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' Titolo e sottotitolo a sinistra
            Dim Text1 As Siberix.Report.Text.IText = Section1.AddText(20, 80)
            Text1.Style = StyleLarge
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(TitoloReport)
            Text1 = Section1.AddText(20, 95)
            Text1.Style = StyleNormal
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(SottoTitolo)

            Return Section1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 40-unit header that draws only the 165 by 50 logo at (10,10). The company record is
    ''' still fetched and checked, so a failed lookup returns Nothing even though no heading text is
    ''' printed.
    ''' </summary>
    Public Function Zensavex_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String) As Siberix.Report.Section.IHeader
        Try
            Dim Style1 As Style = New Style(New Siberix.Graphics.Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            Dim Style2 As Style = New Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style3 As Style = New Style(New Siberix.Graphics.Font("Arial", 7, FontStyle.Bold), Brushes.Black)
            Dim Style3S As Style = New Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)
            Dim Style4 As Style = New Style(New Siberix.Graphics.Font("Arial", 7), Brushes.Black)
            Dim Style5 As Style = New Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IHeader = Section.AddHeader()
            Section1.Repeat = True
            Section1.Height = 40


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim PathFileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", , , , "") & "LogoAzienda.png"

            If System.IO.File.Exists(PathFileLogo) Then
                Dim ImmagineLogo As New Siberix.Graphics.Image(PathFileLogo)
                Dim Image As IImage = Section1.AddImage(ImmagineLogo, 10, 10)
                Image.Width = New FixedWidth(165)
                Image.Height = New FixedHeight(50)
            End If

            Return Section1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 75-unit footer with company details in two left-aligned columns at x 20 and x 320,
    ''' and sets page numbering on the parent Section the same way as the other footer builders.
    ''' </summary>
    Public Function Zensavex_Footer_V(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByVal CodLingua As String) As Siberix.Report.Section.IFooter
        '''''''''''''''''''''''''''''''''''''''''''''''''
        '   Crea Footer nelle varie sezioni del        '
        '                 documento (Verticale)         '
        ' CodLingua : IT= documento italiano, EN=documento inglese
        '''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            ' Stili Utilizzati 
            Dim StyleLarge As Style = New Style(New Siberix.Graphics.Font("Verdana", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Verdana", 8), Brushes.Black)
            ' StyleSmall has the same 8-point Verdana as StyleNormal here, and it styles only the
            ' page number.
            Dim StyleSmall As Style = New Style(New Siberix.Graphics.Font("Verdana", 8), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IFooter = Section.AddFooter()
            Section1.Repeat = True
            Section1.Height = 75


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim Text1 As Siberix.Report.Text.IText = Nothing
            Text1 = Section1.AddText(20, 15)
            Text1.Style = StyleLarge
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.RagioneSociale)

            ' The address block begins at y 27, below the bold name at y 15. Telefono1 and
            ' Telefono2 share its third line, separated by a single space even when one of them is
            ' empty.
            Text1 = Section1.AddText(20, 27)
            Text1.Style = StyleNormal
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.Recapito1)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito2)
            Text1.AddContent(Environment.NewLine & Intestazione.Telefono1 & " " & Intestazione.Telefono2)

            ' The leading NewLine leaves line one blank, so the VAT number prints on line two. The
            ' bare NewLine then makes the next AddContent open a blank third line, which puts
            ' CapSociale on line four.
            Text1 = Section1.AddText(320, 15)
            Text1.Style = StyleNormal
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Environment.NewLine & Intestazione.PartitaIva)
            Text1.AddContent(Environment.NewLine)
            Text1.AddContent(Environment.NewLine & Intestazione.CapSociale)

            Dim PageNumbering As PageNumbering = New PageNumbering
            Dim Number As String = ""
            ' Worked example: CodLingua "EN" builds "Page {0} of {1} " and "IT" builds "Pagina {0}
            ' di {1} ". Unlike the other vertical footer, the English word starts with a capital
            ' letter.
            If CodLingua <> "IT" Then
                Number = Number & "Page"
            Else
                Number = Number & "Pagina"
            End If
            Number = Number & " {0} "
            If CodLingua <> "IT" Then
                Number = Number & "of"
            Else
                Number = Number & "di"
            End If
            Number = Number & " {1} "
            PageNumbering.Template = Number
            PageNumbering.Style = StyleSmall
            PageNumbering.OffsetY = 9
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering

            Return Section1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same layout as Zensavex_Footer_V, but with 6-point text instead of 8 and an optional notice
    ''' line above the company name.
    ''' </summary>
    Public Function Zensavex_Footer_O(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByVal CodLingua As String, Optional ByVal Dicitura As String = "") As Siberix.Report.Section.IFooter
        ' CodLingua : IT= documento italiano, EN=documento inglese
        Try
            ' Stili Utilizzati 
            Dim StyleLarge As Style = New Style(New Siberix.Graphics.Font("Verdana", 8, FontStyle.Bold), Brushes.Black)
            ' This 6-point style is used for the optional notice and for every detail line apart
            ' from the bold company name.
            Dim StyleNormal As Style = New Style(New Siberix.Graphics.Font("Verdana", 6), Brushes.Black)
            Dim StyleSmall As Style = New Style(New Siberix.Graphics.Font("Verdana", 8), Brushes.Black)

            Dim Section1 As Siberix.Report.Section.IFooter = Section.AddFooter()
            Section1.Repeat = True
            Section1.Height = 75


            'recupero Intestazione Azienda
            Dim UtilityApp As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = UtilityApp.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If (Intestazione.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim Text1 As Siberix.Report.Text.IText = Nothing
            ' Appending "" lets an omitted or Nothing Dicitura count as blank. A blank or
            ' all-space notice adds no text object at all.
            If (Dicitura & "").Trim <> "" Then
                Text1 = Section1.AddText(20, 10)
                Text1.Style = StyleNormal
                Text1.Alignment = TextAlignment.Left
                Text1.AddContent(Dicitura)
            End If

            ' The company name stays at y 15 whether or not the notice was added at y 10, so the
            ' rest of the layout does not move to make room for the notice.
            Text1 = Section1.AddText(20, 15)
            Text1.Style = StyleLarge
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.RagioneSociale)

            Text1 = Section1.AddText(20, 27)
            Text1.Style = StyleNormal
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Intestazione.Recapito1)
            Text1.AddContent(Environment.NewLine & Intestazione.Recapito2)
            Text1.AddContent(Environment.NewLine & Intestazione.Telefono1 & " " & Intestazione.Telefono2)

            Text1 = Section1.AddText(320, 15)
            Text1.Style = StyleNormal
            Text1.Alignment = TextAlignment.Left
            Text1.AddContent(Environment.NewLine & Intestazione.PartitaIva)
            Text1.AddContent(Environment.NewLine)
            Text1.AddContent(Environment.NewLine & Intestazione.CapSociale)

            Dim PageNumbering As PageNumbering = New PageNumbering
            Dim Number As String = ""
            ' Same template rules as Zensavex_Footer_V: any code other than IT gives "Page {0} of
            ' {1} ", and IT gives the Italian words.
            If CodLingua <> "IT" Then
                Number = Number & "Page"
            Else
                Number = Number & "Pagina"
            End If
            Number = Number & " {0} "
            If CodLingua <> "IT" Then
                Number = Number & "of"
            Else
                Number = Number & "di"
            End If
            Number = Number & " {1} "
            PageNumbering.Template = Number
            PageNumbering.Style = StyleSmall
            PageNumbering.OffsetY = 9
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            ' Like the other footer builders, this sets numbering on the section and not on the
            ' footer band, replacing any earlier setting.
            Section.PageNumbering = PageNumbering

            Return Section1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
