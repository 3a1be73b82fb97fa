' Builds report page headers with the Siberix report library. Each public function adds a header
' to the given section, lays out optional logo images, title text and the running company's
' details at fixed coordinates, and returns that header. Every function follows the same sequence:
' create text styles, add the header and set its height, read the company record through
' FunzioniPegasoWeb using DBsys and Login.Azienda, then place images and text blocks. Logos are
' looked up by fixed file name in the folder returned by Utility.CreatePath and are skipped when
' absent. Any exception, including a company record with a blank Codice, is logged through
' Utility.LogRecord with Login.Utente and becomes a Nothing return, so callers must check the
' result. The _O functions take title strings and place them between the logo and the company
' block, while the _V functions show only logos and company data.
Imports System.IO
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Cell
Imports Siberix.Graphics
Imports System.Math
Imports System.Data.Odbc

Partial Public Class Report

#Region "Test Mellevia"

#Region "Login"
#End Region

#End Region


#Region "Intestazione Velvoro"

    ''' <summary>
    ''' Elaborazione realizzata solo per gestire le intestazioni di pagina verticale per la Velvoro Italia
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBsys"></param>
    ''' <param name="Section"></param>
    ''' <param name="Titolo1"></param>
    ''' <param name="Sottotitolo1"></param>
    ''' <param name="Sottotitolo2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VelvoroEtrade_Header_O(ByRef DBdata As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, ByVal Sottotitolo1 As String, ByVal Sottotitolo2 As String) As IHeader
        ' Titolo1 and Sottotitolo1 must not be Nothing, because Trim is called on them and the
        ' resulting exception would make the method return Nothing. Sottotitolo2 is only tested
        ' with IsNullOrWhiteSpace, so it may be Nothing. None of the ByRef arguments is reassigned
        ' here, so the caller's variables come back unchanged.
        Try
            'stile per la descrizione nella testata del report
            Dim StyleH As Style = New Style(New Font("Arial", 16, FontStyle.Bold), Brushes.Black)
            ' StyleIntest1 serves both subtitles, StyleIntest2 the company name, and the two
            ' 5-size styles the registration and contact lines, with StyleIntest4 as the bold one.
            Dim StyleIntest1 As Style = New Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleIntest2 As Style = New Style(New Font("Arial", 7, FontStyle.Bold), Brushes.Black)
            Dim StyleIntest3 As Style = New Style(New Font("Arial", 5), Brushes.Black)
            Dim StyleIntest4 As Style = New Style(New Font("Arial", 5, FontStyle.Bold), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing
            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()

            H.Repeat = True
            ' All y positions below are measured inside this header. Titles start at y 10 and
            ' subtitles at y 28.
            H.Height = 40
            'leggo l'intestazione dell'azienda in RUN 
            Dim intestazione As New FunzioniPegasoWeb(Login)
            ' impresa supplies every company field printed below. Only its Codice is checked to
            ' decide whether the lookup succeeded.
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            ' A missing or blank Codice counts as a failed lookup. The exception raised here is
            ' caught by this method's own Catch, logged with the company code in its message, and
            ' turned into a Nothing return instead of a header without company data.
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' These are the column x positions. X1 holds the logo, X2 the title and first
            ' subtitle, X3 the second subtitle, X4 the name and registration lines, X5 the contact
            ' lines, and X6 the label and second logo. The subtitle widths set below depend on
            ' them: 120 + 190 = 310 (X3) and 310 + 195 = 505 (X4).
            Dim X1 As Single = 15
            Dim X2 As Single = 120
            Dim X3 As Single = 310
            Dim X4 As Single = 505
            Dim X5 As Single = 630
            Dim X6 As Single = 760

            ' The file name is appended directly to the CreatePath result, so that result must
            ' already end with a path separator for File.Exists to find the logo.
            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "FentaFen.png"
            ' A missing logo file is not an error; the header is simply built without the image.
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                '--------------------------------------------------------------------------------------------------------------------------------------------------
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, X1, 10)
                ' The 100-wide logo starting at x 15 ends at 115, just left of the title column at
                ' X2 = 120.
                IMG.Width = New FixedWidth(100)
                IMG.Height = New FixedHeight(30)
            End If

            '-----------------------------------------------------------------------------------------------------------------------------------------------------
            If Titolo1.Trim <> "" Then
                Text = H.AddText(X2, 10)
                Text.Style = StyleH
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo1)
            End If
            ' sottotitolo
            If Sottotitolo1.Trim <> "" Then
                Text = H.AddText(X2, 28)
                ' The first subtitle's width depends on whether a second subtitle will be drawn.
                ' With Sottotitolo2 present it gets 190 and stops at 120 + 190 = 310, where
                ' Sottotitolo2 begins. Without it, it gets 385 and reaches 120 + 385 = 505, the
                ' start of the company block.
                Text.Width = New FixedWidth(If(Not String.IsNullOrWhiteSpace(Sottotitolo2), 190, 385))
                Text.KeepSolid = True
                Text.Style = StyleIntest1
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo1)
            End If
            ' This uses the same test as the width choice above, so the two subtitles never
            ' overlap and never leave the first one squeezed without a neighbour.
            If Not String.IsNullOrWhiteSpace(Sottotitolo2) Then
                Text = H.AddText(X3, 28)
                ' 195 takes the second subtitle from X3 = 310 exactly to X4 = 505.
                Text.Width = New FixedWidth(195)
                Text.Style = StyleIntest1
                Text.KeepSolid = True
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo2)
            End If
            '------------------------------------------------------------------------------------------------------------
            ' Intestazione
            Text = H.AddText(X4, 10)
            Text.Style = StyleIntest2
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The company name sits alone at y 10 in the bold 7 style; the smaller lines start at
            ' y 20 below it.
            Text.AddContent(impresa.RagioneSociale)
            '--------1° acapo -------------
            Text = H.AddText(X4, 20)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito1)
            ' Each piece after the first begins with NewLine, so the four pieces stack as separate
            ' lines inside one text block anchored at (X4, 20).
            Text.AddContent(Environment.NewLine & impresa.CapSociale)
            ' Fields are joined with &, which turns a Nothing field into an empty string. A
            ' missing RegistroImp therefore leaves the line starting with ", " followed by the
            ' fiscal code.
            Text.AddContent(Environment.NewLine & impresa.RegistroImp & ", " & impresa.CodiceFiscale)
            Text.AddContent(Environment.NewLine & impresa.PartitaIva & " - " & impresa.Rea)
            ' Recapito2 gets its own bold block in the X5 column at y 20. The remaining contact
            ' lines start in a separate block 5 lower, at y 25.
            Text = H.AddText(X5, 20)
            Text.Style = StyleIntest4
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito2)
            '-------- 2° acapo-----  
            Text = H.AddText(X5, 25)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito3)
            Text.AddContent(Environment.NewLine & impresa.Telefono1 & " - " & impresa.Telefono2)
            ' The double NewLine leaves one empty line between the phone numbers and the web
            ' address.
            Text.AddContent(Environment.NewLine & Environment.NewLine & impresa.Web)
            Text.AddContent(Environment.NewLine & impresa.Mail1)
            ''-----------------------------------------------------------------------------------------------------------------------------------
            'aggiungo logo per la Commessa
            Text = H.AddText(X6, 10)
            Text.Style = StyleIntest4
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("DIVISIONE")

            ' fileLogo is reused for the second image, built from the same folder with a different
            ' file name.
            fileLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoVelvoro.jpg"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                '--------------------------------------------------------------------------------------------------------------------------------------------------
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, X6 + 10, 17)
                IMG.Width = New FixedWidth(52)
                IMG.Height = New FixedHeight(39)
            End If
            ' H is returned only after every block has been added. Any failure above skips this
            ' line and goes to the Catch.
            Return H
        Catch ex As Exception
            ' Errors are logged with the current user rather than rethrown, so the caller sees
            ' only a Nothing result.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    '''   Funzione per la realizzazione dell'intestazione verticale del report commessa
    '''</summary>
    '''<param name="Section">Sections</param>
    '''<param name="DBSys">Instanza al databse di Sistema</param>
    '''<returns>Return a IHeader Intestazione del report</returns>
    Public Function VelvoroCina_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader
        ' This layout uses two optional logos side by side and a company block at x 180. The first
        ' logo spans x 20 to 90, the second x 100 to 152, so the text starts 28 units after the
        ' second logo.
        Try
            'stile per la descrizione della testata del report
            Dim StyleH As Style = New Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleIntest3 As Style = New Style(New Font("Arial", 7), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing

            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()
            H.Repeat = True
            ' This header is taller than the _O headers (60 against 40) to fit the 55-high logo
            ' placed at y 20.
            H.Height = 60

            'recupero i dati relativi all'azienda in RUN  
            Dim intestazione As New FunzioniPegasoWeb(Login)
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                ' A blank company code is treated exactly as in the other header functions: it is
                ' logged and the method returns Nothing.
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If
            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 20, 20)
                IMG.Width = New FixedWidth(70)
                IMG.Height = New FixedHeight(55)
            End If
            fileLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoCSQ.jpg"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                ' The second logo is smaller (52 x 39) and sits 10 lower than the first, at y 30.
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 100, 30)
                IMG.Width = New FixedWidth(52)
                IMG.Height = New FixedHeight(39)
            End If


            ' Name, Recapito1 and Recapito2 are three separate text blocks at fixed y positions
            ' (20, 35, 55), not one block joined with NewLine. Line spacing is therefore set here,
            ' not by the font.
            Text = H.AddText(180, 20)
            Text.Style = StyleH
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.RagioneSociale)

            'azienda Radice 1
            Text = H.AddText(180, 35)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito1)

            Text = H.AddText(180, 55)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito2)
            '-----------------------------------------------------------------------------------------------------------------------------------
            Return H
        Catch ex As Exception
            ' Logged through the same path as the other functions and returns Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    '''   Funzione per la realizzazione dell'intestazione verticale del report commessa con logo aziendale MELLEVIA
    '''</summary>
    '''<param name="Section">Sections</param>
    '''<param name="DBSys">Instanza al databse di Sistema</param>
    '''<returns>Return a IHeader Intestazione del report</returns>
    Public Function Mellevia_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader
        ' The logo is placed before the company record is read, but a failed lookup still ends in
        ' the Catch and a Nothing return.
        Try
            'stile per la descrizione della testata del report
            Dim StyleH As Style = New Style(New Font("AvantGarde-Demi", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleIntest3 As Style = New Style(New Font("AvantGarde-Book", 7), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing

            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()
            H.Repeat = True
            ' 75 is the tallest of the headers here. It matches the 55-high logo starting at y 20.
            H.Height = 75

            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 15, 20)
                ' The logo spans x 15 to 106 (15 + 91), and the company text starts at x 127, 21
                ' units to its right.
                IMG.Width = New FixedWidth(91)
                IMG.Height = New FixedHeight(55)
            End If

            'recupero i dati relativi all'azienda in RUN  
            Dim intestazione As New FunzioniPegasoWeb(Login)
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            'azienda Radice 1
            Text = H.AddText(127, 22)
            Text.Style = StyleH
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The company name sits at y 22, and the address block starts 10 lower at y 32 in the
            ' smaller style.
            Text.AddContent(impresa.RagioneSociale)


            Text = H.AddText(127, 32)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' Three address lines share one block, each later one prefixed by NewLine.
            Text.AddContent(impresa.Recapito1)
            Text.AddContent(Environment.NewLine & impresa.Recapito2)
            Text.AddContent(Environment.NewLine & impresa.Recapito3)

            'Mail
            Text = H.AddText(290 + 12, 32)
            ' The contact column starts at x 302 (290 + 12), in line with the address block at y
            ' 32.
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' Every line here, including the first, starts with NewLine, so the first row of this
            ' block stays empty. Telefono1 therefore lines up with Recapito2 in the address block,
            ' not with Recapito1.
            Text.AddContent(Environment.NewLine & impresa.Telefono1)
            Text.AddContent(Environment.NewLine & impresa.Mail1)
            Text.AddContent(Environment.NewLine & impresa.Mail2)
            Text.AddContent(Environment.NewLine & impresa.Mail3)

            ' The registration column sits at x 450 (290 + 160) and uses the same leading NewLine,
            ' so its four lines line up with the contact column.
            Text = H.AddText(290 + 160, 32)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Environment.NewLine & impresa.CapSociale)
            Text.AddContent(Environment.NewLine & impresa.CodiceFiscale)
            Text.AddContent(Environment.NewLine & impresa.PartitaIva)
            Text.AddContent(Environment.NewLine & impresa.RegistroImp)
            '-----------------------------------------------------------------------------------------------------------------------------------
            Return H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    '''   Funzione per la realizzazione dell'intestazione orrizontale del report commessa con logo aziendale MELLEVIA
    '''</summary>
    '''<param name="Section">Sections</param>
    '''<param name="DBsys">Istanza di database</param>
    '''<param name="Titolo1">Titolo di primo livello dell'intestazione</param>
    '''<param name="Sottotitolo1">Sottotitolo di primo livello dell'intestazione</param>
    '''<param name="Titolo2">Titolo di secondo livello dell'intestazione</param>
    '''<param name="Sottotitolo2">Sottotitolo di secondo livello dell'intestazione</param>
    '''<returns>Return a IHeader Intestazione del report</returns>
    '''<remarks></remarks>
    Public Function Mellevia_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Titolo2 As String = "", Optional ByVal Sottotitolo1 As String = "", Optional ByVal Sottotitolo2 As String = "") As IHeader
        ' Parameter order here is DBsys, Section, then both titles before both subtitles. This
        ' differs from the _V methods (Section first) and from VelvoroEtrade_Header_O (Titolo1,
        ' Sottotitolo1, Sottotitolo2), so positional callers must follow this order.
        Try
            'stile per la descrizione della testata del report
            Dim Style1A As Style = New Style(New Font("AvantGarde-Demi", 8, FontStyle.Bold), Brushes.Black)
            ' Titolo2, Sottotitolo1 and Sottotitolo2 default to empty strings, so callers may omit
            ' them, and an omitted one passes the Trim tests as blank. Titolo1 has no default and
            ' must not be Nothing.
            Dim Style1B As Style = New Style(New Font("AvantGarde-Book", 5), Brushes.Black)
            ' The two title-level strings use the large demi style. StyleSottotile serves both
            ' Sottotitolo1 and Titolo2, and StyleSottotile2 serves Sottotitolo2.
            Dim StyleTitle As Style = New Style(New Font("AvantGarde-Demi", 14, FontStyle.Bold), Brushes.Black)
            Dim StyleSottotile As Style = New Style(New Font("AvantGarde-Book", 10), Brushes.Black)
            Dim StyleSottotile2 As Style = New Style(New Font("AvantGarde-Book", 8), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing
            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()
            H.Repeat = True
            ' 40 is the same height as VelvoroEtrade_Header_O, which keeps the 45-high logo at y
            ' 10 close to the bottom edge.
            H.Height = 40

            'leggo l'intestazione dell'azienda in RUN 
            Dim intestazione As New FunzioniPegasoWeb(Login)
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' The company lookup happens before the logo here. A failed lookup therefore ends the
            ' method before any image is added.
            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 10, 10)
                ' The logo spans x 10 to 85, and the titles start at x 97, 12 units to its right.
                IMG.Width = New FixedWidth(75)
                IMG.Height = New FixedHeight(45)
            End If
            'Titolo1
            Text = Nothing

            'aggiunta Titolo 1
            If Titolo1.Trim <> "" Then
                ' Blank titles are skipped entirely rather than drawn as empty blocks. Their slots
                ' stay empty and nothing else moves into them.
                Text = H.AddText(97, 10)
                Text.Style = StyleTitle
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo1)
            End If
            ' primo sottotitolo
            If Sottotitolo1.Trim <> "" Then
                Text = H.AddText(97, 28)
                Text.Style = StyleSottotile
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo1)
            End If

            ' titolo 2
            If Titolo2.Trim <> "" Then
                ' The second title column starts at x 327 (97 + 230). Titolo2 uses the subtitle
                ' style, not the large title style.
                Text = H.AddText(97 + 230, 10)
                Text.Style = StyleSottotile
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo2)
            End If
            ' secondo sottotitolo
            If Sottotitolo2.Trim <> "" Then
                ' Sottotitolo2 sits at y 23, closer under Titolo2 than Sottotitolo1 is under
                ' Titolo1 (y 28), because Titolo2 uses the smaller font.
                Text = H.AddText(97 + 230, 23)
                Text.Style = StyleSottotile2
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo2)
            End If
            '------------------------------------------------------------------------------------------------------------
            ' Intestazione
            Text = H.AddText(416 + 97, 10)
            ' The company block starts at x 513 (416 + 97). All three company columns are computed
            ' from that 416 base offset.
            Text.Style = Style1A
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.RagioneSociale)
            'azienda Radice 1
            Text = H.AddText(416 + 97, 20)
            ' Style1B is size 5, smaller than the 7 used in the _V variants, so three address
            ' lines fit under the name within the 40-high header.
            Text.Style = Style1B
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito1)
            Text.AddContent(Environment.NewLine & impresa.Recapito2)
            Text.AddContent(Environment.NewLine & impresa.Recapito3)

            'Mail
            Text = H.AddText(416 + 207, 20)
            ' The contact column is at x 623 (416 + 207). Its leading NewLine leaves the first row
            ' empty, aligning Telefono1 with Recapito2.
            Text.Style = Style1B
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Environment.NewLine & impresa.Telefono1)
            Text.AddContent(Environment.NewLine & impresa.Mail1)
            Text.AddContent(Environment.NewLine & impresa.Mail2)
            Text.AddContent(Environment.NewLine & impresa.Mail3)
            ' The registration column is at x 733 (416 + 317), with the same one-row offset as the
            ' contact column.
            Text = H.AddText(416 + 317, 20)
            Text.Style = Style1B
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Environment.NewLine & impresa.CapSociale)
            Text.AddContent(Environment.NewLine & impresa.CodiceFiscale)
            Text.AddContent(Environment.NewLine & impresa.PartitaIva)
            Text.AddContent(Environment.NewLine & impresa.RegistroImp)
            Return H
        Catch ex As Exception
            ' Like the other functions, a failure is logged and reported to the caller only as
            ' Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Intestazione MelleviaEC"

    '''<summary>
    '''   Funzione per la realizzazione dell'intestazione verticale del report commessa di MELLEVIA EC
    '''</summary>
    '''<param name="Section">Sections</param>
    '''<param name="DBSys">Instanza al databse di Sistema</param>
    '''<returns>Return a IHeader Intestazione del report</returns>
    Public Function MelleviaEC_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader
        ' This shares the logo size, position and fonts with Mellevia_Header_V. Only the text
        ' fields and the x of the second column differ.
        Try
            'stile per la descrizione della testata del report
            Dim StyleH As Style = New Style(New Font("AvantGarde-Demi", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleIntest3 As Style = New Style(New Font("AvantGarde-Book", 7), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing

            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()
            H.Repeat = True
            H.Height = 75

            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                ' The logo spans x 15 to 106, matching the text start at x 127 as in
                ' Mellevia_Header_V.
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 15, 20)
                IMG.Width = New FixedWidth(91)
                IMG.Height = New FixedHeight(55)
            End If

            'recupero i dati relativi all'azienda in RUN  
            Dim intestazione As New FunzioniPegasoWeb(Login)
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If


            'azienda Radice 1
            Text = H.AddText(127, 22)
            ' The company name sits at y 22, ten above the details block at y 32.
            Text.Style = StyleH
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.RagioneSociale)

            ' Unlike Mellevia_Header_V, this block lists Telefono1, Web with Mail3, and Mail1 in
            ' place of Recapito3.
            Text = H.AddText(127, 32)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito1)
            Text.AddContent(Environment.NewLine & impresa.Recapito2)
            Text.AddContent(Environment.NewLine & impresa.Telefono1)
            ' Web and Mail3 share one line separated by a space. If either is Nothing, &
            ' contributes an empty string, and the line keeps the space.
            Text.AddContent(Environment.NewLine & impresa.Web & " " & impresa.Mail3)
            Text.AddContent(Environment.NewLine & impresa.Mail1)

            ' A single second column at x 370 holds three registration lines in place of separate
            ' contact and registration columns. CodiceFiscale is not printed.
            Text = H.AddText(370, 32)
            Text.Style = StyleIntest3
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The leading NewLine leaves the first row blank, so RegistroImp aligns with Recapito2
            ' in the left block.
            Text.AddContent(Environment.NewLine & impresa.RegistroImp)
            Text.AddContent(Environment.NewLine & impresa.PartitaIva)
            Text.AddContent(Environment.NewLine & impresa.CapSociale)
            '-----------------------------------------------------------------------------------------------------------------------------------
            Return H
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''<summary>
    '''   Funzione per la realizzazione dell'intestazione orizzontale del report commessa di MELLEVIA EC
    '''</summary>
    '''<param name="Section">Sections</param>
    '''<param name="DBsys">Istanza di database</param>
    '''<param name="Titolo1">Titolo di primo livello dell'intestazione</param>
    '''<param name="Sottotitolo1">Sottotitolo di primo livello dell'intestazione</param>
    '''<param name="Titolo2">Titolo di secondo livello dell'intestazione</param>
    '''<param name="Sottotitolo2">Sottotitolo di secondo livello dell'intestazione</param>
    '''<returns>Return a IHeader Intestazione del report</returns>
    '''<remarks></remarks>
    Public Function MelleviaEC_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Titolo2 As String = "", Optional ByVal Sottotitolo1 As String = "", Optional ByVal Sottotitolo2 As String = "") As IHeader
        ' Parameter order is DBsys, Section, Titolo1, Titolo2, Sottotitolo1, Sottotitolo2, the
        ' same as Mellevia_Header_O but not the order of the documentation above.
        Try
            'stile per la descrizione della testata del report
            Dim Style1A As Style = New Style(New Font("AvantGarde-Demi", 8, FontStyle.Bold), Brushes.Black)
            ' The styles repeat Mellevia_Header_O exactly. This header differs from it only in
            ' which company fields appear and where the last column sits.
            Dim Style1B As Style = New Style(New Font("AvantGarde-Book", 5), Brushes.Black)
            Dim StyleTitle As Style = New Style(New Font("AvantGarde-Demi", 14, FontStyle.Bold), Brushes.Black)
            Dim StyleSottotile As Style = New Style(New Font("AvantGarde-Book", 10), Brushes.Black)
            Dim StyleSottotile2 As Style = New Style(New Font("AvantGarde-Book", 8), Brushes.Black)
            Dim Text As Siberix.Report.Text.IText = Nothing
            'aggiungo il nuovo header
            Dim H As IHeader = Section.AddHeader()
            H.Repeat = True
            ' 40 matches Mellevia_Header_O, so both _O variants reserve the same vertical space
            ' above the report body.
            H.Height = 40

            'leggo l'intestazione dell'azienda in RUN 
            Dim intestazione As New FunzioniPegasoWeb(Login)
            Dim impresa = intestazione.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If (impresa.Codice Is Nothing OrElse impresa.Codice.Trim = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' The logo is looked up only after a successful company lookup. It spans x 10 to 85,
            ' leaving 12 units before the titles at x 97.
            Dim fileLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GestioneReport, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(fileLogo) Then
                Dim I As Siberix.Graphics.Image = New Siberix.Graphics.Image(fileLogo)
                Dim IMG As Siberix.Report.IImage = H.AddImage(I, 10, 10)
                IMG.Width = New FixedWidth(75)
                IMG.Height = New FixedHeight(45)
            End If
            'Titolo1
            Text = Nothing

            'aggiunta Titolo 1
            If Titolo1.Trim <> "" Then
                ' Titolo1 is required, but a whitespace-only value simply omits the title block.
                Text = H.AddText(97, 10)
                Text.Style = StyleTitle
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo1)
            End If
            ' primo sottotitolo
            If Sottotitolo1.Trim <> "" Then
                Text = H.AddText(97, 28)
                Text.Style = StyleSottotile
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo1)
            End If

            ' titolo 2
            If Titolo2.Trim <> "" Then
                ' Titolo2 and Sottotitolo2 share column x 327 (97 + 230), at y 10 and y 23.
                Text = H.AddText(97 + 230, 10)
                Text.Style = StyleSottotile
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo2)
            End If
            ' secondo sottotitolo
            If Sottotitolo2.Trim <> "" Then
                Text = H.AddText(97 + 230, 23)
                Text.Style = StyleSottotile2
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo2)
            End If
            '------------------------------------------------------------------------------------------------------------
            ' Intestazione
            Text = H.AddText(416 + 97, 10)
            ' The company name sits at x 513, the same place as in Mellevia_Header_O.
            Text.Style = Style1A
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.RagioneSociale)

            Text = H.AddText(416 + 97, 20)
            ' Phone, web and mail lines move into this block under the address, which makes it
            ' five lines long in size 5.
            Text.Style = Style1B
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(impresa.Recapito1)
            Text.AddContent(Environment.NewLine & impresa.Recapito2)
            Text.AddContent(Environment.NewLine & impresa.Telefono1)
            Text.AddContent(Environment.NewLine & impresa.Web & " " & impresa.Mail3)
            Text.AddContent(Environment.NewLine & impresa.Mail1)

            ' 416 + 234 = 650. This layout has no separate phone and mail column, so the
            ' registration data sits closer than in Mellevia_Header_O (733).
            Text = H.AddText(416 + 234, 20)
            ' Three registration lines, with no CodiceFiscale, each prefixed by NewLine so that
            ' RegistroImp lines up with Recapito2.
            Text.Style = Style1B
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(Environment.NewLine & impresa.RegistroImp)
            Text.AddContent(Environment.NewLine & impresa.PartitaIva)
            Text.AddContent(Environment.NewLine & impresa.CapSociale)
            ' H is returned only when every block was added without an exception.
            Return H
        Catch ex As Exception
            ' Failures are logged with the current user and returned as Nothing, the same as in
            ' the other header builders.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
