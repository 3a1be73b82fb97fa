' Builds figures and page parts for accounting reports: two overloads work out the debit (Dare)
' and credit (Avere) totals of one ledger account, and two functions add a repeating header and
' footer to a report section. The code-string overload reads the account from vl_conti_coge and
' hands the filled Conto to the object overload. That overload calls
' FunzioniContabilita.CalcolaSaldi once for each register section in a comma list and writes
' straight into the caller's ByRef totals. All four members read the shared Login for the company,
' the user for error logging and the MODALITASTAMPA parameter. Every member logs and swallows its
' own exceptions, so callers see zero totals or Nothing instead of an error.
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Collections
Imports System.Net.Mail
Imports System.Linq
Imports TelnoVan.TelnoVan
Imports Microsoft.VisualBasic
Imports ConvalidateSerialKey
Imports System.IO

Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Graphics
Partial Public Class Report

    ''' <summary>
    ''' Finds the account by code and then delegates, so both overloads give the same results. The
    ''' six totals come back through ByRef parameters. If no row matches, the read loop never runs
    ''' and the Conto is passed on without any of its fields set from the database.
    ''' </summary>
    Public Sub Bilancio_CalcolaTotaliRigaContoClieFor(ByRef DbData As OdbcConnection, ByVal CodiceConto As String, ByVal FiltroStampaValuta As String, ByVal FiltroValuta As String, ByVal FiltroSezReg As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal ColData As String, ByRef TotDarePrimaNota As Decimal, ByRef TotAverePrimaNota As Decimal, ByRef TotDareExtra As Decimal, ByRef TotAvereExtra As Decimal, ByRef TotDareProvvi As Decimal, ByRef TotAvereProvvi As Decimal, ByVal StrCausaliDaEscl As String, ByVal DataDaEx As Integer, ByVal DataAEx As Integer, ByVal DataDaPr As Integer, ByVal DataAPr As Integer, Optional ByVal InvertiPassivoRicavi As Boolean = True)
        Try

            ' The outputs are zeroed before the query. An exception during the lookup (for example
            ' a DBNull in TIPOCONTO or SEZCONTO failing the CType below) therefore leaves zeros
            ' and not the caller's earlier values.
            TotDarePrimaNota = 0
            TotAverePrimaNota = 0
            TotDareExtra = 0
            TotAvereExtra = 0
            TotDareProvvi = 0
            TotAvereProvvi = 0

            Dim ObjContoGe As New FunzioniAnagraficheCoge.Conto
            ' Rows with a blank or NULL DITTA are shared by all companies and are accepted next to
            ' the current company's own rows. This means the same CODICE can match more than one
            ' row.
            Dim StrSql As String = "SELECT * from vl_conti_coge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            StrSql = StrSql & " AND CODICE=?"
            Dim CommProgrammi As New OdbcCommand(StrSql, DbData)
            CommProgrammi.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            CommProgrammi.Parameters.AddWithValue("@CODICE", Utility.ValidateString((CodiceConto & "").Trim, TelnoVan.TelnoVan.MatchType.EXACT) & "")
            Dim AdpProgrammi As New OdbcDataAdapter(CommProgrammi)
            Dim DtbProgrammi As New DataTable

            AdpProgrammi.Fill(DtbProgrammi)
            Dim myReader As IDataReader = DtbProgrammi.CreateDataReader()
            ' When several rows match, each one overwrites the fields, so the Conto keeps the
            ' values of the last row read.
            Do While myReader.Read()
                ObjContoGe.Codice = (myReader.Item("CODICE") & "").trim
                ObjContoGe.Descrizione = (myReader.Item("DESCRIZIONE") & "").trim
                ObjContoGe.TipoConto = CType(myReader.Item("TIPOCONTO"), Integer)
                ObjContoGe.SezConto = CType(myReader.Item("SEZCONTO"), Integer)
            Loop
            myReader.Close()


            ' The caller's ByRef totals are passed straight through, so the other overload writes
            ' into the caller's variables.
            Bilancio_CalcolaTotaliRigaContoClieFor(DbData, ObjContoGe, FiltroStampaValuta, FiltroValuta, FiltroSezReg, DataDa, DataA, ColData, TotDarePrimaNota, TotAverePrimaNota, TotDareExtra, TotAvereExtra, TotDareProvvi, TotAvereProvvi, StrCausaliDaEscl, DataDaEx, DataAEx, DataDaPr, DataAPr, InvertiPassivoRicavi)

        Catch ex As Exception
            ' Errors are only logged. The caller cannot tell a failed lookup from an account whose
            ' totals really are zero.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the totals for the sections named in FiltroSezReg, for example "0,2". Section 0 (prima
    ''' nota) uses DataDa/DataA, 1 (extra) uses DataDaEx/DataAEx and 2 (provvisoria) uses
    ''' DataDaPr/DataAPr. The totals of any section not listed stay at zero. ColData and
    ''' StrCausaliDaEscl are passed unchanged to every CalcolaSaldi call.
    ''' </summary>
    Public Sub Bilancio_CalcolaTotaliRigaContoClieFor(ByRef DbData As OdbcConnection, ByVal ObjContoGe As FunzioniAnagraficheCoge.Conto, ByVal FiltroStampaValuta As String, ByVal FiltroValuta As String, ByVal FiltroSezReg As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal ColData As String, ByRef TotDarePrimaNota As Decimal, ByRef TotAverePrimaNota As Decimal, ByRef TotDareExtra As Decimal, ByRef TotAvereExtra As Decimal, ByRef TotDareProvvi As Decimal, ByRef TotAvereProvvi As Decimal, ByVal StrCausaliDaEscl As String, ByVal DataDaEx As Integer, ByVal DataAEx As Integer, ByVal DataDaPr As Integer, ByVal DataAPr As Integer, Optional ByVal InvertiPassivoRicavi As Boolean = True)
        Try
            ' A new FunzioniContabilita is built for each call from the current Login, so no state
            ' is kept between calls.
            Dim ObjFunzioni As New FunzioniContabilita(Login)

            TotDarePrimaNota = 0
            TotAverePrimaNota = 0
            TotDareExtra = 0
            TotAvereExtra = 0
            TotDareProvvi = 0
            TotAvereProvvi = 0

            ' A blank account code skips all the work and returns six zeros without touching the
            ' database.
            If (ObjContoGe.Codice & "").Trim <> "" Then
                ' Splitting "0,2" gives the strings "0" and "2". Select Case compares each one
                ' numerically with the Integer cases. An item that matches none of 0, 1 or 2 is
                ' skipped.
                Dim VetSezReg() As String = (FiltroSezReg & "").Trim.Split(",")
                For Each SezReg In VetSezReg
                    Select Case SezReg
                        Case 0 'Stampo i valori in PN
                            ' When inverting is on, Passivo and Ricavi accounts pass TotAvere in
                            ' CalcolaSaldi's first total position and TotDare in its second. The
                            ' figures reach the caller with the two sides swapped. All other
                            ' accounts, or any account with inverting off, keep Dare first.
                            If InvertiPassivoRicavi = True Then
                                If ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotAverePrimaNota, TotDarePrimaNota, DataDa, DataA, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                Else
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDarePrimaNota, TotAverePrimaNota, DataDa, DataA, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                End If
                            Else
                                'Calcolo i saldi
                                If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDarePrimaNota, TotAverePrimaNota, DataDa, DataA, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                            End If

                        ' The extra section repeats the same swap rule but uses its own date range
                        ' DataDaEx to DataAEx and its own pair of totals.
                        Case 1 'Stampo i valori extra
                            If InvertiPassivoRicavi = True Then
                                If ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotAvereExtra, TotDareExtra, DataDaEx, DataAEx, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                Else
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDareExtra, TotAvereExtra, DataDaEx, DataAEx, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                End If
                            Else
                                'Calcolo i saldi
                                If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDareExtra, TotAvereExtra, DataDaEx, DataAEx, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                            End If

                        ' The provvisoria section repeats the swap rule with DataDaPr to DataAPr.
                        ' The SezReg string itself goes to CalcolaSaldi as the section argument.
                        Case 2 'Stampo i valori in provvisoria
                            If InvertiPassivoRicavi = True Then
                                If ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Passivo OrElse ObjContoGe.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotAvereProvvi, TotDareProvvi, DataDaPr, DataAPr, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                Else
                                    'Calcolo i saldi
                                    If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDareProvvi, TotAvereProvvi, DataDaPr, DataAPr, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                                End If
                            Else
                                'Calcolo i saldi
                                If Not ObjFunzioni.CalcolaSaldi(DbData, FiltroStampaValuta, FiltroValuta, (ObjContoGe.Codice & "").Trim, SezReg, "", StrCausaliDaEscl, TotDareProvvi, TotAvereProvvi, DataDaPr, DataAPr, True, ColData) Then Throw New Exception("er_CalcolaSaldi")
                            End If
                    End Select
                Next
            End If

        Catch ex As Exception
            ' A failing CalcolaSaldi lands here after earlier sections may already have been
            ' filled, so the outputs are reset to zero; nothing is rethrown to the caller.
            TotDarePrimaNota = 0
            TotAverePrimaNota = 0
            TotDareExtra = 0
            TotAvereExtra = 0
            TotDareProvvi = 0
            TotAvereProvvi = 0
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a 60-unit header that repeats on every page. It holds the company logo at (15,10), the
    ''' title and subtitle at x=190, and company details in two columns at x=460 and x=670. The
    ''' details come from RecuperaIntestazioneAzienda for Login.Azienda.
    ''' </summary>
    Public Function Contabilita_Header_O(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        Try
            Dim StyleTitolo As New Style(New Font("Arial", 11, FontStyle.Bold), Brushes.Black)
            Dim StyleSotto As New Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim StyleIntestazione As New Style(New Font("Arial", 7), Brushes.Black)

            ' The header is added to the section before any check that can fail. On an error the
            ' section still holds this header even though the function returns Nothing.
            Dim Header As IHeader = Section.AddHeader
            Header.Repeat = True
            Header.Height = 60

            Dim PercorsoLogo As String = ""

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim intestazione As FunzioniPegasoWeb.IntestazioneAzienda = Funzioni.RecuperaIntestazioneAzienda(DBSys, Me.Login.Azienda)
            ' A blank Codice means no company heading was found. The exception skips all the
            ' drawing and leads to logging and a Nothing return.
            If (intestazione.Codice & "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            ' MODALITASTAMPA picks the logo file. Only GARROREL, GERM and VALL load
            ' LogoAzienda.jpg; every other value, including a blank one, loads LogoAzienda.png
            ' from the same generic image folder.
            Select Case (Login.ParametriAziendali("MODALITASTAMPA") & "").ToString.Trim
                Case "JALVEVIO", "CHDE", "CHRI", "AIR", "LOMB", "WELNOLIO"
                    ' This is the same .png path as Case Else; only GARROREL, GERM and VALL use the
                    ' .jpg file.
                    PercorsoLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoImmaginiGenerico, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
                Case "GARROREL", "GERM", "VALL"
                    PercorsoLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoImmaginiGenerico, "GENERIC", "", "", 0, "") & "LogoAzienda.jpg"
                Case Else
                    PercorsoLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoImmaginiGenerico, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            End Select

            ' A missing logo file is not an error. The header is then built with text only, and
            ' the text positions stay the same.
            If File.Exists(PercorsoLogo) Then
                Dim image As New Image(PercorsoLogo)
                Dim imageSection As IImage = Header.AddImage(image, 15, 10)
                ' The logo box size depends on the same print mode. For example, an unlisted mode
                ' gets 88 by 50, and GARROREL, GERM and VALL get a smaller 100 by 30 box.
                Select Case (Login.ParametriAziendali("MODALITASTAMPA") & "").ToString.Trim
                    Case "JALVEVIO"
                        imageSection.Width = New FixedWidth(140)
                        imageSection.Height = New FixedHeight(50)
                    Case "LOMB"
                        imageSection.Height = New FixedHeight(45)
                        imageSection.Width = New FixedWidth(90)
                    Case "CHDE", "CHRI"
                        imageSection.Width = New FixedWidth(165)
                        imageSection.Height = New FixedHeight(50)
                    Case "AIR"
                        imageSection.Width = New FixedWidth(150)
                        imageSection.Height = New FixedHeight(50)
                    Case "WELNOLIO"
                        imageSection.Width = New FixedWidth(128)
                        imageSection.Height = New FixedHeight(55)
                    Case "GARROREL", "GERM", "VALL"
                        imageSection.Width = New FixedWidth(100)
                        imageSection.Height = New FixedHeight(30)
                    Case Else
                        imageSection.Width = New FixedWidth(88)
                        imageSection.Height = New FixedHeight(50)
                End Select
            End If

            Dim Text As IText = Nothing
            ' An empty title or subtitle adds no text object. The subtitle sits 15 units below the
            ' title's row whether or not a title was drawn.
            If Titolo.Trim <> "" Then
                Text = Header.AddText(190, 10)
                Text.Style = StyleTitolo
                Text.Alignment = TextAlignment.Left
                Text.AddContent(Titolo)
            End If

            If SottoTitolo.Trim <> "" Then
                Text = Header.AddText(190, 25)
                Text.Style = StyleSotto
                Text.Alignment = TextAlignment.Left
                Text.AddContent(SottoTitolo)
            End If

            ' The first details column at x=460 holds the company name and the first address line.
            Text = Header.AddText(460, 10)
            Text.Style = StyleIntestazione
            Text.Alignment = TextAlignment.Left
            Text.AddContent(intestazione.RagioneSociale & Environment.NewLine & intestazione.Recapito1)

            ' At y=35 the phone block sits under the two-line name and address block, in the same
            ' column. It shows the two phone numbers on separate lines.
            Text = Header.AddText(460, 35)
            Text.Style = StyleIntestazione
            Text.Alignment = TextAlignment.Left
            Dim StrTel As String = intestazione.Telefono1
            StrTel &= Environment.NewLine & intestazione.Telefono2
            Text.AddContent(StrTel)

            ' The right column starts at y=25 and stacks four lines: share capital, VAT number and
            ' two mail addresses.
            Text = Header.AddText(670, 25)
            Text.Style = StyleIntestazione
            Text.Alignment = TextAlignment.Left
            Dim StrPivaMail1 As String = ""
            StrPivaMail1 &= intestazione.CapSociale
            StrPivaMail1 &= Environment.NewLine & intestazione.PartitaIva
            StrPivaMail1 &= Environment.NewLine & intestazione.Mail1
            StrPivaMail1 &= Environment.NewLine & intestazione.Mail2

            Text.AddContent(StrPivaMail1)

            Return Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a 15-unit footer that repeats on every page. It holds a 570-wide table at (18,-20) with
    ''' an optional Dicitura row above a print-date row, and it sets the section's page-number
    ''' template. Page is ByRef, so a PageNumbering created here is returned to the caller.
    ''' </summary>
    Public Function Contabilita_Footer_O(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByRef Page As PageNumbering, ByVal CodLingua As String, ByVal NascondiDataStampa As Boolean, Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        Try
            Dim StyleData As New Style(New Font("Verdana", 6), Brushes.Black)
            Dim StylePagina As New Style(New Font("Verdana", 8), Brushes.Black)
            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 15
            Dim t As ITable = Nothing
            Dim r As IRow = Nothing
            Dim c As ICell = Nothing
            Dim Text As IText = Nothing

            t = Footer.AddTable(18, -20)
            t.Width = New FixedWidth(570)

            ' The Dicitura row is added only when the text is not blank, so the date row then
            ' moves down to second place in the table.
            If (Dicitura & "").Trim <> "" Then
                r = t.AddRow
                c = r.AddCell
                c.Width = New RelativeWidth(80)
                Text = c.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Text.Style = StyleData
                Text.AddContent(Dicitura)
            End If

            r = t.AddRow
            c = r.AddCell

            c.Width = New RelativeWidth(80)

            Text = c.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Text.Style = StyleData
            ' The date uses the dd/MM/yyyy pattern. When it is hidden, a single space is written
            ' in its place.
            If NascondiDataStampa = False Then
                Text.AddContent(Date.Now.ToString("dd/MM/yyyy"))
            Else
                Text.AddContent(" ")
            End If


            ' A caller that passes Nothing gets a new PageNumbering back through the ByRef
            ' parameter. A caller that passes an existing object has it overwritten by the
            ' settings below.
            If Page Is Nothing Then Page = New PageNumbering
            Dim Testo As String = ""
            ' Only the exact value "IT" gives Italian words. Any other code, including lowercase
            ' "it" or an empty string, gives English.
            If CodLingua = "IT" Then
                Testo &= "Pagina"
            Else
                Testo &= "Page"
            End If

            Testo &= " {0} "

            ' With AnnoDefinitiva = 7 and code IT, the template becomes "Pagina {0} /7", with no
            ' total-pages placeholder. With AnnoDefinitiva = 0 and code EN, it is "Page {0} of {1}
            ' ".
            If AnnoDefinitiva > 0 Then
                Testo &= "/" & AnnoDefinitiva
            Else
                If CodLingua = "IT" Then
                    Testo &= "di"
                Else
                    Testo &= "of"
                End If
                Testo &= " {1} "
            End If


            Page.Template = Testo
            Page.Style = StylePagina
            Page.OffsetY = 9
            Page.Continue = False
            Page.SkipFirst = False
            ' The template and style take effect only once the numbering object is attached to the
            ' section here. The footer itself does not hold the page-number text.
            Section.PageNumbering = Page

            Return Footer
        Catch ex As Exception
            ' On any error the footer may already be attached to the section, but the caller
            ' receives Nothing and the failure is only logged.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
