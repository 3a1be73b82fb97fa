' Builds a sales invoice as an A4 portrait PDF with the Siberix report library, writes it to the
' generic archive folder and returns the CryptData form of its path. GeneraStampa opens the
' company-data and system ODBC connections, loads the invoice header and its holder, and passes
' them to PDF. PDF picks the label dictionary and fills one section with a repeating footer and a
' body container. The body is one outer table. Its first row holds a nested table whose repeating
' header carries document and customer data, followed by a lines table with notes, lot rows,
' advances and exemption text; its second row holds the payment schedule, the VAT summary and the
' totals. The Language field set in PDF is read by every builder below it, and each builder
' catches and logs its own exceptions, so a failure leaves earlier output in place and drawing
' goes on with the next part.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports Siberix.Report.Paper
Imports Siberix.Report.Section
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports System.Data.Odbc
Imports PWKernel

''' <summary>
''' The True argument turns any reference to this class from other code into a compile error, not a
''' warning, and the attribute's message is shown at that point.
''' </summary>
<Obsolete("Sostituito con RDLC", True)>
Public Class WELDAREL_FatturaVendita
    ''' <summary>
    ''' Session data given to every helper; it supplies both connection strings and the user name
    ''' recorded with most logged exceptions.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper used here for loading dictionaries, looking up code tables, cleaning the file
    ''' name, building the archive path, producing the returned path string and logging exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary chosen in PDF. Almost every label below first checks ContainsKey and
    ''' otherwise prints a fallback, mostly the key itself, so an absent entry shows the raw key on
    ''' the page instead of throwing KeyNotFoundException.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Dictionary location handed to GetDictionary together with the language code and the
    ''' application scope whenever PDF loads labels.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' The helper fields from here on are each built once in the constructor from the same Login
    ''' and reused for every lookup; a few methods below still create local helper instances of
    ''' their own.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniScadenziari As PWKernel.FunzioniScadenziari
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private FunzioniLingue As PWKernel.FunzioniLingue
    ''' <summary>
    ''' Font family for the footer, totals and VAT styles; the header block and the line rows name
    ''' Arial directly, so changing this value restyles only those parts built with Carattere.
    ''' </summary>
    Private Carattere As String = "arial"

    ''' <summary>
    ''' Stores the login and dictionary location and builds every helper at once. No connection is
    ''' opened here; GeneraStampa opens and closes the connections on each call, so one instance can
    ''' print several invoices in turn.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        FunzioniLingue = New PWKernel.FunzioniLingue(Login)
    End Sub

    ''' <summary>
    ''' Renders one invoice by its key and returns CryptData applied to the written file path, or an
    ''' empty string when any step before or during publishing throws. Both connections are opened
    ''' here and passed by reference to every builder, which all assume they are already open.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' The connections are created before the Try so that Finally can inspect their State even
        ' when opening fails.
        Dim DBData As New OdbcConnection
        Dim DBsys As New OdbcConnection

        Try
            ' DBData reads invoice, customer and table data from the company database; DBsys reads
            ' system-level data such as the page header and the company bank used further down.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            'Testata Fattura
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' A header key of zero or less means nothing was found for ChiaveFattura; throwing
            ' here means no file is created and the caller gets an empty string.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            'Dati Intestatario
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinita, False, True, False, False, False)
            ' Coalescing with an empty string and trimming treats a Nothing or blank code as
            ' "holder not found"; the exception text carries the holder code so the log shows
            ' which one failed.
            If If(Intestatario.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
            End If


            ' The name joins the invoice number and the integer yyyyMMdd date with an underscore,
            ' runs them through ValidateString and wraps them as FTV_...pdf. The same invoice
            ' therefore always yields the same name, so printing it again writes to the same path.
            Dim Filename As String = "FTV_" + Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura, TelnoVan.TelnoVan.MatchType.Tutti) + ".pdf"
            ' The file name is appended directly to what CreatePath returns; no separator is added
            ' at this point.
            Dim Path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.ArchivioGenerico, "GENERIC", "", "", 0, "") & Filename

            ' A fresh report per call, so nothing from a previous invoice is carried into this
            ' document.
            Dim ReportPDF As New Siberix.Report.Report()
            ' PDF logs its own errors and does not rethrow, so Publish still runs and a file is
            ' written even when part of the document failed to build.
            PDF(DBData, DBsys, ReportPDF, TestataFattura, Intestatario)
            ' Any failure while writing the file goes to the Catch below, and the caller then
            ' receives an empty string instead of a path.
            ReportPDF.Publish(Path, FileFormat.PDF)

            ' Closing on the success path here and again in Finally is harmless, because Finally
            ' only closes a connection whose State is not Closed.
            DBData.Close()
            DBsys.Close()
            ' The caller receives the CryptData form of the path, not the plain file path.
            Return Utility.CryptData(Path)
        Catch ex As Exception
            ' The exception is logged under the login user; the caller sees only the empty return
            ' value.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs on both success and failure, so a connection opened before an exception is
            ' never left open by this method.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Public entry that fills an existing report with one invoice. The caller must pass open
    ''' connections and an already loaded header and holder. It sets Language, adds one A4 portrait
    ''' section and then adds header, footer and body in that order; errors are logged, not
    ''' rethrown, so a partly filled report stays with the caller.
    ''' </summary>
    Public Sub PDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Recupero Lingua
            '-------------------
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                ' Any holder country code other than 0 or 82 selects the English dictionary; 0 and
                ' 82 select Italian. Since Language is a field, this choice stays in force for
                ' every builder called afterwards and for later calls on the same instance until
                ' PDF runs again.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If


            ' Creo la Sezione
            '----------------------
            Dim Sec As Siberix.Report.Section.ISection = Report.AddSection()
            Sec.PageSize = Siberix.Report.PageSizes.A4
            Sec.PageOrientation = Siberix.Report.PageOrientation.Portrait

            'Header
            '---------
            Dim r As New PWKernel.Report(Login)
            r.WELDAREL_Header_V(Sec, DBsys, "")


            'Footer
            '-----------
            PDF_Footer(Sec, TestataFattura, Intestatario)

            'Body
            '----------
            'definisco il container che conterrà la parte principale della stampa
            Dim ContainerDati As Siberix.Report.IContainer = Sec.AddContainer("ContainerDati")

            ' The body is placed inside a container named ContainerDati; PDF_Body receives the
            ' same connections, header and holder so that every builder below works from one
            ' consistent set of data.
            PDF_Body(DBData, DBsys, ContainerDati, TestataFattura, Intestatario)
        Catch ex As Exception
            ' Errors from the setup steps above are logged here; errors inside the footer and body
            ' builders are already caught and logged inside those methods.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Footer(ByRef Section As ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Adds a footer of height 40 that repeats on every page, holding a fixed 575-wide table
        ' with an optional notice row, and sets page numbering on the section. Everything uses the
        ' 8-point Carattere style.
        Try
            Dim MyStyle As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim MyFooter As Siberix.Report.Section.IFooter = Section.AddFooter
            MyFooter.Repeat = True
            MyFooter.Height = 40
            ' The table starts with no rows; when the condition below is false the footer keeps an
            ' empty table and only the page numbers appear.
            Dim TableFooter As Siberix.Report.Table.ITable = MyFooter.AddTable(10, 0)
            TableFooter.Width = New Siberix.Report.FixedWidth(575)


            ' DataFattura is an integer in yyyyMMdd form, so a plain numeric comparison orders
            ' dates correctly. The notice prints only when both tests hold: an invoice for a
            ' holder with country code 82 dated before the threshold gets no notice, and any other
            ' country never gets one.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                Dim Row As Siberix.Report.Table.IRow = TableFooter.AddRow()

                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(80)

                Dim Text As Siberix.Report.Text.IText = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text.Style = MyStyle
                ' The notice is a fixed text that does not go through Language, so it appears the
                ' same whichever dictionary was chosen.
                Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If


            'Settaggio pagina
            Dim PagNumbering As New Siberix.Report.Section.PageNumbering
            ' {0} is replaced by the current page and {1} by the page count, giving for example
            ' "Pagina 2 di 5"; like the notice, this template ignores Language.
            PagNumbering.Template = "Pagina {0} di {1}"
            PagNumbering.Style = MyStyle
            PagNumbering.OffsetY = -3
            PagNumbering.Continue = False
            ' With SkipFirst off the first page also carries its number.
            PagNumbering.SkipFirst = False
            Section.PageNumbering = PagNumbering

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Creates the main table at full container width with 20-unit spacing above and on both
        ' sides and 5 below, then adds the data row and afterwards the totals row. The order
        ' matters because both are rows of this same table, so the totals come after the data only
        ' because they are added second.
        Try
            'Definisco la tabella centrale
            '------------------------------
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            ' Relative width 100 makes the table span the whole container rather than a fixed
            ' number of units.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            Dim ListaImponibili As System.Collections.Hashtable = New System.Collections.Hashtable

            'Dati
            '-----
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

            'Totali
            '------
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'DATI
    '-----
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Adds one row to the main table whose single cell holds TableDati. The causal record is
        ' loaded once here and passed to the header and line builders, because it decides the
        ' document title and whether line amounts are printed as zero.
        Try
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell

            'Definisco tabella principale dati
            Dim TableDati As Siberix.Report.Table.ITable = Cell.AddTable
            ' Zero spacing lets the header block and the lines table sit flush against each other
            ' inside the cell.
            TableDati.Spacings.All = 0

            'Carico tipo causale
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' A blank causal code means the lookup failed; throwing skips both the header and the
            ' lines, so this row stays empty while PDF_Body still goes on to draw the totals.
            If If(ObjCausale.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            End If

            'Dati Intestazione
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableDati, TestataFattura, Intestatario, ObjCausale)

            'Dati Righe Documento
            PDF_Body_Dati_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili, ObjCausale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'DATI INTESTAZIONI 
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        ' Builds the repeating header of TableDati: a left block with title, number and date, a
        ' right block with holder and delivery addresses, and a lower grid with customer code,
        ' causal, payment terms, bank, VAT number and tax code. The relative widths in each nested
        ' row add up to 100: 40 and 60, 50 and 50, 20, 20 and 60, then 66, 17 and 17.
        Try
            'Dimensioni Carattere
            Dim StyleGrassettoGrande As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleGrassettoPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleSuperPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            'Definisco il contenetuto del'Header della tabella ripetendolo ogni volta che andra a capo nella tabella.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat prints this whole block again at the top of every page the table runs onto,
            ' so document and customer data stay visible on each page of a long invoice.
            Header.Repeat = True



            '------------------------------------------
            'DATI INTESTAZIONE
            '-----------------------------------------
            Dim CellDatiPrincipale As Siberix.Report.Table.ICell = Header.AddCell

            ' This first nested table sets the top band of the header: document data on the left
            ' and addresses on the right, side by side in one row.
            Dim TableDatiPrincipale As Siberix.Report.Table.ITable = CellDatiPrincipale.AddTable
            Dim RowDatiPrincipale As Siberix.Report.Table.IRow = TableDatiPrincipale.AddRow

            'DATI FATTURA
            '------------
            'DESCRIZIONE + VALORI DOCUMENTO

            Dim CellDescDocumento As Siberix.Report.Table.ICell = RowDatiPrincipale.AddCell
            ' The document block takes 40 of the 100 relative width; the address block added later
            ' takes the remaining 60.
            CellDescDocumento.Width = New Siberix.Report.RelativeWidth(40)
            CellDescDocumento.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TableDesc As Siberix.Report.Table.ITable = CellDescDocumento.AddTable
            Dim RowDesc As Siberix.Report.Table.IRow = TableDesc.AddRow
            Dim CellDesc As Siberix.Report.Table.ICell = RowDesc.AddCell
            CellDesc.Width = New Siberix.Report.RelativeWidth(100)
            CellDesc.Paddings.Left = 3
            Dim TextDesc As Siberix.Report.Text.IText = CellDesc.AddText
            TextDesc.Spacings.Bottom = 3
            TextDesc.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextDesc.Style = StyleGrassettoGrande
            ' Title rule: a credit-note causal always prints the fixed text NOTA ACCREDITO and is
            ' checked before the pre-invoice flag; otherwise the pre-invoice or invoice label
            ' comes from Language, falling back to its key.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                TextDesc.AddContent("NOTA ACCREDITO")
            Else
                If TestataFattura.PreFattura = True Then
                    If Language.ContainsKey("jalvevio_prefatturavendita") Then
                        TextDesc.AddContent(Language.Item("jalvevio_prefatturavendita"))
                    Else
                        TextDesc.AddContent("jalvevio_prefatturavendita")
                    End If
                Else
                    If Language.ContainsKey("jalvevio_fatturavendita") Then
                        TextDesc.AddContent(Language.Item("jalvevio_fatturavendita"))
                    Else
                        TextDesc.AddContent("jalvevio_fatturavendita")
                    End If
                End If
            End If

            ' Caption row with two half-width cells: the first has left, right and top borders and
            ' the second only a top border, so the right border of the first acts as the divider
            ' between number and date.
            RowDesc = TableDesc.AddRow
            CellDesc = RowDesc.AddCell
            CellDesc.Paddings.Vertical = 2
            CellDesc.Paddings.Horizontal = 3
            CellDesc.Width = New Siberix.Report.RelativeWidth(50)
            CellDesc.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDesc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDesc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TextDesc = CellDesc.AddText
            TextDesc.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextDesc.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_numerofattura") Then
                TextDesc.AddContent(Language.Item("jalvevio_numerofattura"))
            Else
                TextDesc.AddContent("jalvevio_numerofattura")
            End If
            CellDesc = RowDesc.AddCell
            CellDesc.Paddings.Vertical = 2
            CellDesc.Paddings.Horizontal = 3
            CellDesc.Width = New Siberix.Report.RelativeWidth(50)
            CellDesc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TextDesc = CellDesc.AddText
            TextDesc.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextDesc.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_datafattura") Then
                TextDesc.AddContent(Language.Item("jalvevio_datafattura"))
            Else
                TextDesc.AddContent("jalvevio_datafattura")
            End If

            ' The value row repeats the caption widths so each value sits under its caption; only
            ' side borders are drawn here, so the box is left open at the bottom.
            RowDesc = TableDesc.AddRow
            CellDesc = RowDesc.AddCell
            CellDesc.Paddings.Vertical = 2
            CellDesc.Paddings.Horizontal = 3
            CellDesc.Width = New Siberix.Report.RelativeWidth(50)
            CellDesc.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDesc.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TextDesc = CellDesc.AddText
            TextDesc.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextDesc.Style = StyleBase
            ' The invoice number is printed exactly as stored, with no formatting.
            TextDesc.AddContent(TestataFattura.NumeroFattura)
            CellDesc = RowDesc.AddCell
            CellDesc.Paddings.Vertical = 2
            CellDesc.Paddings.Horizontal = 3
            CellDesc.Width = New Siberix.Report.RelativeWidth(50)
            TextDesc = CellDesc.AddText
            TextDesc.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextDesc.Style = StyleBase
            ' IsDate guards ParseExact, which would throw on a value that is not a valid yyyyMMdd
            ' date and end this whole header block; a valid value is rewritten with day first,
            ' month second and a four-digit year, separated by slashes.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TextDesc.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TextDesc.AddContent(" ")
            End If


            'DATI INTESTATARIO
            '-----------------
            CellDescDocumento = RowDatiPrincipale.AddCell
            ' The address block takes 60 of the width and holds a two-by-two grid: captions on the
            ' first row, holder and delivery addresses on the second.
            CellDescDocumento.Width = New Siberix.Report.RelativeWidth(60)

            TableDesc = CellDescDocumento.AddTable

            'INTESTATARIO + INDIRIZZO SPEDIZIONE
            RowDesc = TableDesc.AddRow

            'INTESTATARIO
            Dim CellElementi As Siberix.Report.Table.ICell = RowDesc.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' Holder and delivery cells take 50 each, so the two addresses get equal width.
            CellElementi.Width = New Siberix.Report.RelativeWidth(50)

            Dim Descrizione As Siberix.Report.Text.IText = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_intestatario") Then
                Descrizione.AddContent(Language.Item("jalvevio_intestatario"))
            Else
                Descrizione.AddContent("jalvevio_intestatario")
            End If

            'INDIRIZZO SPEDIZIONE
            Dim CellIndirizzo As Siberix.Report.Table.ICell = RowDesc.AddCell
            CellIndirizzo.Paddings.Vertical = 2
            CellIndirizzo.Paddings.Horizontal = 3

            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50)
            Descrizione = CellIndirizzo.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            ' This caption uses a key with a different prefix from its neighbours but the same
            ' lookup-or-key fallback.
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                Descrizione.AddContent(Language.Item("htpdoc_indirizzospedizione"))
            Else
                Descrizione.AddContent("htpdoc_indirizzospedizione")
            End If

            'DATI INTESTATARIO
            '-----------------
            RowDesc = TableDesc.AddRow

            'INTESTATARIO
            CellElementi = RowDesc.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 5

            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Width = New Siberix.Report.RelativeWidth(50)
            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase

            ' Only the first address of the holder is used. An empty address list makes this index
            ' throw, which ends the header block here and leaves every cell after this one
            ' unbuilt.
            Dim IndirizzoIntestatario As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(Intestatario.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
            ' The address is built as four lines: business name; street and house number joined by
            ' ", "; postcode, place and province separated by spaces; and the country description.
            Dim Indirizzo As String = Intestatario.RagioneSociale & Environment.NewLine & IndirizzoIntestatario.Via & ", " & IndirizzoIntestatario.Civico 'codice CAP, Città
            Indirizzo = Indirizzo & Environment.NewLine & IndirizzoIntestatario.CAP & " " & IndirizzoIntestatario.Localita & " " & IndirizzoIntestatario.Provincia
            ' The country code is looked up in an_nazioni for its DESCRIZIONE; appending an empty
            ' string turns a Nothing result into an empty last line instead of an error.
            Indirizzo = Indirizzo & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoIntestatario.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString()

            Descrizione.AddContent(Indirizzo)

            'INDIRIZZO SPEDIZIONE
            CellIndirizzo = RowDesc.AddCell
            CellIndirizzo.Paddings.Vertical = 2
            CellIndirizzo.Paddings.Horizontal = 5

            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50)
            Descrizione = CellIndirizzo.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase

            'Verifico se esiste un indirizzo di spedizione differente dalla'indirizzo predefinito dell'intestatario
            If TestataFattura.IndirizzoClieSped > 0 Then
                ' A delivery address key above zero means the invoice names its own delivery
                ' address; it is loaded by key alone, without passing a connection, and printed
                ' under the holder's business name. A key of zero or less leaves the cell with a
                ' single space.
                Dim IndirizzoSpedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim Spedizione As String = Intestatario.RagioneSociale & Environment.NewLine & IndirizzoSpedizione.Via & ", " & IndirizzoSpedizione.Civico
                Spedizione = Spedizione & Environment.NewLine & IndirizzoSpedizione.CAP & " " & IndirizzoSpedizione.Localita & " " & IndirizzoSpedizione.Provincia
                Spedizione = Spedizione & Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString()
                Descrizione.AddContent(Spedizione)
            Else
                ' A single space is added so the cell still receives text when there is no
                ' delivery address.
                Descrizione.AddContent(" ")
            End If

            '-- TABELLA SOTTOSTANTE DI DATI DELL'ELEMENTO
            TableDatiPrincipale = CellDatiPrincipale.AddTable
            RowDatiPrincipale = TableDatiPrincipale.AddRow

            'CODICE ELEMENTO + CAUSALE DOC
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            ' Customer code and causal take 20 each and the payment terms 60, matching the value
            ' row below so captions and values line up.
            CellElementi.Width = New Siberix.Report.RelativeWidth(20)

            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            ' Captions in this grid use the 5-point style like those in the band above, with the
            ' same lookup-or-key fallback.
            If Language.ContainsKey("jalvevio_cliente") Then
                Descrizione.AddContent(Language.Item("jalvevio_cliente"))
            Else
                Descrizione.AddContent("jalvevio_cliente")
            End If

            'CODICE CAUSALE DOC
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Width = New Siberix.Report.RelativeWidth(20)

            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_causale") Then
                Descrizione.AddContent(Language.Item("jalvevio_causale"))
            Else
                Descrizione.AddContent("jalvevio_causale")
            End If

            'CODICE E DESCRIZ MOD PAGAM
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Width = New Siberix.Report.RelativeWidth(60)

            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_modalitapagamento") Then
                Descrizione.AddContent(Language.Item("jalvevio_modalitapagamento"))
            Else
                Descrizione.AddContent("jalvevio_modalitapagamento")
            End If


            'CODICE + CAUSALE + MODPAGAM
            RowDatiPrincipale = TableDatiPrincipale.AddRow

            'CODICE ELEMENTO 
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(20)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase

            ' The customer cell shows the original holder code stored on the invoice header, not
            ' the code of the loaded record.
            Descrizione.AddContent(TestataFattura.IntestatarioOriginale)


            'DESCR CAUSALE
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(20)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase

            ' The causal description comes from CalcolaDescrizioneInLingua in the holder's own
            ' language code, which is separate from the en/it choice made for labels; a blank
            ' causal code prints nothing and a Nothing result prints an empty string.
            If If(TestataFattura.Causale, "").Trim <> "" Then
                Descrizione.AddContent(If(FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True), "").ToString)
            End If


            'DESCR MOD PAGAM
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(60)

            'bordo grigio
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            'dati
            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase
            'prendo desc modalita pagamento
            If If(TestataFattura.ModalitaPagamento, "").Trim <> "" Then
                ' The payment-terms description follows the same per-holder language rule as the
                ' causal; a blank payment code prints a single space instead.
                Descrizione.AddContent(If(FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True), "").ToString)
            Else
                Descrizione.AddContent(" ")
            End If

            '-- INTESTAZIONE TABELLA CON DATI ELEMENTO
            'labels: Banca, Partita IVA , Codice Fiscale
            RowDatiPrincipale = TableDatiPrincipale.AddRow
            ' Bank caption row: the bank gets 66 of the width and the VAT number and tax code 17
            ' each, the same split as the value row below.
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(66)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("weldarel_banca") Then
                Descrizione.AddContent(Language.Item("weldarel_banca"))
            Else
                Descrizione.AddContent("weldarel_banca")
            End If

            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(17)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_partitaiva") Then
                Descrizione.AddContent(Language.Item("jalvevio_partitaiva"))
            Else
                Descrizione.AddContent("jalvevio_partitaiva")
            End If

            'label: Codice Fiscale
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            'dimensiono la cella
            CellElementi.Width = New Siberix.Report.RelativeWidth(17)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleSuperPiccolo
            If Language.ContainsKey("jalvevio_codicefiscale") Then
                Descrizione.AddContent(Language.Item("jalvevio_codicefiscale"))
            Else
                Descrizione.AddContent("jalvevio_codicefiscale")
            End If

            'Valori: Banca, Partita IVA, Codice Fiscale
            RowDatiPrincipale = TableDatiPrincipale.AddRow
            ' The value row closes the grid with bottom borders, so the header block ends with a
            ' complete frame.
            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Width = New Siberix.Report.RelativeWidth(66)
            CellElementi.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase

            'IBAN e banca
            If TestataFattura.BancaAppoggio <> "" Then
                ' A bank is printed only when the invoice names one. It is read through the system
                ' connection, and an empty bank code from the lookup throws, which leaves the VAT
                ' number and tax code cells unbuilt for this print.
                Dim BancaApp As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)
                If BancaApp.CodiceBanca = "" Then
                    Throw New Exception("er_prelevabancaappoggio")
                End If
                ' The text follows the pattern "IBAN: <iban> - BANCA: <description>" on a single
                ' line.
                Descrizione.AddContent("IBAN: " & BancaApp.Iban & " - BANCA: " & BancaApp.Descrizione)
            End If

            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Width = New Siberix.Report.RelativeWidth(17)
            CellElementi.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleBase
            ' A VAT number that is empty or the text "0" prints a single space instead; because
            ' ToString is called on the value, a Nothing value throws here and ends the header
            ' block.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                Descrizione.AddContent(Intestatario.PartitaIVA)
            Else
                Descrizione.AddContent(" ")
            End If

            CellElementi = RowDatiPrincipale.AddCell
            CellElementi.Paddings.Vertical = 2
            CellElementi.Paddings.Horizontal = 3

            CellElementi.Width = New Siberix.Report.RelativeWidth(17)
            CellElementi.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellElementi.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Descrizione = CellElementi.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleBase
            ' Same rule as the VAT number: empty or "0" prints a space, and the tax code cell
            ' closes the right edge of the frame.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                Descrizione.AddContent(Intestatario.CodiceFiscale)
            Else
                Descrizione.AddContent(" ")
            End If
        Catch ex As Exception
            ' Any exception in the header is logged here, and the lines table is still built
            ' afterwards by PDF_Body_Dati.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'SEZIONE CENTRALE
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As System.Collections.Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Adds a row to TableDati holding the lines table and fills it in a fixed order: column
        ' titles as its repeating header, body rows, the page-break divider and a closing spacer
        ' row. The seven columns use relative widths 50, 5, 10, 10, 10, 10 and 5, which add to
        ' 100; every row builder below repeats this pattern so the columns line up.
        Try
            'Recupero l'header che conterra i titoli della tabella
            '------------------------------------------------------
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell

            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            ' Vertical spacing 3 separates the lines table from the header block above, and the
            ' top border starts the grid.
            Table.Spacings.Vertical = 3
            Table.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'Intestazione sezione dettagli
            PDF_Body_Dati_RigheDoc_Header(Table)

            'Dettaglio Prodotti
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ListaImponibili, ObjCausale)

            'Divider per spazio di fitto
            PDF_Body_DatiDoc_Divider(DBData, Table, TestataFattura)


            ' Closing row with no text: its cells carry side and bottom borders so every column is
            ' closed at the bottom of the table.
            Row = Table.AddRow
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'Creazione Spazio fisso - allungatore
            Dim Gruppo As Siberix.Report.IGroup = Cell.AddGroup
            ' The stretcher in the first cell, with Clearance 80, is what lets this empty row
            ' extend the grid downward instead of ending right under the last printed line.
            Dim Allungatore As Siberix.Report.IStretcher = Gruppo.AddStretcher
            Allungatore.Clearance = 80

            ' The remaining six cells repeat the 5, 10, 10, 10, 10, 5 widths so the closing
            ' borders line up with the columns above.
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        ' Adds the seven column titles as the header of the lines table, on a light-gray
        ' background in 8-point bold; the widths must match the 50, 5, 10, 10, 10, 10, 5 pattern
        ' that every data row uses.
        Try
            'Dimensioni Carattere
            Dim StyleTitoli As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            'Colore
            Dim Rosa As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(System.Drawing.Color.LightGray))

            'TABELLA DELLA RIGA TITOLI
            '-------------------------
            'Definisco il contenetuto del'Header della Tabella dove il codice verra inserito in tutte le pagine successive a quella corrente.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat prints the titles again at the top of every page the lines table runs onto.
            Header.Repeat = True

            ' The whole title row lives in one header cell holding its own table, so its seven
            ' cells can have their own widths and background.
            Dim Cella As Siberix.Report.Table.ICell = Header.AddCell

            'COLONNE DEL TITOLO
            Dim Table As Siberix.Report.Table.ITable = Cella.AddTable
            Table.Spacings.All = 0

            'Prima colonna del titolo
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            'Assegno il colore
            Cell.Background.Brush = Rosa
            ' Every title cell gets the Rosa brush and bottom alignment, so titles of different
            ' heights all sit on the same baseline.
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim Descrizione As Siberix.Report.Text.IText = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleTitoli
            If Language.ContainsKey("jalvevio_articolo") Then
                Descrizione.AddContent(Language.Item("jalvevio_articolo"))
            Else
                Descrizione.AddContent("jalvevio_articolo")
            End If


            '2° Colonna 
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            ' The unit column uses the bare key um, unlike the prefixed keys of the other columns,
            ' but falls back to the key in the same way.
            If Language.ContainsKey("um") Then
                Descrizione.AddContent(Language.Item("um"))
            Else
                Descrizione.AddContent("um")
            End If

            '3° Colonna 
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            ' Quantity, price, discounts, net amount and VAT titles are centred, while the article
            ' title is left-aligned to match its column's text.
            If Language.ContainsKey("jalvevio_quantordine") Then
                Descrizione.AddContent(Language.Item("jalvevio_quantordine"))
            Else
                Descrizione.AddContent("jalvevio_quantordine")
            End If


            '4° Colonna 
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            If Language.ContainsKey("jalvevio_prezzo") Then
                Descrizione.AddContent(Language.Item("jalvevio_prezzo"))
            Else
                Descrizione.AddContent("jalvevio_prezzo")
            End If

            '5° Colonna 
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            If Language.ContainsKey("jalvevio_sconti") Then
                Descrizione.AddContent(Language.Item("jalvevio_sconti"))
            Else
                Descrizione.AddContent("jalvevio_sconti")
            End If

            '6° Colonna
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            If Language.ContainsKey("jalvevio_importonetto") Then
                Descrizione.AddContent(Language.Item("jalvevio_importonetto"))
            Else
                Descrizione.AddContent("jalvevio_importonetto")
            End If


            '7° Colonna 
            Cell = Row.AddCell
            Cell.Background.Brush = Rosa
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Descrizione = Cell.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Descrizione.Style = StyleTitoli
            If Language.ContainsKey("jalvevio_iva") Then
                Descrizione.AddContent(Language.Item("jalvevio_iva"))
            Else
                Descrizione.AddContent("jalvevio_iva")
            End If
            Header.Repeat = True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As System.Collections.Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Writes the body rows of the lines table in this order: header-position notes, each
        ' invoice line followed by its lot and note rows, bottom-position notes, one row per
        ' advance payment and an exemption row when there is one. Every row has seven cells with
        ' the shared widths so the vertical borders stay unbroken.
        Try
            Dim Fprodotti As PWKernel.FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'NOTE IN TESTA
            '--------------
            Dim ElencoNoteTestata As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Completa, PWKernel.FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' Header notes are loaded once and scanned twice: this pass prints those whose
            ' POSIZIONE is TESTATA and a later pass those whose POSIZIONE is FONDO, in both cases
            ' only when FATTURA equals "true".
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ElencoNoteTestata
                ' Appending an empty string turns an absent field into empty text, so Trim never
                ' runs on Nothing.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").Trim = "true" Then
                    'riga descrizione
                    Row = Table.AddRow
                    ' A note row puts the text in the first, 50-wide cell with left and right
                    ' borders.
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBase
                    Testo.AddContent(Nota.Nota)

                    ' The other six cells hold no text; they carry only borders and padding so the
                    ' column lines run through the note row.
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                End If
            Next


            ' Lines come from RecuperaRigheFatturaVendita in standard note mode; each RigaFattura
            ' also carries its own notes, which RigaDettagliata prints right after it.
            Dim ElencoRigheDoc As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Standard, "", "")

            ' Each line produces one seven-cell row, followed by any lot and note rows added by
            ' RigaDettagliata.
            For Each RigaDoc As PWKernel.FunzioniFattureVendita.RigaFattura In ElencoRigheDoc
                '---------------------
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBase
                ' Product and expense lines show "code - description"; non-managed, comment and
                ' article lines show only the description; any other kind leaves the text of the
                ' first cell empty because there is no Case Else.
                Select Case RigaDoc.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaSpesa
                        'Codice prodotto se prodotto
                        Testo.AddContent(RigaDoc.Prodotto & " - " & RigaDoc.DescrizioneProdotto)
                    ' These kinds print the description alone, since their text already stands
                    ' without a product code in front.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaNonGestita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo
                        'Stampa Diretta del commento.
                        'Non serve l'articolo come intestazione della descrizione in quanto va già inserito nel commento stesso.
                        Testo.AddContent(RigaDoc.DescrizioneProdotto)
                End Select

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                'UM
                If RigaDoc.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto OrElse RigaDoc.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Testo.Style = StyleBase
                    Testo.AddContent(RigaDoc.UnitaMisura)
                End If


                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                ' Quantity follows the same rule as the unit, formatted with N, for example 1234.5
                ' gives "1,234.50" in an English culture.
                If RigaDoc.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdotto OrElse RigaDoc.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaArticolo Then
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StyleBase
                    'QTA ORD
                    Testo.AddContent(RigaDoc.Quantita.ToString("N"))
                End If

                '---------------------
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                'PREZZO UNITARIO
                If RigaDoc.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' Price prints for every kind except comment lines, always with two decimals;
                    ' expense lines therefore show a price but no quantity.
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StyleBase
                    Testo.AddContent(RigaDoc.Prezzo.ToString("N2"))
                End If

                '----------------------------------------------------------------
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                'SCONTO
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleBase
                Dim StringaSconti As String = ""
                ' Non-zero discounts are joined with commas. For example, 10 and 5 give
                ' "10.00%,5.00%" in a culture that formats N with a point. A zero first discount
                ' with a non-zero second one starts the text with the second.
                If RigaDoc.Sconto1 <> 0 Then
                    StringaSconti = StringaSconti & RigaDoc.Sconto1.ToString("N") & "%"
                End If
                If RigaDoc.Sconto2 <> 0 Then
                    StringaSconti = StringaSconti & If(StringaSconti = "", "", ",") & RigaDoc.Sconto2.ToString("N") & "%"
                End If
                If RigaDoc.Sconto3 <> 0 Then
                    StringaSconti = StringaSconti & If(StringaSconti = "", "", ",") & RigaDoc.Sconto3.ToString("N") & "%"
                End If
                Testo.AddContent(StringaSconti)

                '----------------------------------------------------------------
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                'IMPONIBILE
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleBase
                ' Net amount rule: comment lines show nothing; when the causal inverts amount and
                ' tax, every other line shows zero; otherwise a gift line shows the omaggio label
                ' and the rest show VaTot rounded to two places. Decimal Math.Round rounds ties to
                ' even, so 12.345 becomes 12.34 while 12.355 becomes 12.36.
                If RigaDoc.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    If ObjCausale.InvertiImportoImposta = True Then
                        ' Rounding zero to two places just yields 0, which N prints as "0.00".
                        Testo.AddContent(Math.Round(0D, 2).ToString("N"))
                    Else
                        If RigaDoc.Omaggio = True Then
                            If Language.ContainsKey("omaggio") Then
                                Testo.AddContent(Language.Item("omaggio"))
                            Else
                                Testo.AddContent("omaggio")
                            End If
                        Else
                            Testo.AddContent(Math.Round(RigaDoc.VaTot, 2).ToString("N"))
                        End If
                    End If
                End If

                '----------------------------------------------------------------
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                'IVA
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleBase
                Dim tasso As String = ""
                ' VAT column: when the line has a code, its ESENZIONE field is read from
                ' an_assogiva; a non-blank result is printed in place of the code, otherwise the
                ' code itself is printed, and a line with no code prints empty text.
                If If(RigaDoc.CodiceIva, "").Trim <> "" Then
                    tasso = Utility.GetCodeValue(DBData, "an_assogiva", RigaDoc.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If
                If If(tasso, "").ToString.Trim <> "" Then
                    Testo.AddContent(tasso)
                Else
                    Testo.AddContent(RigaDoc.CodiceIva)
                End If

                'Dettagli riga documento
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaDoc)
            Next

            'Note di fondo
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ElencoNoteTestata
                ' Second pass over the same note list: only FONDO notes marked for the invoice,
                ' placed after all the lines.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").Trim = "true" Then
                    'riga descrizione
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBase
                    Testo.AddContent(Nota.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next


            'PRENDO GLI ACCONTI
            '--------------------------
            Dim Sql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Advances are read straight from dt_fatven_acco with the invoice key concatenated
            ' into the SQL text; each returned row produces one line below.
            Dim DbCommand As New OdbcCommand(Sql, DBData)
            Dim DbDataAdapter As New OdbcDataAdapter(DbCommand)
            Dim ObjDataSet As New DataTable
            ' Fill loads every column of the matching rows into a DataTable; no rows means no
            ' advance lines are added.
            DbDataAdapter.Fill(ObjDataSet)

            For Each Acconto As DataRow In ObjDataSet.Rows

                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBase
                ' DATA must be yyyyMMdd text and VALORE must parse as a decimal under the current
                ' culture; if either throws, the method stops here and the remaining advances and
                ' the exemption row are not drawn.
                Testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(Acconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Acconto("VALORE")).ToString("N"))

                '----------------------------------------------------------------
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            Next

            'RECUPERO I DATI DELL'ESENZIONE IVA
            Dim DatiEsenzione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione
            Dim ObjFunzioniElementi As New PWKernel.FunzioniElementi(Login)
            ' The exemption declaration is loaded only for a key above zero; otherwise the freshly
            ' created value is kept, and the row below is added only when its Codice is above
            ' zero.
            If TestataFattura.EsenzioneIva > 0 Then
                DatiEsenzione = ObjFunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            End If

            'STAMPO I DATI DELL'ESENZIONE IVA
            If DatiEsenzione.Codice > 0 Then
                ' The exemption row uses the same seven-cell layout, with the declaration's note
                ' as the only text.
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBase
                Testo.AddContent(DatiEsenzione.Nota)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        ' Adds, under one invoice line, a row with its distinct external lot codes and then one
        ' row per note marked for the invoice, all in 7-point italic. Lots are found through
        ' quality-control draws: first those tied to the originating delivery-note line and, only
        ' when none are found, those tied to the invoice line itself.
        Try
            Dim StyleBaseRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim FunzCQ As New PWKernel.FunzioniControlloQualita(Login)
            Dim ArrayPrelievi As ArrayList = New ArrayList
            ' A line with no delivery-note key keeps the empty list created above, so it goes
            ' straight to the invoice-line lookup.
            If RigaFattura.ChiaveRigaDDT > 0 Then
                ArrayPrelievi = FunzCQ.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, RigaFattura.ChiaveRigaDDT, RigaFattura.Magazzino, 0)
                ' A Nothing result counts as a failed lookup and throws; the exception is caught
                ' in this method, so only this line loses its lot and note rows and the caller
                ' moves on to the next line.
                If ArrayPrelievi Is Nothing Then
                    Throw New Exception("er_RecuperaPrelievi_DDT_" & RigaFattura.ChiaveRigaDDT)
                End If
            End If
            ' Runs when the delivery-note lookup was skipped or came back empty; a non-empty
            ' delivery-note result takes priority and this lookup is not made.
            If ArrayPrelievi.Count = 0 Then
                ArrayPrelievi = FunzCQ.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.RigaFatturaVendita, RigaFattura.Chiave, RigaFattura.Magazzino, 0)
                If ArrayPrelievi Is Nothing Then
                    Throw New Exception("er_RecuperaPrelievi_FAT_" & RigaFattura.ChiaveRigaDDT)
                End If
            End If

            Dim StringaLotti As New List(Of String)
            If ArrayPrelievi.Count > 0 Then
                Dim ElTestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = Nothing
                For Each ElPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ArrayPrelievi
                    ' Each draw's lot header is loaded; a key of zero or less throws and drops the
                    ' lot and note rows for this line.
                    ElTestataLotto = FunzCQ.RecuperaTestataLotto(DBData, ElPrelievo.ChiaveTestataLotto)
                    If ElTestataLotto.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataLotto_" & ElPrelievo.ChiaveTestataLotto)
                    End If
                    ' Duplicates are skipped and order follows first appearance, so draws from
                    ' lots A, B, A give A, B.
                    If StringaLotti.Contains(ElTestataLotto.LottoEsterno) = False Then
                        StringaLotti.Add(ElTestataLotto.LottoEsterno)
                    End If
                Next
            End If

            ' Blank codes are filtered out before joining with ", ", so a line whose draws all
            ' have empty external lots prints no lot row at all.
            Dim StringaAggiuntivaLotto As String = String.Join(", ", StringaLotti.Where(Function(s) s.IsNotEmpty).ToArray)



            If StringaAggiuntivaLotto.IsNotEmpty Then
                Dim Row As Siberix.Report.Table.IRow
                Dim Cell As Siberix.Report.Table.ICell
                Dim Testo As Siberix.Report.Text.IText


                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                ' A left padding of 8 instead of 3 indents detail rows under their parent line.
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBaseRiga
                ' AddRichContent is used here instead of AddContent; the label seriali is looked
                ' up in Language with the key as fallback and followed by ": " and the lot list.
                Testo.AddRichContent(If(Language.ContainsKey("seriali"), Language("seriali"), "seriali") & ": " & StringaAggiuntivaLotto)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            End If

            'NOTE RIGA
            '---------
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' A note prints when RIPORTASUFATTURA reads "true" in any letter case and its type
                ' differs from RiportaDDT. Prefixing "0" turns an absent TIPONOTA into "0" and a
                ' value such as "2" into "02", which VB's loose comparison with the numeric enum
                ' still reads as 2.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.RiportaDDT Then


                    Dim Row As Siberix.Report.Table.IRow
                    Dim Cell As Siberix.Report.Table.ICell
                    Dim Testo As Siberix.Report.Text.IText


                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Right = 3
                    Cell.Paddings.Left = 8
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBaseRiga
                    ' Note rows share the indent and italic style of the lot row so they read as
                    ' details of the line above.
                    Testo.AddRichContent(Nota.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        ' Lists the first-level components of a line's product from the bill of materials, looked
        ' up with the invoice date, the holder code and a base quantity of 1: a caption row first,
        ' then one indented row per component with code, description, unit and quantity.
        Try
            Dim StyleBaseRiga As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim FunzProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim FunzDibaBase As New PWKernel.FunzioniDistintaBase(Login)
            Dim ArrayFigli As ArrayList = FunzDibaBase.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1D, False)
            ' The compostoda caption row is added only when there is at least one component.
            If ArrayFigli.Count > 0 Then
                Dim Row As Siberix.Report.Table.IRow
                Dim Cell As Siberix.Report.Table.ICell
                Dim Testo As Siberix.Report.Text.IText

                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBaseRiga
                If Language.ContainsKey("compostoda") Then
                    Testo.AddContent(Language.Item("compostoda"))
                Else
                    Testo.AddContent("compostoda")
                End If

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            End If
            For Each ElDiBa As PWKernel.FunzioniDistintaBase.DistintaBase In ArrayFigli
                Dim StringaDescrizione As String = ""
                ' Each component's product record supplies its description and unit of measure.
                Dim ElProdotto As PWKernel.FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBData, ElDiBa.Codice, True, True)
                StringaDescrizione = ElProdotto.Descrizione

                '---------------------
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                Dim Testo As Siberix.Report.Text.IText = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleBaseRiga
                Testo.AddContent(ElDiBa.Codice.ToString & " - " & StringaDescrizione)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                'UM
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleBaseRiga
                Testo.AddContent(ElProdotto.UnitaMisura)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                'QTA ORD
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleBaseRiga
                ' Quantity is the component coefficient times the invoiced quantity with two
                ' decimals; a coefficient of 2.5 for 4 invoiced units prints "10.00".
                Testo.AddContent(Decimal.Parse(ElDiBa.Coefficiente * RigaFattura.Quantita).ToString("N2"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'DIVIDER
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' Sets the divider of the lines table: a band 20 high with a top border and a centred
        ' fixed text, which does not go through Language.
        Try
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The divider belongs to the table passed in, so only the lines table gets it; the
            ' header table above has none.
            Dim MyDivider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            MyDivider.Height = New Siberix.Report.FixedHeight(20)
            MyDivider.Inner = True


            'Tabella dovre lavorare
            Dim Cell As Siberix.Report.Table.ICell = MyDivider.AddCell
            ' The divider's cell holds its own table with no spacing or padding, so the text and
            ' border sit at the band's edges.
            Dim TableDivider As Siberix.Report.Table.ITable = Cell.AddTable
            TableDivider.Spacings.All = 0
            TableDivider.Paddings.All = 0


            'RIGA INTESTAZIONE 
            Dim Row As Siberix.Report.Table.IRow = TableDivider.AddRow
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim Testo As Siberix.Report.Text.IText = Cell.AddText
            Testo.Style = Style
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'FOOTER
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Only delegates to the totals builder; errors there are already logged inside it, so this
        ' Catch sees only errors raised before the call.
        Try
            Dim StyleGrassettoSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            'TOTALI FATTURA
            '-------------
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Adds the main table's last row, fixed at height 100, with three parts left to right:
        ' payment schedule at width 30, VAT summary at 40 and totals at 30. The schedule comes
        ' from the first non-empty of three sources: saved invoice instalments, the ledger's due
        ' dates for the invoice, or a calculation from the payment terms. A header key of zero or
        ' less skips the schedule and replaces the totals with two blank cells.
        Try
            Dim StyleGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleGrassettoSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StyleSuperPiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 5), Siberix.Graphics.Brushes.Black)
            'tabella totale
            Dim RowTotale As Siberix.Report.Table.IRow = Table.AddRow
            RowTotale.Height = New Siberix.Report.FixedHeight(100)

            Dim CellTotale As Siberix.Report.Table.ICell

            'stampo cella sotto IVA
            '--------------------------
            Dim TotImposte As Decimal = 0
            If ElencoImponibili IsNot Nothing Then
                For Each Lista In ElencoImponibili

                    Dim StringaDescrizione As String = ""
                    Dim tassoIva As String = Utility.GetCodeValue(DBData, "an_assogiva", Lista.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    If If(tassoIva, "").Trim <> "" Then
                        StringaDescrizione = Lista.key.ToString & " - " & tassoIva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Lista.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString()
                    Else
                        StringaDescrizione = Lista.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Lista.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString()
                    End If

                    Dim Imponibile As Decimal = Lista.value
                    Dim TassoImposta As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Lista.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                    Dim Imposta As Decimal = Math.Round((Imponibile / 100) * TassoImposta, 2, MidpointRounding.AwayFromZero)
                    TotImposte += Imposta

                    Dim DatiRiga As New DescIvaImponibileImposto
                    DatiRiga.Desc = StringaDescrizione
                    DatiRiga.Imponibile = Imponibile
                    DatiRiga.Imposta = Imposta
                Next
            End If

            'CELLA SINISTRA SCADENZE E RATE
            '----------------------------
            CellTotale = RowTotale.AddCell
            ' The schedule cell takes 30 of the row width and is framed on top, left and bottom;
            ' the VAT cell beside it draws the border between them.
            CellTotale.Width = New Siberix.Report.RelativeWidth(30)
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTotale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' The schedule is a two-column table: due date and amount at 50 each, starting with a
            ' caption row.
            Dim TableDettaglioScadenze As Siberix.Report.Table.ITable = CellTotale.AddTable()
            Dim RowScadenze As Siberix.Report.Table.IRow = TableDettaglioScadenze.AddRow()

            Dim CellaScadenza As Siberix.Report.Table.ICell = RowScadenze.AddCell()

            CellaScadenza.Paddings.Vertical = 1
            CellaScadenza.Paddings.Horizontal = 1
            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

            Dim Descrizione As Siberix.Report.Text.IText = CellaScadenza.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase
            ' Both captions use keys with the germ_ prefix and fall back to the key like the other
            ' labels.
            If Language.ContainsKey("germ_scadenze") Then
                Descrizione.AddContent(Language.Item("germ_scadenze"))
            Else
                Descrizione.AddContent("germ_scadenze")
            End If

            CellaScadenza = RowScadenze.AddCell()

            CellaScadenza.Paddings.Vertical = 1
            CellaScadenza.Paddings.Horizontal = 1
            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

            Descrizione = CellaScadenza.AddText
            Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Descrizione.Style = StyleBase
            If Language.ContainsKey("germ_importoscadenza") Then
                Descrizione.AddContent(Language.Item("germ_importoscadenza"))
            Else
                Descrizione.AddContent("germ_importoscadenza")
            End If

            'Acquisizione delle scadenze dalla tabella scadenziario (dt_scad) attraverso il riferimento chiavefattura.
            Dim Continua As Integer = 1
            ' Schedule rows are looked up only for a real invoice key; otherwise the schedule
            ' shows just its captions.
            If TestataFattura.Chiave > 0 Then
                'prendo gli acconti e li sommo tra loro per togliere l'importo dall'eventuali rate
                Dim sql As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                ' Sums every advance for this invoice; the key is placed in quotes inside the SQL
                ' text.
                Dim DbCommand As New OdbcCommand(sql, DBData)
                Dim ObjScal As Object = DbCommand.ExecuteScalar()
                Dim TotAcconto As Decimal = 0
                ' SUM returns DBNull when there is no advance, leaving TotAcconto at zero;
                ' otherwise the scalar is converted to Decimal. TotAcconto is used only by the
                ' calculated fallback schedule.
                If ObjScal IsNot DBNull.Value Then TotAcconto = ObjScal


                Dim ArrayScadenze As System.Collections.ArrayList
                Dim ArrayRate As System.Collections.ArrayList

                ' Both lists are fetched up front, but only one is printed: saved instalments if
                ' any, else the ledger's entries, else a calculated schedule.
                ArrayScadenze = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente)
                ArrayRate = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                Dim ScadenzeFatturaVendita As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita
                Dim ScadenzeFattura As PWKernel.FunzioniScadenziari.Scadenza
                Dim RigaRata As PWKernel.FunzioniModalitaPagamento.Scadenza

                If ArrayRate IsNot Nothing AndAlso ArrayRate.Count > 0 Then
                    ' One row per saved instalment in list order, with date and amount at 50 each.
                    For Continua = 0 To ArrayRate.Count - 1
                        'aggiungo ogni scadenza una riga
                        RowScadenze = TableDettaglioScadenze.AddRow
                        ScadenzeFatturaVendita = ArrayRate(Continua)

                        'Cella della data di scadenza
                        '-----------------------------
                        CellaScadenza = RowScadenze.AddCell()
                        CellaScadenza.Paddings.Vertical = 1
                        CellaScadenza.Paddings.Horizontal = 1
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                        Dim ValoreText As Siberix.Report.Text.IText = CellaScadenza.AddText
                        ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ValoreText.Style = StyleBase
                        ' DataScadenza must be a valid yyyyMMdd value; ParseExact throwing here
                        ' ends the method, so neither the VAT summary nor the totals get drawn.
                        ValoreText.AddContent(Date.ParseExact(ScadenzeFatturaVendita.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        'Cella dell'importo della scadenza
                        '-----------------------------------
                        CellaScadenza = RowScadenze.AddCell()
                        CellaScadenza.Paddings.Vertical = 1
                        CellaScadenza.Paddings.Horizontal = 1
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                        ValoreText = CellaScadenza.AddText
                        ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ValoreText.Style = StyleBase
                        'moltiplico per il segno td del tipo documento
                        If ScadenzeFatturaVendita.Importo < 0 Then
                            ' Negative amounts print without their sign: -500 shows as "500.00" in
                            ' an English culture.
                            ValoreText.AddContent((ScadenzeFatturaVendita.Importo * (-1)).ToString("N"))
                        Else
                            ValoreText.AddContent(ScadenzeFatturaVendita.Importo.ToString("N"))
                        End If

                    Next
                ElseIf ArrayScadenze IsNot Nothing AndAlso ArrayScadenze.Count > 0 Then
                    'ALTRIMENTI rate dello scadenzario
                    For Continua = 0 To ArrayScadenze.Count - 1
                        'aggiungo ogni scadenza una riga
                        RowScadenze = TableDettaglioScadenze.AddRow
                        ' Ledger entries are drawn in the same two-column layout as saved
                        ' instalments.
                        ScadenzeFattura = ArrayScadenze(Continua)

                        'Cella della data di scadenza
                        '-----------------------------
                        CellaScadenza = RowScadenze.AddCell()
                        CellaScadenza.Paddings.Vertical = 1
                        CellaScadenza.Paddings.Horizontal = 1
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                        Dim ValoreText As Siberix.Report.Text.IText = CellaScadenza.AddText
                        ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ValoreText.Style = StyleBase
                        ' Both branches print the same date, so the sign of the amount does not
                        ' change the date cell.
                        If ScadenzeFattura.Importo < 0 Then
                            ValoreText.AddContent(Date.ParseExact(ScadenzeFattura.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            ValoreText.AddContent(Date.ParseExact(ScadenzeFattura.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If

                        'Cella dell'importo della scadenza
                        '-----------------------------------
                        CellaScadenza = RowScadenze.AddCell()
                        CellaScadenza.Paddings.Vertical = 1
                        CellaScadenza.Paddings.Horizontal = 1
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                        ValoreText = CellaScadenza.AddText
                        ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ValoreText.Style = StyleBase
                        'moltiplico per il segno td del tipo documento
                        If ScadenzeFattura.Importo < 0 Then
                            ' As with saved instalments, a negative ledger amount is printed as
                            ' its absolute value.
                            ValoreText.AddContent((ScadenzeFattura.Importo * (-1)).ToString("N"))
                        Else
                            ValoreText.AddContent(ScadenzeFattura.Importo.ToString("N"))
                        End If
                    Next
                Else
                    'Calcolo le scadenze dalla modalità di pagamento
                    ArrayScadenze = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotAcconto, TestataFattura.TotaleImposte, Intestatario.AttributiFinanziari, 0, 0)

                    ' The calculation uses the invoice date, the payment terms, the total less
                    ' advances, the header's tax total and the holder's financial attributes. For
                    ' example a total of 1000 with 200 in advances passes 800 as the amount.
                    If ArrayScadenze IsNot Nothing AndAlso ArrayScadenze.Count > 0 Then
                        For Continua = 0 To ArrayScadenze.Count - 1
                            'aggiungo ogni scadenza una riga
                            RowScadenze = TableDettaglioScadenze.AddRow
                            ' Each calculated instalment provides its own date, rate value and VAT
                            ' value.
                            RigaRata = ArrayScadenze(Continua)

                            'Cella della data di scadenza
                            '-----------------------------
                            CellaScadenza = RowScadenze.AddCell()
                            CellaScadenza.Paddings.Vertical = 1
                            CellaScadenza.Paddings.Horizontal = 1
                            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                            Dim ValoreText As Siberix.Report.Text.IText = CellaScadenza.AddText
                            ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            ValoreText.Style = StyleBase
                            ValoreText.AddContent(Date.ParseExact(RigaRata.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            'Cella dell'importo della scadenza
                            '-----------------------------------
                            CellaScadenza = RowScadenze.AddCell()
                            CellaScadenza.Paddings.Vertical = 1
                            CellaScadenza.Paddings.Horizontal = 1
                            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50)

                            ValoreText = CellaScadenza.AddText
                            ValoreText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            ValoreText.Style = StyleBase
                            ' Each calculated row shows rate plus VAT: a rate of 400 with VAT of
                            ' 88 prints "488.00".
                            ValoreText.AddContent((RigaRata.ValoreRata + RigaRata.ValoreIva).ToString("N"))
                        Next
                    End If
                End If
            End If

            'CALCOLO IVA
            '-------------
            CellTotale = RowTotale.AddCell
            ' The VAT cell is always drawn, even for a header key of zero or less; it reads its
            ' rows by that key and prints zero totals when none come back.
            StampaCellaIva(DBData, CellTotale, TestataFattura)

            'CELLA DESTRA TOTALI
            '---------------------
            If TestataFattura.Chiave > 0 Then
                CellTotale = RowTotale.AddCell
                StampaCellaTotale(CellTotale, TestataFattura)
            Else
                CellTotale = RowTotale.AddCell

                CellTotale.Width = New Siberix.Report.RelativeWidth(10)
                CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

                Descrizione = CellTotale.AddText
                Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
                '-------------------------------------------------------------------
                'NON STAMPO IL TOTALE FATTURA
                Descrizione.Style = StyleGrassetto
                ' A single space keeps the cell's text in place while no total is shown.
                Descrizione.AddContent(" ")

                CellTotale = RowTotale.AddCell

                CellTotale.Width = New Siberix.Report.RelativeWidth(15)
                CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

                Descrizione = CellTotale.AddText
                Descrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
                '-------------------------------------------------------------------
                'NON STAMPO IL TOTALE FATTURA
                Descrizione.Style = StyleGrassetto
                Descrizione.AddContent(" ")

            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' Draws the totals block: taxable total, tax total, a withholding row only when non-zero,
        ' the payment discount, a blank spacer and the grand total, each as label, currency and
        ' amount cells at widths 40, 15 and 45. Errors here are logged under the fixed user PWNET
        ' instead of the login user.
        Try
            Dim StyleGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleGrassettoSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StyleSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)

            ' The totals cell takes 30 of the row width and, unlike its neighbours, is framed on
            ' all four sides.
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            'bordo princiapale
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top


            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellTotale As Siberix.Report.Table.ICell = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(40)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Testo As Siberix.Report.Text.IText = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleSmall
            If Language.ContainsKey("germ_totaleimponibile") Then
                Testo.AddContent(Language.Item("germ_totaleimponibile"))
            Else
                ' When the key is absent the fallback text omits the germ_ prefix, unlike the
                ' pattern used elsewhere in this file.
                Testo.AddContent("totaleimponibile")
            End If
            Testo.AddContent(": ")
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(15)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            ' The currency is printed as stored on the invoice header, in its own right-aligned
            ' column next to each amount.
            Testo.AddContent(TestataFattura.Valuta)
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(45)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            Testo.AddContent(Decimal.Parse(TestataFattura.Totale).ToString("N2"))
            'IMPOSTE
            Row = Table.AddRow
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(40)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleSmall
            If Language.ContainsKey("germ_totaleimposta") Then
                Testo.AddContent(Language.Item("germ_totaleimposta"))
            Else
                Testo.AddContent("totaleimposta")
            End If
            Testo.AddContent(": ")

            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(15)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            Testo.AddContent(TestataFattura.Valuta)
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(45)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            Testo.AddContent(Decimal.Parse(TestataFattura.TotaleImposte).ToString("N2"))
            'RITENUTA
            If TestataFattura.TotRitenuta <> 0 Then
                ' This row is added only for a non-zero withholding, so otherwise the block has
                ' one row fewer.
                Row = Table.AddRow
                CellTotale = Row.AddCell
                CellTotale.Width = New Siberix.Report.RelativeWidth(40)
                CellTotale.Paddings.Vertical = 1
                CellTotale.Paddings.Horizontal = 1
                CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = CellTotale.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StyleSmall
                If Language.ContainsKey("germ_totaleritenute") Then
                    Testo.AddContent(Language.Item("germ_totaleritenute"))
                Else
                    Testo.AddContent("totaleritenute")
                End If
                Testo.AddContent(": ")

                CellTotale = Row.AddCell
                CellTotale.Width = New Siberix.Report.RelativeWidth(15)
                CellTotale.Paddings.Vertical = 1
                CellTotale.Paddings.Horizontal = 1
                CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = CellTotale.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleSmall
                Testo.AddContent(TestataFattura.Valuta)
                CellTotale = Row.AddCell
                CellTotale.Width = New Siberix.Report.RelativeWidth(45)
                CellTotale.Paddings.Vertical = 1
                CellTotale.Paddings.Horizontal = 1
                CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

                Testo = CellTotale.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StyleSmall
                Testo.AddContent(TestataFattura.TotRitenuta.ToString("N2"))
            End If

            'SCONTO PAGAMENTO
            Row = Table.AddRow
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(40)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleSmall
            If TestataFattura.vaScontoPag <> 0 Then
                If Language.ContainsKey("germ_scontopagamento") Then
                    Testo.AddContent(Language.Item("germ_scontopagamento"))
                Else
                    Testo.AddContent("scontopagamento")
                End If
                Testo.AddContent(": ")
            End If

            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(15)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            If TestataFattura.vaScontoPag <> 0 Then
                Testo.AddContent(TestataFattura.Valuta)
            End If
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(45)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleSmall
            If TestataFattura.vaScontoPag <> 0 Then
                ' A non-zero discount prints with a leading minus: 15 shows as "-15.00".
                Testo.AddContent("-" & Decimal.Parse(TestataFattura.vaScontoPag).ToString("N2"))
            End If


            'riga vuota
            Row = Table.AddRow
            ' A single space in one cell gives the blank spacer row its height before the grand
            ' total.
            CellTotale = Row.AddCell
            Testo = CellTotale.AddText
            Testo.Style = StyleSmall
            Testo.AddContent(" ")


            'riga totale
            Row = Table.AddRow
            ' The grand total row uses the bold 9-point style for label, currency and amount.
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(40)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleGrassetto
            If Language.ContainsKey("totale") Then
                Testo.AddContent(Language.Item("totale"))
            Else
                Testo.AddContent("totale")
            End If
            Testo.AddContent(": ")
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(15)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleGrassetto
            Testo.AddContent(TestataFattura.Valuta)
            CellTotale = Row.AddCell
            CellTotale.Width = New Siberix.Report.RelativeWidth(45)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = CellTotale.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            'Totale imponibile + totale imposte - sconto pagamento - ritenuta fiscale
            Testo.Style = StyleGrassetto
            ' Example: taxable 1000, taxes 220, payment discount 20 and no withholding give 1200,
            ' printed as "1,200.00" in an English culture.
            Testo.AddContent(Decimal.Parse((TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta)).ToString("N2"))

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub StampaCellaIva(ByRef DBdata As OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' Draws the VAT summary: a caption row, one row per VAT record from
        ' RecuperaListaCoGeImposteFat with code and description, taxable amount and tax, then
        ' blank filler rows and a totals row. The column widths 35, 28, 9 and 28 add to 100, and
        ' the 9-wide column is always blank.
        Try
            Dim StyleGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleGrassettoSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBase As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top


            ' The summary is a table nested inside the VAT cell so its four columns have their own
            ' widths.
            Dim TableIva As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowIva As Siberix.Report.Table.IRow = TableIva.AddRow
            Dim CellIva As Siberix.Report.Table.ICell = RowIva.AddCell

            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(35)
            Dim Testo As Siberix.Report.Text.IText = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StyleBase
            ' Captions use germ_ keys with the usual fallback to the key.
            If Language.ContainsKey("germ_iva") Then
                Testo.AddContent(Language.Item("germ_iva"))
            Else
                Testo.AddContent("germ_iva")
            End If

            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(28)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleBase
            If Language.ContainsKey("germ_imponibile") Then
                Testo.AddContent(Language.Item("germ_imponibile"))
            Else
                Testo.AddContent("germ_imponibile")
            End If

            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(9)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleBase
            Testo.AddContent(" ")

            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(28)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StyleBase
            If Language.ContainsKey("germ_imposta") Then
                Testo.AddContent(Language.Item("germ_imposta"))
            Else
                Testo.AddContent("germ_imposta")
            End If

            ' ContaRup counts the VAT rows printed, and TotIva and TotImp accumulate the tax and
            ' taxable amounts shown in the totals row.
            Dim ContaRup As Integer = 0
            Dim TotIva As Decimal = 0
            Dim TotImp As Decimal = 0

            Dim ArrayIva As System.Collections.ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBdata, TestataFattura.Chiave)
            ' An empty or Nothing list prints no VAT rows, and the totals row then shows zero for
            ' both sums.
            If ArrayIva IsNot Nothing AndAlso ArrayIva.Count > 0 Then
                For Each RigaIva As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ArrayIva
                    ContaRup = ContaRup + 1
                    RowIva = TableIva.AddRow

                    CellIva = RowIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(35)
                    Testo = CellIva.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBase
                    ' Each code is shown with its an_assogiva description; appending an empty
                    ' string turns a Nothing lookup into an empty description.
                    Testo.AddContent((RigaIva.CodIva & " - " & Utility.GetCodeValue(DBdata, "an_assogiva", RigaIva.CodIva, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())

                    CellIva = RowIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(28)
                    Testo = CellIva.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StyleBase
                    Testo.AddContent(RigaIva.Importo.ToString("N"))
                    ' The taxable total is summed from the printed rows, not taken from the
                    ' invoice header.
                    TotImp = TotImp + RigaIva.Importo

                    CellIva = RowIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(9)
                    Testo = CellIva.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBase
                    Testo.AddContent(" ")

                    CellIva = RowIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(28)
                    Testo = CellIva.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = StyleBase
                    Testo.AddContent(RigaIva.Imposta.ToString("N"))
                    ' The tax total is likewise the sum of the printed tax values.
                    TotIva = TotIva + RigaIva.Imposta
                Next
            End If

            'Stampo righe vuote per non stampare sotto i totali
            '-----------------------------------------
            If ContaRup < 3 Then
                ' Filler rows run from ContaRup up to 3 inclusive: zero VAT rows add 4 blanks, one
                ' adds 3 and two add 2; with three or more none are added, so the totals row sits
                ' lower in the cell when there are few codes.
                For I As Integer = ContaRup To 3

                    RowIva = TableIva.AddRow
                    CellIva = RowIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    ' A single cell at width 100 spans the whole filler row.
                    CellIva.Width = New Siberix.Report.RelativeWidth(100)
                    Testo = CellIva.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBase
                    Testo.AddContent(" ")
                Next
            End If

            'totali
            RowIva = TableIva.AddRow
            ' The totals row reuses the four-column widths so the sums line up under their
            ' columns.
            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(35)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = StyleBase
            If Language.ContainsKey("totale") Then
                Testo.AddContent(Language.Item("totale"))
            Else
                Testo.AddContent("totale")
            End If
            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(28)
            ' A black top border over the sum cells marks them as totals of the column above.
            CellIva.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleBase
            Testo.AddContent(TotImp.ToString("N"))

            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(9)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleBase
            Testo.AddContent(" ")

            CellIva = RowIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(28)
            CellIva.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Testo = CellIva.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = StyleBase
            Testo.AddContent(TotIva.ToString("N"))
        Catch ex As Exception
            ' As in the totals block, errors are logged under the fixed user PWNET.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Structure DescIvaImponibileImposto
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure
End Class
