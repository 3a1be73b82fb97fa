' Builds repeating page headers for Siberix reports, with an _O and a _V builder for each company
' layout. Each builder adds a header to the given section, draws a logo from the generic folder
' when the file exists, and writes the company name and contact data as text blocks placed at
' fixed coordinates. All builders except the FORN variant read the company record from
' FunzioniPegasoWeb for Login.Azienda over the ODBC connection passed in, and abort when its
' Codice is blank. Every exception is logged with Login.Utente and returns Nothing, so callers
' must test the result before using it.
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Layout.HTMLReflow
Imports Siberix.Report.Section
Imports System.Data.Common
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Drawing.Imaging
Imports System.Web.HttpUtility
Imports System.Resources
Imports System.Math
Imports Siberix.Report.Middle
Imports Siberix.Serializers


Partial Public Class Report

#Region "Jalvevio"
    ''' <summary>
    ''' Lays out a 40-unit band: a 140 by 50 logo at (10,10), the bold company name at x 350, the
    ''' Recapito lines under it, and a second column at x 470 with phone, mail, share capital and
    ''' tax code. The company record is fetched before the logo file is opened, so a missing record
    ''' aborts before any image is loaded.
    ''' </summary>
    Public Function Jalvevio_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Sottotitolo1 As String = "") As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Style3 As New Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style4 As New Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim Style5 As New Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Style6 As New Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' The header is created on the section first and every later element is placed
            ' relative to it. Height marks the vertical band that the fixed y positions below are
            ' chosen to fit.
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 40

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            ' If(Intestazione.Codice, "") turns a Nothing code into an empty string so Trim cannot
            ' fail. A blank code counts as "company not found", and the message carries the
            ' company id so the log entry written in the Catch identifies it.
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            ' The logo path is the generic folder returned by Utility.CreatePath with a fixed file
            ' name appended. The two builders in this region look for a PNG, and every other
            ' builder looks for a JPG, so changing the format means changing this literal or the
            ' file on disk.
            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' A missing logo is not an error; the header is then built without an image.
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                ' The image is sized to a fixed 140 by 50 box instead of the picture's own size,
                ' so every logo takes up the same space.
                Dim image As IImage = Header.AddImage(logo, 10, 10)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(140)
                image.Height = New FixedHeight(50)
            End If

            ' One IText variable is reused: each AddText call starts a new independent block, and
            ' the old reference is simply replaced.
            Dim text As IText = Nothing


            text = Header.AddText(350, 15)
            text.Style = Style6
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            ' The three Recapito fields share one block. Each line after the first is prefixed
            ' with a NewLine, so they stack downward from y 27 under the name.
            text = Header.AddText(350, 27)
            text.Style = Style5
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.Recapito1)
            text.AddContent(Environment.NewLine & Intestazione.Recapito2)
            text.AddContent(Environment.NewLine & Intestazione.Recapito3)


            ' This column is anchored at y 20, but its first content begins with a NewLine, so its
            ' first printed line, the phone number, sits one line lower than the anchor.
            text = Header.AddText(470, 20)
            text.Style = Style5
            text.Alignment = TextAlignment.Left
            text.AddContent(Environment.NewLine & Intestazione.Telefono1)
            text.AddContent(Environment.NewLine & Intestazione.Mail1)
            text.AddContent(Environment.NewLine & Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & "P.I./" & Intestazione.CodiceFiscale)

            Return Header
        Catch ex As Exception
            ' The error is logged against the current user and swallowed, so the caller gets
            ' Nothing instead of an exception and must check for it.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses a taller 60-unit band and a larger 180 by 55 logo at (15,10). The company block at x
    ''' 245 has name, address, phone, mail and web lines, and share capital and tax code go in a
    ''' column at x 460. Unlike the _O builder, it takes Section before the connection, and it loads
    ''' the logo before the company lookup.
    ''' </summary>
    Public Function Jalvevio_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style4 As New Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            ' The same PNG file name as the _O builder in this region.
            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                Dim image As IImage = Header.AddImage(logo, 15, 10)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(180)
                image.Height = New FixedHeight(55)
            End If

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' Because the lookup runs after the logo is added, a blank company code still ends in
            ' Nothing even though the image was already placed.
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim text As IText = Nothing


            'Intestazione
            text = Header.AddText(245, 10)
            text.Style = Style1
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            ' Five lines in one block starting at y 20: address, second address, phone, mail and
            ' web. Empty fields still produce their blank lines, so the block height stays the
            ' same.
            text = Header.AddText(245, 20)
            text.Style = Style4
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.Recapito1)
            text.AddContent(Environment.NewLine & Intestazione.Recapito2)
            text.AddContent(Environment.NewLine & Intestazione.Telefono1)
            text.AddContent(Environment.NewLine & Intestazione.Mail1)
            text.AddContent(Environment.NewLine & Intestazione.Web)

            ' The second column holds only share capital and tax code. Neither line starts with a
            ' NewLine, so it begins right at y 20.
            text = Header.AddText(460, 20)
            text.Style = Style4
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & Intestazione.CodiceFiscale)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "TAM"
    ''' <summary>
    ''' Builds a 75-unit band with a 200 by 60 JPG logo at (10,10), a nine-line company block at x
    ''' 340, and an optional Titolo1 in bold at (200,15).
    ''' </summary>
    Public Function TAM_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style4 As New Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                Dim image As IImage = Header.AddImage(logo, 10, 10)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(200)
                image.Height = New FixedHeight(60)
            End If

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim text As IText = Nothing


            'Intestazione
            text = Header.AddText(340, 10)
            text.Style = Style1
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            text = Header.AddText(340, 20)
            text.Style = Style4
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.Recapito1)
            text.AddContent(Environment.NewLine & Intestazione.Recapito2)
            ' The VAT number is printed once under a combined label. The three phone fields are
            ' joined by single spaces, so empty ones leave extra spaces but never a blank line.
            text.AddContent(Environment.NewLine & "P.I. e C.F. " & Intestazione.PartitaIva)
            text.AddContent(Environment.NewLine & Intestazione.Telefono1 & " " & Intestazione.Telefono2 & " " & Intestazione.Telefono3)
            ' Each of these lines pairs two registry fields with " - ", so the block keeps a fixed
            ' count of eight lines under the name.
            text.AddContent(Environment.NewLine & Intestazione.Rea & " - " & Intestazione.Cciaa)
            text.AddContent(Environment.NewLine & Intestazione.RegistroImp & " - " & Intestazione.Nmeccanografico)
            text.AddContent(Environment.NewLine & Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & Intestazione.Web & " " & Intestazione.Mail1)

            ' In Visual Basic, Nothing <> "" is False, so a Nothing title is skipped like an empty
            ' one. The value is not trimmed, so a title of only spaces still adds a block.
            If Titolo1 <> "" Then
                text = Header.AddText(200, 15)
                text.Style = Style1
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo1)
            End If

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a low 40-unit band with a small 100 by 30 logo, titles at x 120 (Titolo1 at y 10,
    ''' Sottotitolo1 at y 28), a second title pair at x 357, the company name at x 513 and details
    ''' at x 623. Each optional text is added only when its trimmed value is not blank.
    ''' </summary>
    Public Function TAM_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Titolo2 As String = "", Optional ByVal Sottotitolo1 As String = "", Optional ByVal Sottotitolo2 As String = "") As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            ' The title fonts are requested by name. The other builders use Arial or Verdana for
            ' the company data.
            Dim Style6 As New Style(New Siberix.Graphics.Font("AvantGarde-Demi", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style7 As New Style(New Siberix.Graphics.Font("AvantGarde-Book", 10), Siberix.Graphics.Brushes.Black)
            Dim Style8 As New Style(New Siberix.Graphics.Font("AvantGarde-Book", 8), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 40

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                Dim image As IImage = Header.AddImage(logo, 10, 10)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(100)
                image.Height = New FixedHeight(30)
            End If

            Dim text As IText = Nothing

            ' Trim is called on the raw argument, so passing Nothing explicitly raises a
            ' NullReferenceException, which the Catch turns into a Nothing header. The "" defaults
            ' of the optional parameters avoid this.
            If Titolo1.Trim <> "" Then
                text = Header.AddText(120, 10)
                text.Style = Style6
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo1)
            End If

            If Sottotitolo1.Trim <> "" Then
                text = Header.AddText(120, 28)
                text.Style = Style7
                text.Alignment = TextAlignment.Left
                text.AddContent(Sottotitolo1)
            End If


            ' The second title pair starts at x 357, to the right of the first pair, with
            ' Sottotitolo2 13 units below Titolo2.
            If Titolo2.Trim <> "" Then
                text = Header.AddText(357, 10)
                text.Style = Style7
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo2)
            End If
            If Sottotitolo2.Trim <> "" Then
                text = Header.AddText(357, 23)
                text.Style = Style8
                text.Alignment = TextAlignment.Left
                text.AddContent(Sottotitolo2)
            End If

            'Intestazione
            text = Header.AddText(513, 10)
            text.Style = Style1
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            ' The details start at the same y as the name but at x 623, so they sit beside the
            ' name, not below it.
            text = Header.AddText(623, 10)
            text.Style = Style2
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.Recapito1)
            text.AddContent(Environment.NewLine & Intestazione.Recapito2)
            text.AddContent(Environment.NewLine & "P.I. e C.F. " & Intestazione.PartitaIva)
            text.AddContent(Environment.NewLine & Intestazione.Telefono1 & " " & Intestazione.Telefono2 & " " & Intestazione.Telefono3)
            text.AddContent(Environment.NewLine & Intestazione.Rea & " - " & Intestazione.Cciaa)
            text.AddContent(Environment.NewLine & Intestazione.RegistroImp & " - " & Intestazione.Nmeccanografico)
            text.AddContent(Environment.NewLine & Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & Intestazione.Web & " " & Intestazione.Mail1)

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Germ"

    ''' <summary>
    ''' Unlike the other builders, it prints the name, address and tax data of the registry entry
    ''' chosen by CodiceElemento, read over DBData, and not of the logged-in company. StampaImmagine
    ''' = False leaves out the logo entirely.
    ''' </summary>
    Public Function Germ_Header_V_FORN(ByRef Section As ISection, ByRef DBData As OdbcConnection, ByVal Titolo1 As String, CodiceElemento As String, StampaImmagine As Boolean) As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Verdana", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            If StampaImmagine = True Then
                Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
                If File.Exists(FileImmagine) Then
                    Dim logo = New Siberix.Graphics.Image(FileImmagine)
                    Dim image As IImage = Header.AddImage(logo, 20, 20)
                    ' Modifica dimensioni immagine
                    image.Width = New FixedWidth(200)
                    image.Height = New FixedHeight(60)
                End If
            End If

            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' The lookup is asked for the default address set. If it finds nothing, the blank-code
            ' check below throws a message with no identifier, which the Catch then logs.
            Dim Intestazione As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CodiceElemento,
                                                                                FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault,
                                                                                False, True, False, False, False)
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            Dim Indirizzo As String = ""
            Dim Indirizzo1 As New FunzioniElementi.AnagraficaIndirizzo
            ' Indirizzi is tested for Nothing, for DBNull and for being empty before index 0 is
            ' read. Only the first address is used.
            If Not Intestazione.Indirizzi Is Nothing AndAlso Intestazione.Indirizzi IsNot DBNull.Value AndAlso Intestazione.Indirizzi.Count > 0 Then
                Indirizzo1 = Intestazione.Indirizzi(0)
                Indirizzo = Indirizzo1.Via & ", " & Indirizzo1.Civico
                Indirizzo &= Environment.NewLine & Indirizzo1.CAP & " " & Indirizzo1.Localita & " " & Indirizzo1.Provincia
                ' The nation code is swapped for its description from an_nazioni, mapping CODICE
                ' to DESCRIZIONE. Concatenating with "" turns a Nothing result into an empty
                ' string before ToString.
                Indirizzo &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo1.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
            Else
                ' Two bare NewLines keep this block three lines tall, like a real address (street;
                ' postcode, town and province; nation), so the tax line below stays at the same
                ' height.
                Indirizzo = ""
                Indirizzo &= Environment.NewLine
                Indirizzo &= Environment.NewLine
            End If
            Dim PIVA_CF As String = ""
            ' A value of "" or "0" counts as missing. With VAT 123 and fiscal code ABC the result
            ' is "P.I. 123 -  C.F. ABC", with a double space. With only the fiscal code it is "
            ' C.F. ABC".
            If Not (Intestazione.PartitaIVA.ToString = "" OrElse Intestazione.PartitaIVA.ToString = "0") Then
                PIVA_CF = "P.I. " & Intestazione.PartitaIVA
            End If
            If Not (Intestazione.CodiceFiscale.ToString = "" OrElse Intestazione.CodiceFiscale.ToString = "0") Then
                If If(PIVA_CF, "").Trim <> "" Then PIVA_CF &= " - "
                PIVA_CF &= " C.F. " & Intestazione.CodiceFiscale
            End If


            'Intestazione
            Dim text As IText = Header.AddText(300, 15)
            text.Style = Style1
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            text = Header.AddText(300, 25)
            text.Style = Style2
            text.Alignment = TextAlignment.Left
            ' Address and tax line go into one block, so they flow as consecutive lines from y 25
            ' under the name at y 15.
            text.AddContent(Indirizzo & Environment.NewLine & PIVA_CF)

            If Titolo1 <> "" Then
                text = Header.AddText(200, 15)
                text.Style = Style1
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo1)
            End If

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The company data is taken from Login.Azienda as in the other builders and centred around x
    ''' 150, with a 200 by 60 logo at (20,20) and the optional Titolo1 at (200,15).
    ''' </summary>
    Public Function Germ_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo1 As String) As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Verdana", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 75

            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                Dim image As IImage = Header.AddImage(logo, 20, 20)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(200)
                image.Height = New FixedHeight(60)
            End If

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)


            'Intestazione
            Dim text As IText = Header.AddText(150, 15)
            text.Style = Style1
            ' These two blocks use centre alignment, unlike the left-aligned text in every other
            ' builder here.
            text.Alignment = TextAlignment.Center
            text.AddContent(Intestazione.RagioneSociale)

            text = Header.AddText(150, 25)
            text.Style = Style2
            text.Alignment = TextAlignment.Center
            text.AddContent(Intestazione.Recapito1)
            ' The line ends with its own NewLine, and the next content starts with another, which
            ' leaves one blank line before Recapito2.
            text.AddContent(Environment.NewLine & Intestazione.Telefono3 & " - " & Intestazione.Telefono4 & Environment.NewLine)
            text.AddContent(Environment.NewLine & Intestazione.Recapito2)
            text.AddContent(Environment.NewLine & Intestazione.PartitaIva & " " & Intestazione.RegistroImp)
            text.AddContent(Environment.NewLine & Intestazione.Telefono1 & " - " & Intestazione.Telefono2)
            text.AddContent(Environment.NewLine & Intestazione.Rea & " - " & Intestazione.Cciaa & " - " & Intestazione.RegistroImp)
            text.AddContent(Environment.NewLine & Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & Intestazione.Web & " - " & Intestazione.Mail1)

            ' Same rule as the other builders: a Nothing or empty title is skipped, and a title of
            ' spaces is not.
            If Titolo1 <> "" Then
                text = Header.AddText(200, 15)
                text.Style = Style1
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo1)
            End If
            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The band is 50 units tall, or 85 when Sottotitolo1 is given. It holds a 100 by 30 logo,
    ''' Titolo1 at x 282, an optional subtitle at (20,60) under the logo, a second title pair at x
    ''' 357, and the company data at x 595.
    ''' </summary>
    Public Function Germ_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, ByVal Titolo1 As String, Optional ByVal Titolo2 As String = "", Optional ByVal Sottotitolo1 As String = "", Optional ByVal Sottotitolo2 As String = "") As IHeader
        Try
            Dim Style1 As New Style(New Siberix.Graphics.Font("Verdana", 7, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style2 As New Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)

            Dim Style5 As New Style(New Siberix.Graphics.Font("AvantGarde-Demi", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style6 As New Style(New Siberix.Graphics.Font("AvantGarde-Book", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style7 As New Style(New Siberix.Graphics.Font("AvantGarde-Book", 8), Siberix.Graphics.Brushes.Black)

            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            ' Sottotitolo1 is drawn at y 60, below a 50-unit band, which is why the band grows to
            ' 85 when a subtitle is passed.
            If Sottotitolo1 = "" Then Header.Height = 50 Else Header.Height = 85

            Dim WS As New FunzioniPegasoWeb(Login)
            Dim Intestazione As FunzioniPegasoWeb.IntestazioneAzienda = WS.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            If If(Intestazione.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            Dim FileImmagine As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
            If File.Exists(FileImmagine) Then
                Dim logo = New Siberix.Graphics.Image(FileImmagine)
                Dim image As IImage = Header.AddImage(logo, 10, 10)
                ' Modifica dimensioni immagine
                image.Width = New FixedWidth(100)
                image.Height = New FixedHeight(30)
            End If

            Dim text As IText = Nothing

            If Titolo1.Trim <> "" Then
                text = Header.AddText(282, 10)
                text.Style = Style5
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo1)
            End If

            If Sottotitolo1.Trim <> "" Then
                ' This subtitle is drawn at the left edge below the logo, unlike the titles, which
                ' run along the top.
                text = Header.AddText(20, 60)
                text.Style = Style6
                text.Alignment = TextAlignment.Left
                text.AddContent(Sottotitolo1)
            End If


            If Titolo2.Trim <> "" Then
                text = Header.AddText(357, 30)
                text.Style = Style6
                text.Alignment = TextAlignment.Left
                text.AddContent(Titolo2)
            End If
            If Sottotitolo2.Trim <> "" Then
                text = Header.AddText(357, 43)
                text.Style = Style7
                text.Alignment = TextAlignment.Left
                text.AddContent(Sottotitolo2)
            End If

            'Intestazione
            text = Header.AddText(595, 10)
            text.Style = Style1
            text.Alignment = TextAlignment.Left
            text.AddContent(Intestazione.RagioneSociale)

            ' This block shares the name's anchor (595,10). Its content begins with a NewLine, so
            ' the first detail line falls just below the name instead of over it. No alignment is
            ' set, so the library default applies.
            text = Header.AddText(595, 10)
            text.Style = Style2
            text.AddContent(Environment.NewLine & Intestazione.Recapito1)
            text.AddContent(Environment.NewLine & Intestazione.PartitaIva & " " & Intestazione.RegistroImp)
            text.AddContent(Environment.NewLine & Intestazione.Telefono1 & " - " & Intestazione.Telefono2)
            text.AddContent(Environment.NewLine & Intestazione.Rea & " - " & Intestazione.Cciaa & " - " & Intestazione.RegistroImp)
            text.AddContent(Environment.NewLine & Intestazione.CapSociale)
            text.AddContent(Environment.NewLine & Intestazione.Web & " - " & Intestazione.Mail1)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
