' Builds the page header and footer used by accounting reports on Siberix report sections. Each
' header function reads the company heading through FunzioniPegasoWeb.RecuperaIntestazioneAzienda,
' then places a logo file, an optional title and subtitle, and company text blocks at fixed
' coordinates. The footer function adds a table with an optional caption and the print date, and
' attaches a page-numbering template to the section. Every function relies on the class's Login
' for the company, its parameters and the user, and catches any exception, logs it and returns
' Nothing, so callers must check the result before using it.
Option Explicit On

Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.IO

Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Chart
Imports Siberix.Report.Crosstab
Imports Siberix.Report.Serie
Imports Siberix.Report.Utils
Imports Siberix.Graphics
Imports Siberix.Utils

Imports TelnoVan.TelnoVan


Partial Public Class Report

#Region "Property Class"

#Region "Report Generico"


    ''' <summary>
    ''' Struttura di Base per stampare il vocabolario
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure confReportXls
        Public ChiaveLingua As Integer
        Public Ditta As String
        Public Gruppo As String
        Public Utente As String
        Public NomeReport As String
        Public Campo As String
        Public Descrizione As String
        Public Lunghezza As Integer
        Public Tipo As String
        Public Ordine As Integer
        Public Tabella As String
        Public CampoCodice As String
        Public CampoDescrizione As String
        ''' <summary>
        ''' StringCollection is a reference type, so copies of this structure share one Filtri
        ''' collection; changing it through one copy shows in the others.
        ''' </summary>
        Public Filtri As StringCollection
        Public Autorizzazioni As String
        Public MatchType As TelnoVan.TelnoVan.MatchType
        Public Property ControllaMatchType As Boolean
        Public NascondiZeroValore As Boolean

        Public SoloExport As Boolean
        Public UsaValoreInLingua As Boolean

        Public FiltraDitta As Boolean

    End Structure
#End Region


#End Region

