' Builds a pro-forma invoice as a PDF with the Siberix report library and returns the result of
' Utility.CryptData applied to the file's path. The first GeneraStampa opens the company and
' system ODBC connections and hands them to the second, which loads the invoice header and billing
' customer, chooses the label language and renders the report. PDF sets up an A4 section with a
' header that depends on the print mode, then adds the footer, then the body. PDF_Body adds the
' data rows and then the invoice totals. Each failure is logged, and the public entry points
' return "" instead of throwing.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class Velvoro_FatturaProForma

#Region "Dichiarazioni"

    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Replaced on every GeneraStampa call by the Italian or English dictionary, so it reflects the
    ''' most recent print.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    Private IndirizzoDictionary As String
    Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' All four precisions are set once in the constructor and are the same for every print made by
    ''' this instance.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    Private FunzioniProdotti As PWKernel.FunzioniProdotti

#End Region

#Region "New"

    Public Sub New(LoginValue As StrutturaLogin, IndirizzoDictionaryValue As String, ListaParametriValue As Generic.Dictionary(Of String, String))

        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)

        NumeroDecimaliValori = 2
        ' Concatenating with "" turns a missing (Nothing) value into text before Trim. An absent
        ' or blank key keeps the default of 2, but text that is not an integer makes Integer.Parse
        ' throw and the constructor fails.
        If ListaParametriValue.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametriValue.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametriValue("NUMERODECIMALIVALORI"))
        End If

        NumeroDecimaliQuantita = 2
        If ListaParametriValue.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametriValue.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametriValue("NUMERODECIMALIQUANTITA"))
        End If

        NumeroDecimaliSconti = 2
        If ListaParametriValue.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametriValue.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametriValue("NUMERODECIMALISCONTI"))
        End If

        ' There is no separate parameter for totals, so they always use the same number of
        ' decimals as unit values.
        NumeroDecimaliTotali = NumeroDecimaliValori

    End Sub

#End Region

