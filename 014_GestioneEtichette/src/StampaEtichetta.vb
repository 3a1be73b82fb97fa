' Builds label PDFs with the Siberix report library from label records read through the PWKernel
' helper classes. The public entry points reach an ODBC connection to the company database, create
' the helper objects held in the class fields again, and hand each label to
' GeneraEtichetta_Stampa, which picks a layout method from the label's type. Layout methods such
' as Stampa_GALDANEX_GENERICA add a page section to a Report that is passed down the chain. The
' single-label and multi-label entry points publish that Report as a PDF and return the path in
' the form produced by Utility.CryptData, while one overload only appends pages to a Report the
' caller owns. Failures are logged with Utility.LogRecord and reach the caller as an empty string
' or False.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.IO
Imports System.Security.AccessControl

Imports Siberix
Imports Siberix.Graphics
Imports Siberix.Report.Section
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Image
Imports System.Security.Cryptography
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniSecurity


Partial Public Class StampaEtichetta
    ''' <summary>
    ''' Login supplies the company-database connection string and the user recorded with every
    ''' logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' These helper fields start as Nothing and every public entry point assigns them again before
    ''' rendering. The private render methods call them without checks, so a public GeneraEtichetta
    ''' or GeneraEtichette must run first.
    ''' </summary>
    Private FunzioniEtichette As PWKernel.FunzioniEtichette
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita


    Private FunzioniAllestimentiVendita As PWKernel.FunzioniAllestimentiVendita
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita


    ''' <summary>
    ''' Only the login, the Utility instance and the language table are set here; the helper fields
    ''' are left for the entry points to create.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
    End Sub
    ''' <summary>
    ''' Renders one label chosen by its numeric key into its own PDF. The label is read with the
    ''' RecuperaEtichetta overload that takes no connection, and the rest of the work goes to the
    ''' path-saving overload.
    ''' </summary>
    Public Function GeneraEtichetta(ByVal ChiaveEtichetta As Integer, ByVal IndirizzoCartellaFont As String, ByVal CartellaSalvataggio As String) As String
        Try
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)


            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)

            Dim Etichetta As PWKernel.FunzioniEtichette.Etichetta = FunzioniEtichette.RecuperaEtichetta(CStr(ChiaveEtichetta))
            ' A key of zero or less on the returned record means no label was found, so it is
            ' treated as an error.
            If Etichetta.Chiave <= 0 Then Throw New Exception("er_RecuperaEtichetta_" & CStr(ChiaveEtichetta))

            ' Percorso already holds the CryptData form of the path. A blank value means the inner
            ' overload has logged a failure, so the failure is raised again here under this
            ' label's key.
            Dim Percorso As String = GeneraEtichetta(Etichetta, IndirizzoCartellaFont, CartellaSalvataggio)
            If (Percorso & "").Trim = "" Then Throw New Exception("er_GeneraEtichetta_" & CStr(Etichetta.Chiave))

            Return Percorso

        Catch ex As Exception
            ' Every failure on this path ends in the log entry and an empty string, never in an
            ' exception to the caller.
            Utility.LogRecord(ex, Login.Utente)

            Return ""
        End Try
    End Function
    Public Function GeneraEtichetta(Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String, ByVal CartellaSalvataggio As String) As String
        ' A single connection is opened here and shared by every lookup for this label; the
        ' Finally block closes it on both success and failure.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            Call DBData.Open()
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)

            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)

            ' For key 42 the first candidate name is Etichetta_42.pdf.
            Dim NomeFile As String = "Etichetta_" & CStr(Etichetta.Chiave) & ".pdf"
            Dim PercorsoEtichetta As String = ""

            ' A caller folder is joined with a backslash. With an empty folder the name is
            ' appended directly to the string CreatePath returns for the generic folder, with no
            ' separator added.
            If CartellaSalvataggio <> "" Then
                PercorsoEtichetta = CartellaSalvataggio & "\" & NomeFile
            Else
                PercorsoEtichetta = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC") & NomeFile
            End If

            ' Existing files are never overwritten. If Etichetta_42.pdf exists, the loop tries
            ' Etichetta_42(1).pdf, then Etichetta_42(2).pdf and so on, and keeps the first name
            ' that is free.
            If File.Exists(PercorsoEtichetta) Then
                Dim conta As Integer = 1
                While File.Exists(PercorsoEtichetta)
                    NomeFile = "Etichetta_" & CStr(Etichetta.Chiave) & "(" & CStr(conta) & ").pdf"

                    If CartellaSalvataggio <> "" Then
                        PercorsoEtichetta = CartellaSalvataggio & "\" & NomeFile
                    Else
                        PercorsoEtichetta = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC") & NomeFile

                    End If
                    conta = conta + 1
                End While

            End If

            Dim Report As Report = New Report

            ' A standalone label always renders with ContaEtich set to 1.
            If Not GeneraEtichetta_Stampa(DBData, Report, Etichetta, IndirizzoCartellaFont, 1) Then Throw New Exception("er_GeneraEtichetta_Stampa_" & CStr(Etichetta.Chiave))


            ' Publishing happens only after rendering has succeeded, so a rendering failure leaves
            ' no PDF behind.
            Report.Publish(PercorsoEtichetta, FileFormat.PDF)

            ' The path reaches the caller only in the form CryptData returns.
            Return Utility.CryptData(PercorsoEtichetta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return ""

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()


        End Try
    End Function
    ''' <summary>
    ''' Unlike the other overloads, this one adds the label's pages to a Report supplied by the
    ''' caller and does not publish it. The caller can therefore gather several labels, each with
    ''' its own ContaEtich value, into one document and publish it once.
    ''' </summary>
    Public Function GeneraEtichetta(Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String, ByRef Report As Report, ContaEtich As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            Call DBData.Open()
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)

            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)

            If Not GeneraEtichetta_Stampa(DBData, Report, Etichetta, IndirizzoCartellaFont, ContaEtich) Then Throw New Exception("er_GeneraEtichetta_Stampa_" & CStr(Etichetta.Chiave))


            ' The connection is closed explicitly on success. The Finally block checks the state
            ' first, so it does not close it a second time.
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()


        End Try
    End Function
    ''' <summary>
    ''' Renders every key in a comma-separated list into one combined PDF in the generic folder.
    ''' </summary>
    Public Function GeneraEtichette(ByVal ChiaviEtichette As String, ByVal IndirizzoCartellaFont As String) As String
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            Call DBData.Open()
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)


            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)

            Dim NomeFile As String = "ElencoEtichette.pdf"
            ' The name is fixed and, unlike the single-label overload, no existing-file check is
            ' made.
            Dim PercorsoEtichetta As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC") & NomeFile
            Dim Report As Report = New Report

            ' Turning ", " into "," and dropping trailing commas leaves a list that splits
            ' cleanly.
            ChiaviEtichette = ChiaviEtichette.Replace(", ", ",")

            If ChiaviEtichette.EndsWith(",") Then ChiaviEtichette = ChiaviEtichette.TrimEnd(","c)

            ' Example: "12, 15,,20," becomes "12,15,,20". The empty entry is skipped, so three
            ' pages are rendered. A non-numeric entry makes CInt throw, which aborts the whole
            ' batch before anything is published.
            For Each ChiaveEtichetta As String In ChiaviEtichette.ToString.Split(","c)
                If (ChiaveEtichetta & "").Trim <> "" Then
                    If Not GeneraEtichetta_Stampa(DBData, Report, CInt(ChiaveEtichetta), IndirizzoCartellaFont, 1) Then Throw New Exception("er_GeneraEtichetta_Stampa_" & ChiaveEtichetta)
                End If
            Next
            Report.Publish(PercorsoEtichetta, FileFormat.PDF)

            Return Utility.CryptData(PercorsoEtichetta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return ""

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()


        End Try
    End Function
    ''' <summary>
    ''' Loads the label through the shared connection, then renders it through the overload that
    ''' takes a record.
    ''' </summary>
    Private Function GeneraEtichetta_Stampa(ByRef DBData As OdbcConnection, ByRef Report As Report, ChiaveEtichetta As Integer, ByVal IndirizzoCartellaFont As String, ContaEtich As Integer) As Boolean
        Try

            Dim Etichetta As PWKernel.FunzioniEtichette.Etichetta = FunzioniEtichette.RecuperaEtichetta(DBData, CStr(ChiaveEtichetta))
            ' The same not-found rule applies as in the public Integer overload: a key of zero or
            ' less is an error.
            If Etichetta.Chiave <= 0 Then Throw New Exception("er_RecuperaEtichetta_" & CStr(ChiaveEtichetta))

            If Not GeneraEtichetta_Stampa(DBData, Report, Etichetta, IndirizzoCartellaFont, ContaEtich) Then Throw New Exception("er_GeneraEtichetta_Stampa_" & CStr(Etichetta.Chiave))


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    Private Function GeneraEtichetta_Stampa(ByRef DBData As OdbcConnection, ByRef Report As Report, Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String, ContaEtich As Integer) As Boolean
        Try
            ' A label type that matches no Case adds no page, yet the function still returns True.
            Select Case Etichetta.TipoEtichetta
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_GENERICA
                    ' The layouts log their own exceptions and pass them on, so a failure inside
                    ' them makes this function return False.
                    Call Stampa_GALDANEX_GENERICA(Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_NEUTRA
                    Call Stampa_GALDANEX_NEUTRA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_RICEZ_MERCE
                    Call Stampa_GALDANEX_RICEZ_MERCE(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_RICEZ_MESCOLE
                    Call Stampa_GALDANEX_RICEZ_MESCOLE(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_VENDITA_ITA_INT
                    Call Stampa_GALDANEX_VENDITA_ITA_INT(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_VENDITA_ITA_EST
                    Call Stampa_GALDANEX_VENDITA_ITA_EST(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_VENDITA_EST_INT
                    Call Stampa_GALDANEX_VENDITA_EST_INT(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_VENDITA_EST_EST
                    Call Stampa_GALDANEX_VENDITA_EST_EST(DBData, Report, Etichetta, IndirizzoCartellaFont)

                    '***********************

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_JALBEREL_INDESTER
                    ' This layout receives neither the connection nor the font folder.
                    Call Stampa_GALDANEX_JALBEREL_INDESTER(Report, Etichetta)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_JALBEREL_ESTERNA
                    Call Stampa_GALDANEX_JALBEREL_ESTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_JALBEREL_INTERNA
                    ' The JALBEREL interior and weight types are routed to the TSAZIS layout
                    ' methods, so a change to those methods affects these types as well.
                    Call Stampa_GALDANEX_TSAZIS_INTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_JALBEREL_PESIESTER
                    Call Stampa_GALDANEX_TSAZIS_PESIESTER(DBData, Report, Etichetta, IndirizzoCartellaFont)

                    '***********************

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_GALRENIX_INTERNA
                    Call Stampa_GALDANEX_GALRENIX_INTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_GALRENIX_ESTERNA
                    Call Stampa_GALDANEX_GALRENIX_ESTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_CARTELLO
                    Call Stampa_GALDANEX_CARTELLO(DBData, Report, Etichetta, IndirizzoCartellaFont)


                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_CARTELLOLAVORAZ
                    Call Stampa_GALDANEX_CARTELLOLAVORAZ(DBData, Report, Etichetta, IndirizzoCartellaFont)

                    '***********************

                Case PWKernel.FunzioniEtichette.TipoEtichetta.MELLALIA_GENERICA
                    Call Stampa_MELLALIA_GENERICA(DBData, Report, Etichetta, IndirizzoCartellaFont)


                Case PWKernel.FunzioniEtichette.TipoEtichetta.PELSAVIA_GENERICA
                    Call Stampa_PELSAVIA_GENERICA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                    '***********************
                Case PWKernel.FunzioniEtichette.TipoEtichetta.DALLEVAN_GENERICA
                    Call Stampa_DALLEVAN_GENERICA(DBData, Report, Etichetta, IndirizzoCartellaFont)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.DALLEVAN_ANAGRAFICAP
                    Call Stampa_DALLEVAN_ANAGRAFICAP(DBData, Report, Etichetta, IndirizzoCartellaFont)

                    '***********************
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_WATTS_ESTERNA
                    Call Stampa_GALDANEX_WATTS_ESTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)
                    '***********************
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_DORSANOR_INT
                    Call Stampa_GALDANEX_DORSANOR_INT(DBData, Report, Etichetta, IndirizzoCartellaFont)
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_DORSANOR_EST
                    Call Stampa_GALDANEX_DORSANOR_EST(DBData, Report, Etichetta, IndirizzoCartellaFont)
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_UL_OBMEREN_INT
                    Call Stampa_GALDANEX_UL_OBMEREN_INT(DBData, Report, Etichetta, IndirizzoCartellaFont)
                    '***********************
                Case PWKernel.FunzioniEtichette.TipoEtichetta.Lorrenix_DDTVEN
                    Call Stampa_Lorrenix_DDTVEN(DBData, Report, Etichetta, IndirizzoCartellaFont)
                    '***********************
                Case PWKernel.FunzioniEtichette.TipoEtichetta.TORDELIX_EST_DDTVEN
                    ' Only the two TORDELIX layouts receive ContaEtich.
                    Call Stampa_TORDELIX_DDTVEN(DBData, Report, Etichetta, IndirizzoCartellaFont, ContaEtich)

                Case PWKernel.FunzioniEtichette.TipoEtichetta.TORDELIX_RitiroReso
                    Call Stampa_TORDELIX_RitiroReso(DBData, Report, Etichetta, IndirizzoCartellaFont, ContaEtich)
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_KIT_INTERNA
                    Call Stampa_GALDANEX_KIT_INTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_SAGOM_ESTERNA
                    Call Stampa_GALDANEX_SAGOM_ESTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)
                Case PWKernel.FunzioniEtichette.TipoEtichetta.GALDANEX_SAGOM_INTERNA
                    ' The SAGOM interior type is routed to the DRAVIREN interior layout.
                    Call Stampa_GALDANEX_DRAVIREN_INTERNA(DBData, Report, Etichetta, IndirizzoCartellaFont)
            End Select

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws a page holding only a barcode of the label key, with no database lookup.
    ''' </summary>
    Private Sub Stampa_GALDANEX_GENERICA(ByRef Report As Report, Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            Dim Page As ISection = Report.AddSection()

            ' The page is 200 by 130 in the report library's page units, the same size the neutral
            ' layout uses.
            Page.PageSize.Height = 130
            Page.PageSize.Width = 200

            ' The barcode font is loaded from the .ttf file in IndirizzoCartellaFont. A wrong
            ' folder surfaces as an exception that is logged and passed to the caller.
            Dim StyleBarcode As New Style(New Font("IDAutomationHC39M", 8, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Graphics.Brushes.Black)

            Dim StyleErrore As New Style(New Font("Arial", 5, FontStyle.Bold), Graphics.Brushes.Black)
            Dim Style5 As New Style(New Font("Arial", 5), Graphics.Brushes.Black)
            Dim Style7 As New Style(New Font("Arial", 7), Graphics.Brushes.Black)
            Dim Style7b As New Style(New Font("Arial", 7, FontStyle.Bold), Graphics.Brushes.Black)

            Dim TableMain As ITable = Page.AddTable

            ' The single table fills the page. Its only cell is centred vertically and padded by
            ' 20 on every side.
            TableMain.Width = New RelativeWidth(100)
            TableMain.Height = New RelativeHeight(100)

            Dim RowMain As IRow
            Dim CellMain As ICell
            Dim TextMain As IText

            RowMain = TableMain.AddRow()

            CellMain = RowMain.AddCell
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.All = 20

            TextMain = CellMain.AddText()
            TextMain.Style = StyleBarcode
            TextMain.Alignment = TextAlignment.Center
            ' Key 42 prints as "*00000000042*". An Integer has at most 10 digits, so the key
            ' always gets at least one leading zero. The asterisks are the start and stop
            ' characters the Code 39 barcode font expects.
            TextMain.AddContent("*" & CStr(Etichetta.Chiave).PadLeft(11, "0"c) & "*")


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try

    End Sub
    ''' <summary>
    ''' Prints a four-row table of product, quantity, lot and period for one label. Every lookup
    ''' must succeed before any page is added.
    ''' </summary>
    Private Sub Stampa_GALDANEX_NEUTRA(ByRef DBData As OdbcConnection, ByRef Report As Report, Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)

        Try

            ' The lot header is required; a key of zero or less aborts the label.
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")

            ' This local variable hides the field of the same name, so the method works on a fresh
            ' instance.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto)
            ' A blank product code on the result means the product was not found.
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")


            ' Holds the reference document's date as a yyyyMMdd integer. It stays 0 when the
            ' reference type is not one of the cases below.
            Dim dataStampaPeriodo As Integer = 0
            Select Case Etichetta.TipoRiferimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita
                    Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    dataStampaPeriodo = RigaAllestimento.DataAllestimento

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita
                    Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                    dataStampaPeriodo = RigaDDT.DataDDT

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita
                    Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento)
                    If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                    dataStampaPeriodo = RigaFattura.DataFattura

                ' For a packing-list row the linked DDT row takes priority over the linked
                ' preparation row. If neither key is positive, no error is raised and the date
                ' stays 0.
                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaPackingList
                    Dim FunzioniPackingList As New PWKernel.FunzioniPackingList(Login)
                    Dim RigaPackingList As PWKernel.FunzioniPackingList.RigaPackingList = FunzioniPackingList.RecuperaRigaPackingList(DBData, Etichetta.ChiaveRigaRiferimento)
                    If RigaPackingList.ChiaveRigaDDT > 0 Then
                        Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
                        Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, RigaPackingList.ChiaveRigaDDT)
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                        dataStampaPeriodo = RigaDDT.DataDDT

                    ElseIf RigaPackingList.ChiaveRigaAllestimento > 0 Then

                        Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, RigaPackingList.ChiaveRigaAllestimento)
                        If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RigaAllestimento")
                        dataStampaPeriodo = RigaAllestimento.DataAllestimento
                    End If


            End Select

            ' The section is created only after all lookups, so a failed lookup leaves no partial
            ' page in a shared Report.
            Dim Page As ISection = Report.AddSection()

            Page.PageSize.Height = 130
            Page.PageSize.Width = 200

            Dim StyleBarcode As New Style(New Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Graphics.Brushes.Black)
            Dim Style As New Style(New Font("Arial", 10, FontStyle.Bold), Graphics.Brushes.Black)

            Dim TableMain As ITable = Page.AddTable

            TableMain.Width = New RelativeWidth(100)
            TableMain.Height = New RelativeHeight(100)

            Dim RowMain As IRow
            Dim CellMain As ICell
            Dim TextMain As IText

            RowMain = TableMain.AddRow()

            CellMain = RowMain.AddCell
            ' Every row uses the same 30/70 split, with the caption on the left and the value on
            ' the right.
            CellMain.Width = New RelativeWidth(30)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Left = 4
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            TextMain.AddContent("Codice")

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(70)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Horizontal = 2
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            ' The value cell next to the "Codice" caption shows the product description.
            TextMain.AddContent(Prodotto.Descrizione)

            RowMain = TableMain.AddRow()

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(30)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Left = 4
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            TextMain.AddContent("Quantità")

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(70)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Horizontal = 2
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            ' N0 rounds to a whole number and adds group separators from the current culture. For
            ' example, 1234.6 becomes "1,235" under an English culture.
            TextMain.AddContent(Etichetta.Quantita.ToString("N0"))

            RowMain = TableMain.AddRow()

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(30)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Left = 4
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            TextMain.AddContent("Lotto")

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(70)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Horizontal = 2
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            ' Appending a space turns a Nothing lot number into " ", so AddContent always receives
            ' a string.
            TextMain.AddContent(TestataLotto.LottoInterno & " ")

            RowMain = TableMain.AddRow()

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(30)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Left = 4
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            TextMain.AddContent("Periodo")

            CellMain = RowMain.AddCell
            CellMain.Width = New RelativeWidth(70)
            CellMain.Alignment.Vertical = Alignment.Center
            CellMain.Alignment.Horizontal = Alignment.Left
            CellMain.Paddings.Horizontal = 2
            CellMain.Paddings.Vertical = 5
            TextMain = CellMain.AddText()
            TextMain.Style = Style
            TextMain.Alignment = TextAlignment.Left
            ' An explicit period on the label wins. Otherwise the reference date is formatted, and
            ' if neither is usable the cell stays empty.
            If (Etichetta.Periodo & "").Trim <> "" Then
                TextMain.AddContent(Etichetta.Periodo)
            ElseIf Utility.IsDate(CStr(dataStampaPeriodo)) Then
                ' The integer is parsed as yyyyMMdd with a fresh DateTimeFormatInfo and printed as
                ' a two-digit month, a slash and a four-digit year. A value ParseExact cannot read
                ' raises an exception, which is logged and rethrown below.
                TextMain.AddContent(Date.ParseExact(CStr(dataStampaPeriodo), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy"))
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try

    End Sub

End Class