#Region "Metodi Pubblici Classe"

    ''' <summary>
    ''' Adds a repeating header to Section and fills it from the company heading loaded over DBSys.
    ''' On any failure it returns Nothing, but the header already created by Section.AddHeader is
    ''' not removed.
    ''' </summary>
    Public Function Contabilita_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo As String, ByVal SottoTitolo As String) As Siberix.Report.Section.IHeader
        Try
            Dim LTitle As New Style(New Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LSubTitle As New Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LText As New Style(New Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            ' The 90-unit height leaves room for the title at y=70 and the subtitle at y=85 placed
            ' below.
            Header.Height = (90)

            Dim txt As Siberix.Report.Text.IText

            Dim LogoFile As String = ""

            'Intestazione report
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim Azienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPegaso.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' A heading with no Codice counts as not found; the exception goes to the Catch below,
            ' so the caller only sees Nothing and a log entry.
            If (Azienda.Codice Is Nothing OrElse Azienda.Codice.Trim() = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim Anagrafica As String

            'Img Azienda
            Select Case (Login.ParametriAziendali("MODALITASTAMPA") & "").ToString().Trim()
                Case "BWAY", "BWEU", "BWIN", "BWSV", "BWDH" : LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "HEADER_Conta.png"
                Case "JALVEVIO", "CHDE", "CHRI", "AIR", "LOMB", "WELNOLIO" : LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
                Case "GARROREL", "GERM", "VALL" : LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
                Case Else : LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            End Select

            ' If the chosen file is absent, the header is built without a logo and no error is
            ' raised.
            If File.Exists(LogoFile) Then
                Dim LogoAzienda As New Siberix.Graphics.Image(LogoFile)
                Dim LogoIm As Siberix.Report.IImage = Header.AddImage(LogoAzienda, 15, 5)
                ' The same parameter is read again to size the logo, with groups that differ from
                ' the file choice above. For example, "LOMB" loads LogoAzienda.png and scales it
                ' to 90x45, while an unlisted code gets 88x50.
                Select Case (Login.ParametriAziendali("MODALITASTAMPA") & "").ToString().Trim()
                    Case "JALVEVIO" : LogoIm.Width = New Siberix.Report.FixedWidth(140)
                        LogoIm.Height = New Siberix.Report.FixedHeight(50)
                    Case "LOMB" : LogoIm.Height = New Siberix.Report.FixedHeight(45)
                        LogoIm.Width = New Siberix.Report.FixedWidth(90)
                    Case "BWAY", "BWEU", "BWIN", "BWSV", "BWDH" : LogoIm.Width = New Siberix.Report.FixedWidth(106)
                        LogoIm.Height = New Siberix.Report.FixedHeight(60)
                    Case "CHDE", "CHRI" : LogoIm.Width = New Siberix.Report.FixedWidth(165)
                        LogoIm.Height = New Siberix.Report.FixedHeight(50)
                    Case "AIR" : LogoIm.Width = New Siberix.Report.FixedWidth(150)
                        LogoIm.Height = New Siberix.Report.FixedHeight(50)
                    Case "WELNOLIO" : LogoIm.Width = New Siberix.Report.FixedWidth(128)
                        LogoIm.Height = New Siberix.Report.FixedHeight(55)
                    Case "GARROREL", "GERM", "VALL" : LogoIm.Width = New Siberix.Report.FixedWidth(100)
                        LogoIm.Height = New Siberix.Report.FixedHeight(30)
                    Case Else : LogoIm.Width = New Siberix.Report.FixedWidth(88)
                        LogoIm.Height = New Siberix.Report.FixedHeight(50)
                End Select
            End If

            txt = Nothing

            'Titolo
            If (Titolo.Trim() <> "") Then
                txt = Header.AddText(190, 70)
                txt.Style = LTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            'SottoTitolo
            If (SottoTitolo.Trim() <> "") Then
                txt = Header.AddText(190, 85)
                txt.Style = LSubTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If

            ' Azienda
            txt = Header.AddText(240, 5)
            txt.Style = LText
            txt.Alignment = Siberix.Report.TextAlignment.Left
            ' Company name and first address line form the block at x=240, y=5, to the right of
            ' the logo.
            txt.AddContent(Azienda.RagioneSociale & Environment.NewLine & Azienda.Recapito1)

            'Nuova recapiti e telefono
            txt = Header.AddText(240, 30)
            txt.Style = LText
            txt.Alignment = Siberix.Report.TextAlignment.Left
            ' Phone block at x=240, y=30, one number per line; an empty Telefono2 still adds a
            ' trailing line break.
            Anagrafica = Azienda.Telefono1
            Anagrafica &= Environment.NewLine & Azienda.Telefono2
            txt.AddContent(Anagrafica)

            'Nuova trasferita seconda intestazione
            txt = Header.AddText(450, 25)
            txt.Style = LText
            txt.Alignment = Siberix.Report.TextAlignment.Left

            ' Anagrafica is reused, so it is cleared before building the third block at x=450,
            ' y=25: share capital, VAT number and two mail addresses, one per line.
            Anagrafica = ""

            Anagrafica &= Azienda.CapSociale

            Anagrafica &= Environment.NewLine & Azienda.PartitaIva
            Anagrafica &= Environment.NewLine & Azienda.Mail1
            Anagrafica &= Environment.NewLine & Azienda.Mail2
            txt.AddContent(Anagrafica)

            Return Header


        Catch ex As Exception
            ' Errors are logged with the current user and the function yields Nothing rather than
            ' rethrowing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Page is ByRef: when the caller passes Nothing, a new PageNumbering is created here and
    ''' handed back through the parameter as well as assigned to the section.
    ''' </summary>
    Public Function Contabilita_Footer_V(ByRef Section As ISection, ByRef Page As PageNumbering, ByVal CodLingua As String, ByVal NascondiDataStampa As Boolean, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Siberix.Report.Section.IFooter
        Try
            Dim LText As New Style(New Font("Verdana", 6), Siberix.Graphics.Brushes.Black)
            Dim LPage As New Style(New Font("Verdana", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            ' The footer is only 15 units high; the table below is positioned at x=18, y=-20
            ' relative to it.
            Footer.Height = (15)

            Dim Tbl As Siberix.Report.Table.ITable = Nothing
            Dim Rw As Siberix.Report.Table.IRow = Nothing
            Dim Cel As Siberix.Report.Table.ICell = Nothing
            Dim Txt As Siberix.Report.Text.IText = Nothing

            'Footer Intestazione Tabella

            Tbl = Footer.AddTable(18, -20)
            Tbl.Width = New Siberix.Report.FixedWidth(570)

            ' If() turns a Nothing Dicitura into "", so the caption row is added only for
            ' non-blank text and always sits above the date row.
            If If(Dicitura, "").Trim <> "" Then
                Rw = Tbl.AddRow
                Cel = Rw.AddCell
                Cel.Width = New Siberix.Report.RelativeWidth(80)
                Txt = Cel.AddText()
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Txt.Alignment.Vertical = Siberix.Report.Alignment.Near
                Txt.Style = LText
                Txt.AddContent(Dicitura)
            End If

            Rw = Tbl.AddRow
            Cel = Rw.AddCell
            Cel.Width = New Siberix.Report.RelativeWidth(80)
            Txt = Cel.AddText()
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Txt.Alignment.Vertical = Siberix.Report.Alignment.Near
            Txt.Style = LText
            ' When the date is hidden a single space is written, so the row is still added and
            ' receives content.
            If Not NascondiDataStampa Then
                Txt.AddContent(DateTime.Now.ToString("dd/MM/yyyy"))
            Else
                Txt.AddContent(" ")
            End If

            'Numerazione Pagine
            If (Page Is Nothing) Then Page = New PageNumbering()
            Dim sTemp As String = ""

            ' Any code other than exactly "IT", including an empty or Nothing code, selects the
            ' English wording.
            If CodLingua <> "IT" Then
                sTemp &= "Page"
            Else
                sTemp &= "Pagina"
            End If

            ' The {0} and {1} placeholders are left in the template for PageNumbering to fill.
            ' With CodLingua "IT" and AnnoDefinitiva 0 the template becomes "Pagina {0} di {1} ";
            ' with "EN" and AnnoDefinitiva 7 it becomes "Page {0} /7", with no {1}.
            sTemp = sTemp & " {0} "

            If (AnnoDefinitiva > 0) Then
                sTemp = sTemp & "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    sTemp = sTemp & "of"
                Else
                    sTemp = sTemp & "di"
                End If

                sTemp = sTemp & " {1} "

            End If

            Page.Template = sTemp

            Page.Style = LPage
            Page.OffsetY = (9)
            Page.Continue = False
            Page.SkipFirst = False
            ' Page numbering is attached to the section itself, not to the returned footer, so it
            ' is set even though only Footer is returned.
            Section.PageNumbering = Page


            Return Footer


        Catch ex As Exception
            ' As in the header, the exception is logged and Nothing returned; the footer added
            ' above stays in the section.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    'versione MELLEVIA
    Public Function MELLEVIA_Contabilita_Header_O(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo As String, ByVal SottoTitolo As String) As Siberix.Report.Section.IHeader
        ' Header variant with a 50-unit height and smaller title. The logo is always
        ' LogoAzienda.png whatever MODALITASTAMPA says, fixed at 75x45 at (15,10).
        Try
            Dim LTitle As New Style(New Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LSubTitle As New Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LText As New Style(New Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = (50)

            Dim txt As Siberix.Report.Text.IText

            Dim LogoFile As String = ""

            'Img Azienda
            LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"


            'Intestazione report
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim Azienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPegaso.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' Same not-found check as the other headers; the failure surfaces only as a Nothing
            ' return and a log entry.
            If (Azienda.Codice Is Nothing OrElse Azienda.Codice.Trim() = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim Anagrafica As String


            If File.Exists(LogoFile) Then
                Dim LogoAzienda As New Siberix.Graphics.Image(LogoFile)
                Dim LogoIm As Siberix.Report.IImage = Header.AddImage(LogoAzienda, 15, 10)
                LogoIm.Width = New Siberix.Report.FixedWidth(75)
                LogoIm.Height = New Siberix.Report.FixedHeight(45)
            End If

            txt = Nothing


            'Titolo
            If (Titolo.Trim() <> "") Then
                ' Title and subtitle start at x=190, y=10 and y=25, inside the 50-unit height.
                txt = Header.AddText(190, 10)
                txt.Style = LTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            'SottoTitolo
            If (SottoTitolo.Trim() <> "") Then
                txt = Header.AddText(190, 25)
                txt.Style = LSubTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If


            ' A single company block, placed at x=560, replaces the three blocks used by
            ' Contabilita_Header_V.
            txt = Header.AddText(560, 10)
            txt.Style = LText
            txt.Alignment = Siberix.Report.TextAlignment.Left

            ' Line feeds inside Recapito2 are replaced by spaces so the address stays on one line
            ' and the block keeps three lines. A Nothing Recapito2 would throw and end in a
            ' Nothing result.
            Anagrafica = Azienda.RagioneSociale & Environment.NewLine & Azienda.Recapito2.Replace(Convert.ToChar(10), " ")
            ' VAT number and fiscal code share the third line, joined by " - ".
            Anagrafica &= Environment.NewLine & Azienda.PartitaIva & " - " & Azienda.CodiceFiscale
            txt.AddContent(Anagrafica)

            Return Header

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same logic as MELLEVIA_Contabilita_Header_O, with a 40-unit header, the logo at y=5 and
    ''' title and subtitle moved left to x=120.
    ''' </summary>
    Public Function MELLEVIA_Contabilita_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo As String, ByVal SottoTitolo As String) As Siberix.Report.Section.IHeader
        Try
            Dim LTitle As New Style(New Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LSubTitle As New Style(New Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim LText As New Style(New Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            ' At 40 units the subtitle at y=25 and the 45-unit logo from y=5 reach past the stated
            ' height.
            Header.Height = (40)

            Dim txt As Siberix.Report.Text.IText

            Dim LogoFile As String = ""

            'Img Azienda
            LogoFile = Utility.CreatePath(3, "GENERIC", "", "", 0, "") & "LogoAzienda.png"


            'Intestazione report
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim Azienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = FunzioniPegaso.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (Azienda.Codice Is Nothing OrElse Azienda.Codice.Trim() = "") Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            Dim Anagrafica As String


            If File.Exists(LogoFile) Then
                Dim LogoAzienda As New Siberix.Graphics.Image(LogoFile)
                Dim LogoIm As Siberix.Report.IImage = Header.AddImage(LogoAzienda, 15, 5)
                LogoIm.Width = New Siberix.Report.FixedWidth(75)
                LogoIm.Height = New Siberix.Report.FixedHeight(45)
            End If

            txt = Nothing


            'Titolo
            If (Titolo.Trim() <> "") Then
                ' Title and subtitle use the same y positions as the other MELLEVIA version, only
                ' shifted to x=120.
                txt = Header.AddText(120, 10)
                txt.Style = LTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(Titolo)
            End If

            'SottoTitolo
            If (SottoTitolo.Trim() <> "") Then
                txt = Header.AddText(120, 25)
                txt.Style = LSubTitle
                txt.Alignment = Siberix.Report.TextAlignment.Left
                txt.AddContent(SottoTitolo)
            End If


            txt = Header.AddText(390, 5)
            txt.Style = LText
            txt.Alignment = Siberix.Report.TextAlignment.Left

            ' Same company block as the MELLEVIA_Contabilita_Header_O version, placed at x=390 instead
            ' of 560.
            Anagrafica = Azienda.RagioneSociale & Environment.NewLine & Azienda.Recapito2.Replace(Convert.ToChar(10), " ")
            Anagrafica &= Environment.NewLine & Azienda.PartitaIva & " - " & Azienda.CodiceFiscale
            txt.AddContent(Anagrafica)

            Return Header


        Catch ex As Exception
            ' Any failure, including a missing heading, is logged and reported to the caller only
            ' as Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

End Class
