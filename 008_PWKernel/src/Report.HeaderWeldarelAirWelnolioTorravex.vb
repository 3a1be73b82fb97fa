' Builds repeating page headers for reports in several company layouts with the Siberix Report
' library. Each function adds a header to the given Section, marks it to repeat, and loads the
' company heading for Login.Azienda through FunzioniPegasoWeb.RecuperaIntestazioneAzienda; a
' result with a blank Codice is treated as a failure. All but the Torravex layout then place the
' shared LogoAzienda.png, if the file exists, and write text blocks at fixed x,y positions.
' Torravex_Header_V instead nests tables and adds billing and shipping boxes from the client
' record and caller values. Every function catches any exception, logs it against Login.Utente and
' returns Nothing, so callers must check the result before using it.
Imports TelnoVan
Imports Siberix
Imports Siberix.Report

Partial Public Class Report


    ''' <summary>
    ''' Builds the WELDAREL header: logo, company name and first address, share capital and VAT
    ''' number, plus an optional title and subtitle. Returns the header, or Nothing after logging if
    ''' any step fails. A Nothing Titolo or SottoTitolo makes Trim throw, which also ends in that
    ''' Nothing result.
    ''' </summary>
    Public Function WELDARELContabilita_Header_V(ByRef Section As Siberix.Report.Section.ISection,
                                             ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                             ByVal Titolo As String,
                                             ByVal SottoTitolo As String) As Siberix.Report.Section.IHeader
        Try

            ' The three styles differ only in size and weight: 12 pt bold for the title, 8 pt bold
            ' for the subtitle and 7 pt regular for the company details.
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleSottoTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            ' The header is created on Section before the company lookup and layout, so when a
            ' later step throws, the section already holds this partly built header even though
            ' the caller gets Nothing.
            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True
            ' Height 90 leaves room for the title at y 70 and the subtitle at y 85, both below the
            ' logo that spans y 5 to 55.
            _Header.Height = 90

            ' Each builder that places a logo uses this same path, the generic resources folder
            ' with a fixed file name appended; only the size and position of the logo differ
            ' between them.
            Dim LogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Rep_resources_Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            Dim FunzAziende As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzAziende.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' A lookup that returns a Nothing or blank Codice is turned into an exception carrying
            ' the company code, so it ends in the same logged Nothing result as any other failure.
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)


            ' A missing logo file is not an error, and the header is built without the image. At
            ' 15,5 and 88 by 50 the logo covers x 15 to 103 and y 5 to 55, clear of the text that
            ' starts at x 190.
            If System.IO.File.Exists(LogoAzienda) = True Then
                Dim Image As Siberix.Graphics.Image = New Siberix.Graphics.Image(LogoAzienda)
                Dim _Logo As Siberix.Report.IImage = _Header.AddImage(Image, 15, 5)
                _Logo.Width = New Siberix.Report.FixedWidth(88)
                _Logo.Height = New Siberix.Report.FixedHeight(50)
            End If


            ' txt is reused for every block. Each AddText call returns a new block, so earlier
            ' blocks keep their content when txt is reassigned.
            Dim txt As Siberix.Report.Text.IText = Nothing

            'Titolo
            If Titolo.Trim <> "" Then
                ' Title and subtitle both start at x 190 under the company text. When the value is
                ' empty or only spaces, the block is not added at all.
                txt = _Header.AddText(190, 70)
                txt.Style = StyleTitolo
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            If SottoTitolo.Trim <> "" Then
                txt = _Header.AddText(190, 85)
                txt.Style = StyleSottoTitolo
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If

            ' Company name and first address go on two lines at x 240. The share capital and VAT
            ' number follow in a second block at x 450.
            txt = _Header.AddText(240, 5)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            ' The & operator turns a Nothing field into an empty string, so a missing value prints
            ' as an empty line instead of throwing.
            txt.AddContent(DatiAzienda.RagioneSociale & Environment.NewLine & DatiAzienda.Recapito1)

            txt = _Header.AddText(450, 5)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            ' Lingua is only the text buffer for this block: CapSociale, then PartitaIva on the
            ' next line.
            Dim Lingua As String = DatiAzienda.CapSociale
            Lingua &= Environment.NewLine & DatiAzienda.PartitaIva
            txt.AddContent(Lingua)


            WELDARELContabilita_Header_V = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            WELDARELContabilita_Header_V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the AIR header: logo, then name, addresses and phones at x 245, then capital, VAT and
    ''' two mails at x 460, plus an optional Modulo label in small type. Any failure is logged and
    ''' the function returns Nothing.
    ''' </summary>
    Public Function AIR_Header_V(ByRef Section As Siberix.Report.Section.ISection,
                                             ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                             ByVal Modulo As String) As Siberix.Report.Section.IHeader
        Try

            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' Despite its name, StyleNormal7 uses a 6 pt font, and it is applied only to the
            ' Modulo label.
            Dim StyleNormal7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True
            _Header.Height = 60

            Dim LogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Rep_resources_Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            ' At 15,10 with width 200, the logo spans x 15 to 215, leaving the text column at x
            ' 245 to its right.
            If System.IO.File.Exists(LogoAzienda) = True Then

                Dim Image As Siberix.Graphics.Image = New Siberix.Graphics.Image(LogoAzienda)
                Dim _Logo As Siberix.Report.IImage = _Header.AddImage(Image, 15, 10)
                _Logo.Width = New Siberix.Report.FixedWidth(200)
                _Logo.Height = New Siberix.Report.FixedHeight(80)
            End If


            ' Here the company lookup runs after the logo is placed, so a failed lookup ends the
            ' call with the image already in the header.
            Dim FunzAziende As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzAziende.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim txt As Siberix.Report.Text.IText
            ' The left column is split into two blocks: name and first address on two lines at y
            ' 10, then the second address and both phone numbers on three lines at y 30.
            txt = _Header.AddText(245, 10)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            txt.AddContent(DatiAzienda.RagioneSociale & Environment.NewLine & DatiAzienda.Recapito1)

            txt = _Header.AddText(245, 30)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left

            Dim Lingua As String = ""
            Lingua = DatiAzienda.Recapito2
            Lingua &= Environment.NewLine & DatiAzienda.Telefono1
            Lingua &= Environment.NewLine & DatiAzienda.Telefono2
            txt.AddContent(Lingua)

            ' The VB string <> operator treats Nothing as equal to "", so a Nothing Modulo is
            ' skipped here instead of throwing. The title checks in the other builders call Trim,
            ' which does throw on Nothing.
            If Modulo <> "" Then
                ' At 26,6 the label starts 4 points above the logo's top edge at y 10, and within
                ' the logo's width.
                txt = _Header.AddText(26, 6)
                txt.Style = StyleNormal7
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Modulo)
            End If

            ' Right column: capital, VAT and both mails on four lines from y 20. An empty field
            ' still leaves its line break, so the values after it stay on their own lines.
            txt = _Header.AddText(460, 20)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            Lingua = ""
            Lingua &= DatiAzienda.CapSociale
            Lingua &= Environment.NewLine & DatiAzienda.PartitaIva
            Lingua &= Environment.NewLine & DatiAzienda.Mail1
            Lingua &= Environment.NewLine & DatiAzienda.Mail2
            txt.AddContent(Lingua)


            AIR_Header_V = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AIR_Header_V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same layout as AIR_Header_V, but with a 150 by 50 logo, 7 pt details and, in place of
    ''' Modulo, an optional bold 10 pt Titolo at the left. A Nothing Titolo makes Trim throw; that
    ''' failure, like any other, is logged and returns Nothing.
    ''' </summary>
    Public Function AIR_Header_O(ByRef Section As Siberix.Report.Section.ISection,
                                             ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                            ByVal Titolo As String) As Siberix.Report.Section.IHeader
        Try

            Dim StyleTitolo1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True
            _Header.Height = 60

            Dim LogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Rep_resources_Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If System.IO.File.Exists(LogoAzienda) = True Then

                Dim Image As Siberix.Graphics.Image = New Siberix.Graphics.Image(LogoAzienda)
                Dim _Logo As Siberix.Report.IImage = _Header.AddImage(Image, 15, 10)
                ' The logo runs from y 10 to y 60, which is exactly where the title below begins.
                _Logo.Width = New Siberix.Report.FixedWidth(150)
                _Logo.Height = New Siberix.Report.FixedHeight(50)
            End If

            Dim FunzAziende As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzAziende.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim txt As Siberix.Report.Text.IText
            txt = _Header.AddText(245, 10)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            txt.AddContent(DatiAzienda.RagioneSociale & Environment.NewLine & DatiAzienda.Recapito1)

            txt = _Header.AddText(245, 30)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left

            Dim Lingua As String = ""
            Lingua = DatiAzienda.Recapito2
            Lingua &= Environment.NewLine & DatiAzienda.Telefono1
            Lingua &= Environment.NewLine & DatiAzienda.Telefono2
            txt.AddContent(Lingua)

            ' Titolo is trimmed only for this test. The untrimmed value is what gets printed.
            If Titolo.Trim <> "" Then
                ' y 60 equals the header height set above, so the title starts at the header's
                ' lower edge.
                txt = _Header.AddText(15, 60)
                txt.Style = StyleTitolo1
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Titolo)
            End If


            txt = _Header.AddText(460, 20)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            Lingua = ""
            Lingua &= DatiAzienda.CapSociale
            Lingua &= Environment.NewLine & DatiAzienda.PartitaIva
            Lingua &= Environment.NewLine & DatiAzienda.Mail1
            Lingua &= Environment.NewLine & DatiAzienda.Mail2
            txt.AddContent(Lingua)


            AIR_Header_O = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AIR_Header_O = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the Welnolio header: company name in bold, then address, tax code and VAT in one
    ''' column, with phone, mail, website and a further mail in a second column at x 450. Returns
    ''' Nothing after logging if any step fails.
    ''' </summary>
    Public Function Welnolio_Header_V(ByRef Section As Siberix.Report.Section.ISection,
                                             ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                             ByVal Titolo1 As String) As Siberix.Report.Section.IHeader
        Try

            ' Bold 8 pt is used only for the company name. Everything else in this header uses
            ' regular 8 pt.
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True
            _Header.Height = 60

            Dim LogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Rep_resources_Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If System.IO.File.Exists(LogoAzienda) = True Then

                Dim Image As Siberix.Graphics.Image = New Siberix.Graphics.Image(LogoAzienda)
                Dim _Logo As Siberix.Report.IImage = _Header.AddImage(Image, 15, 10)
                ' From 15,10 the 128 by 55 logo reaches x 143, well left of the text column at x
                ' 245.
                _Logo.Width = New Siberix.Report.FixedWidth(128)
                _Logo.Height = New Siberix.Report.FixedHeight(55)
            End If

            Dim FunzAziende As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzAziende.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            Dim txt As Siberix.Report.Text.IText
            ' The name gets its own block at y 10 so that only it is bold. The address, tax code
            ' and VAT block starts one step lower at y 20.
            txt = _Header.AddText(245, 10)
            txt.Style = StyleTitolo
            txt.Alignment = Siberix.Report.TextAlignment.Left
            txt.AddContent(DatiAzienda.RagioneSociale)

            txt = _Header.AddText(245, 20)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left

            Dim Lingua As String = ""
            Lingua &= DatiAzienda.Recapito1
            Lingua &= Environment.NewLine & DatiAzienda.CodiceFiscale
            Lingua &= Environment.NewLine & DatiAzienda.PartitaIva
            txt.AddContent(Lingua)

            txt = _Header.AddText(450, 20)
            txt.Style = StyleNormal
            txt.Alignment = Siberix.Report.TextAlignment.Left
            Lingua = ""
            Lingua &= DatiAzienda.Telefono1
            Lingua &= Environment.NewLine & DatiAzienda.Mail1
            Lingua &= Environment.NewLine & DatiAzienda.Web
            ' Mail5, not Mail2, is the fourth line of the right column. An empty field still
            ' leaves its line, so the later values do not move up.
            Lingua &= Environment.NewLine & DatiAzienda.Mail5

            txt.AddContent(Lingua)


            Welnolio_Header_V = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Welnolio_Header_V = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the second Welnolio header: logo at 10,10, 9 pt bold company name at x 350, then
    ''' address, tax code and VAT beneath it, and phone, mail, website and Mail5 at x 460. Unlike
    ''' the other builders it takes DBsys before Section, so callers must pass them in that order.
    ''' </summary>
    Public Function Welnolio_Header_O(ByRef DBsys As System.Data.Odbc.OdbcConnection,
                                           ByRef Section As Siberix.Report.Section.ISection,
                                           ByVal Titolo1 As String,
                                           ByVal Sottotitolo1 As String) As Siberix.Report.Section.IHeader
        Try
            Dim StyleTitolo1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleTestoTitolo1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBodyTitolo1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim StyleTestoTitolo2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim StyleTitolo2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True
            _Header.Height = 40

            ' The local variable has the same name as its type, and the call on the next line goes
            ' through this instance.
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda
            DatiAzienda = FunzioniPegasoWeb.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            ' The lookup runs before any logo or text is placed, so a failed lookup leaves the
            ' newly added header empty.
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim LogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Rep_resources_Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If System.IO.File.Exists(LogoAzienda) = True Then
                Dim Image As Siberix.Graphics.Image = New Siberix.Graphics.Image(LogoAzienda)
                Dim Logo As Siberix.Report.IImage = _Header.AddImage(Image, 10, 10)
                Logo.Width = New Siberix.Report.FixedWidth(128)
                Logo.Height = New Siberix.Report.FixedHeight(55)
            End If

            Dim txt As Siberix.Report.Text.IText = Nothing
            txt = _Header.AddText(350, 15)
            txt.Style = StyleTitolo2
            txt.Alignment = Siberix.Report.TextAlignment.Left
            txt.AddContent(DatiAzienda.RagioneSociale)

            ' Each AddContent appends to the same block, and each value after the first gets a
            ' leading line break, giving three lines from y 27.
            txt = _Header.AddText(350, 27)
            txt.Style = StyleTestoTitolo2
            txt.Alignment = Siberix.Report.TextAlignment.Left
            txt.AddContent(DatiAzienda.Recapito1)
            txt.AddContent(Environment.NewLine & DatiAzienda.CodiceFiscale)
            txt.AddContent(Environment.NewLine & DatiAzienda.PartitaIva)


            txt = _Header.AddText(460, 20)
            txt.Style = StyleTestoTitolo2
            txt.Alignment = Siberix.Report.TextAlignment.Left
            ' The first appended value already starts with a line break, so this block opens with
            ' an empty line and Telefono1 appears on the second line below y 20.
            txt.AddContent(Environment.NewLine & DatiAzienda.Telefono1)
            txt.AddContent(Environment.NewLine & DatiAzienda.Mail1)
            txt.AddContent(Environment.NewLine & DatiAzienda.Web)
            txt.AddContent(Environment.NewLine & DatiAzienda.Mail5)

            Welnolio_Header_O = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Welnolio_Header_O = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the Torravex header as a two-column table. Company details sit centred on the left;
    ''' bordered billing and shipping boxes sit on the right. Language supplies the box captions,
    ''' while ValoreIndirizzoAlternativo and Provincia fill the shipping box. Returns Nothing after
    ''' logging if any step fails.
    ''' </summary>
    Public Function Torravex_Header_V(ByRef Section As Siberix.Report.Section.ISection,
                                              ByRef DBSys As System.Data.Odbc.OdbcConnection,
                                              ByRef Language As Dictionary(Of String, String),
                                              ClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi,
                                              Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi,
                                              ValoreIndirizzoAlternativo As String,
                                              Provincia As String
                                              ) As Siberix.Report.Section.IHeader
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)

            ' Gray 11 pt bold is for the name. StyleNormal is bold 7 pt and StyleNormal7 is
            ' regular 7 pt. StyleNormal5 is for the 5 pt captions and StyleNormal8 for the box
            ' contents.
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Gray)
            Dim StyleNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Graphics.FontStyle.Regular Or Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal7 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal5 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim StyleNormal8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim _Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            _Header.Repeat = True

            Dim FunzAziende As New FunzioniPegasoWeb(Login)
            Dim DatiAzienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzAziende.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (DatiAzienda.Codice Is Nothing OrElse DatiAzienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)


            ' The Torravex layout is built in _Header itself, so it repeats on every page.
            ' _Header gets no fixed height of its own.
            Dim CellLogoDV As Siberix.Report.IContainer = _Header

            ' The outer table has one row with two cells of relative width 50 each, so the company
            ' block and the address boxes share the width equally. No logo image is placed in this
            ' layout.
            Dim tblLogo As Siberix.Report.Table.ITable = CellLogoDV.AddTable()
            tblLogo.Spacings.Top = 10
            tblLogo.Spacings.Right = 20

            Dim RowTS As Siberix.Report.Table.IRow = tblLogo.AddRow()
            Dim CellLogo As Siberix.Report.Table.ICell = RowTS.AddCell()
            CellLogo.Width = New Siberix.Report.RelativeWidth(50)
            CellLogo.Paddings.Vertical = 5
            CellLogo.Paddings.Horizontal = 3
            CellLogo.Alignment.Vertical = Siberix.Report.Alignment.Center

            ' The left half holds a nested table of seven single-cell rows, all centred. They
            ' hold, in order: name, first address, phones and mail, second mail and website,
            ' second address, the capital line and the register line.
            Dim tblTD As Siberix.Report.Table.ITable = CellLogo.AddTable()
            tblTD.Spacings.Top = 10

            Dim rowTD As Siberix.Report.Table.IRow = tblTD.AddRow()
            Dim CellinnTD As Siberix.Report.Table.ICell = rowTD.AddCell()
            CellinnTD.Paddings.Left = 3
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Vertical = 5
            CellinnTD.Paddings.Horizontal = 3

            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            Dim txtTD As Siberix.Report.Text.IText = CellinnTD.AddText()
            txtTD.Style = StyleTitolo
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            txtTD.AddContent(DatiAzienda.RagioneSociale)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Top = 3
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            txtTD.AddContent(DatiAzienda.Recapito1)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            ' Telefono1, Telefono2 and Mail1 are joined with nothing between them, so any
            ' separator has to come from the stored values themselves.
            txtTD.AddContent(DatiAzienda.Telefono1 & DatiAzienda.Telefono2 & DatiAzienda.Mail1)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            txtTD.AddContent(DatiAzienda.Mail2 & DatiAzienda.Web)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal7
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            txtTD.AddContent(DatiAzienda.Recapito2)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal7
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            ' Only the capital and register lines carry fixed Italian labels. The two values that
            ' follow each label are joined directly, as on the contact lines.
            txtTD.AddContent("Capitale Sociale " & DatiAzienda.CapSociale & DatiAzienda.PartitaIva)

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal7
            txtTD.Alignment = Siberix.Report.TextAlignment.Center
            txtTD.AddContent("Registro imprese di " & DatiAzienda.RegistroImp & DatiAzienda.Nmeccanografico)

            CellLogo = RowTS.AddCell()
            CellLogo.Width = New Siberix.Report.RelativeWidth(50)
            CellLogo.Paddings.Vertical = 5
            CellLogo.Paddings.Horizontal = 3
            CellLogo.Alignment.Vertical = Siberix.Report.Alignment.Center

            ' The right half is a second nested table with a black border on all sides. It holds
            ' the billing caption, the billing row, the shipping caption, the shipping rows and a
            ' closing blank row.
            tblTD = CellLogo.AddTable()
            tblTD.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            tblTD.Spacings.Top = 10

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Top = 5
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal5
            txtTD.Alignment = Siberix.Report.TextAlignment.Left
            ' The caption comes from Language when the key exists and otherwise falls back to
            ' fixed Italian text, so a missing translation does not throw. A Nothing Language does
            ' throw, and that ends in the logged Nothing result.
            If (Language.ContainsKey("htpdoc_indirizzofatturazione")) Then
                txtTD.AddContent(Language("htpdoc_indirizzofatturazione"))
            Else
                txtTD.AddContent("indirizzo fatturazione")
            End If

            Dim indirizzoF As PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' A fresh instance is created first, so indirizzoF is never Nothing at the Codice test
            ' below, even when the client has no addresses.
            indirizzoF = New PWKernel.FunzioniElementi.AnagraficaIndirizzo

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Paddings.Horizontal = 3
            ' The billing row gives 70 percent of the width to name and address and 30 percent to
            ' the province.
            CellinnTD.Width = New Siberix.Report.RelativeWidth(70)
            txtTD = CellinnTD.AddText()
            txtTD.Alignment.Horizontal = 0
            txtTD.Style = StyleNormal8
            ' Only the first entry of Indirizzi is used. With an address the cell reads name, then
            ' "Via, Civico", then "CAP Localita" on three lines; with none it holds only the name.
            ' A Nothing ClienteFatturazione throws here.
            If (ClienteFatturazione.Indirizzi IsNot Nothing AndAlso ClienteFatturazione.Indirizzi.Count > 0) Then
                indirizzoF = CType(ClienteFatturazione.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                Dim ValLingua As String = ClienteFatturazione.RagioneSociale
                ValLingua &= Environment.NewLine & indirizzoF.Via & ", " & indirizzoF.Civico
                ValLingua &= Environment.NewLine & indirizzoF.CAP & " " & indirizzoF.Localita
                txtTD.AddContent(ValLingua)
            Else
                Dim ValLingua As String = ClienteFatturazione.RagioneSociale
                txtTD.AddContent(ValLingua)
            End If


            CellinnTD = rowTD.AddCell()
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Width = New Siberix.Report.RelativeWidth(30)
            txtTD = CellinnTD.AddText()
            txtTD.Alignment.Horizontal = 0
            txtTD.Style = StyleNormal8
            ' The province is printed only for an address whose Codice is positive. Its two
            ' leading line breaks put it on the third line, level with CAP and Localita in the
            ' left cell. Otherwise a single space is written so the cell is not empty.
            If (indirizzoF.Codice > 0) Then
                txtTD.AddContent(Environment.NewLine & Environment.NewLine & indirizzoF.Provincia)
            Else
                txtTD.AddContent(" ")
            End If

            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Top = 3
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal5
            txtTD.Alignment = Siberix.Report.TextAlignment.Left
            ' The shipping caption starts with a line break, which leaves an empty line between
            ' the billing row and this caption.
            If (Language.ContainsKey("htpdoc_indirizzospedizione")) Then
                txtTD.AddContent(Environment.NewLine & Language("htpdoc_indirizzospedizione"))
            Else
                txtTD.AddContent(Environment.NewLine & "indirizzo spedizione")
            End If

            Dim indirizzoS As PWKernel.FunzioniElementi.AnagraficaIndirizzo
            indirizzoS = New PWKernel.FunzioniElementi.AnagraficaIndirizzo


            ' The first of these two rows gets no cells. Only the second one receives the shipping
            ' cells.
            rowTD = tblTD.AddRow()
            rowTD = tblTD.AddRow()

            CellinnTD = rowTD.AddCell()
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Width = New Siberix.Report.RelativeWidth(70)
            txtTD = CellinnTD.AddText()
            txtTD.Alignment.Horizontal = 0
            txtTD.Style = StyleNormal8
            ' The <> test sends both Nothing and "" to the single space. A value made only of
            ' spaces passes the test and is printed as given.
            If (ValoreIndirizzoAlternativo <> "") Then
                txtTD.AddContent(ValoreIndirizzoAlternativo)
            Else
                txtTD.AddContent(" ")
            End If


            CellinnTD = rowTD.AddCell()
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Width = New Siberix.Report.RelativeWidth(30)
            txtTD = CellinnTD.AddText()
            txtTD.Alignment.Horizontal = 0
            txtTD.Style = StyleNormal8
            ' Provincia appears only when both values are non-blank after trimming. For
            ' ValoreIndirizzoAlternativo = "  " the left cell prints the spaces while this cell
            ' gets a single space. The If(x, "") guards keep a Nothing value from making Trim
            ' throw.
            If If(ValoreIndirizzoAlternativo, "").Trim <> "" AndAlso If(Provincia, "").Trim <> "" Then
                txtTD.AddContent(Environment.NewLine & Environment.NewLine & Provincia)
            Else
                txtTD.AddContent(" ")
            End If


            ' A final full-width row holding a single space closes the bordered box, with a
            ' 3-point top padding below the shipping rows.
            rowTD = tblTD.AddRow()
            CellinnTD = rowTD.AddCell()
            CellinnTD.Width = New Siberix.Report.RelativeWidth(100)
            CellinnTD.Paddings.Top = 3
            CellinnTD.Paddings.Horizontal = 3
            CellinnTD.Alignment.Vertical = Siberix.Report.Alignment.Center
            txtTD = CellinnTD.AddText()
            txtTD.Style = StyleNormal5
            txtTD.Alignment = Siberix.Report.TextAlignment.Left
            txtTD.AddContent(" ")


            Torravex_Header_V = _Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Torravex_Header_V = Nothing
        End Try
    End Function


End Class