#Region "Pdf"

    ''' <summary>
    ''' Manages the connections itself: the company database (DBAziendaString) holds the invoice
    ''' data and the system database (DBString) holds the company header. It returns "" if opening a
    ''' connection or rendering fails.
    ''' </summary>
    Public Function GeneraStampa(ChiaveFattura As Integer, ModalitaStampa As String) As String

        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Dim Ris As String

            Ris = GeneraStampa(DBData, DBSys, ChiaveFattura, ModalitaStampa)

            DBData.Close()
            DBSys.Close()
            Return Ris

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            ' Closes whatever is still open when an exception skipped the closes in the Try block,
            ' for example when the second Open failed.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Works on connections the caller has already opened and leaves them open. It throws nothing:
    ''' any failure is logged and gives "".
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ChiaveFattura As Integer, ModalitaStampa As String) As String
        Try

            Dim ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
            ' A header key of zero or below is taken to mean the invoice was not found. The
            ' exception goes to this method's own Catch, so the caller gets "".
            If ObjFatPro.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma_" & ChiaveFattura)
            End If

            Dim Cliente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ObjFatPro.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedePrincipale, False, True, False, False, False)
            If (Cliente.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjFatPro.ClienteFatturazione)
            End If

            '--------------------------------------------------------------------------------
            ' Può variare a seconda della modalità di stampa scelta
            '--------------------------------------------------------------------------------
            If (Cliente.Nazione = 0 OrElse Cliente.Nazione = 82) AndAlso (ModalitaStampa & "").Trim <> "ELCOCINA" Then
                ' Italian is chosen only when the customer's Nazione is 0 or 82 and the mode is
                ' not "ELCOCINA", so ELCOCINA prints are always in English.
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If

            ' For example, invoice number 15 gives "FTP_15_", then the DataFattura text, then
            ' ".pdf". The file is written to the generic temporary folder.
            Dim NomeFile As String = "FTP_" & ObjFatPro.NumeroFattura & "_" & ObjFatPro.DataFattura & ".pdf"
            Dim FullPath As String = Utility.CreatePath(TypePath.File_Temp, "GENERIC", "", "", 0, "") & NomeFile
            Dim Report As Siberix.Report.Report = New Siberix.Report.Report

            ' PDF logs and rethrows its own exceptions, so a failure inside it skips publishing
            ' and returns "" below.
            PDF(DBData, DBSys, Report, ObjFatPro, Cliente, ModalitaStampa)

            ' Publishing runs only after PDF has filled the report, and a failure here is handled
            ' by the same Catch.
            Report.Publish(FullPath, Siberix.Report.FileFormat.PDF)
            Return Utility.CryptData(FullPath)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Order matters: the section and page size come first, then the header, then the footer, and
    ''' the body is added last into a container named "ContainerDati". A company header with an
    ''' empty code stops the print before anything is drawn.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma,
                    Cliente As PWKernel.FunzioniElementi.AnagraficaElementi, ModalitaStampa As String)

        Try

            Dim Section As Siberix.Report.Section.ISection = Report.AddSection

            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            Dim PegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            Dim Azienda As PWKernel.FunzioniPegasoWeb.IntestazioneAzienda = PegasoWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If (Azienda.Codice & "").Trim = "" Then
                Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            End If

            ' Modes other than "ELCOCINA" and "VELVORO" get no header at all. The mode is trimmed
            ' before it is compared.
            If (ModalitaStampa & "").Trim = "ELCOCINA" Then
                Dim oReport As New PWKernel.Report(Login)
                oReport.VelvoroCina_Header_V(Section, DBSys)
            ElseIf (ModalitaStampa & "").Trim = "VELVORO" Then
                Dim oReport As New PWKernel.Report(Login)
                oReport.VelvoroEtrade_Header_V(Section, DBSys)
            End If

            PDF_Footer(Section, Cliente)

            ' A single Hashtable is passed by reference, so anything PDF_Body_Dati puts into it is
            ' visible to the totals step that runs after it.
            Dim ElencoIva As New Hashtable
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, Container, ObjFatPro, ElencoIva, Cliente, ModalitaStampa)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing sends the error up to GeneraStampa, which logs it again and returns "".
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Adds the conditions image only when Condizioni.jpg exists in the generic graphics folder,
    ''' placed 130 from the top and 28 from the left, at a fixed size of 545 by 462. Unlike the
    ''' other steps, it logs errors and does not rethrow them.
    ''' </summary>
    Private Sub PDF_Condizioni(Container As Siberix.Report.IContainer)
        Try

            Dim PathImmagine As String
            PathImmagine = Utility.CreatePath(TypePath.GraphicsPath, "GENERIC", "", "", 0, "") & "Condizioni.jpg"

            If System.IO.File.Exists(PathImmagine) Then

                Dim Img As New Siberix.Graphics.Image(PathImmagine)

                Dim Table As Siberix.Report.Table.ITable
                Dim Row As Siberix.Report.Table.IRow

                Table = Container.AddTable()

                Row = Table.AddRow()
                Table.Spacings.Top = 130
                Table.Spacings.Left = 28

                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
                Dim SibImage As Siberix.Report.IImage = Cell.AddImage(Img)
                SibImage.Width = New Siberix.Report.FixedWidth(545)
                SibImage.Height = New Siberix.Report.FixedHeight(462)

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Adds a footer 20 high that repeats on every page, with a light-gray top rule and page
    ''' numbering in Arial 8.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, Cliente As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleTestoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            Dim Table As Siberix.Report.Table.ITable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' The table is created even when no notice row is added, so the gray rule appears on
            ' every footer.
            Table = Footer.AddTable(10, 0)
            Table.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            '/* solo nel caso VELVORO cod Finanziario F11155 */

            If Cliente.AttributiFinanziari.Codice > 0 AndAlso Cliente.AttributiFinanziari.CodFornCorr.Equals("F11155") Then

                ' This step runs only for customers with financial attributes (Codice > 0) whose
                ' CodFornCorr is exactly "F11155". AndAlso keeps CodFornCorr from being read when
                ' Codice is 0 or below.
                Row = Table.AddRow
                Cell = Row.AddCell
                Text = Cell.AddText
                Text.Style = StyleTesto
                Text.AddContent("Materiale in conto lavoro come da contratto del 1 Agosto 2024 (")
                ' Only the contract title takes the bold style, given with its content: the text's
                ' Style holds for the whole text.
                Text.AddContent("Contract Assembly and Finishing Services Agreement", StyleTestoBold)
                Text.AddContent(").")

            End If

            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            ' The two placeholders are filled by the library, as the template text reads, with the
            ' page number and the page count.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StyleTesto
            PageNumbering.OffsetY = 9
            ' Numbering restarts in this section instead of continuing from an earlier one, and
            ' the first page is numbered too.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Adds one full-width table with 20 spacing on the top, right and left, 5 at the bottom and a
    ''' black bottom border. The line items and the totals are both added into this table.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, Container As Siberix.Report.IContainer, ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma,
                         ElencoIva As Hashtable, Cliente As PWKernel.FunzioniElementi.AnagraficaElementi, ModalitaStampa As String)
        Try

            Dim Table As Siberix.Report.Table.ITable = Container.AddTable
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The rows must be added before the totals, because rows appear in the order they are
            ' added and the totals step reads the same ElencoIva.
            PDF_Body_Dati(DBData, Table, ObjFatPro, ElencoIva, Cliente, ModalitaStampa)

            PDF_Body_Footer(DBData, Table, ObjFatPro, ElencoIva, Cliente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Passes the shared table and ElencoIva on to the invoice-total step. The shared ElencoIva is
    ''' what links the totals to the rows added before them.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable,
                                ObjFatPro As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ElencoIva As Hashtable, Cliente As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim StyleTestoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            '---- Totale Fattura

            PDF_Body_Footer_TotaleFattura(DBData, Table, ObjFatPro, ElencoIva, Cliente)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every rendering step logs before it rethrows, so a single error can be logged once
            ' at each level on its way up to GeneraStampa.
            Throw

        End Try
    End Sub

#End Region

End Class
