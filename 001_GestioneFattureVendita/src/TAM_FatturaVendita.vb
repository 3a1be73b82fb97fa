' Builds a sales invoice as a PDF file with the Siberix report library and returns the encrypted
' path of the published file, or an empty string when anything fails. GeneraStampa opens the
' company and system ODBC connections, loads the invoice heading and its holder, and hands both to
' PDF, which picks the label dictionary and adds one A4 section with a header, page numbering and
' a body container. The body is one outer table: its first row holds a nested table whose
' repeating header is the document heading and whose rows are the invoice lines, and later rows
' hold the VAT summary, due dates, total and bank data. PDF sets the Language field, and every
' later method reads it. The Hashtable of taxable amounts per VAT code is filled while the lines
' are written and read when the totals are built, so the lines must come first. Some methods log
' and rethrow, which stops publication; the others only log, so the file is still published with
' that part missing.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Section
Imports TelnoVan
Imports PWKernel
Imports PWReport
Imports System.IO
Imports Siberix.Graphics
Imports Siberix.Report.Section.Segment
Imports Siberix.Report.Section.Segment.Cell
Imports Siberix.Report.Text
Imports Siberix.Report.Section.Segment.Cell.Group

Public Class TAM_FatturaVendita

    ''' <summary>
    ''' Session data passed to every PWKernel helper built here. Utente is attached to each logged
    ''' error, the two connection strings open the company and system databases, and Lingua selects
    ''' product descriptions.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper built from Login in the constructor. It is used for error logging,
    ''' code-to-description lookups, date checks, the output path, label dictionaries and encrypting
    ''' the returned file name.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary for the printed texts, assigned only inside PDF. Every other builder method
    ''' reads it, so calling them before PDF hits a Nothing reference. Most lookups use the indexer
    ''' directly, which throws KeyNotFoundException for a missing key; only "numddt", "dataddt" and
    ''' "totale" are checked with ContainsKey and fall back to the key text itself.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to Utility.GetDictionary together with the language code when PDF loads the
    ''' labels.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' Helpers for invoice data and for holder registry data. Both are built once per instance from
    ''' the same Login and are reused by the heading, line and total methods.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Stores the session and dictionary location and builds the shared helpers. No database work
    ''' happens here; connections are opened only by GeneraStampa.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.IndirizzoDictionary = IndirizzoDictionaryValue
        Me.FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Me.Login)
        Me.FunzioniElementi = New PWKernel.FunzioniElementi(Me.Login)
    End Sub

    ''' <summary>
    ''' Entry point. It opens both connections, checks that the invoice exists, builds the report
    ''' through PDF, publishes it as a PDF under a name made from the invoice number and date, and
    ''' returns Utility.CryptData of the full path. Any exception is logged and turns into an empty
    ''' string, so callers must treat "" as failure.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        ' DBData reads the company database (invoice, lines, lookups); DBsys reads the system
        ' database and is passed only to the page header builder. Both are created before Try so
        ' that Finally can check and close them.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBsys As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' A heading whose Chiave is zero or negative is treated as not found. The exception
            ' code string is logged by the Catch below and the method returns "".
            Dim Testata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            ' The holder is loaded without addresses. PDF reads only its Nazione to choose the
            ' label language, and the totals section reads its AttributiFinanziari when due dates
            ' have to be computed.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)

            ' Name of the output file built from the raw heading values. For invoice number 15 it
            ' becomes "FTV_15_" followed by DataFattura as stored, then ".pdf". Characters in the
            ' number are not filtered.
            Dim Nome As String = "FTV_" & Testata.NumeroFattura & "_" & Testata.DataFattura & ".pdf"
            ' The file name is appended directly to the path returned by Utility.CreatePath, so
            ' the folder and the name are joined without adding a separator here.
            Dim FileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Path, "GENERIC", "", "", 0, "") & Nome

            Dim Report As New Siberix.Report.Report

            ' PDF logs the errors that reach it and rethrows them, so a document that failed to
            ' build is not published.
            PDF(DBData, DBsys, Report, Testata, Intestatario)

            ' Publishing runs only after PDF returns normally. When PDF rethrows, control jumps to
            ' the Catch and no file is written.
            Report.Publish(FileName, FileFormat.Pdf)
            ' Connections are closed here before returning. The Finally block closes them again
            ' only if one is still open, which covers the exception path.
            DBData.Close()
            DBsys.Close()
            ' The caller receives the encrypted form of the full path, not the path itself.
            Return Utility.CryptData(FileName)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on both success and failure. The State check avoids closing twice after the
            ' normal Close calls above.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fills the given report with one section. It picks the label language from the holder's
    ''' nation, adds the shared page header from PWKernel.Report, the page numbering footer and a
    ''' container whose content PDF_Body builds. Errors are logged and rethrown so GeneraStampa
    ''' skips publishing. The connections are only passed on, never opened or closed here.
    ''' </summary>
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            ' The language follows the holder's nation code. Codes 0 and 82 load the "it"
            ' dictionary; any other value loads "en". For example, Nazione = 5 prints English
            ' labels.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                Me.Language = Utility.GetDictionary("en", Me.IndirizzoDictionary, "application")
            Else
                Me.Language = Utility.GetDictionary("it", Me.IndirizzoDictionary, "application")
            End If

            ' One A4 portrait section holds the whole document. The header and footer added to it
            ' appear with its pages, and the invoice content goes into a single container.
            Dim Section As ISection = Report.AddSection()
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait
            ' The header builder receives the system connection, not the company one, and an empty
            ' string as its last argument.
            Dim Rep As New PWKernel.Report(Login)
            Rep.TAM_Header_V(Section, DBsys, "")
            ' The footer must be added after Language is set, because the page numbering template
            ' reads two labels.
            PDF_Footer(Section)

            ' PDF_Body places the outer table in this container and, through it, the heading,
            ' lines, totals and bank data.
            Dim ContainerDati As IContainer = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, ContainerDati, TestataFattura, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer of height 20 and sets the section's page numbering, with a template
    ''' built from two translated words around the {0} and {1} placeholders. Errors are only logged.
    ''' A missing "dallevan_pagina" or "dallevan_di" key throws before PageNumbering is assigned, so
    ''' the document is published without page numbers.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try

            Dim StilePagina As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As IFooter = Section.AddFooter()
            ' Repeat keeps the footer on each page of the section; the height reserves space for
            ' the page numbering drawn with an upward offset of 3.
            Footer.Repeat = True
            Footer.Height = 20

            Dim Pagine As New Siberix.Report.Section.PageNumbering
            ' Template made of the translated word for page, the first placeholder, the translated
            ' word for "of" and the second placeholder. The library fills in the placeholders.
            Pagine.Template = Language("dallevan_pagina") & " {0} " & Language("dallevan_di") & " {1}"
            Pagine.Style = StilePagina
            Pagine.OffsetY = -3
            ' Continue = False and SkipFirst = False: numbering is not carried over from an
            ' earlier section and the first page is numbered too.
            Pagine.Continue = False
            Pagine.SkipFirst = False
            Section.PageNumbering = Pagine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the outer full-width table and fills it in two steps that share one Hashtable.
    ''' PDF_Body_Dati writes the heading and the lines and collects the taxable amount per VAT code;
    ''' PDF_Body_TabellaFooter then appends the VAT summary, due dates, total and bank rows. Errors
    ''' are logged and rethrown.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            ' The outer table spans 100 percent of the container, with 20-point spacing on the
            ' top, left and right and 5 on the bottom. Every later row of the document is added to
            ' this table.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Taxable amount per VAT code, keyed by the line's CodiceIva with a Decimal sum as the
            ' value. It starts empty and is filled only by the line loop, so with no priced lines
            ' the VAT summary shows just its titles.
            Dim ListaImponibili As New Hashtable

            ' The order matters: the footer reads ListaImponibili, which is complete only after
            ' the lines have been written.
            PDF_Body_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili)
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first row of the outer table, holding a nested table for the heading and the lines.
    ''' Before that it checks that the holder's registry entry can be loaded with its linked
    ''' address. Errors are logged and rethrown.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        Try
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell

            Row = TablePrincipale.AddRow

            Cell = Row.AddCell

            ' This nested table receives the heading as its repeating Header and, through
            ' PDF_Body_Dati_RigheDoc, one row that contains the line grid.
            Dim TableDati As Siberix.Report.Table.ITable = Cell.AddTable

            TableDati.Spacings.All = 0

            ' This lookup is used only as a check. An empty code aborts both the heading and the
            ' lines, and the error is passed up to the caller.
            Dim IntestatarioDocumento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoElementoLegame, False, True, False, False, False)
            If (IntestatarioDocumento.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' Heading first, then lines. The heading goes into TableDati.Header, while the lines
            ' go into a new row of TableDati, so both share the same nested table.
            PDF_Body_Dati_Intestazione(DBData, TableDati, TestataFattura)
            PDF_Body_Dati_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the heading block as the repeating header of the given table. The title sits on the
    ''' left; on the right are the holder's address and an optional shipping address; below is a
    ''' grid of customer code, reason, number, date, payment, delivery and shipping modes, weight,
    ''' packages, carrier, goods appearance, VAT number and tax code. Errors are only logged, so the
    ''' document can be published with a partial heading.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try

            Dim StileTitoloBig As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDati As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            ' Repeat redraws this heading at the top of each page the nested table spans, so the
            ' invoice identity appears on every page.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell

            ' Reads the TIPOCAUSALE field of the reason code from an_causaliven. Concatenating ""
            ' turns a Nothing result into an empty string, so the comparison below never fails.
            Dim CausAle As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell

            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(40)
            Cella.Paddings.Top = 8
            Cella.Paddings.Left = 3
            Cella.Alignment.Vertical = Alignment.Top
            Dim Testo As IText = Cella.AddText
            Testo.Spacings.Bottom = 3
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloBig
            ' Chooses the title. Reason type "N" prints the credit note label whatever PreFattura
            ' says; otherwise PreFattura chooses between the pro forma label and the invoice
            ' label.
            If CausAle = "N" Then
                Testo.AddContent(Language("dallevan_notacredito"))
            Else
                If TestataFattura.PreFattura Then
                    Testo.AddContent(Language("dallevan_prefattura"))
                Else
                    Testo.AddContent(Language("dallevan_fattura"))
                End If
            End If

            ' The right part of the title row (width 60 against 40 on the left) holds a two-by-two
            ' table: labels for holder and alternate address, then the two address texts.
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(60)
            Dim TablePiccola As Siberix.Report.Table.ITable = Cella.AddTable
            Dim RowPiccolo As Siberix.Report.Table.IRow
            Dim CellaPiccola As Siberix.Report.Table.ICell

            ' First small row: two label cells of width 50 each, drawn with the 5-point style.
            ' Borders on the left, right and top start the box around the two addresses.
            RowPiccolo = TablePiccola.AddRow
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(50)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_intestatario"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(50)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_indirizzoalternativo"))

            RowPiccolo = TablePiccola.AddRow
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 5
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(50)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' Same lookup and same empty-code check as in PDF_Body_Dati. That earlier check
            ' already stops the document when the code is empty, so this throw is reached only if
            ' the two calls disagree; here it would only be logged.
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoElementoLegame, False, True, False, False, False)
            If (Elemento.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If
            Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoString As String
            ' Only the first returned address is used. Without any address the cell shows just the
            ' company name; otherwise three more lines follow: street and number, then postcode,
            ' town and province, then the nation description.
            Indirizzo = If(Elemento.Indirizzi.Count > 0, Elemento.Indirizzi(0), Nothing)
            IndirizzoString = Elemento.RagioneSociale
            If Elemento.Indirizzi.Count > 0 Then
                IndirizzoString = IndirizzoString & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                IndirizzoString = IndirizzoString & Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                ' The nation code is turned into a description from an_nazioni; "" guards against
                ' a Nothing result before ToString.
                IndirizzoString = IndirizzoString & Environment.NewLine & ((Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
            End If
            Testo.AddContent(IndirizzoString)
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 5
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(50)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' A shipping address is printed only when its key is positive. It is loaded by key and
            ' written without the company name. With no key the cell receives a single space
            ' instead of being left without text.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Dim Indirizzo2 As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim IndirizzoSped As String
                IndirizzoSped = Indirizzo2.Via & ", " & Indirizzo2.Civico
                IndirizzoSped = IndirizzoSped & Environment.NewLine & Indirizzo2.CAP & " " & Indirizzo2.Localita & " " & Indirizzo2.Provincia
                IndirizzoSped = IndirizzoSped & Environment.NewLine & ((Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo2.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString)
                Testo.AddContent(IndirizzoSped)
            Else
                Testo.AddContent(" ")
            End If


            ' A second small table is added to the same header cell, below the title table, for
            ' the data grid. Each of its rows repeats the width split of the label row above it so
            ' the columns line up.
            TablePiccola = Cell.AddTable

            RowPiccolo = TablePiccola.AddRow

            ' Label row of the first data block with widths 18, 22, 30 and 30, summing to 100:
            ' customer code, reason, invoice number, invoice date. The value row below uses the
            ' same widths.
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(18)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_cliente"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(22)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_causale"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_numerofattura"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_datafattura"))

            RowPiccolo = TablePiccola.AddRow

            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(18)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' The customer code printed is the heading's original holder code, the same value used
            ' for the registry lookups.
            Testo.AddContent(TestataFattura.IntestatarioOriginale)
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(22)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' The reason description is looked up only for a non-blank code; with a blank code the
            ' cell keeps an empty text element.
            If (TestataFattura.Causale & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            Testo.AddContent(TestataFattura.NumeroFattura)
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' The stored date is expected as yyyyMMdd and is printed as dd/MM/yyyy after
            ' Utility.IsDate accepts it; otherwise the cell shows a space. The invariant
            ' DateTimeFormatInfo keeps the parsing independent of the machine culture.
            If Utility.IsDate(TestataFattura.DataFattura) = True Then
                Testo.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Testo.AddContent(" ")
            End If

            ' Second block with widths 40, 30 and 30: payment, delivery and shipping mode labels,
            ' then their descriptions in the next row.
            RowPiccolo = TablePiccola.AddRow

            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(40)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_modalitapagamento"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_modalitaconsegna"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_modalitaspedizione"))

            RowPiccolo = TablePiccola.AddRow
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(40)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati

            ' Each mode code is turned into its description from its own table (an_modpag,
            ' an_modcons, an_modsped) when not blank; a blank code prints a space.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                Testo.AddContent(" ")
            End If
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                Testo.AddContent(" ")
            End If
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                Testo.AddContent(" ")
            End If

            ' Third block with six columns of widths 10, 10, 20, 30, 10 and 20 (sum 100): weight,
            ' packages, carrier, goods appearance, VAT number and tax code.
            RowPiccolo = TablePiccola.AddRow

            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_peso"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_colli"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(20)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_vettore"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_aspettobeni"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_piva"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(20)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileTitoloPiccolo
            Testo.AddContent(Language("dallevan_codfis"))

            RowPiccolo = TablePiccola.AddRow
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StileDati
            ' Net weight formatted with two decimals in the current culture and followed by the
            ' fixed unit text KG.
            Testo.AddContent(TestataFattura.PesoNetto.ToString("N2") & " " & "KG")
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StileDati
            ' Colli is parsed as a Decimal and shown with two decimals. Text that is not a number
            ' throws here; the handler only logs it, so the remaining cells of this row and the
            ' rest of the heading are left out while the document is still built.
            Testo.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(20)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StileDati
            ' The carrier cell always receives a single space; no carrier value is read.
            Testo.AddContent(" ")
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(30)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StileDati
            ' Two appearance codes, each described from an_aspbeni when not blank, separated by a
            ' line break that is added even when one or both are blank.
            If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If
            Testo.AddContent(Environment.NewLine)
            If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
                Testo.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(10)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StileDati
            ' The VAT number and, below, the tax code are printed only when their text is neither
            ' empty nor "0"; otherwise the cell shows a space.
            If Elemento.PartitaIVA.ToString <> "" AndAlso Elemento.PartitaIVA.ToString <> "0" Then
                Testo.AddContent(Elemento.PartitaIVA)
            Else
                Testo.AddContent(" ")
            End If
            CellaPiccola = RowPiccolo.AddCell
            CellaPiccola.Paddings.Vertical = 2
            CellaPiccola.Paddings.Horizontal = 3
            CellaPiccola.Width = New Siberix.Report.RelativeWidth(20)
            CellaPiccola.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaPiccola.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellaPiccola.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = StileDati
            If Elemento.CodiceFiscale.ToString <> "" AndAlso Elemento.CodiceFiscale.ToString <> "0" Then
                Testo.AddContent(Elemento.CodiceFiscale)
            Else
                Testo.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a row to the nested table holding the line grid. It builds the column header, the note,
    ''' delivery-note, line, component, down-payment and fixed-text rows, the page-break divider,
    ''' and a closing empty row. Errors are logged and rethrown, which stops publication.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        Try

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell

            Row = TablePrincipale.AddRow

            Cell = Row.AddCell

            Dim TableDati As Siberix.Report.Table.ITable = Cell.AddTable
            TableDati.Spacings.Vertical = 3
            ' The grid gets a top border and vertical spacing of 3. Every row added below uses
            ' seven cells with widths 50, 5, 10, 10, 10, 10 and 5 so the vertical borders line up
            ' with the column header.
            TableDati.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' **********************************************************************************************
            ' Aggiungo l'HEADER
            ' **********************************************************************************************

            PDF_Body_Dati_RigheDoc_Header(TableDati)

            ' **********************************************************************************************
            ' Aggiungo le righe (mi appoggio anche al DDT di riferimento)
            ' **********************************************************************************************

            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableDati, TestataFattura, ListaImponibili)

            ' **********************************************************************************************
            ' Continua nella pagina successiva, se servono più pagine
            ' **********************************************************************************************

            PDF_Body_DatiDoc_Divider(DBData, TableDati, TestataFattura)

            Dim RowDati As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell

            '******************************************************************************
            ' Aggiungo la riga vuota
            '******************************************************************************
            RowDati = TableDati.AddRow

            ' Closing row with the same seven widths. Each cell has a bottom border, and the first
            ' has left and right borders too, so the grid is closed below the last content row.
            CellDati = RowDati.AddCell
            CellDati.Width = New Siberix.Report.RelativeWidth(50)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The first cell holds a group whose height is 100 in relative units, containing a
            ' stretcher; the other six cells only carry borders.
            Dim Group As Siberix.Report.IGroup = CellDati.AddGroup()
            Group.Height = New Siberix.Report.RelativeHeight(100)
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher()
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(5)
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati = RowDati.AddCell
            CellDati.Width = New Siberix.Report.RelativeWidth(5)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Defines the grid's repeating header: seven cells with a filled background and bold 8-point
    ''' labels (article, unit, quantity, price, discounts, amount, VAT) in the widths 50, 5, 10, 10,
    ''' 10, 10 and 5 that every grid row must follow. Errors are only logged.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            Dim Stile As Siberix.Report.Text.Style
            ' One brush built from the RGB triple is shared by the background of all seven header
            ' cells.
            Dim BackGroundBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(255, 205, 100))

            Stile = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Repeat makes the column titles appear again on each page the line grid continues
            ' onto.
            Dim HeaderDati As Siberix.Report.Table.IHeader = TablePrincipale.Header
            HeaderDati.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell

            Dim TableDati As Siberix.Report.Table.ITable
            Dim RowDati As Siberix.Report.Table.IRow
            Dim Testo As Siberix.Report.Text.IText

            Cell = HeaderDati.AddCell
            TableDati = Cell.AddTable
            TableDati.Spacings.All = 0

            RowDati = TableDati.AddRow

            Dim CellDati As Siberix.Report.Table.ICell

            ' Only the first cell has a left border; every cell has right and bottom borders, so
            ' adjacent cells share one dividing line. Grid rows follow the same left-border rule.
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Width = New Siberix.Report.RelativeWidth(50)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Stile
            ' Unit and quantity titles are the fixed texts "UM" and "Qt"; the other titles come
            ' from the dictionary and throw if a key is missing.
            Testo.AddContent(Language("dallevan_articolo"))
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(5)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent("UM")
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent("Qt")
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent(Language("dallevan_prezzo"))
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent(Language("dallevan_sconti"))
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent(Language("dallevan_importo"))
            CellDati = RowDati.AddCell
            CellDati.Background.Brush = BackGroundBrush
            CellDati.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(5)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            Testo = CellDati.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Style = Stile
            Testo.AddContent(Language("dallevan_iva"))
            HeaderDati.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the body of the grid in order: heading notes marked for the top, then each invoice
    ''' line with its delivery-note reference, component breakdown and detail notes, then notes
    ''' marked for the bottom, one row per down payment, and a fixed closing text. Along the way it
    ''' adds each priced line's amount into ElencoImponibili under the line's VAT code. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable)
        Try

            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            '******************************************************************************
            ' Preparo gli stili
            '******************************************************************************
            Dim Stile As Siberix.Report.Text.Style
            Stile = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim RowDati As Siberix.Report.Table.IRow
            Dim CellDati As Siberix.Report.Table.ICell
            Dim TestoDati As Siberix.Report.Text.IText

            '******************************************************************************
            ' Prendo le note reperibili in testata da stampare
            '******************************************************************************
            Dim NoteTestata As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.DaFatturaNonStampaNeiDocumenti, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloNoteTestata)

            For Each NotaTestata As PWKernel.FunzioniCommenti.Nota In NoteTestata

                ' A note prints only when POSIZIONE is "TESTATA" and FATTURA is exactly "true"
                ' after trimming; the comparison is case-sensitive, so "True" is skipped.
                ' Concatenating "" turns a Nothing field into an empty string.
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaTestata.CampiCodice.Item("FATTURA") & "").Trim = "true" Then

                    '******************************************************************************
                    ' Aggiungo la riga vuota
                    '******************************************************************************
                    RowDati = Table.AddRow

                    CellDati = RowDati.AddCell
                    ' The note text sits in the 50-wide first cell; the other six cells are empty
                    ' and exist only to continue the column borders.
                    CellDati.Width = New Siberix.Report.RelativeWidth(50)
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Horizontal = 3
                    CellDati.Alignment.Vertical = Alignment.Bottom
                    TestoDati = CellDati.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = Stile
                    TestoDati.AddContent(NotaTestata.Nota)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(5)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Siberix.Report.RelativeWidth(5)
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                End If
            Next

            ' Creo la classe per leggere informazioni sui DDT
            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            ' Key of the last delivery note seen, kept as text. It starts as "" so the first line
            ' always counts as a change.
            Dim DDTPrevChiave As String = ""

            ' Leggo le righe con i dati della fattura
            Dim Righe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.DaFatturaNonStampaNeiDocumenti, "", "")

            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In Righe
                ' Only consecutive lines are compared. With delivery-note keys 5, 5, 7, 0 the
                ' reference is written before the first line of 5 and before 7, and nothing before
                ' 0. Keys 5, 7, 5 write the reference for 5 twice.
                If DDTPrevChiave <> Riga.ChiaveDDT.ToString Then
                    DDTPrevChiave = Riga.ChiaveDDT.ToString

                    ' Se cambia il DDT prelevo i dati del padre e indico il riferimento

                    Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing
                    ' A key of zero or less marks a line without a delivery note, so no lookup and
                    ' no reference row happen; DDTPrevChiave still changes, so a later positive
                    ' key prints again.
                    If CDbl(DDTPrevChiave) > 0 Then
                        TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, DDTPrevChiave)
                        ' A missing delivery-note header aborts the rest of the line listing. The
                        ' exception is logged by this method's handler and passed up, so the
                        ' document is not published.
                        If TestataDDT.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataDDTVendita")
                        End If

                        ' Riga con riferimento al DDT
                        RowDati = Table.AddRow

                        CellDati = RowDati.AddCell
                        CellDati.Width = New Siberix.Report.RelativeWidth(50)
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        TestoDati = CellDati.AddText
                        TestoDati.Alignment.Horizontal = Alignment.Left
                        TestoDati.Style = Stile
                        ' Reference text: the fixed word "Riferimento", the translated label for
                        ' the number (or the raw key name when the dictionary lacks it), the
                        ' number, the date label and the date as dd/MM/yyyy.
                        Dim DatiDDTVendita As String = "Riferimento "
                        If Language.ContainsKey("numddt") Then
                            DatiDDTVendita = DatiDDTVendita & Language("numddt")
                        Else
                            DatiDDTVendita = DatiDDTVendita & "numddt"
                        End If
                        DatiDDTVendita = DatiDDTVendita & " " & TestataDDT.NumeroDDT & " "
                        If Language.ContainsKey("dataddt") Then
                            DatiDDTVendita = DatiDDTVendita & Language("dataddt")
                        Else
                            DatiDDTVendita = DatiDDTVendita & "dataddt"
                        End If
                        ' DataDDT must be an eight-digit yyyyMMdd value; ParseExact throws
                        ' otherwise, and that exception reaches this method's handler and stops
                        ' publication.
                        DatiDDTVendita = DatiDDTVendita & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        TestoDati.AddContent(DatiDDTVendita)
                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Width = New Siberix.Report.RelativeWidth(5)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Width = New Siberix.Report.RelativeWidth(10)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Width = New Siberix.Report.RelativeWidth(10)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        CellDati = RowDati.AddCell
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Width = New Siberix.Report.RelativeWidth(10)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        CellDati = RowDati.AddCell
                        CellDati.Width = New Siberix.Report.RelativeWidth(10)
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                        CellDati = RowDati.AddCell
                        CellDati.Width = New Siberix.Report.RelativeWidth(5)
                        CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                        CellDati.Paddings.Vertical = 3
                        CellDati.Paddings.Horizontal = 3
                        CellDati.Alignment.Vertical = Alignment.Bottom
                    End If
                End If

                ' UTILIZZO IL CAMPO DESCRIZIONEPRODOTTO PER NON CREARE NO_CODICE CUSTOM
                Dim Descrizione As String = ""
                ' The description depends on the line type. Catalogue products take a translated
                ' description; non-catalogue products, stock text, subtotals and page-numbering
                ' starts use the line's own text; any other type keeps an empty description, so
                ' only the product code is printed.
                Select Case Riga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCatalogo
                        Dim ProdottoCatalogo As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Riga.Prodotto, True, True)
                        If ProdottoCatalogo.DescrizioniInLingua IsNot Nothing Then
                            For Each DescProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In ProdottoCatalogo.DescrizioniInLingua
                                ' The match uses Login.Lingua, the user's language, while labels
                                ' follow the holder's nation. The first description with a
                                ' matching language and type TestoPiuCodice or SoloTesto wins;
                                ' with none, the description stays empty.
                                If DescProd.Lingua.ToLower = Login.Lingua.ToLower Then
                                    If DescProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.TestoPiuCodice OrElse DescProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.SoloTesto Then
                                        Descrizione = DescProd.Valore
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoNonCatalogo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoMagazzino, TelnoVan.TelnoVan.TipoRigaCicloAttivo.SottoTotale, TelnoVan.TelnoVan.TipoRigaCicloAttivo.NumerazionePaginaInizio
                        Descrizione = Riga.DescrizioneProdotto
                End Select

                '******************************************************************************
                ' Aggiungo la riga con i dati della fattura
                '******************************************************************************
                RowDati = Table.AddRow

                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(50)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = Stile
                ' The first column shows the product code, a space and the description, so lines
                ' without a code start with a space.
                TestoDati.AddContent(Riga.Prodotto & " " & Descrizione)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Center
                TestoDati.Style = Stile
                TestoDati.AddContent(Riga.UnitaMisura)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                ' Quantity is printed only when positive and only for page-numbering starts,
                ' catalogue products and subtotals. A non-catalogue product with quantity 3 leaves
                ' this cell empty.
                If Riga.Quantita > 0 AndAlso (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.NumerazionePaginaInizio OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCatalogo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.SottoTotale) Then
                    TestoDati = CellDati.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Right
                    TestoDati.Style = Stile
                    TestoDati.AddContent(Riga.Quantita.ToString("N"))
                End If
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                ' Unit price is shown with four decimals and left out when zero.
                If Riga.Prezzo <> 0 Then
                    TestoDati.AddContent(Riga.Prezzo.ToString("N4"))
                End If
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                ' Up to three discounts are joined with commas, each with two decimals and a
                ' percent sign. Values 10, 0 and 5 give two entries, the first and third; all zero
                ' leaves the cell empty.
                Dim Sconti As String = ""
                If Riga.Sconto1 <> 0 Then
                    Sconti = Sconti & Riga.Sconto1.ToString("N") & "%"
                End If
                If Riga.Sconto2 <> 0 Then
                    Sconti = Sconti & If(Sconti = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
                End If
                If Riga.Sconto3 <> 0 Then
                    Sconti = Sconti & If(Sconti = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
                End If
                TestoDati.AddContent(Sconti)
                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                ' Amount cell: empty for subtotal lines and for lines with zero price.
                ' Free-of-charge lines print the "omaggio" label instead of the amount.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.SottoTotale Then
                    If Riga.Prezzo <> 0 Then
                        If Riga.Omaggio = True Then
                            TestoDati.AddContent(Language("omaggio"))
                        Else
                            ' The amount is rounded half away from zero, like the VAT summary.
                            ' A line worth 2.345 shows 2.35 here.
                            TestoDati.AddContent(Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero).ToString("N"))
                        End If
                    End If
                End If
                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                ' The VAT column prints the ESENZIONE text from an_assogiva when the code has one,
                ' otherwise the VAT code itself.
                Dim Esenzione As String = ""
                If (Riga.CodiceIva & "").Trim <> "" Then
                    Esenzione = Utility.GetCodeValue(DBData, "an_assogiva", Riga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If
                If (Esenzione & "").ToString.Trim <> "" Then
                    TestoDati.AddContent(Esenzione)
                Else
                    TestoDati.AddContent(Riga.CodiceIva)
                End If
                ' Priced non-subtotal lines add their unrounded VaTot to the entry for their VAT
                ' code, including free-of-charge lines. Two lines with code X1 worth 2.345 each
                ' show 2.35 twice but store 4.69 in the table.
                If Riga.Prezzo <> 0 AndAlso Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.SottoTotale Then
                    If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
                        Dim Imponibile As Decimal = ElencoImponibili.Item(Riga.CodiceIva)
                        Imponibile = Imponibile + Riga.VaTot
                        ElencoImponibili.Item(Riga.CodiceIva) = Imponibile
                    Else
                        Dim NuovoImponibile As Decimal = 0
                        NuovoImponibile = Riga.VaTot
                        ElencoImponibili.Add(Riga.CodiceIva, NuovoImponibile)
                    End If
                End If

                '******************************************************************************
                ' Gestione Distinta Composta
                '******************************************************************************
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCatalogo Then
                    PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga)
                End If

                ' Detail notes are written for every line, after any component rows.
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga)
            Next

            ' Aggiungo le note
            For Each Nota As PWKernel.FunzioniCommenti.Nota In NoteTestata
                If (Nota.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice.Item("FATTURA") & "").Trim = "true" Then

                    '******************************************************************************
                    ' Aggiungo la riga vuota
                    '******************************************************************************
                    RowDati = Table.AddRow

                    CellDati = RowDati.AddCell
                    CellDati.Width = New Siberix.Report.RelativeWidth(50)
                    CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Paddings.Horizontal = 3
                    CellDati.Alignment.Vertical = Alignment.Bottom
                    TestoDati = CellDati.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = Stile
                    TestoDati.AddContent(Nota.Nota)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(5)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Paddings.Vertical = 3
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Siberix.Report.RelativeWidth(10)
                    CellDati = RowDati.AddCell
                    CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellDati.Paddings.Vertical = 3
                    CellDati.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next

            ' Aggiungo eventuali acconti da dedurre
            Dim strSQL As String
            ' One row per down payment recorded for this invoice, in the order the query returns
            ' them. The invoice key is bound as a parameter, not concatenated into the SQL.
            strSQL = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            Dim cmd As New OdbcCommand(strSQL, DBData)
            cmd.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Dim da As New OdbcDataAdapter(cmd)
            Dim DtData As New DataTable
            da.Fill(DtData)
            Dim drw As Object
            Dim TestoAccon As String
            For Each drw In DtData.Rows
                ' Aggiungo la riga vuota
                RowDati = Table.AddRow
                '*** ACCONTO
                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(50)
                CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = Stile
                ' Fixed Italian text, not taken from the dictionary, followed by the date (DATA in
                ' yyyyMMdd, printed as dd/MM/yyyy) and the value with two decimals. A DATA in
                ' another format throws and stops publication.
                TestoAccon = "Già pagato con acconto in data "
                TestoAccon = String.Concat(TestoAccon, Date.ParseExact(drw("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"), "  ")
                TestoAccon = String.Concat(TestoAccon, Decimal.Parse(drw("VALORE")).ToString("N"))
                TestoDati.AddContent(TestoAccon)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
            Next

            ' A closing row with fixed text is always added after the down payments, whatever the
            ' invoice content.
            RowDati = Table.AddRow
            '*** CONAI
            CellDati = RowDati.AddCell
            CellDati.Width = New Siberix.Report.RelativeWidth(50)
            CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Paddings.Vertical = 3
            CellDati.Paddings.Horizontal = 3
            CellDati.Alignment.Vertical = Alignment.Bottom
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = Stile
            TestoDati.AddContent("CONTRIBUTO CONAI ASSOLTO OVE DOVUTO")
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(5)
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 3
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Paddings.Vertical = 3
            CellDati.Width = New Siberix.Report.RelativeWidth(10)
            CellDati = RowDati.AddCell
            CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDati.Paddings.Vertical = 3
            CellDati.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes one grid row for each note of an invoice line that is flagged to appear on the
    ''' invoice and whose TIPONOTA differs from RigaPartitario. Errors are only logged, so a failing
    ''' note leaves the line without its remaining notes but lets the document continue.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try

            Dim Stile As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' RIPORTASUFATTURA is matched case-insensitively against "true". TIPONOTA gets a
                ' leading "0" before the comparison with the enum, so an empty value becomes "0"
                ' and still converts to a number; "3" becomes "03", which compares as 3.
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.RigaPartitario Then
                    Dim Row As Siberix.Report.Table.IRow
                    Dim Cella As Siberix.Report.Table.ICell

                    '******************************************************************************
                    ' Aggiungo la riga sotto
                    '******************************************************************************
                    Row = Table.AddRow

                    Cella = Row.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Alignment.Bottom
                    Dim Testo As IText = Cella.AddText
                    Testo.Alignment.Horizontal = Alignment.Left
                    Testo.Style = Stile
                    ' These notes are added as rich content, unlike the heading and bottom notes,
                    ' which are added as plain text.
                    Testo.AddRichContent(Nota.Nota)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Paddings.Vertical = 3
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(10)

                    Cella = Row.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cella.Paddings.Vertical = 3
                    Cella.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the components stored for a catalogue product line in dt_fatven_rows_dis. A label row
    ''' comes first, then one row per component with its code and translated description, its own
    ''' unit and the quantity scaled by the line's quantity. Errors are only logged.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try

            Dim Stile As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim strSql As String
            Dim Dacmd As OdbcDataAdapter
            Dim RsDistinta As DataTable
            Dim Riga As Object
            Dim FunzioniProdotto As New PWKernel.FunzioniProdotti(Login)

            strSql = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
            Dim CmdDistinta As New OdbcCommand(strSql, DBData)
            ' The line key is bound as text, matching the CHIAVERIGA parameter of the query.
            CmdDistinta.Parameters.AddWithValue("@CHIAVERIGA", CStr(RigaFattura.Chiave))
            Dacmd = New OdbcDataAdapter(CmdDistinta)
            RsDistinta = New DataTable
            Dacmd.Fill(RsDistinta)
            ' The label row is added only when at least one component exists, so lines without a
            ' breakdown get no extra row.
            If RsDistinta.Rows.Count > 0 Then
                Dim RowDati As Siberix.Report.Table.IRow
                Dim CellDati As Siberix.Report.Table.ICell
                Dim TestoDati As Siberix.Report.Text.IText

                '******************************************************************************
                ' Aggiungo l'HEADER
                '******************************************************************************
                RowDati = Table.AddRow

                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(50)
                CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = Stile
                TestoDati.AddContent(Language("compostoda"))
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
            End If
            For Each Riga In RsDistinta.Rows
                Dim Descrizione As String = ""
                ' Components use the same description rule as catalogue lines: the first
                ' description in the user's language with type TestoPiuCodice or SoloTesto, or
                ' empty when none matches. The code and description are joined with " - ".
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBData, Riga("PRODOTTO"), True, True)
                If Prodotto.DescrizioniInLingua IsNot Nothing Then
                    For Each DescProd As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                        If DescProd.Lingua.ToLower = Login.Lingua.ToLower Then
                            If DescProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.TestoPiuCodice OrElse DescProd.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.SoloTesto Then
                                Descrizione = DescProd.Valore
                                Exit For
                            End If
                        End If
                    Next
                End If

                '******************************************************************************
                ' Aggiungo la riga con i dati della fattura
                '******************************************************************************
                Dim RowDati As Siberix.Report.Table.IRow
                Dim CellDati As Siberix.Report.Table.ICell
                Dim TestoDati As Siberix.Report.Text.IText

                RowDati = Table.AddRow

                CellDati = RowDati.AddCell
                CellDati.Width = New Siberix.Report.RelativeWidth(50)
                CellDati.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Alignment.Vertical = Alignment.Bottom
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = Stile

                TestoDati.AddContent(Riga("PRODOTTO").ToString & " - " & Descrizione)
                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                'Prendo la unità di misura del componente invece che quella del prodotto composto...
                TestoDati.AddContent(Prodotto.UnitaMisura)

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Paddings.Horizontal = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)
                TestoDati = CellDati.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = Stile
                ' Component quantity is COEFFICIENTE times the invoice line quantity, with two
                ' decimals; coefficient 2.5 on a line of 4 prints 10.00. Price, discount, amount
                ' and VAT cells stay empty.
                TestoDati.AddContent(Decimal.Parse(Riga("COEFFICIENTE") * RigaFattura.Quantita).ToString("N2"))

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Paddings.Vertical = 3
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Width = New Siberix.Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(10)

                CellDati = RowDati.AddCell
                CellDati.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellDati.Paddings.Vertical = 3
                CellDati.Width = New Siberix.Report.RelativeWidth(5)
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the divider of the given table: a fixed height of 120 with Inner on, holding one
    ''' centred text line with the translated "continued on next page" label between dashes and a
    ''' top border. Errors are only logged.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Stile As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            ' Inner = True and a fixed height of 120 for the divider area; the text is aligned to
            ' the bottom of its cell.
            Divider.Height = New Siberix.Report.FixedHeight(120)
            Divider.Inner = True

            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell

            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Table.Spacings.All = 0
            Table.Paddings.All = 0

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cella As Siberix.Report.Table.ICell
            Cella = Row.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Alignment.Vertical = Alignment.Bottom
            Dim Testo As IText = Cella.AddText
            Testo.Style = Stile
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' The label is read with the plain indexer, so a missing key throws; the handler below
            ' only logs it, and the table is left without divider content.
            Testo.AddContent("--------------- " & Language("dallevan_continuaallaprossimapagina") & " ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Appends the closing rows to the outer table: first the totals row from
    ''' PDF_Body_TabellaFooter_TotaleFattura, then a row with the bank label, a row with the bank
    ''' details and a blank row. Errors are only logged, so a failure here still lets the invoice be
    ''' published.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Stile As Siberix.Report.Text.Style
            Stile = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileDati As Siberix.Report.Text.Style
            StileDati = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            ' Runs first so the VAT summary, due dates and total sit directly below the lines,
            ' before the bank rows.
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            Dim Style_Piccolo As Siberix.Report.Text.Style
            Dim Style_Big As Siberix.Report.Text.Style

            Style_Piccolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Style_Big = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            ' Bank label row: full width with top, left and right borders, written in the 5-point
            ' style.
            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Style_Big
            Testo.AddContent(Language("dallevan_bancaappoggio"))

            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Style_Piccolo
            ' With a bank code set, its description, IBAN and BIC come from RecuperaBancaAzienda.
            ' A Nothing code compares equal to "" in Visual Basic, so it takes the fixed-text
            ' branch like an empty one.
            If TestataFattura.BancaAppoggio <> "" Then
                Dim Rfz As New PWKernel.FunzioniPegasoWeb(Login)
                Dim DatiBanca As New PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda
                DatiBanca = Rfz.RecuperaBancaAzienda(TestataFattura.BancaAppoggio, True)
                Testo.AddRichContent(DatiBanca.Descrizione & "  --  " & "IBAN: " & DatiBanca.Iban & "  --  " & "BIC-SWIFT: " & DatiBanca.Bic)
            Else
                Testo.AddRichContent("BANCA ESEMPIO  --  IBAN: IT 00 X 00000 00000 000000000000  --  BIC-SWIFT: XXXXITXXXXX")
            End If

            ' Borderless blank row that closes the document.
            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(100)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = Style_Big
            Testo.AddContent(" ")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one fixed-height row with four cells (widths 30, 45, 10 and 15): the VAT summary, the
    ''' due dates, the total label and the total value. The VAT loop computes the sum of rounded
    ''' taxes, which both the computed due dates and the printed total use, so it must run first.
    ''' Errors are only logged.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim Stile As Siberix.Report.Text.Style
            Stile = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileDati As Siberix.Report.Text.Style
            StileDati = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            Dim Style_Piccolo As Siberix.Report.Text.Style
            Dim Style_Big As Siberix.Report.Text.Style

            Style_Piccolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Style_Big = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Row = Table.AddRow
            ' The row height is fixed at 70, so long VAT or due-date lists are not given extra
            ' height.
            Row.Height = New Siberix.Report.FixedHeight(70)


            Dim ImponibileAllCorrette As Decimal
            ' Sum of the rounded VAT amounts over all codes. It is added to TestataFattura.Totale
            ' for the printed total and passed to the due-date calculation.
            ImponibileAllCorrette = 0

            Cella = Row.AddCell
            Cella.Width = New Siberix.Report.RelativeWidth(30)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Middle
            Dim TableImponibili As Siberix.Report.Table.ITable = Cella.AddTable
            Dim RowImponibili As Siberix.Report.Table.IRow

            ' Title row of the VAT summary: code and description (34), taxable amount (33), tax
            ' (33).
            RowImponibili = TableImponibili.AddRow
            Dim CellaImponibili As Siberix.Report.Table.ICell
            CellaImponibili = RowImponibili.AddCell
            CellaImponibili.Paddings.Vertical = 1
            CellaImponibili.Paddings.Horizontal = 1
            CellaImponibili.Width = New Siberix.Report.RelativeWidth(34)
            Dim Testo1 As Siberix.Report.Text.IText
            Testo1 = CellaImponibili.AddText
            Testo1.Alignment.Horizontal = Alignment.Center
            Testo1.Style = Style_Piccolo
            Testo1.AddContent(Language("dallevan_iva"))

            CellaImponibili = RowImponibili.AddCell
            CellaImponibili.Paddings.Vertical = 1
            CellaImponibili.Paddings.Horizontal = 1
            CellaImponibili.Width = New Siberix.Report.RelativeWidth(33)
            Testo1 = CellaImponibili.AddText
            Testo1.Alignment.Horizontal = Alignment.Left
            Testo1.Style = Style_Piccolo
            Testo1.AddContent(Language("dallevan_imponibile"))

            CellaImponibili = RowImponibili.AddCell
            CellaImponibili.Paddings.Vertical = 1
            CellaImponibili.Paddings.Horizontal = 1
            CellaImponibili.Width = New Siberix.Report.RelativeWidth(33)
            Testo1 = CellaImponibili.AddText
            Testo1.Alignment.Horizontal = Alignment.Center
            Testo1.Style = Style_Piccolo
            Testo1.AddContent(Language("dallevan_imposta"))

            ' Ciclo e stampo gli imponibili
            If ElencoImponibili Is Nothing = False Then
                ' A Hashtable enumerates its entries in no defined order, so VAT codes are not
                ' printed sorted and the order can differ from the order of the invoice lines.
                For Each Item As Object In ElencoImponibili

                    ' Aggiungo la riga
                    RowImponibili = TableImponibili.AddRow

                    ' Cella IVA
                    CellaImponibili = RowImponibili.AddCell
                    CellaImponibili.Paddings.Vertical = 1
                    CellaImponibili.Paddings.Horizontal = 1
                    CellaImponibili.Width = New Siberix.Report.RelativeWidth(34)
                    Testo1 = CellaImponibili.AddText
                    Testo1.Alignment.Horizontal = Alignment.Left
                    Testo1.Style = Style_Big
                    ' When the code has a DESCRIZIONEAGGIUNTIVA, it is shown after the code and
                    ' the normal DESCRIZIONE goes on a new line through the rich-content line
                    ' break; otherwise code and DESCRIZIONE share one line.
                    Dim CodiceEsenzione As String = (Utility.GetCodeValue(DBData, "an_assogiva", Item.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "")
                    If CodiceEsenzione.Trim <> "" Then
                        ' Devo scrivere sotto e non posso semplicemente accodare a DescNazione 
                        ' perché devo far scorrerere la RIGA
                        Testo1.AddRichContent(Item.key.ToString & " - " & CodiceEsenzione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Item.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        Testo1.AddContent(Item.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Item.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    End If

                    ' Perc receives the taxable sum collected for this VAT code, and Corretto
                    ' receives the ALIQUOTA of the same code from an_assogiva.
                    Dim Perc As Decimal = Item.value
                    Dim Corretto As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Item.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)

                    '********************************************************************************
                    ' Stampo i dati, che sarebbero gli imponibili
                    '********************************************************************************
                    Dim corretto_imp As Decimal = ((Perc / 100) * Corretto)
                    ' Arrotondamento a 2 decimali con MidpointRounding.AwayFromZero
                    corretto_imp = Math.Round(corretto_imp, 2, MidpointRounding.AwayFromZero)
                    ' Tax is taxable/100 times the rate, rounded half away from zero to two
                    ' decimals, then summed. Taxable 150.50 at rate 22 gives 33.11; taxable 10.25
                    ' at rate 10 gives 1.025, which prints as 1.03.
                    ImponibileAllCorrette = ImponibileAllCorrette + corretto_imp

                    ' Cella Imponibili
                    CellaImponibili = RowImponibili.AddCell
                    CellaImponibili.Paddings.Vertical = 1
                    CellaImponibili.Paddings.Horizontal = 1
                    CellaImponibili.Width = New Siberix.Report.RelativeWidth(33)
                    Testo1 = CellaImponibili.AddText
                    Testo1.Alignment.Horizontal = Alignment.Right
                    Testo1.Style = Style_Big
                    ' The taxable amount is printed with the culture's default two decimals, while
                    ' the tax printed next to it is the rounded value added to the total.
                    Testo1.AddContent(Perc.ToString("N"))

                    ' Cella Iva
                    CellaImponibili = RowImponibili.AddCell
                    CellaImponibili.Paddings.Vertical = 1
                    CellaImponibili.Paddings.Horizontal = 1
                    CellaImponibili.Width = New Siberix.Report.RelativeWidth(33)
                    Testo1 = CellaImponibili.AddText
                    Testo1.Alignment.Horizontal = Alignment.Right
                    Testo1.Style = Style_Big
                    Testo1.AddContent(corretto_imp.ToString("N"))
                Next

            End If

            ' CELLA CON SCADENZE
            Cella = Row.AddCell
            ' Due-date cell of width 45: a title row, then the due dates three per row.
            Cella.Width = New Siberix.Report.RelativeWidth(45)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Middle
            Dim TableScadenze As Siberix.Report.Table.ITable = Cella.AddTable
            Dim RowScadenze As Siberix.Report.Table.IRow

            RowScadenze = TableScadenze.AddRow
            Dim CellaScadenze As Siberix.Report.Table.ICell
            CellaScadenze = RowScadenze.AddCell
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Width = New Siberix.Report.RelativeWidth(100)
            Dim TestoScadenze As Siberix.Report.Text.IText
            TestoScadenze = CellaScadenze.AddText
            TestoScadenze.Alignment.Horizontal = Alignment.Left
            TestoScadenze.Style = Style_Piccolo
            TestoScadenze.AddContent(Language("dallevan_scadenze"))

            ' CICLO CHE AGGIUNGE LE SCADENZE
            Dim PGest As New PWKernel.FunzioniModalitaPagamento(Login)

            Dim Riga As Integer = 1
            ' Due dates and the total are printed only for a positive invoice key. GeneraStampa
            ' already enforces that, but PDF is public and can be called with other headings.
            If TestataFattura.Chiave > 0 Then
                Dim strSQL As String
                strSQL = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                Dim cmd As New OdbcCommand(strSQL, DBData)
                cmd.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                ' SUM returns DBNull when the invoice has no down payments, and TotAcconto then
                ' stays 0. The value is used only when due dates have to be computed.
                Dim ValoreIniziale As Object = cmd.ExecuteScalar
                Dim TotAcconto As Decimal
                TotAcconto = 0
                If Not (ValoreIniziale Is DBNull.Value) Then
                    TotAcconto = ValoreIniziale
                End If

                Dim Scadenziario As New PWKernel.FunzioniScadenziari(Login)
                ' Instalments from the payment schedule are loaded every time but used only when
                ' the invoice has no due-date list of its own.
                Dim ListaScadenzeDocumento As ArrayList = Scadenziario.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.FatturaVendita)

                ' Sources in order of preference: the invoice's own due dates, then the payment
                ' schedule, then dates computed from the payment mode.
                Dim ListaScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then
                    For I As Integer = 0 To ListaScadenze.Count - 1

                        ' A new row starts at index 0 and at every multiple of 3, so seven due
                        ' dates fill rows of 3, 3 and 1 cells.
                        If I = 0 OrElse (I Mod 3) = 0 Then
                            RowScadenze = TableScadenze.AddRow
                        End If

                        Dim ItemScadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = CType(ListaScadenze.Item(I), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)

                        ' AGGIUNGO SCADENZE
                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = Alignment.Left
                        TestoScadenze.Style = Style_Big
                        ' Negative amounts are printed without their sign; DataScadenza must be
                        ' yyyyMMdd or ParseExact throws and the rest of the section is lost.
                        If ItemScadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ItemScadenza.Importo * -1).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ItemScadenza.Importo).ToString("N"))
                        End If

                    Next
                ElseIf ListaScadenzeDocumento IsNot Nothing AndAlso ListaScadenzeDocumento.Count > 0 Then

                    ' Same layout for schedule instalments when the invoice carries no due dates
                    ' of its own.
                    For I As Integer = 0 To ListaScadenzeDocumento.Count - 1

                        If I = 0 OrElse (I Mod 3) = 0 Then
                            RowScadenze = TableScadenze.AddRow
                        End If

                        Dim ItemScadenza As PWKernel.FunzioniScadenziari.Scadenza = CType(ListaScadenzeDocumento.Item(I), PWKernel.FunzioniScadenziari.Scadenza)

                        ' AGGIUNGO SCADENZE
                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = Alignment.Left
                        TestoScadenze.Style = Style_Big
                        If ItemScadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ItemScadenza.Importo * -1).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ItemScadenza.Importo).ToString("N"))
                        End If

                    Next

                Else
                    ' Computed from the invoice date and payment mode on the total minus down
                    ' payments, together with the summed VAT and the holder's financial
                    ' attributes. A total of 1000 with 200 in down payments is split from 800.
                    ListaScadenzeDocumento = PGest.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotAcconto, ImponibileAllCorrette, Intestatario.AttributiFinanziari, 0, 0)
                    If ListaScadenzeDocumento IsNot Nothing AndAlso ListaScadenzeDocumento.Count > 0 Then
                        For I As Integer = 0 To ListaScadenzeDocumento.Count - 1

                            If I = 0 OrElse (I Mod 3) = 0 Then
                                RowScadenze = TableScadenze.AddRow
                            End If

                            Dim ItemScadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ListaScadenzeDocumento.Item(I), PWKernel.FunzioniModalitaPagamento.Scadenza)

                            ' AGGIUNGO SCADENZE
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = Alignment.Left
                            TestoScadenze.Style = Style_Big
                            ' Computed instalments print the instalment value plus its VAT,
                            ' without the sign handling used in the two branches above.
                            TestoScadenze.AddContent(Date.ParseExact(ItemScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ItemScadenza.ValoreRata + ItemScadenza.ValoreIva).ToString("N"))

                        Next
                    End If
                End If

            End If

            ' Total label and value; with no positive key both cells get a space so the row still
            ' has four cells summing to 100.
            If TestataFattura.Chiave > 0 Then

                Cella = Row.AddCell

                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                ' The label falls back to the key text "totale" when the dictionary lacks it,
                ' followed by a colon.
                If Language.ContainsKey("totale") Then
                    Testo.AddContent(Language("totale"))
                Else
                    Testo.AddContent("totale")
                End If
                Testo.AddContent(": ")

                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(15)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = StileDati
                ' Printed total is the currency code and TestataFattura.Totale plus the summed
                ' rounded VAT, with two decimals. Totale 1000 with 220 VAT shows the currency and
                ' 1,220.00 in an English culture.
                Testo.AddContent(TestataFattura.Valuta & " " & (Decimal.Parse(TestataFattura.Totale + ImponibileAllCorrette)).ToString("N2"))
            Else

                Cella = Row.AddCell

                Cella.Width = New Siberix.Report.RelativeWidth(10)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = Stile
                Testo.AddContent(" ")

                Cella = Row.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(15)
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cella.Paddings.Vertical = 3
                Cella.Paddings.Horizontal = 3
                Cella.Alignment.Vertical = Alignment.Middle
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Center
                Testo.Style = StileDati
                Testo.AddContent(" ")

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
