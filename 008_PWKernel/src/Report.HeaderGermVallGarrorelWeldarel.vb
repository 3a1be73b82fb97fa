' Builds the page headers for several report layouts as functions of the partial Report class.
' Each public function asks the given section for a header and marks it to repeat. It reads the
' company letterhead through FunzioniPegasoWeb for Login.Azienda, and it places an optional logo,
' the titles and the letterhead fields as text blocks at fixed coordinates. A letterhead whose
' Codice is blank makes the function throw. Any exception is logged with Login.Utente and the
' function returns Nothing, so every caller must test the result. The layouts differ in fonts,
' header height, logo file and position, which titles they accept and the order of the connection
' and section parameters.
Imports System.Drawing
Imports System.Data.Odbc
Imports System.IO

Imports Siberix.Report
Imports Siberix.Report.Devices
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports FileManager.FileManager
Imports System.Drawing.Printing
Imports ImportExcel

Partial Public Class Report

#Region "Fenbevik"
    ''' <summary>
    ''' Lays out a header with the optional JPG logo on the left, the letterhead block at x 200, a
    ''' fixed bold heading and three fixed reference lines at x 450, and an optional title at (200,
    ''' 15). It returns the header, or Nothing once the error has been logged.
    ''' </summary>
    Public Function Germ_Header_V_DDT(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As IHeader
        Try
            Dim OFntT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 5), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            ' Every later element is placed inside this header by the AddText and AddImage
            ' coordinates. Height is fixed at 50 for this layout.
            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 50

            ' The logo is optional. If LogoAzienda.jpg is not in the generic images folder, the
            ' header is built without it. The WELDAREL layouts look for LogoAzienda.png instead.
            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"

            ' File.Exists returns False both for a missing file and for a path that cannot be
            ' checked, so the header is still built without a logo in either case.
            If System.IO.File.Exists(sPathImg) Then
                Dim m_Image As New Siberix.Graphics.Image(sPathImg)
                Dim ImmaginaneLogo As IImage = OHeaderTable.AddImage(m_Image, 20, 20)
                ' The logo gets a fixed 150 by 45 box instead of its own pixel size.
                ImmaginaneLogo.Width = New FixedWidth(150)
                ImmaginaneLogo.Height = New FixedHeight(45)
            End If

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' A Codice that is Nothing, empty or only spaces counts as no letterhead. If() turns
            ' Nothing into "", Trim strips the spaces, and the throw sends control to the catch.
            ' The function then returns Nothing instead of a header with empty fields.
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' Each AddContent call after the first begins with NewLine, so every call adds exactly
            ' one line to this same block.
            NTextTable = OHeaderTable.AddText(200, 20)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Left
            ' The name and the share capital share the first line. The " - " separators are
            ' literal, so they still print when a field is empty.
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale & " - " & IntestazioneAzienda.CapSociale)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito1)

            NTextTable.AddContent(Environment.NewLine & "Cod. Fis., Part. IVA e R.I. " & IntestazioneAzienda.CodiceFiscale & " - " & IntestazioneAzienda.Rea)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1 & " - " & IntestazioneAzienda.Telefono2 & " - " & IntestazioneAzienda.Mail1)
            ' The plant lines are fixed text, not letterhead fields. The leading spaces in the
            ' next four lines indent them under the first entry.
            NTextTable.AddContent(Environment.NewLine & "Impianti: LOCALITA' UNO(XX) - Tel. 0100000001")
            NTextTable.AddContent(Environment.NewLine & "              LOCALITA' DUE(XX) - Tel. 0100000002")
            NTextTable.AddContent(Environment.NewLine & "              LOCALITA' TRE(XX) - Tel. 0100000003")
            NTextTable.AddContent(Environment.NewLine & "              LOCALITA' QUATTRO(XX) - Tel. 0100000004")
            NTextTable.AddContent(Environment.NewLine & "              LOCALITA' CINQUE(YY) - Tel. 0100000005")

            ' The bold heading sits at y 20, and the plain reference block starts 10 units lower
            ' at (450, 30).
            NTextTable = OHeaderTable.AddText(450, 20)
            NTextTable.Style = OFntT1
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent("DOCUMENTO DI TRASPORTO")

            NTextTable = OHeaderTable.AddText(450, 30)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent("DPR (472/96)")
            NTextTable.AddContent(Environment.NewLine & "UNI EN - 206 - I:2006")
            NTextTable.AddContent(Environment.NewLine & "N.T.C. - D.M. 14-01-08")

            ' In VB, <> against "" is False for Nothing, so a Nothing title is skipped just like
            ' an empty one. A title made only of spaces is still drawn.
            If Titolo1 <> "" Then
                NTextTable = OHeaderTable.AddText(200, 15)
                NTextTable.Style = OFntT1
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            Germ_Header_V_DDT = OHeaderTable

        Catch ex As Exception
            ' Every failure, including the letterhead check above, ends here. The error is logged
            ' with the current user and the result is set to Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Germ_Header_V_DDT = Nothing
        End Try
    End Function
#End Region

#Region "Vall"
    ''' <summary>
    ''' Builds a 75-high header with no logo: the bold 13-point name at the top left, the share
    ''' capital at x 180, and the contact and registration lines below the name. Titolo1 defaults to
    ''' empty, which leaves the title out.
    ''' </summary>
    Public Function Vall_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, Optional ByVal Titolo1 As String = "") As IHeader
        Try
            Dim OFntT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 13, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 8), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 75

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' The name is at y 15 and the detail block at y 25. The detail block starts with
            ' NewLine, so its first line is blank and the address appears one line lower.
            NTextTable = OHeaderTable.AddText(20, 15)
            NTextTable.Style = OFntT1
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)

            NTextTable = OHeaderTable.AddText(180, 20)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.CapSociale)

            NTextTable = OHeaderTable.AddText(20, 25)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1 & " - " & IntestazioneAzienda.Telefono2 & " - " & IntestazioneAzienda.Mail1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito2)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.RegistroImp & " - " & IntestazioneAzienda.Rea & " - " & IntestazioneAzienda.PartitaIva)

            ' The same rule as in the other single-title headers applies here: Nothing or "" skips
            ' the title, but spaces alone do not.
            If Titolo1 <> "" Then
                NTextTable = OHeaderTable.AddText(200, 15)
                NTextTable.Style = OFntT1
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            Vall_Header_V = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Vall_Header_V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a header with the JPG logo, a large main title at x 282, an optional subtitle at y
    ''' 60, a second title pair at x 357, and the letterhead at x 595. This signature takes the
    ''' connection before the section, the reverse of Vall_Header_V.
    ''' </summary>
    Public Function Vall_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Titolo2 As String, ByVal Sottotitolo1 As String, ByVal Sottotitolo2 As String) As IHeader
        Try
            Dim OFntT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)
            Dim OFntT2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Demi", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntT3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Book", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntT4 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Book", 8), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            ' Sottotitolo1 is drawn at y 60, below a 50-unit header, so a subtitle raises the
            ' height to 85. This test uses the untrimmed value while the drawing test below trims
            ' it. As a result, a subtitle of only spaces gets height 85 but no text.
            If Sottotitolo1 = "" Then
                OHeaderTable.Height = 50
            Else
                OHeaderTable.Height = 85
            End If
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' Here the logo goes at (10, 10) in a 100 by 30 box, smaller than the one in
            ' Germ_Header_V.
            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"

            If System.IO.File.Exists(sPathImg) Then
                Dim m_Image As New Siberix.Graphics.Image(sPathImg)
                Dim ImmaginaneLogo As IImage = OHeaderTable.AddImage(m_Image, 10, 10)
                ImmaginaneLogo.Width = New FixedWidth(100)
                ImmaginaneLogo.Height = New FixedHeight(30)
            End If

            ' None of the four text parameters may be Nothing, because Trim on Nothing throws and
            ' the catch then returns Nothing. Empty or blank strings just skip their element.
            If Titolo1.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(282, 10)
                NTextTable.Style = OFntT2
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            If Sottotitolo1.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(20, 60)
                NTextTable.Style = OFntT3
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo1)
            End If
            ' Titolo2 at y 30 and Sottotitolo2 at y 43 stack 13 units apart. They form a column
            ' between the main title at x 282 and the letterhead at x 595.
            If Titolo2.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(357, 30)
                NTextTable.Style = OFntT3
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo2)
            End If
            If Sottotitolo2.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(357, 43)
                NTextTable.Style = OFntT4
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo2)
            End If

            ' The letterhead stands at x 595, to the right of the titles at 282 and 357: the name in
            ' its own bold block, the details in a second block from the line below.
            NTextTable = OHeaderTable.AddText(595, 10)
            NTextTable.Style = OFntT
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)
            NTextTable = OHeaderTable.AddText(595, 10)
            NTextTable.Style = OFnt
            ' No Alignment is set for this second block, so it keeps whatever the library applies
            ' by default. The bold name block above is set to Left.
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.PartitaIva & " " & IntestazioneAzienda.RegistroImp)

            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1 & " - " & IntestazioneAzienda.Telefono2)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Rea & " - " & IntestazioneAzienda.Cciaa & " - " & IntestazioneAzienda.RegistroImp)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.CapSociale)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Web & " - " & IntestazioneAzienda.Mail1)

            Vall_Header_O = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Vall_Header_O = Nothing
        End Try
    End Function

#End Region

#Region "Garrorel"
    ''' <summary>
    ''' A variant of Vall_Header_V with Arial fonts and Center alignment: the same 75 height, the
    ''' name at (20, 20) and the detail lines at (20, 30). Titolo1 is required here, but Nothing or
    ''' "" still skips it.
    ''' </summary>
    Public Function Garrorel_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As IHeader
        Try
            Dim OFntT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 13, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 75

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            NTextTable = OHeaderTable.AddText(20, 20)
            NTextTable.Style = OFntT1
            NTextTable.Alignment = TextAlignment.Center
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)

            NTextTable = OHeaderTable.AddText(20, 30)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Center
            ' The leading NewLine leaves the block's first line empty, so the share capital
            ' appears one line below y 30.
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.CapSociale)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1 & " - " & IntestazioneAzienda.Telefono2 & " - " & IntestazioneAzienda.Mail1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.RegistroImp & " - " & IntestazioneAzienda.Rea & " - " & IntestazioneAzienda.PartitaIva)

            If Titolo1 <> "" Then
                NTextTable = OHeaderTable.AddText(200, 15)
                NTextTable.Style = OFntT1
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            Garrorel_Header_V = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Garrorel_Header_V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 50-high header with no image. It has a title and subtitle at x 120, a second title
    ''' pair at x 357, the bold name at x 493 and a detail block at x 603. Only Titolo1 is required,
    ''' and the omitted optionals default to empty and are skipped. A Nothing passed explicitly
    ''' throws at Trim and yields Nothing.
    ''' </summary>
    Public Function Garrorel_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Titolo2 As String = "", Optional ByVal Sottotitolo1 As String = "", Optional ByVal Sottotitolo2 As String = "") As IHeader
        Try
            Dim OFntT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim OFntT2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Demi", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntT3 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Book", 10), Siberix.Graphics.Brushes.Black)
            Dim OFntT4 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("AvantGarde-Book", 8), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 50

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"

            ' In the left column, Titolo1 at y 10 and Sottotitolo1 at y 28 stack. In the right
            ' column, Titolo2 and Sottotitolo2 at y 10 and 23 stack. All four stay within the
            ' 50-unit height.
            If Titolo1.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(120, 10)
                NTextTable.Style = OFntT2
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            If Sottotitolo1.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(120, 28)
                NTextTable.Style = OFntT3
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo1)
            End If
            If Titolo2.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(357, 10)
                NTextTable.Style = OFntT3
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo2)
            End If
            If Sottotitolo2.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(357, 23)
                NTextTable.Style = OFntT4
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo2)
            End If


            ' The name and the details sit side by side rather than stacked. Both start at y 10,
            ' so the detail block's first line, Recapito1, starts at the same height as the name.
            ' Only the later lines of that block carry a leading NewLine.
            NTextTable = OHeaderTable.AddText(493, 10)
            NTextTable.Style = OFntT
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)

            NTextTable = OHeaderTable.AddText(603, 10)
            NTextTable.Style = OFnt
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.Recapito1)

            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.CapSociale)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1 & " - " & IntestazioneAzienda.Telefono2 & " - " & IntestazioneAzienda.Mail1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.RegistroImp & " - " & IntestazioneAzienda.Rea & " - " & IntestazioneAzienda.PartitaIva)

            Garrorel_Header_O = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Garrorel_Header_O = Nothing
        End Try
    End Function
