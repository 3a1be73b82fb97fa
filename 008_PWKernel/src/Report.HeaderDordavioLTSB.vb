' Builds the repeating page headers used by Siberix reports, one public method per layout variant.
' Each method adds a header to the given section and places logo images, but only if their files
' exist in the folder returned by Utility.CreatePath. It then loads the company letterhead for
' Login.Azienda through FunzioniPegasoWeb.RecuperaIntestazioneAzienda and draws text blocks at
' fixed coordinates. The _O variants also place caller-supplied title strings. Dordavio_Header_V
' can add bank lines through the private Dordavio_Header_V_StampaBanche. Every method catches its
' own exceptions and logs them with Login.Utente, and the public ones then return Nothing, so
' callers must check the result.
Imports System.Data.Odbc
Imports System.IO
Imports System.Drawing.Drawing2D
Imports TelnoVan.TelnoVan
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Section
Imports Siberix.Graphics
Imports Ionic.Zip

Partial Public Class Report

    ''' <summary>
    ''' Lays out a 40-unit header: two optional images on the left, up to four title strings in the
    ''' middle, and the company name, contact and registry columns on the right. The three optional
    ''' strings default to "", so a caller may pass only Titolo1.
    ''' </summary>
    Public Function Dordavio_Header_O(ByRef DBsys As OdbcConnection,
                                      ByRef Section As ISection,
                                      ByVal Titolo1 As String,
                                      Optional ByVal Titolo2 As String = "",
                                      Optional ByVal Sottotitolo1 As String = "",
                                      Optional ByVal Sottotitolo2 As String = "") As IHeader


        Try

            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style
            Dim Style_Titolo As Text.Style
            Dim Style_SubTitolo1 As Text.Style
            Dim Style_SubTitolo2 As Text.Style

            ' Style_00 is used only for the company name and Style_01 for the two multi-line
            ' company columns. Style_Titolo is used only for Titolo1, and the other three title
            ' strings share Style_SubTitolo2.
            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Style_Titolo = New Text.Style(New Font("Arial", 13, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo1 = New Text.Style(New Font("Arial", 9, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo2 = New Text.Style(New Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader

            ' The header is obtained from Section before the company lookup. If a later step
            ' throws, the function returns Nothing even though AddHeader has already been called
            ' on Section.
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 40

            ' Login is the class-level value shared by every method here. It supplies both the
            ' company key for the lookup and the user passed to Utility.LogRecord.
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            nn = Funzioni.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            ' A blank Codice is treated as "no company record", and VB's Trim turns Nothing into
            ' "", so a Nothing Codice takes the same path. The exception is caught below, so the
            ' caller gets Nothing instead of a header without company data.
            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim LOGO As Siberix.Graphics.Image
            ' A missing image file just leaves its slot empty, and the rest of the header is still
            ' built.
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(Path) Then
                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                ' The slots are laid out side by side. The logo spans x 10 to 100 (10 + width 90)
                ' and the second image spans x 105 to 151 (105 + 46). The titles start at x 160,
                ' so none of them overlap horizontally.
                Img1 = Header.AddImage(LOGO, 10, 8)
                Img1.Height = New FixedHeight(45)
                Img1.Width = New FixedWidth(90)
            End If

            Dim LOGO50 As Siberix.Graphics.Image
            Dim Path50 As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LOGO50.jpg"
            If IO.File.Exists(Path50) Then
                LOGO50 = New Siberix.Graphics.Image(Path50)
                Dim Img50 As Siberix.Report.IImage
                Img50 = Header.AddImage(LOGO50, 105, 8)
                Img50.Height = New FixedHeight(45)
                Img50.Width = New FixedWidth(46)
            End If

            Dim objtextR As IText


            ' Each title string is drawn only when it has non-blank text. Calling .Trim on a
            ' Nothing argument throws, which the Catch turns into a Nothing result.
            If Not Titolo1.Trim = "" Then
                objtextR = Header.AddText(160, 10)
                objtextR.Style = Style_Titolo
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo1)
            End If


            ' Sottotitolo1 sits 18 units below Titolo1 (y 28 against y 10), which leaves room for
            ' the 13-point bold title line.
            If Not Sottotitolo1.Trim = "" Then
                objtextR = Header.AddText(160, 28)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo1)
            End If

            ' Titolo2 and Sottotitolo2 form a second column at x 350 in the smaller 8-point style,
            ' 13 units apart vertically.
            If Not Titolo2.Trim = "" Then
                objtextR = Header.AddText(350, 10)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo2)
            End If

            If Not Sottotitolo2.Trim = "" Then
                objtextR = Header.AddText(350, 23)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo2)
            End If

            ' The company name is drawn whether or not any title was given. It sits in bold at y
            ' 10, above the contact column that starts at y 20.
            objtextR = Header.AddText(610, 10)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(610, 20)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            ' Every AddContent after the first begins with a NewLine, so each field gets its own
            ' line. An empty field still yields an empty line, which keeps the later fields on
            ' their usual lines.
            objtextR.AddContent(nn.Recapito1)
            objtextR.AddContent(Environment.NewLine & nn.Recapito2)
            objtextR.AddContent(Environment.NewLine & nn.Telefono1 & " " & nn.Telefono2)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)
            objtextR.AddContent(Environment.NewLine & nn.Mail2)
            objtextR.AddContent(Environment.NewLine & nn.Web)
            objtextR.AddContent(Environment.NewLine & nn.Mail3)

            ' This column also starts at y 20, but its first content begins with a NewLine. Its
            ' first line is therefore blank, and CapSociale lands level with Recapito2 in the
            ' contact column at x 610.
            objtextR = Header.AddText(740, 20)

            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(Environment.NewLine & nn.CapSociale)
            objtextR.AddContent(Environment.NewLine & nn.Rea)
            objtextR.AddContent(Environment.NewLine & nn.RegistroImp)
            objtextR.AddContent(Environment.NewLine & nn.Nmeccanografico)
            objtextR.AddContent(Environment.NewLine & nn.Cciaa)
            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)


            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Draws a header with no title strings. StampaBanche selects both the height and whether the
    ''' bank lines are drawn.
    ''' </summary>
    Public Function Dordavio_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal StampaBanche As Boolean) As IHeader

        Try

            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style

            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader

            Header = Section.AddHeader()
            Header.Repeat = True
            ' The extra height serves the bank text. With StampaBanche False the height is 70;
            ' with True it is 90, and the bank text placed at y 85 falls inside it.
            If StampaBanche = False Then
                Header.Height = 70
            Else
                Header.Height = 90
            End If

            '' LOGO AZIENDA

            Dim LOGO As Siberix.Graphics.Image
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(Path) Then
                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                ' The logo spans x 25 to 135 and the second image spans x 140 to 196. The company
                ' text then starts at x 205, 9 units after the second image ends.
                Img1 = Header.AddImage(LOGO, 25, 20)
                Img1.Width = New FixedWidth(110)
                Img1.Height = New FixedHeight(55)
            End If

            Dim LOGO50 As Siberix.Graphics.Image
            Dim Path50 As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LOGO50.jpg"
            If IO.File.Exists(Path50) Then
                LOGO50 = New Siberix.Graphics.Image(Path50)
                Dim Img50 As Siberix.Report.IImage
                Img50 = Header.AddImage(LOGO50, 140, 20)
                Img50.Width = New FixedWidth(56)
                Img50.Height = New FixedHeight(55)
            End If

            Dim MadeItaly As Siberix.Graphics.Image
            Dim Path2 As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "MadeInItaly.png"
            If IO.File.Exists(Path2) Then
                MadeItaly = New Siberix.Graphics.Image(Path2)
                Dim Img3 As Siberix.Report.IImage
                ' This 59 by 13 strip sits at x 470, to the right of the registry column that
                ' starts at x 360.
                Img3 = Header.AddImage(MadeItaly, 470, 20)
                Img3.Width = New FixedWidth(59)
                Img3.Height = New FixedHeight(13)
            End If

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            ' In this variant all three images are placed before the company lookup, so a missing
            ' record is detected only after the image files have been read.
            nn = Funzioni.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            Dim objtextR As IText
            objtextR = Header.AddText(205, 22)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(205, 32)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.Recapito1)
            objtextR.AddContent(Environment.NewLine & nn.Recapito2)
            objtextR.AddContent(Environment.NewLine & nn.Telefono1 & " " & nn.Telefono2)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)
            objtextR.AddContent(Environment.NewLine & nn.Mail2)
            objtextR.AddContent(Environment.NewLine & nn.Web)
            objtextR.AddContent(Environment.NewLine & nn.Mail3)

            ' The contact and registry columns both start at y 32. The leading NewLine here leaves
            ' the first registry line blank, so CapSociale lines up with Recapito2.
            objtextR = Header.AddText(360, 32)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(Environment.NewLine & nn.CapSociale)
            objtextR.AddContent(Environment.NewLine & nn.Rea)
            objtextR.AddContent(Environment.NewLine & nn.RegistroImp)
            objtextR.AddContent(Environment.NewLine & nn.Nmeccanografico)
            objtextR.AddContent(Environment.NewLine & nn.Cciaa)
            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)

            ' The bank lines are added last, into the same header. Dordavio_Header_V_StampaBanche
            ' logs its own failures, so this function still returns the header even when the bank
            ' query fails.
            If StampaBanche = True Then
                Call Dordavio_Header_V_StampaBanche(DBSys, Header)
            End If

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds two text columns at y 85: bank descriptions under a "Bank:" label at x 205, and
    ''' matching IBAN/SWIFT lines at x 310. Exceptions are logged and not rethrown, so any text
    ''' already added to Header stays there.
    ''' </summary>
    Private Sub Dordavio_Header_V_StampaBanche(ByRef DBSys As OdbcConnection, ByRef Header As IHeader)

        Try

            Dim Style_01 As Text.Style

            Style_01 = New Text.Style(New Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim objtextR As IText
            objtextR = Header.AddText(205, 68)

            objtextR = Header.AddText(205, 85)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left

            Dim Bank As String = "Bank:" & Environment.NewLine
            ' Reads the current company's rows that have an empty STATO and a bank code of 1, 2 or
            ' 3. ODBC binds ? placeholders by position, so the name passed to AddWithValue is only
            ' a label. There is no ORDER BY, but both columns read the same DataTable and so list
            ' the rows in the same order.
            Dim SQL As String = "SELECT DESCRIZIONE, IBAN, BIC FROM an_aziende_bank WHERE STATO = '' AND CODICEAZIENDA=? AND CODICEBANCA IN ('1', '2', '3') "
            Dim Comando As New OdbcCommand(SQL, DBSys)
            Comando.Parameters.AddWithValue("CODICEAZIENDA", Login.Azienda)
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            ' Enumeratore.Current is typed Object, so Current("DESCRIZIONE") and Current("IBAN")
            ' are resolved by late binding at run time.
            Dim Enumeratore As IEnumerator = Tabella.Rows.GetEnumerator
            Dim Primo As Boolean
            Primo = True

            ' Primo puts a NewLine between descriptions but not before the first one. Rows A and B
            ' give "Bank:", NewLine, "A", NewLine, "B". With no rows the column shows only "Bank:"
            ' followed by a NewLine.
            While Enumeratore.MoveNext

                If Primo = False Then
                    Bank = Bank & Environment.NewLine
                End If
                Bank = Bank & Enumeratore.Current("DESCRIZIONE")

                Primo = False
            End While
            objtextR.AddContent(Bank)

            objtextR = Header.AddText(310, 85)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left

            ' Here every row, including the first, adds a NewLine before its line. The column's
            ' first line therefore stays blank beside "Bank:", and row A's IBAN line sits level
            ' with description A. DBNull.ToString returns "", so a null IBAN or BIC prints as an
            ' empty value.
            Bank = ""
            ' Reset rewinds the same enumerator so the second loop walks the rows again, from the
            ' first, in the same order as the descriptions.
            Enumeratore.Reset()
            While Enumeratore.MoveNext
                Bank = Bank & Environment.NewLine
                Bank = Bank & "IBAN: " & Enumeratore.Current("IBAN").ToString & " - SWIFT: " & Enumeratore.Current("BIC").ToString
            End While
            objtextR.AddContent(Bank)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Draws a 75-unit header with one large logo. The contact block is shorter than in the
    ''' Dordavio layouts: it shows a single phone and only the first mail address, and it sits
    ''' beside a three-line registry column.
    ''' </summary>
    Public Function LT_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader

        Try

            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style

            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Header As IHeader

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            Dim LOGO As Siberix.Graphics.Image
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(Path) Then
                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                ' The logo covers x 10 to 210 and y 10 to 80 (200 by 70). The company text
                ' therefore starts at x 245, 35 units to its right.
                Img1 = Header.AddImage(LOGO, 10, 10)
                Img1.Width = New FixedWidth(200)
                Img1.Height = New FixedHeight(70)
            End If


            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            nn = Funzioni.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            Dim objtextR As IText
            objtextR = Header.AddText(245, 12)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(245, 22)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.Recapito1)
            objtextR.AddContent(Environment.NewLine & nn.Recapito2)
            ' Only Telefono1 and Mail1 are shown here. Telefono2, Mail2, Web and Mail3 from the
            ' record are not used in this layout.
            objtextR.AddContent(Environment.NewLine & nn.Telefono1)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)

            ' This block has no leading NewLine, so CapSociale is its first line, at y 30.
            ' Alignment is not set, so the block keeps the text object's default alignment.
            objtextR = Header.AddText(470, 30)
            objtextR.Style = Style_01
            objtextR.AddContent(nn.CapSociale)
            objtextR.AddContent(Environment.NewLine & nn.Rea)
            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same title layout as Dordavio_Header_O, but with a single smaller logo. Company data is read
    ''' before the logo, so a missing record fails before any image is loaded. Returns Nothing after
    ''' logging on any failure.
    ''' </summary>
    Public Function LT_Header_O(ByRef DBsys As OdbcConnection,
                                ByRef Section As ISection,
                                ByVal Titolo1 As String,
                                ByVal Titolo2 As String,
                                ByVal Sottotitolo1 As String,
                                ByVal Sottotitolo2 As String) As IHeader

        ' All four title strings are required parameters here, unlike the optional ones in
        ' Dordavio_Header_O. Titolo1 and Sottotitolo1 start at x 150, 40 units past the logo's
        ' right edge (10 + width 100).
        Try

            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style
            Dim Style_Titolo As Text.Style
            Dim Style_SubTitolo1 As Text.Style
            Dim Style_SubTitolo2 As Text.Style

            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Style_Titolo = New Text.Style(New Font("Arial", 13, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo1 = New Text.Style(New Font("Arial", 9, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo2 = New Text.Style(New Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 40


            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            nn = Funzioni.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            '' LOGO AZIENDA

            Dim LOGO As Siberix.Graphics.Image
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If IO.File.Exists(Path) Then

                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                Img1 = Header.AddImage(LOGO, 10, 10)
                Img1.Height = New FixedHeight(35)
                Img1.Width = New FixedWidth(100)

            End If

            Dim objtextR As IText

            ' As in Dordavio_Header_O, blank titles are skipped. A Nothing title throws on .Trim
            ' and leads to a logged failure and a Nothing result.
            If Not Titolo1.Trim = "" Then
                objtextR = Header.AddText(150, 10)
                objtextR.Style = Style_Titolo
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo1)
            End If


            If Not Sottotitolo1.Trim = "" Then
                objtextR = Header.AddText(150, 28)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo1)
            End If

            If Not Titolo2.Trim = "" Then
                objtextR = Header.AddText(350, 10)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo2)
            End If

            If Not Sottotitolo2.Trim = "" Then
                objtextR = Header.AddText(350, 23)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo2)
            End If

            ' The company column uses the same x 610 as Dordavio_Header_O, but the contact lines
            ' are limited to Recapito1, Recapito2, Telefono1 and Mail1.
            objtextR = Header.AddText(610, 12)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(610, 22)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.Recapito1)
            objtextR.AddContent(Environment.NewLine & nn.Recapito2)
            objtextR.AddContent(Environment.NewLine & nn.Telefono1)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)

            ' The registry column sits at x 750 with a leading NewLine, so its three fields start
            ' one line below y 20. This puts CapSociale roughly level with Recapito2 in the
            ' contact column that starts at y 22.
            objtextR = Header.AddText(750, 20)

            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(Environment.NewLine & nn.CapSociale)
            objtextR.AddContent(Environment.NewLine & nn.Rea)
            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Its code, coordinates, sizes and fields match LT_Header_V line for line. A layout change
    ''' made in one of the two does not carry over to the other.
    ''' </summary>
    Public Function SB_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader

        Try
            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style

            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Header As IHeader

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            Dim LOGO As Siberix.Graphics.Image
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(Path) Then
                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                Img1 = Header.AddImage(LOGO, 10, 10)
                Img1.Width = New FixedWidth(200)
                Img1.Height = New FixedHeight(70)
            End If

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            nn = Funzioni.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)

            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            Dim objtextR As IText
            objtextR = Header.AddText(245, 12)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(245, 22)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.Recapito1)
            objtextR.AddContent(Environment.NewLine & nn.Recapito2)
            objtextR.AddContent(Environment.NewLine & nn.Telefono1)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)

            objtextR = Header.AddText(470, 30)
            objtextR.Style = Style_01
            objtextR.AddContent(nn.CapSociale)
            objtextR.AddContent(Environment.NewLine & nn.Rea)
            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows LT_Header_O up to the title strings: the company lookup comes before the single
    ''' logo, and the titles sit at the same positions. The company column moves to x 700 and has no
    ''' separate registry column.
    ''' </summary>
    Public Function SB_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Titolo2 As String, ByVal Sottotitolo1 As String, ByVal Sottotitolo2 As String) As IHeader

        Try

            Dim Style_00 As Text.Style
            Dim Style_01 As Text.Style
            Dim Style_Titolo As Text.Style
            Dim Style_SubTitolo1 As Text.Style
            Dim Style_SubTitolo2 As Text.Style

            Style_00 = New Text.Style(New Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_01 = New Text.Style(New Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Style_Titolo = New Text.Style(New Font("Arial", 13, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo1 = New Text.Style(New Font("Arial", 9, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Style_SubTitolo2 = New Text.Style(New Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader

            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 40

            ' The company record is checked before the logo file is read, so a missing record
            ' returns Nothing without any image being loaded.
            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim nn As FunzioniPegasoWeb.IntestazioneAzienda
            nn = Funzioni.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)

            If Trim(nn.Codice) = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            '' LOGO AZIENDA

            Dim LOGO As Siberix.Graphics.Image
            Dim Path As String = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(Path) Then
                LOGO = New Siberix.Graphics.Image(Path)
                Dim Img1 As IImage
                ' The logo spans x 10 to 110, leaving a 40-unit gap before the titles at x 150.
                Img1 = Header.AddImage(LOGO, 10, 10)
                Img1.Height = New FixedHeight(35)
                Img1.Width = New FixedWidth(100)
            End If

            Dim objtextR As IText

            If Not Titolo1.Trim = "" Then
                objtextR = Header.AddText(150, 10)
                objtextR.Style = Style_Titolo
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo1)
            End If


            If Not Sottotitolo1.Trim = "" Then
                objtextR = Header.AddText(150, 28)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo1)
            End If

            If Not Titolo2.Trim = "" Then
                objtextR = Header.AddText(350, 10)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Titolo2)
            End If

            If Not Sottotitolo2.Trim = "" Then
                objtextR = Header.AddText(350, 23)
                objtextR.Style = Style_SubTitolo2
                objtextR.Alignment = TextAlignment.Left
                objtextR.AddContent(Sottotitolo2)
            End If

            ' At x 700 the company name is in bold at y 12, and a single 5-point block follows at
            ' y 22.
            objtextR = Header.AddText(700, 12)
            objtextR.Style = Style_00
            objtextR.Alignment = TextAlignment.Left
            objtextR.AddContent(nn.RagioneSociale)

            objtextR = Header.AddText(700, 22)
            objtextR.Style = Style_01
            objtextR.Alignment = TextAlignment.Left
            ' The fields come in the order Recapito1, PartitaIva, Telefono1, Telefono2, Mail1,
            ' with each phone on its own line. Because PartitaIva sits inside this block, this
            ' layout needs no registry column.
            objtextR.AddContent(nn.Recapito1)


            objtextR.AddContent(Environment.NewLine & nn.PartitaIva)
            objtextR.AddContent(Environment.NewLine & nn.Telefono1)
            objtextR.AddContent(Environment.NewLine & nn.Telefono2)
            objtextR.AddContent(Environment.NewLine & nn.Mail1)


            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