#End Region

#Region "WELDAREL"

    ''' <summary>
    ''' Builds a 60-high header around the PNG logo at (15, 10). Modulo becomes a 6-point label at
    ''' (26, 6), the name and contact lines go at x 245, and the reference lines go at x 460. A
    ''' Modulo that is Nothing or "" skips the label.
    ''' </summary>
    Public Function WELDAREL_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Modulo As String) As IHeader
        Try
            Dim OFntTMiniT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntTMini As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim OFntMini As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 60

            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If System.IO.File.Exists(sPathImg) Then
                Dim m_Image As New Siberix.Graphics.Image(sPathImg)
                Dim ImmaginaneLogo As IImage = OHeaderTable.AddImage(m_Image, 15, 10)
                ImmaginaneLogo.Width = New FixedWidth(88)
                ImmaginaneLogo.Height = New FixedHeight(55)
            End If

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' The bold name sits at y 10 and the contact block at y 20, directly under it at the
            ' same x.
            NTextTable = OHeaderTable.AddText(245, 10)
            NTextTable.Style = OFntTMiniT1
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)

            NTextTable = OHeaderTable.AddText(245, 20)
            NTextTable.Style = OFntTMini
            NTextTable.Alignment = TextAlignment.Left
            ' Recapiti starts empty and every later line is prefixed with NewLine. The block
            ' therefore has no blank first line, unlike the blocks elsewhere that begin with
            ' NewLine.
            Dim Recapiti As String
            Recapiti = ""
            Recapiti = Recapiti & IntestazioneAzienda.Recapito1
            Recapiti = Recapiti & Environment.NewLine & IntestazioneAzienda.Recapito2
            Recapiti = Recapiti & Environment.NewLine & IntestazioneAzienda.Telefono1
            Recapiti = Recapiti & Environment.NewLine & IntestazioneAzienda.Web
            NTextTable.AddContent(Recapiti)

            If Modulo <> "" Then
                NTextTable = OHeaderTable.AddText(26, 6)
                NTextTable.Style = OFntMini
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Modulo)
            End If

            NTextTable = OHeaderTable.AddText(460, 20)
            NTextTable.Style = OFntTMini
            NTextTable.Alignment = TextAlignment.Left
            ' The references column follows the same pattern as the contacts. It holds CapSociale,
            ' PartitaIva, Mail1 and Mail2, one per line, and its top is at y 20 like the contact
            ' block.
            Dim Riferimenti As String
            Riferimenti = ""
            Riferimenti = Riferimenti & IntestazioneAzienda.CapSociale
            Riferimenti = Riferimenti & Environment.NewLine & IntestazioneAzienda.PartitaIva
            Riferimenti = Riferimenti & Environment.NewLine & IntestazioneAzienda.Mail1
            Riferimenti = Riferimenti & Environment.NewLine & IntestazioneAzienda.Mail2
            NTextTable.AddContent(Riferimenti)

            WELDAREL_Header_V = OHeaderTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            WELDAREL_Header_V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a 40-high header with the PNG logo at (10, 10) and an optional title and subtitle at
    ''' x 125. The name and address lines go at x 500 and further details at x 720. Both text
    ''' parameters pass through If(..., ""), so Nothing counts as blank here instead of throwing as
    ''' in Vall_Header_O.
    ''' </summary>
    Public Function WELDAREL_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Sottotitolo1 As String = "") As IHeader
        Try
            Dim OFntT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFnt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim OFntTMiniT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntTMiniT2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim OFntTMini As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim OFntTMiniRT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 40

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If System.IO.File.Exists(sPathImg) Then
                Dim m_Image As New Siberix.Graphics.Image(sPathImg)
                Dim ImmaginaneLogo As IImage = OHeaderTable.AddImage(m_Image, 10, 10)
                ImmaginaneLogo.Width = New FixedWidth(88)
                ImmaginaneLogo.Height = New FixedHeight(50)
            End If

            NTextTable = Nothing

            If If(Titolo1, "").Trim <> "" Then
                NTextTable = OHeaderTable.AddText(125, 15)
                NTextTable.Style = OFntT
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo1)
            End If

            ' The subtitle goes at y 35, 20 units below the 16-point title at y 15. It is drawn
            ' even when the title is blank.
            If If(Sottotitolo1, "").Trim <> "" Then
                NTextTable = OHeaderTable.AddText(125, 35)
                NTextTable.Style = OFnt
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo1)
            End If


            ' The letterhead is split into three blocks: the bold 9-point name at (500, 15), the
            ' address lines at (500, 27) and the contact details at (720, 15).
            NTextTable = OHeaderTable.AddText(500, 15)
            NTextTable.Style = OFntTMiniRT
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale)

            ' The address block opens with Recapito1, followed by Recapito2 and Recapito3, each on
            ' a new line.
            NTextTable = OHeaderTable.AddText(500, 27)
            NTextTable.Style = OFntTMini
            NTextTable.Alignment = TextAlignment.Left
            NTextTable.AddContent(IntestazioneAzienda.Recapito1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito2)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Recapito3)

            NTextTable = OHeaderTable.AddText(720, 15)
            NTextTable.Style = OFntTMini
            NTextTable.Alignment = TextAlignment.Left


            ' This block starts with NewLine, so its first line at y 15 is blank and the phone
            ' number lands one line lower. Mail1, CapSociale and CodiceFiscale follow on separate
            ' lines, and CodiceFiscale gets the literal "P.I./" prefix.
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Telefono1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.Mail1)
            NTextTable.AddContent(Environment.NewLine & IntestazioneAzienda.CapSociale)
            NTextTable.AddContent(Environment.NewLine & "P.I./" & IntestazioneAzienda.CodiceFiscale)

            WELDAREL_Header_O = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            WELDAREL_Header_O = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A smaller-font 40-high variant of WELDAREL_Header_O. It has the PNG logo, a title and
    ''' subtitle at x 190, the name and Recapito1 at x 460, and CapSociale and PartitaIva at x 670.
    ''' Both text parameters are required and must not be Nothing, since they are trimmed without an
    ''' If() guard.
    ''' </summary>
    Public Function WELDARELContabilita_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo As String, ByVal Sottotitolo As String) As IHeader
        Try
            Dim OFntT As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntT1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim OFntT2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim OHeaderTable As IHeader
            Dim NTextTable As Siberix.Report.Text.IText

            OHeaderTable = Section.AddHeader
            OHeaderTable.Repeat = True
            OHeaderTable.Height = 40

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPW.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            Dim sPathImg As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ImagesPath, "GENERIC", "", "", 0, "") & "LogoAzienda.png"

            If System.IO.File.Exists(sPathImg) Then
                Dim m_Image As New Siberix.Graphics.Image(sPathImg)
                Dim ImmaginaneLogo As IImage = OHeaderTable.AddImage(m_Image, 10, 10)
                ImmaginaneLogo.Width = New FixedWidth(88)
                ImmaginaneLogo.Height = New FixedHeight(50)
            End If


            NTextTable = Nothing
            ' The title is at y 10 in bold 11 and the subtitle is 15 units lower at y 25 in bold
            ' 8. Each one is drawn only when it is non-blank.
            If Titolo.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(190, 10)
                NTextTable.Style = OFntT
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Titolo)
            End If


            If Sottotitolo.Trim <> "" Then
                NTextTable = OHeaderTable.AddText(190, 25)
                NTextTable.Style = OFntT1
                NTextTable.Alignment = TextAlignment.Left
                NTextTable.AddContent(Sottotitolo)
            End If

            NTextTable = OHeaderTable.AddText(460, 10)
            NTextTable.Style = OFntT2
            NTextTable.Alignment = TextAlignment.Left
            ' The name and Recapito1 go in a single AddContent call with NewLine between them.
            ' This gives a two-line block in the plain 7-point style, so the name is not bold in
            ' this layout.
            NTextTable.AddContent(IntestazioneAzienda.RagioneSociale & Environment.NewLine & IntestazioneAzienda.Recapito1)

            NTextTable = OHeaderTable.AddText(670, 10)
            NTextTable.Style = OFntT2
            NTextTable.Alignment = TextAlignment.Left
            Dim Recapiti As String
            ' Recapiti starts from CapSociale rather than from an empty string and then adds
            ' PartitaIva on the next line. The result is a two-line block with no blank first
            ' line.
            Recapiti = IntestazioneAzienda.CapSociale
            Recapiti = Recapiti & Environment.NewLine & IntestazioneAzienda.PartitaIva
            NTextTable.AddContent(Recapiti)

            WELDARELContabilita_Header_O = OHeaderTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            WELDARELContabilita_Header_O = Nothing
        End Try
    End Function

#End Region

End Class
