' Renders one sales invoice or credit note into a PDF and returns its encrypted path. GeneraStampa
' opens the company and system ODBC connections, loads the invoice header and the holder, and
' picks the label dictionary. It then hands a new Siberix report to PDF, which adds the page
' header, the page footer, the body and a closing footer to a single A4 section. The body builder
' passes goods, value and discount totals, a piece count and a per-VAT-code taxable map by
' reference into the line listing, which fills them; the totals table is then built from those
' values. Language must be loaded by GeneraStampa before any PDF_ method runs. Errors in the main
' chain are rethrown up to GeneraStampa, which returns "", while most layout helpers only log
' their errors.
Imports System.Collections.Generic
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report

''' <summary>
''' Builds the PDF for one sales invoice or credit note. It reads header, lines, notes, delivery
''' notes, VAT codes, due dates and advance payments over ODBC, and lays them out with Siberix
''' Report Writer.
''' </summary>
Public Class Torravex_FatturaVendita
    ''' <summary>
    ''' Login supplies both connection strings, the user name passed with every logged error, and
    ''' the company code that filters the bank lookups. Utility and each PWKernel helper below are
    ''' built from it, so one instance always prints for a single login and company.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Utility is the common helper for parameters, dictionaries, code-to-description lookups, date
    ''' checks, path building, path encryption and error logging. It is created first in the
    ''' constructor because the PegasoWeb parameter read there already uses it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label texts keyed by lower-case names such as "tipodocumento" or "htpdoc_quantita". Every
    ''' read goes through ContainsKey before Item, so a missing key never throws; most values are
    ''' upper-cased when printed, while the hard-coded fallbacks are printed exactly as written.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Passed unchanged as the second argument of Utility.GetDictionary, together with the "it" or
    ''' "en" language code and "application"; it is not read anywhere else.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' The invoice, customer and product helpers are created once per instance and reused by every
    ''' call. Methods that need data receive the open company connection as an argument, except
    ''' PrelevaAnagraficaIndirizzo, which is called with the address key alone.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' The three decimal counts feed the "N" format strings. Quantity decimals also format the
    ''' piece count and the number of packages; value decimals format prices, amounts, weights,
    ''' composition values and totals; discount decimals format the line discounts and the payment
    ''' discount.
    ''' </summary>
    Private NumeroDecimaliQta As Integer
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliSconti As Integer

    ''' <summary>
    ''' Parameter map supplied by the caller. In the shown code only the three decimal keys are read
    ''' from it, and only in the constructor.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Looked up with ContainsKey before use, so when the tabled-appearance key is absent the
    ''' totals table falls back to free-text mode for the appearance of goods.
    ''' </summary>
    Private ListaParametriPegasoWeb As Dictionary(Of String, String)

#Region " Inizializzazione / Release "
    ''' <summary>
    ''' The constructor stores its arguments, builds the helpers and reads the decimal settings; it
    ''' opens no connection itself. A Nothing parameter map makes the first ContainsKey call throw a
    ''' NullReferenceException out of the constructor, since there is no handler here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametriValue As Dictionary(Of String, String))
        Login = LoginValue
        ' Utility must exist before the GetParameters call a few lines below, which is the reason
        ' it is created straight after Login is stored.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        ' The dictionary is kept by reference. The constructor only reads the decimal keys from
        ' it, so later changes the caller makes to the map have no effect on an instance already
        ' built.
        ListaParametri = ListaParametriValue
        ' The PegasoWeb parameters are read once per instance and consulted only for the tabled
        ' appearance-of-goods option in the totals table.
        ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)

        NumeroDecimaliQta = 2
        NumeroDecimaliValori = 2
        NumeroDecimaliSconti = 2
        ' Each decimal setting keeps its default of 2 unless the parameter is present and not
        ' blank. A non-numeric value makes Integer.Parse throw out of the constructor, which has
        ' no handler.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").trim() <> "" Then
            ' Integer.Parse uses NumberStyles.Integer, so surrounding white space is accepted. For
            ' example, " 3 " gives three value decimals, and an amount of 1234.5 then prints as
            ' 1,234.500 under an English culture.
            NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
        End If
        ' Quantity and discount decimals are set to 2 again right before their own parameter
        ' tests, so each setting's default sits next to the test that may replace it.
        NumeroDecimaliQta = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").trim() <> "" Then
            NumeroDecimaliQta = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
        End If
        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").trim() <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
        End If
    End Sub

#End Region

#Region " Generazione "
    ''' <summary>
    ''' Opens the company database and the system database, loads the invoice header and holder,
    ''' picks the label language, renders and publishes the PDF, and returns its encrypted path or
    ''' "".
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Both connections are created before the Try so that the Finally block can test their
        ' State even when a connection string is rejected or Open fails.
        Dim myConnectionDB As New System.Data.Odbc.OdbcConnection
        Dim myConnectionSys As New System.Data.Odbc.OdbcConnection

        Try

            ' The company connection is the one used for the invoice header, customers, products,
            ' notes, advance payments and every code-table lookup further down, where it is passed
            ' as DBData.
            myConnectionDB.ConnectionString = Login.DBAziendaString
            myConnectionDB.Open()

            ' The system connection is passed only to the page header builder, as DBsys. The bank
            ' lookups in the document header pass the connection string Login.DBString instead of
            ' this open connection.
            myConnectionSys.ConnectionString = Login.DBString
            myConnectionSys.Open()

            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita

            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(myConnectionDB, ChiaveFattura)
            ' A key of zero or less means the invoice header was not found. Throwing here skips
            ' report creation, and the method returns "".
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi

            ' The holder is loaded from IntestatarioOriginale with the MostraPrincipale address
            ' mode; its Indirizzi list later supplies the first address for the label when no
            ' shipping address applies. Unlike the billing customer in PDF, no check is made on
            ' the result here, so an empty record with Nazione 0 still selects the Italian
            ' dictionary.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(myConnectionDB, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.MostraPrincipale, False, False, False, False, False)
            ' Labels are chosen from the customer's nation: code 0 or 82 selects the Italian
            ' dictionary, and anything else selects English. Every label lookup below falls back
            ' to a hard-coded text when the key is missing from the chosen dictionary.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                ' Language is set only here. Every PDF_ method reads it, so they work only when
                ' called through GeneraStampa after this point.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            Dim NomeFile As String
            Dim FileName As String

            ' The file name is built from the invoice number and the eight-digit invoice date. For
            ' example, invoice 125 gives "FTV_125_" followed by the yyyyMMdd digits and ".pdf". An
            ' invoice printed again overwrites the same file.
            NomeFile = "FTV_" & TestataFattura.NumeroFattura & "_" & CStr(TestataFattura.DataFattura) & ".pdf"
            ' NomeFile is appended to the prefix from CreatePath with no separator added, so the
            ' prefix itself supplies any trailing separator. The same full virtual path is both
            ' the publish target and the value that gets encrypted on return.
            FileName = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.VirtualPath, "GENERIC", "", "", 0, "") & NomeFile

            ' The report is filled entirely by PDF and its helpers before Publish runs; no file is
            ' written until Publish, so an exception rethrown from PDF leaves no partial file
            ' behind for this call.
            Dim Report As New Siberix.Report.Report

            ' Most PDF_ methods catch and log their own exceptions and do not rethrow them, so a
            ' failure there leaves that section incomplete while the report is still published. A
            ' failure in PDF itself or in the invoice lines is rethrown, so nothing is published
            ' and "" is returned.
            PDF(myConnectionDB, myConnectionSys, Report, TestataFattura, Intestatario)

            'Invocazione del metodo di pubblicazione del report in formato PDF
            Report.Publish(FileName, FileFormat.Pdf)

            ' The connections are closed before the path is encrypted. On this path Finally sees
            ' both already closed and does nothing more.
            myConnectionDB.Close()
            myConnectionSys.Close()

            ' Returns the encrypted virtual path of the published file. Every failure caught below
            ' returns "", which is the only signal of error the caller gets.
            Return Utility.CryptData(FileName)

        Catch ex As Exception
            ' The exception is logged with the login's user and then swallowed; the caller sees
            ' only the empty string returned next.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' State 0 is ConnectionState.Closed. Connections that are still open on the error path
            ' are closed here; on success they are already closed above.
            If myConnectionDB.State <> 0 Then myConnectionDB.Close()
            If myConnectionSys.State <> 0 Then myConnectionSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lays out the A4 portrait section in order: header with address labels, page footer, the data
    ''' container with lines and totals, and finally the closing footer from PWKernel.Report.
    ''' </summary>
    Private Sub PDF(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBsys As System.Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Two separate PWKernel.Report instances are built from the same login: Rpt draws the page
        ' header and RptFooter the closing footer after the body.
        Dim Rpt, RptFooter As PWKernel.Report

        Try

            Dim Section As Siberix.Report.Section.ISection

            ' Only one section is added, so the whole invoice, from header to totals, shares these
            ' page settings and the single page-numbering setup made in PDF_Footer.
            Section = Report.AddSection()
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            Dim DestinatarioDiverso As PWKernel.FunzioniElementi.AnagraficaElementi
            Dim EtichettaIntestazione As String
            Dim EtichettaProvinciaSpedizione As String

            ' The billing customer must exist: an empty Codice throws, and the page is then not
            ' built at all. It also serves as the fallback for the shipping customer below.
            DestinatarioDiverso = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunoIndirizzo, False, True, False, False, False)
            If (DestinatarioDiverso.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            EtichettaIntestazione = ""
            EtichettaProvinciaSpedizione = ""
            Dim IntestatarioSped As PWKernel.FunzioniElementi.AnagraficaElementi
            IntestatarioSped = New PWKernel.FunzioniElementi.AnagraficaElementi
            ' A shipping customer is fetched only when RifClieSped holds a single code with no
            ' comma. An empty string also splits into one element. When the code is not found, the
            ' billing customer is used instead.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                ' The shipping customer is loaded with the same NessunoIndirizzo mode as the
                ' billing customer, because the street address for the shipping label comes from
                ' the separate IndirizzoClieSped record rather than from the customer record.
                IntestatarioSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunoIndirizzo, False, True, False, False, False)
                If (IntestatarioSped.Codice & "").Trim() = "" Then
                    IntestatarioSped = DestinatarioDiverso
                End If
            End If

            ' This repeats the single-code test from above, so the empty placeholder created for
            ' IntestatarioSped is never used for the label. The shipping address is used only when
            ' an address key above zero is set.
            If System.Linq.Enumerable.Count(TestataFattura.RifClieSped.Split(",")) = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                ' The address is fetched by its key alone; no connection is passed to this helper.
                Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                ' The shipping label takes its name from IntestatarioSped, which may be the
                ' billing customer after the fallback above, but every address part from the
                ' separate address record, so name and address can come from different records.
                EtichettaIntestazione = IntestatarioSped.RagioneSociale & System.Environment.NewLine
                EtichettaIntestazione = EtichettaIntestazione & Indirizzo.Via & ", " & Indirizzo.Civico & System.Environment.NewLine
                EtichettaIntestazione = EtichettaIntestazione & Indirizzo.CAP & " " & Indirizzo.Localita & System.Environment.NewLine
                ' Appending "" turns a Nothing description into an empty string, so an unknown
                ' nation code leaves the fourth line empty instead of throwing. The nation line
                ' has no trailing line break.
                EtichettaIntestazione = EtichettaIntestazione & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                EtichettaProvinciaSpedizione = Indirizzo.Provincia
            ElseIf Intestatario.Indirizzi.Count > 0 Then
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                Dim EtichettaIntestatarioIndirizzo As String

                ' The four address lines printed are the name, street and number, postal code and
                ' town, and the nation description. The province travels separately to the header
                ' builder.
                Indirizzo = DirectCast(Intestatario.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                ' DirectCast requires the first item to be an AnagraficaIndirizzo or a subtype.
                ' Any other object throws InvalidCastException, which the Catch logs and rethrows,
                ' so the page is not built.
                EtichettaIntestatarioIndirizzo = Intestatario.RagioneSociale & System.Environment.NewLine
                EtichettaIntestatarioIndirizzo = EtichettaIntestatarioIndirizzo & Indirizzo.Via & ", " & Indirizzo.Civico & System.Environment.NewLine
                EtichettaIntestatarioIndirizzo = EtichettaIntestatarioIndirizzo & Indirizzo.CAP & " " & Indirizzo.Localita & System.Environment.NewLine
                EtichettaIntestatarioIndirizzo = EtichettaIntestatarioIndirizzo & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                EtichettaProvinciaSpedizione = Indirizzo.Provincia
                EtichettaIntestazione = EtichettaIntestatarioIndirizzo
            Else
                ' With no shipping address and no holder address, the label holds only the
                ' holder's name followed by a line break, and the province passed to the header
                ' builder is empty.
                EtichettaIntestazione = Intestatario.RagioneSociale & System.Environment.NewLine
                EtichettaProvinciaSpedizione = ""
            End If

            Rpt = New PWKernel.Report(Login)
            ' The header builder receives the billing customer as well as the holder, together
            ' with the composed address label and the province kept apart from it.
            Rpt.Torravex_Header_V(Section, DBsys, Language, DestinatarioDiverso, Intestatario, EtichettaIntestazione, EtichettaProvinciaSpedizione)

            ' PDF_Footer logs its own errors and does not rethrow them, so a failure there leaves
            ' pages without the notice or page numbers while the body is still built and
            ' published.
            PDF_Footer(Section, TestataFattura, Intestatario)

            Dim Cont As Siberix.Report.IContainer

            ' The body goes into a named container on the same section, added after the header and
            ' footer have been attached to that section.
            Cont = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, Cont, TestataFattura, Intestatario)

            RptFooter = New PWKernel.Report(Login)
            ' The closing footer is added last. Any exception rethrown from PDF_Body leaves this
            ' sub before this point, so the closing footer is then never added.
            RptFooter.Torravex_Footer_V(Section)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Because each level logs before rethrowing, one failure in the line listing is logged
            ' six times: in the lines method, the line table, the data block, the body, here, and
            ' in GeneraStampa.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer, with the conformity notice when it applies, and "Pagina n di m"
    ''' numbering that starts again for this section and also counts the first page.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Dim StyleFooter As Siberix.Report.Text.Style
        Dim PageNumbering As Siberix.Report.Section.PageNumbering

        Dim Table As Siberix.Report.Table.ITable
        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Try
            ' One Arial 8 black style is shared by the conformity notice and the page numbers.
            StyleFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            ' Repeat makes the footer appear on every page of the section, not just the last one.
            Footer.Repeat = True
            Footer.Height = 20

            Table = Footer.AddTable(10, 0)
            Table.Width = New Siberix.Report.FixedWidth(575)
            ' The conformity notice is printed only for customers with nation code 82, and only
            ' for invoices dated on or after the threshold. Both dates are compared as yyyyMMdd
            ' integers.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                Row = Table.AddRow()
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(80)
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Text.Style = StyleFooter
                Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If
            PageNumbering = New Siberix.Report.Section.PageNumbering
            ' {0} is the current page and {1} the total count, so the second page of three prints
            ' "Pagina 2 di 3". The template is always Italian, whichever label dictionary was
            ' loaded.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StyleFooter
            PageNumbering.OffsetY = 9
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The totals and the VAT list start at zero here. The lines step fills them, and the totals
    ''' table is built from them afterwards, so these two calls must stay in this order.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Dim TablePrincipale As Siberix.Report.Table.ITable
        Dim ListaImponibili As Hashtable
        Dim TotaleMerce As Decimal
        Dim TotaleAValore As Decimal
        Dim TotaleSconti As Decimal
        Dim NCapi As Integer

        Try
            ' The outer table receives one row from PDF_Body_Dati, holding the document header and
            ' the line table, followed by ten totals rows that the totals builder adds directly to
            ' it.
            TablePrincipale = Container.AddTable
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 5
            ' Twenty units of spacing on the left and right inset the body from the container
            ' edges; the nested tables inherit that inset.
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Right = 20

            ' ListaImponibili maps each VAT code to a Decimal taxable amount. It starts empty here
            ' and is filled only by the line listing; the totals builder only reads it.
            ListaImponibili = New Hashtable
            TotaleMerce = 0
            TotaleAValore = 0
            TotaleSconti = 0
            NCapi = 0

            ' The totals are passed ByRef so the values filled by the line listing come back here;
            ' passing them ByVal would hand zeros to the totals table on the next call.
            PDF_Body_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row to the outer table and nests a table in it; the document data header and then
    ''' the line table are both built against that nested table. The document data becomes the
    ''' nested table's repeating header, while the line table sits in a row below it.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Dim Table As Siberix.Report.Table.ITable
        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell

        Try
            Row = TablePrincipale.AddRow()
            Cell = Row.AddCell

            Table = Cell.AddTable
            ' Zero spacing keeps the document header and the line table flush against each other
            ' inside the nested table.
            Table.Spacings.All = 0

            PDF_Body_Dati_Intestazione(DBData, Table, TestataFattura, Intestatario)
            PDF_Body_Dati_RigheDoc(DBData, Table, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating table header, which holds the document data: type, customer code, VAT
    ''' or fiscal code, number and date, then payment terms, shipping, payment discount, bank and
    ''' transport reason.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Dim StyleNumero As Siberix.Report.Text.Style
        Dim StyleDate As Siberix.Report.Text.Style
        Dim StyleTipoDoc As Siberix.Report.Text.Style
        Dim StyleValoriRiferimenti As Siberix.Report.Text.Style
        Dim StyleLabel As Siberix.Report.Text.Style

        Dim Table As Siberix.Report.Table.ITable
        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Try
            StyleNumero = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleDate = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleTipoDoc = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleValoriRiferimenti = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' Labels print in Arial 5 above 8-point values, so every label row reads as a row of
            ' small captions over the value row that follows it.
            StyleLabel = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim HeaderTable As Siberix.Report.Table.IHeader
            ' The header is repeated on every page, so the document data appears above the lines
            ' on each page.
            HeaderTable = TablePrincipale.Header()
            HeaderTable.Repeat = True

            '----------- TESTATA DEL DOCUMENTO ---------------
            Cell = HeaderTable.AddCell()

            Dim TipoCausale As String
            ' A transport reason of type "N" marks a credit note. It switches both the date label
            ' and the document title; for any other type, PreFattura chooses between pro-forma and
            ' invoice.
            TipoCausale = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
            Dim TableTestata As Siberix.Report.Table.ITable
            Dim RigaTestata As Siberix.Report.Table.IRow
            Dim CellTestata As Siberix.Report.Table.ICell

            TableTestata = Cell.AddTable()
            RigaTestata = TableTestata.AddRow()
            CellTestata = RigaTestata.AddCell()
            CellTestata.Width = New Siberix.Report.RelativeWidth(100)

            Dim TableDatiCliente As Siberix.Report.Table.ITable
            Dim RigaDatiCliente As Siberix.Report.Table.IRow
            Dim CellDatiCliente As Siberix.Report.Table.ICell

            TableDatiCliente = CellTestata.AddTable()
            RigaDatiCliente = TableDatiCliente.AddRow()
            CellDatiCliente = RigaDatiCliente.AddCell()
            CellDatiCliente.Width = New Siberix.Report.RelativeWidth(100)
            CellDatiCliente.Paddings.Top = 5
            CellDatiCliente.Paddings.Left = 3

            '---------- BEGIN TABELLA ------------------
            Table = Cell.AddTable
            ' The outer border frames all six rows of document data; the inner grid lines come
            ' from the right and bottom borders set on individual cells.
            Table.Borders.All = New Border(Siberix.Graphics.Pens.Black)

            '----------  DATI AZIENDA ---------------
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            ' The dictionary text is upper-cased; the fallback texts in this method are already
            ' written in upper case, so both paths look alike.
            If Language.ContainsKey("tipodocumento") Then
                Text.AddContent(Language.Item("tipodocumento").ToUpper)
            Else
                Text.AddContent("TIPO DOCUMENTO")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("codcli") Then
                Text.AddContent(Language.Item("codcli").ToUpper)
            Else
                Text.AddContent("COD CLI")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("partitaivacodicefiscale") Then
                Text.AddContent(Language.Item("partitaivacodicefiscale").ToUpper)
            Else
                Text.AddContent("PARTITA IVA/CODICE FISCALE")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("ndocumento") Then
                Text.AddContent(Language.Item("ndocumento").ToUpper)
            Else
                Text.AddContent("N. DOCUMENTO")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If TipoCausale = "N" Then
                If Language.ContainsKey("htpdoc_datanota") Then
                    Text.AddContent(Language.Item("htpdoc_datanota").ToUpper)
                Else
                    Text.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then
                    Text.AddContent(Language.Item("htpdoc_datafattura").ToUpper)
                Else
                    Text.AddContent("DATA FATTURA")
                End If
            End If
            '----------- DATI FATTURA -----------
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTipoDoc
            If TipoCausale = "N" Then
                If Language.ContainsKey("htpdoc_notaaccredito") Then
                    Text.AddContent(Language.Item("htpdoc_notaaccredito").ToUpper)
                Else
                    Text.AddContent("NOTA ACCREDITO")
                End If
            Else
                ' PreFattura is consulted only when the type is not "N", so a credit note never
                ' prints as a pro-forma even when the flag is set.
                If TestataFattura.PreFattura Then
                    If Language.ContainsKey("zambdoc_prefatturavendita") Then
                        Text.AddContent(Language.Item("zambdoc_prefatturavendita").ToUpper)
                    Else
                        Text.AddContent("PREFATTURA/PRE-INVOICE")
                    End If
                Else
                    If Language.ContainsKey("zambdoc_fatturavendita") Then
                        Text.AddContent(Language.Item("zambdoc_fatturavendita").ToUpper)
                    Else
                        Text.AddContent("FATTURA/INVOCE")
                    End If
                End If
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            ' The customer code shown is IntestatarioOriginale, the same code used to load the
            ' holder whose nation selects the language.
            If (TestataFattura.IntestatarioOriginale & "").Trim <> "" Then
                Text.AddContent(TestataFattura.IntestatarioOriginale)
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            ' The VAT number is preferred. The fiscal code is used only when there is no VAT
            ' number.
            If (Intestatario.PartitaIVA & "").Trim <> "" Then
                Text.AddContent(Intestatario.PartitaIVA)
            ElseIf (Intestatario.CodiceFiscale & "").Trim <> "" Then
                Text.AddContent(Intestatario.CodiceFiscale)
            Else
                Text.AddContent("")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleTipoDoc
            ' Unlike the neighbouring cells, the number cell receives no " " placeholder when
            ' NumeroFattura is blank; the cell is left without content.
            If (TestataFattura.NumeroFattura & "").Trim <> "" Then
                Text.AddContent(TestataFattura.NumeroFattura)
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' In the "dd/MM/yyyy" output format each slash is the current culture's date
            ' separator, so the printed separator follows the server's culture. DataFattura is
            ' converted to text implicitly for ParseExact, so it must read as exactly eight
            ' digits.
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTipoDoc
            ' The invoice date is printed as dd/MM/yyyy only when Utility.IsDate accepts the
            ' yyyyMMdd value; otherwise the cell is left blank.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                Text.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Text.AddContent(" ")
            End If

            '----------- INFORMAZIONI FATTURA -----------
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(60)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("condizionidipagamento") Then
                Text.AddContent(Language.Item("condizionidipagamento").ToUpper)
            Else
                Text.AddContent("CONDIZIONI DI PAGAMENTO")
            End If
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("spedizione") Then
                Text.AddContent(Language.Item("spedizione").ToUpper)
            Else
                Text.AddContent("SPEDIZIONE")
            End If
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("sconto") Then
                Text.AddContent(Language.Item("sconto").ToUpper)
            Else
                Text.AddContent("SCONTO")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(60)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' The payment terms print the description from an_modpag, not the code; appending
                ' "" turns a Nothing lookup result into an empty cell.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                Text.AddContent(" ")
            End If
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleValoriRiferimenti
            ' The payment discount is turned into text and compared with zero through late
            ' binding, so it is printed only when it is positive.
            If (TestataFattura.ScontoPagamento & "").Trim > 0 Then
                Text.AddContent(TestataFattura.ScontoPagamento.ToString("N" & NumeroDecimaliSconti))
            End If

            ' The bank and transport-reason rows split the width 70 and 30, the third layout of
            ' the same 100 units used in this table.
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(70)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("bancadiappoggio") Then
                Text.AddContent(Language.Item("bancadiappoggio").ToUpper)
            Else
                Text.AddContent("BANCA DI APPOGGIO")
            End If
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLabel
            If Language.ContainsKey("causaletrasporto") Then
                Text.AddContent(Language.Item("causaletrasporto").ToUpper)
            Else
                Text.AddContent("CAUSALE DI TRASPORTO")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(70)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                ' Both the IBAN and the bank description come from the system database's company
                ' bank table, filtered by the current company code as well as by the bank code.
                Dim ls_LIS As New System.Collections.Specialized.StringCollection
                ls_LIS.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                ' The IBAN and the bank description come from two separate lookups on the same
                ' record, and both texts go into one cell, joined by the run of spaces at the
                ' start of the second.
                Text.AddContent("IBAN : " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", False, ls_LIS, "") & "").ToString())
                Text.AddContent("               BANCA: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, ls_LIS, "") & "").ToString())
            Else
                Text.AddContent(" ")
            End If
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleValoriRiferimenti
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' The same an_causaliven record already read for TIPOCAUSALE is looked up again
                ' here, this time for its description.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
            Else
                Text.AddContent(" ")
            End If
        Catch ex As Exception
            ' Errors here are logged and not rethrown, so a failed lookup leaves the document
            ' header incomplete while the line table and totals are still built and published.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the line table with the repeating column header, the grouped lines and notes, the
    ''' page-break divider, and a final empty row whose bottom borders close the column grid.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Dim Table As Siberix.Report.Table.ITable
        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell

        Try
            ' The line table sits in its own row of the nested table, below the document header
            ' row.
            Row = TablePrincipale.AddRow()
            Cell = Row.AddCell

            Table = Cell.AddTable
            Table.Spacings.Vertical = 3

            ' Header, rows and divider all target the same table. Only the row listing rethrows
            ' its errors; a failure in the headings or the divider is logged and the table is
            ' built without them.
            PDF_Body_Dati_RigheDoc_Header(Table)
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, Table, TestataFattura, ListaImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)
            PDF_Body_Divider(Table)

            ' This closing row repeats the seven column widths so that the bottom border runs
            ' under every column.
            Row = Table.AddRow()

            Cell = Row.AddCell
            ' The group holding the stretcher, with a clearance of 200, is the only content of
            ' this closing row; the other six cells are empty and exist only for their borders.
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Dim stretcher As Siberix.Report.IStretcher = Group.AddStretcher()
            stretcher.Clearance = 200
            ' Unlike the line rows, the cells of this row carry a bottom border, which closes the
            ' column grid below the last line, note or payment row.
            Cell.Width = New RelativeWidth(15)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(35)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(15)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Cell = Row.AddCell
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Builds the seven column headings, which repeat on every page. The fallback texts are printed
    ''' as written, without upper-casing, unlike the dictionary labels.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Dim StyleHeader As Siberix.Report.Text.Style
        Dim ColorHeader As Siberix.Graphics.Brush

        Dim Table As Siberix.Report.Table.ITable
        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText


        Try
            StyleHeader = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ColorHeader = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim HeaderTable As Siberix.Report.Table.IHeader
            HeaderTable = TablePrincipale.Header()
            HeaderTable.Repeat = True

            ' All seven headings sit in one nested table inside a single header cell, using the
            ' same relative widths as the line rows so that the heading borders meet the column
            ' borders.
            Cell = HeaderTable.AddCell

            Table = Cell.AddTable
            Table.Spacings.Top = 2

            Row = Table.AddRow()

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            ' Only the first heading has all four borders; the others set top, right and bottom
            ' only, so the shared vertical line between two headings is drawn once.
            Cell.Borders.All = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleHeader
            If Language.ContainsKey("htpdoc_articolo") Then
                Text.AddContent(Language.Item("htpdoc_articolo").ToUpper)
            Else
                Text.AddContent("articolo")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleHeader
            If Language.ContainsKey("descrizione") Then
                Text.AddContent(Language.Item("descrizione").ToUpper)
            Else
                Text.AddContent("descrizione")
            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            If Language.ContainsKey("htpdoc_quantita") Then
                Text.AddContent(Language.Item("htpdoc_quantita").ToUpper)
            Else
                Text.AddContent("quantità")
            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            If Language.ContainsKey("prezzo") Then
                Text.AddContent(Language.Item("prezzo").ToUpper)
            Else
                Text.AddContent("prezzo")
            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            If Language.ContainsKey("sconto") Then
                Text.AddContent(Language.Item("sconto").ToUpper)
            Else
                Text.AddContent("sconto")
            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            If Language.ContainsKey("importo") Then
                Text.AddContent(Language.Item("importo").ToUpper)
            Else
                Text.AddContent("importo")
            End If

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            If Language.ContainsKey("iva") Then
                Text.AddContent(Language.Item("iva").ToUpper)
            Else
                Text.AddContent("iva")
            End If

            HeaderTable.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the heading row for one delivery-note group: the DDT number and date, read from the DDT
    ''' header by key.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
        Dim StyleRifIntestazione As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText
        Dim RiferimentoIntestazione As String

        Try

            ' A new DDT helper is created for each group heading, rather than kept as a field like
            ' the invoice, customer and product helpers.
            Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita

            TestataDDT = New PWKernel.FunzioniDDTVendita.TestataDDTVendita
            ' A delivery note whose header cannot be read throws here. No reference row is then
            ' added, and the lines of that group print without a heading.
            TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)

            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

            StyleRifIntestazione = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Bold is set on the style's font after construction, so the delivery-note heading
            ' prints both italic and bold, unlike the plain italic line-reference row.
            StyleRifIntestazione.Font.Bold = True

            ' Like the other rows in the line table, this heading uses a width-50 first cell
            ' followed by 10, 10, 15, 10 and 5 to keep the column borders continuous.
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRifIntestazione

            RiferimentoIntestazione = ""
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                RiferimentoIntestazione = Language.Item("htpdoc_riferimentiddt").ToUpper
            Else
                RiferimentoIntestazione = "Nostra DDT"
            End If
            RiferimentoIntestazione = RiferimentoIntestazione & ": "
            ' With the fallback texts and DDT number 45, the heading reads "Nostra DDT:  45 Del"
            ' followed by a space and the date, with two spaces after the colon.
            RiferimentoIntestazione = RiferimentoIntestazione & " " & TestataDDT.NumeroDDT & " "
            If Language.ContainsKey("htpdoc_del") Then
                RiferimentoIntestazione = RiferimentoIntestazione & Language.Item("htpdoc_del").ToUpper
            Else
                RiferimentoIntestazione = RiferimentoIntestazione & "Del"
            End If
            ' DataDDT must be an eight-digit yyyyMMdd value. Unlike the invoice date, it is parsed
            ' with no IsDate check first.
            RiferimentoIntestazione = RiferimentoIntestazione & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Text.AddContent(RiferimentoIntestazione)

            ' The remaining five cells hold no text; they carry only right borders so the vertical
            ' lines of the numeric columns continue through the heading row.
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds an italic row with the line's reference text, followed by its date in dd/MM/yyyy when
    ''' the date passes Utility.IsDate.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Dim StyleRif As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText
        Dim RiferimentoIntestazione As String

        Try
            StyleRif = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            ' This row merges the article and description columns into one cell of width 50 and
            ' then adds the remaining five columns, 10, 10, 15, 10 and 5, so its borders match the
            ' seven-column grid.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRif
            ' When Riferimenti is blank, the row still prints, showing only the label followed by
            ' ": ".
            RiferimentoIntestazione = ""
            If Language.ContainsKey("htpdoc_riferimenti") Then
                RiferimentoIntestazione = Language.Item("htpdoc_riferimenti").ToUpper
            Else
                RiferimentoIntestazione = "Riferimenti"
            End If
            RiferimentoIntestazione = RiferimentoIntestazione & ": "
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                RiferimentoIntestazione = RiferimentoIntestazione & RigaFattura.Riferimenti
                RiferimentoIntestazione = RiferimentoIntestazione & " "
                ' For example, Riferimenti "ORD 12" with a valid date gives "Riferimenti: ORD 12
                ' del " plus the date, with two spaces before "del"; an invalid date leaves the
                ' trailing space only.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then RiferimentoIntestazione = RiferimentoIntestazione & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            Text.AddContent(RiferimentoIntestazione)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints header notes, then the lines grouped by delivery note and subgroup with their extra
    ''' rows, then bottom notes and the advance payments already received. Along the way it fills
    ''' the totals and the per-VAT-code amounts.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Dim StyleRigaDoc As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim LinguaComposizone As String
        Dim CarattereControllo As String

        Try
            StyleRigaDoc = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            LinguaComposizone = ""
            CarattereControllo = ""

            ' The composition language defaults to "IT" when the customer has none.
            If (Intestatario.Lingua & "").Trim() <> "" Then
                LinguaComposizone = Intestatario.Lingua
            Else
                LinguaComposizone = "IT"
            End If

            Dim ListaNote As ArrayList
            ' The notes are read once and the same list serves both the header pass and the bottom
            ' pass; each pass filters by POSIZIONE and the FATTURA flag.
            ListaNote = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoAsJson, PWKernel.FunzioniCommenti.NoteDaRecuperare.TutteIlmenoLette)

            ' Header notes are printed before any line, directly under the repeating column
            ' headings.
            PDF_Body_RigheDoc_Dati_Note(DBData, Table, ListaNote, "TESTATA")

            ' Prodotto is reassigned for each article row before it is read, so its initial empty
            ' value is never used.
            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
            Dim ListaSottoGruppi As New SortedList

            Dim ListaRighe As ArrayList
            ' Lines are read in the Testo note mode; each line's ListaNote is consumed later by
            ' the detail-row method, once that line's own row has been printed.
            ListaRighe = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo, "", "")
            'Raggruppamento righe per DDT e sottogruppo articoli
            '---------------------------------------------------------
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura
            Dim ListaSottoGruppiDDT As SortedList
            Dim ListaRigheSottoGruppo As ArrayList

            ' Lines are grouped in two levels before anything is printed. The outer SortedList is
            ' keyed by ChiaveDDT, so delivery-note groups print in ascending key order rather than
            ' in the order the lines were returned. Inside each group, a second SortedList is
            ' keyed by the product's SottoGruppo for article lines and by the literal "altrerighe"
            ' for every other row type. Within one key, lines keep the order in which
            ' RecuperaRigheFatturaVendita returned them.
            For Each RigaFattura In ListaRighe
                ' The two top-level branches differ only in whether the delivery-note group
                ' already exists: the first finds or creates the inner bucket, the second creates
                ' the group and its first bucket together.
                If ListaSottoGruppi.ContainsKey(RigaFattura.ChiaveDDT) Then
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                        ListaSottoGruppiDDT = CType(ListaSottoGruppi.Item(RigaFattura.ChiaveDDT), SortedList)
                        ' A product lookup runs only for article rows, because only they need
                        ' SottoGruppo as their inner key. A code with no product record throws
                        ' here. That abandons the whole grouping pass and everything after it in
                        ' this method, including the footer notes and the advance-payment lines;
                        ' the Catch below logs and rethrows it, so no report is published.
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
                        If (Prodotto.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
                        If ListaSottoGruppiDDT.ContainsKey(Prodotto.SottoGruppo) Then
                            ' The value read from the SortedList is an Object, so Add is resolved
                            ' by late binding. This compiles only while Option Strict is Off.
                            ListaSottoGruppiDDT.Item(Prodotto.SottoGruppo).add(RigaFattura)
                        Else
                            ListaRigheSottoGruppo = New ArrayList
                            ListaRigheSottoGruppo.Add(RigaFattura)
                            ListaSottoGruppiDDT.Add(Prodotto.SottoGruppo, ListaRigheSottoGruppo)
                        End If
                    Else
                        ListaSottoGruppiDDT = CType(ListaSottoGruppi.Item(RigaFattura.ChiaveDDT), SortedList)
                        ' "altrerighe" shares the key space of the inner SortedList with the
                        ' subgroup codes. Its printing position is therefore decided by the list's
                        ' key comparison against those codes, not by being appended after them. A
                        ' subgroup code equal to "altrerighe" would merge article lines into the
                        ' same bucket as the non-article rows.
                        If ListaSottoGruppiDDT.ContainsKey("altrerighe") Then
                            ListaSottoGruppiDDT.Item("altrerighe").add(RigaFattura)
                        Else
                            ListaRigheSottoGruppo = New ArrayList
                            ListaRigheSottoGruppo.Add(RigaFattura)
                            ListaSottoGruppiDDT.Add("altrerighe", ListaRigheSottoGruppo)
                        End If
                    End If
                Else
                    ListaSottoGruppiDDT = New SortedList
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                        Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
                        If (Prodotto.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaFattura.Prodotto)
                        ListaRigheSottoGruppo = New ArrayList
                        ListaRigheSottoGruppo.Add(RigaFattura)
                        ListaSottoGruppiDDT.Add(Prodotto.SottoGruppo, ListaRigheSottoGruppo)
                        ListaSottoGruppi.Add(RigaFattura.ChiaveDDT, ListaSottoGruppiDDT)
                    Else
                        ListaRigheSottoGruppo = New ArrayList
                        ListaRigheSottoGruppo.Add(RigaFattura)
                        ListaSottoGruppiDDT.Add("altrerighe", ListaRigheSottoGruppo)
                        ListaSottoGruppi.Add(RigaFattura.ChiaveDDT, ListaSottoGruppiDDT)
                    End If
                End If
            Next

            Dim EnumeratoreDDT As System.Collections.IDictionaryEnumerator
            ' Enumerating a SortedList yields DictionaryEntry items in ascending key order. For
            ' example, keys 7, 0 and 12 print as 0, 7, 12, so lines grouped under 0 come before
            ' any delivery-note group.
            EnumeratoreDDT = ListaSottoGruppi.GetEnumerator
            While EnumeratoreDDT.MoveNext
                Dim GruppoDDT As DictionaryEntry
                GruppoDDT = CType(EnumeratoreDDT.Current, DictionaryEntry)
                ' The delivery-note reference row is printed only for keys above zero. Lines
                ' grouped under a key of zero or less are listed with no reference heading. The
                ' key is read back through CStr and Integer.Parse, so every ChiaveDDT must be an
                ' integer value.
                If Integer.Parse(CStr(GruppoDDT.Key)) > 0 Then PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(GruppoDDT.Key))

                ' GruppoDDT.Value holds the inner SortedList and each SottoGruppo.Value an
                ' ArrayList of lines; both are Object values enumerated by late binding, and the
                ' buckets print in ascending key order.
                For Each SottoGruppo As DictionaryEntry In GruppoDDT.Value
                    For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In SottoGruppo.Value
                        CarattereControllo = ""
                        Row = Table.AddRow()

                        ' The rows of this table use seven columns with relative widths 15, 35,
                        ' 10, 10, 15, 10 and 5, which add up to 100. Every row added to this table
                        ' must repeat these widths, or merge the first two columns as 50, so that
                        ' the vertical borders line up with the header.
                        Cell = Row.AddCell
                        ' Only the first cell of a row draws a left border, which forms the
                        ' table's left edge; every other cell draws only its right border, so
                        ' adjacent lines are never doubled.
                        Cell.Width = New Siberix.Report.RelativeWidth(15)
                        Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleRigaDoc
                        ' The check character is computed for every row type, even though it is
                        ' printed only for article and service rows. A negative result throws for
                        ' any row and abandons the rest of the listing. The printed code is the
                        ' product code with the check character appended directly, with no
                        ' separator.
                        CarattereControllo = CStr(Utility.CarattereControlloEan16(Riga.Prodotto))
                        If CDbl(CarattereControllo) < 0 Then Throw New Exception("er_carattereControllo_Prodotto_" & Riga.Prodotto)
                        Select Case Riga.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio
                                Text.AddContent(Riga.Prodotto & CarattereControllo)
                            Case Else
                                Text.AddContent(" ")
                        End Select

                        Cell = Row.AddCell
                        Cell.Width = New Siberix.Report.RelativeWidth(35)
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleRigaDoc
                        Select Case Riga.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio
                                Text.AddContent(Riga.DescrizioneProdotto)
                            ' Expense, descriptive and free-article rows also print their
                            ' description; any other row type leaves the description cell empty.
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Spesa, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloLibero
                                Text.AddContent(Riga.DescrizioneProdotto)
                        End Select

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StyleRigaDoc
                        ' Descriptive rows print only the description. Their quantity, price,
                        ' discount, amount and VAT cells stay empty.
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                            ' Quantity is printed for every non-descriptive type, services and
                            ' expenses included, even though only article and free-article rows
                            ' add to NCapi.
                            Text.AddContent(Riga.Quantita.ToString("N" & NumeroDecimaliQta))
                            ' NCapi counts pieces only for article and free-article rows. CInt is
                            ' applied on every addition and uses banker's rounding, so fractions
                            ' are rounded at each step. For example, 0 + 2.5 gives 2, and then 2 +
                            ' 1.5 = 3.5 gives 4.
                            If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloLibero Then NCapi = CInt(NCapi + Riga.Quantita)
                        Else
                            Text.AddContent(" ")
                        End If

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StyleRigaDoc
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                            Text.AddContent(Riga.Prezzo.ToString("N" & NumeroDecimaliValori))
                        Else
                            Text.AddContent(" ")
                        End If

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(15)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StyleRigaDoc
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                            Dim Sconti As String = ""
                            ' Up to three cascading discounts are joined into one cell with " + "
                            ' between them, followed by " %". For example, Sconto1 10 and Sconto2
                            ' 5 with two discount decimals print as "10.00 + 5.00 %", with
                            ' separators taken from the current culture. The whole cell is blank
                            ' when all three are zero or negative.
                            If Riga.Sconto1 > 0 Then Sconti = Sconti & Riga.Sconto1.ToString("N" & NumeroDecimaliSconti)
                            If Riga.Sconto2 > 0 Then Sconti = Sconti & If(Sconti <> "", " + ", "") & Riga.Sconto2.ToString("N" & NumeroDecimaliSconti)
                            If Riga.Sconto3 > 0 Then Sconti = Sconti & If(Sconti <> "", " + ", "") & Riga.Sconto3.ToString("N" & NumeroDecimaliSconti)
                            If Riga.Sconto1 > 0 OrElse Riga.Sconto2 > 0 OrElse Riga.Sconto3 > 0 Then
                                Text.AddContent(Sconti & " %")
                            Else
                                Text.AddContent(" ")
                            End If
                        End If

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Text.Style = StyleRigaDoc
                        ' The line amount is rounded to 2 decimals before being formatted with
                        ' NumeroDecimaliValori, so extra configured decimals show as zeros.
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then Text.AddContent(Math.Round(Riga.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                        ' The three running totals split amounts by row type. Article and
                        ' free-article rows go to TotaleMerce. Service and expense rows go to
                        ' TotaleSconti when negative and to TotaleAValore otherwise. Descriptive
                        ' rows go to none of them. The unrounded VaTot is added here, while the
                        ' printed line amount and the VAT base use the value rounded to 2
                        ' decimals.
                        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloLibero Then
                            TotaleMerce = TotaleMerce + Riga.VaTot
                        ElseIf Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Spesa Then
                            If Riga.VaTot < 0 Then
                                TotaleSconti = TotaleSconti + Riga.VaTot
                            Else
                                TotaleAValore = TotaleAValore + Riga.VaTot
                            End If
                        End If

                        Cell = Row.AddCell
                        Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                        Cell.Paddings.Top = 5
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Text.Style = StyleRigaDoc
                        ' The VAT column prints the raw code, which is also the key used for this
                        ' line in the VAT summary of the totals table.
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then Text.AddContent(Riga.CodiceIva)

                        ' ElencoImponibili collects the taxable amount per VAT code by adding each
                        ' line already rounded to 2 decimals. Rounding each line first gives a
                        ' different result from rounding the sum. For example, two lines of 10.005
                        ' round (to even) to 10.00 each and total 20.00, while 20.010 rounded once
                        ' would give 20.01. The VAT summary in the footer is built from these
                        ' per-line rounded sums.
                        If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
                            ' This accumulation runs for every row type, descriptive rows
                            ' included. The stored value is an Object, so CDec converts it before
                            ' the rounded line amount is added and the sum is written back under
                            ' the same key.
                            Dim ImponibileCodiceIva As Decimal = CDec(ElencoImponibili.Item(Riga.CodiceIva))
                            ImponibileCodiceIva = ImponibileCodiceIva + Math.Round(Riga.VaTot, 2)
                            ElencoImponibili.Item(Riga.CodiceIva) = ImponibileCodiceIva
                        Else
                            Dim ImponibileRiga As Decimal
                            ImponibileRiga = Math.Round(Riga.VaTot, 2)
                            ElencoImponibili.Add(Riga.CodiceIva, ImponibileRiga)
                        End If

                        ' After each invoice line the table receives its composition rows, then
                        ' one reference row, then that line's printable notes. The reference row
                        ' is added for every line, blank when no reference exists, so each line
                        ' takes at least two table rows.
                        PDF_Body_RigheDoc_Dati_RigaComposizione(DBData, Table, Riga, LinguaComposizone)
                        PDF_Body_RigheDoc_Dati_RigaReferenze(DBData, Table, Riga)
                        PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, Riga)
                    Next
                Next
            End While

            PDF_Body_RigheDoc_Dati_Note(DBData, Table, ListaNote, "FONDO")

            Dim ChiaviDDT As String
            Dim CommandChiaviDDT As System.Data.Odbc.OdbcCommand
            Dim DataAdapterChiaviDDT As System.Data.Odbc.OdbcDataAdapter
            Dim DataTableChiaviDDT As System.Data.DataTable

            ' Each dt_fatven_acco row for this invoice key is printed as an advance payment. The
            ' query reads every column, but only DATA and VALORE are used below.
            ChiaviDDT = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            CommandChiaviDDT = New System.Data.Odbc.OdbcCommand(ChiaviDDT, DBData)
            DataAdapterChiaviDDT = New System.Data.Odbc.OdbcDataAdapter(CommandChiaviDDT)
            DataTableChiaviDDT = New DataTable
            ' Fill loads every row at once, so no reader stays open on DBData while the payment
            ' rows are added to the table.
            DataAdapterChiaviDDT.Fill(DataTableChiaviDDT)

            Dim oRow As Object
            ' Each advance payment recorded for the invoice prints as its own full-width row. DATA
            ' must be yyyyMMdd, and VALORE is formatted with the default "N" precision rather than
            ' NumeroDecimaliValori. The cell value is read by late binding through an Object row.
            For Each oRow In DataTableChiaviDDT.Rows
                Row = Table.AddRow()
                ' Each payment row uses one cell of width 100 with only left and right borders, so
                ' the inner column lines of the line table stop above these rows.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(100)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleRigaDoc
                ' For example, VALORE 300 prints as "Già pagato con acconto in data " followed by
                ' the dd/MM/yyyy date, two spaces and "300.00" under an English culture. The text
                ' is Italian whatever label language was chosen.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(oRow("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(oRow("VALORE")).ToString("N"))
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Adds one italic row per composition link of the product, listing the percentages and
    ''' descriptions of the materials in the requested language.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaComposizione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal LiguaComposizone As String)
        Dim StyleRigaComp As Siberix.Report.Text.Style
        Dim StyleRigaValoreComp As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim SqlCommand As String
        Dim Command As System.Data.Odbc.OdbcCommand
        Dim Reader As System.Data.Odbc.OdbcDataReader

        Try


            ' Both styles are italic 7 points. The description column uses dark slate grey, so
            ' composition text stands apart from the black line data above it.
            StyleRigaComp = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            StyleRigaValoreComp = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.DarkSlateGray)

            Dim RigaComposizone, DescrizioneRiga As String

            DescrizioneRiga = ""
            RigaComposizone = ""

            ' ODBC binds "?" placeholders by position, not by the name given to AddWithValue, so
            ' each query must add its parameters in placeholder order.
            SQLCommand = "SELECT * from elrelin_an_prod_acomp where codiceprodotto=? ORDER BY PROGRIGA ASC"
            Command = New System.Data.Odbc.OdbcCommand(SQLCommand, DBData)
            ' Appending "" turns a Nothing product code into an empty parameter, so the query
            ' still runs for rows that carry no product.
            Command.Parameters.AddWithValue("codiceprodotto", RigaFattura.Prodotto & "")
            ' This reader stays open while the inner an_prod_comp query runs on the same
            ' connection, one inner query per link row.
            Reader = Command.ExecuteReader

            While Reader.Read
                ' The part description is trimmed, so an unknown TIPORIGACOMP leaves it empty and
                ' the printed text then starts with the space added for the first record.
                DescrizioneRiga = (Utility.GetCodeValue(DBData, "an_prod_comppart", (Reader("TIPORIGACOMP") & "").Trim(), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").Trim()
                SQLCommand = "SELECT * from an_prod_comp where COCDCM=?"
                ' Command is reassigned for the inner query; the outer reader already holds its
                ' own command's results, so reassigning the variable does not affect it.
                Command = New System.Data.Odbc.OdbcCommand(SQLCommand, DBData)
                Command.Parameters.AddWithValue("COCDCM", (Reader("CODCOMPOSIZIONE") & "").Trim())
                Dim RowcompoCommand As System.Data.Odbc.OdbcDataReader

                RowcompoCommand = Command.ExecuteReader

                While RowcompoCommand.Read
                    ' RigaComposizone is reset for every composition record. DescrizioneRiga keeps
                    ' growing for the current link, starting with the part description and adding
                    ' one line per record, and is printed once when the link is finished.
                    RigaComposizone = ""
                    Dim LIS_DES As New System.Collections.Specialized.StringCollection
                    ' The composition descriptions are filtered by the customer's language code.
                    ' This is the Lingua field, or "IT" when it is empty, chosen in the caller
                    ' independently of the IT/EN choice for labels.
                    LIS_DES.Add("LINGUA='" + LiguaComposizone + "'")
                    ' The composition record holds six value/code column pairs (COP883/COCDFI
                    ' through COP88E/COCDF5). Each pair is printed only when its value is above
                    ' zero: the number is formatted with NumeroDecimaliValori and followed by the
                    ' description looked up for the code in the composition language.
                    If Decimal.Parse((RowcompoCommand("COP883") & "").Trim()) > 0 Then
                        ' For example, COP883 50 and COP88A 50 with two value decimals give "50.00
                        ' " plus the first description, then " 50.00 " plus the second; only the
                        ' first pair has no leading space.
                        RigaComposizone = RigaComposizone & Decimal.Parse((RowcompoCommand("COP883") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDFI") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If
                    ' An empty or non-numeric value column makes Decimal.Parse throw. The Catch
                    ' only logs, so the rest of the composition rows for this line are skipped
                    ' while the line itself has already printed.
                    If Decimal.Parse((RowcompoCommand("COP88A") & "").Trim()) > 0 Then
                        RigaComposizone = RigaComposizone & " " & Decimal.Parse((RowcompoCommand("COP88A") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDF1") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If
                    If Decimal.Parse((RowcompoCommand("COP88B") & "").Trim()) > 0 Then
                        RigaComposizone = RigaComposizone & " " & Decimal.Parse((RowcompoCommand("COP88B") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDF2") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If
                    If Decimal.Parse((RowcompoCommand("COP88C") & "").Trim()) > 0 Then
                        RigaComposizone = RigaComposizone & " " & Decimal.Parse((RowcompoCommand("COP88C") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDF3") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If
                    If Decimal.Parse((RowcompoCommand("COP88D") & "").Trim()) > 0 Then
                        RigaComposizone = RigaComposizone & " " & Decimal.Parse((RowcompoCommand("COP88D") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDF4") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If
                    If Decimal.Parse((RowcompoCommand("COP88E") & "").Trim()) > 0 Then
                        RigaComposizone = RigaComposizone & " " & Decimal.Parse((RowcompoCommand("COP88E") & "").Trim()).ToString("N" & NumeroDecimaliValori)
                        RigaComposizone = RigaComposizone & " " & (Utility.GetCodeValue(DBData, "an_prod_compdett", (RowcompoCommand("COCDF5") & "").Trim(), "CODICE", "DESCCOMP", True, LIS_DES, "", -1) & "").Trim()
                    End If

                    ' The first record joins the part description on its first line, after a
                    ' space. Every record ends with a line break, so later records start on new
                    ' lines, each with a leading space.
                    DescrizioneRiga = DescrizioneRiga & " " & RigaComposizone & System.Environment.NewLine

                End While
                RowcompoCommand.Close()

                ' One table row is added per link in elrelin_an_prod_acomp, ordered by PROGRIGA. A
                ' link with no matching an_prod_comp record still prints a row holding only the
                ' part description.
                Row = Table.AddRow()

                ' Only the description cell receives content; the other six cells hold empty text
                ' elements and carry the line-row borders.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleRigaComp

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(35)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                ' The description cell uses 1 unit of vertical padding, tighter than the 5-unit
                ' top padding of the other cells, so multi-line compositions stay compact.
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Text = Cell.AddText()
                Text.Style = StyleRigaValoreComp
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.AddContent(DescrizioneRiga)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleRigaComp

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleRigaComp

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleRigaComp

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleRigaComp

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleRigaComp

            End While
            Reader.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the customer reference code row for the line. It uses the first reference of the
    ''' customer type that is valid at the invoice date.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaReferenze(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFatt As PWKernel.FunzioniFattureVendita.RigaFattura)
        Dim StyleRigaComp As Siberix.Report.Text.Style
        Dim StyleRigaValoreComp As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim DesReferenzaProdotto As String


        Try
            StyleRigaComp = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            StyleRigaValoreComp = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim ListaReferenzeProdotto As ArrayList = Nothing
            Dim DatiReferenzaProdotto As New PWKernel.FunzioniProdotti.ReferenzaProdotto
            ' The lookup filters by product, the customer reference type and the line's own
            ' CodiceIntestatario and DataFattura, not the invoice header's values.
            ListaReferenzeProdotto = FunzioniProdotti.RecuperaListaReferenzeProdottoEntitaTipo(DBData, RigaFatt.Prodotto, RigaFatt.CodiceIntestatario, PWKernel.FunzioniProdotti.TipoReferenza.Cliente, RigaFatt.DataFattura, "")
            ' Only the first returned reference is used. When the list is Nothing or empty, the
            ' empty ReferenzaProdotto created above stays in place and nothing is printed in the
            ' description cell.
            If Not ListaReferenzeProdotto Is Nothing AndAlso Not ListaReferenzeProdotto Is System.DBNull.Value AndAlso ListaReferenzeProdotto.Count > 0 Then
                DatiReferenzaProdotto = CType(ListaReferenzeProdotto.Item(0), PWKernel.FunzioniProdotti.ReferenzaProdotto)
            End If

            DesReferenzaProdotto = ""
            Row = Table.AddRow()
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRigaComp

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Text = Cell.AddText()
            Text.Style = StyleRigaValoreComp
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' A reference is printed only when it has a positive key and a non-blank code. When
            ' the "elrelin_codref" label is missing, the key itself is printed as the label.
            If DatiReferenzaProdotto.Chiave > 0 AndAlso (DatiReferenzaProdotto.CodiceReferenzaProdotto & "").Trim() <> "" Then
                If Language.ContainsKey("elrelin_codref") Then
                    DesReferenzaProdotto = Language.Item("elrelin_codref")
                Else
                    DesReferenzaProdotto = "elrelin_codref"
                End If
                ' For example, with the "elrelin_codref" label missing and a reference code "X1",
                ' the cell reads "elrelin_codref X1".
                DesReferenzaProdotto = DesReferenzaProdotto & " " & DatiReferenzaProdotto.CodiceReferenzaProdotto
            End If
            Text.AddContent(DesReferenzaProdotto)


            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRigaComp

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRigaComp

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRigaComp

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRigaComp

            Cell = Row.AddCell
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Top = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleRigaComp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row per line note flagged for the invoice. The note text goes in the description
    ''' column as rich content, and the other columns stay empty.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Dim StyleRigaDoc As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Try
            StyleRigaDoc = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            ' For Each over a Nothing ListaNote throws; the Catch only logs, so that line simply
            ' gets no note rows.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Only notes flagged RIPORTASUFATTURA "true" (case-insensitive) are printed. Notes
                ' of the DDT-reference type are left out, since the grouping loop prints its own
                ' reference row for each delivery note.
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Nota_riferimenti_ddt_ftvend Then
                    ' TIPONOTA is prefixed with "0" before the test, so a missing value compares
                    ' as "0" and a value such as "7" as "07", which still converts to 7 when
                    ' compared with the enum value.
                    Row = Table.AddRow()

                    ' Only the description cell receives text; the other six cells are empty and
                    ' keep the borders so the column grid runs through the note row.
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(15)
                    Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(35)
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleRigaDoc
                    ' The note is added as rich content, so markup held in the note text is
                    ' interpreted by Siberix rather than printed as typed.
                    Text.AddRichContent(Nota.Nota)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(15)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the invoice header notes for one position ("TESTATA" or "FONDO"). The caller must
    ''' pass the position in upper case, since the stored value is upper-cased before the
    ''' comparison.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Note(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ListaNote As ArrayList, ByVal Posizione As String)
        Dim StyleRigaDoc As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim PrimoRigo As Boolean

        Try
            StyleRigaDoc = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' PrimoRigo is local, so it starts True on every call and the bottom-note pass always
            ' gives its first printed note the extra top padding.
            PrimoRigo = True
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' A note is printed only when its POSIZIONE matches the requested position
                ' case-insensitively and its FATTURA flag is "true". The same note list is scanned
                ' twice, once for "TESTATA" before the lines and once for "FONDO" after them.
                If (Nota.CampiCodice.Item("POSIZIONE") & "").ToString.Trim.ToUpper = Posizione AndAlso (Nota.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow()

                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(15)
                    Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(35)
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    ' Only the first bottom note gets 50 points of top padding, which separates
                    ' the block of footer notes from the last invoice line. PrimoRigo is consulted
                    ' only for "FONDO", so header notes always get uniform padding.
                    If Posizione = "FONDO" Then
                        If PrimoRigo Then
                            Cell.Paddings.Top = 50
                            Cell.Paddings.Bottom = 3
                            PrimoRigo = False
                        Else
                            Cell.Paddings.Vertical = 3
                        End If
                    Else
                        Cell.Paddings.Vertical = 3
                    End If
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleRigaDoc
                    Text.AddRichContent(Nota.Nota)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(15)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' The divider content is drawn where the line table breaks across a page, telling the reader
    ''' that the list continues.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Dim Style As Siberix.Report.Text.Style

        Dim Divider As Siberix.Report.Table.IDivider

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim Table As Siberix.Report.Table.ITable

        Try
            Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Divider = TablePrincipale.Divider
            Divider.Inner = True

            Cell = Divider.AddCell
            Table = Cell.AddTable()
            Table.Spacings.All = 0
            Table.Paddings.All = 0

            Row = Table.AddRow

            Cell = Row.AddCell
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Style = Style
            Text.Alignment = Siberix.Report.TextAlignment.Center
            ' The divider text is fixed and Italian, whichever label dictionary was loaded.
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ' -----------------------------------------------------------------------------------------------------------
    '                                     TABELLA FINALE 
    ' -----------------------------------------------------------------------------------------------------------
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Dim StyleRiepilogoTotale As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotaleDati As Siberix.Report.Text.Style

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Try
            StyleRiepilogoTotale = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotaleDati = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, TotaleMerce, TotaleAValore, TotaleSconti, NCapi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the totals block as ten rows: amount totals, VAT summary and due dates, weights and
    ''' grand total, transport, and appearance of goods with the number of packages.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef TotaleMerce As Decimal, ByRef TotaleAValore As Decimal, ByRef TotaleSconti As Decimal, ByRef NCapi As Integer)
        Dim FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento

        Dim Row As Siberix.Report.Table.IRow
        Dim Cell As Siberix.Report.Table.ICell
        Dim Text As Siberix.Report.Text.IText

        Dim StyleRiepilogoTotale As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotaleDati As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotaleDatiFond As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotalePiccolo As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotaleMontanti As Siberix.Report.Text.Style
        Dim StyleRiepilogoTotaleMontantiG As Siberix.Report.Text.Style

        Try
            ' The payment-method helper is used only to compute due dates when the invoice has
            ' none stored.
            FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)

            StyleRiepilogoTotale = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotaleDati = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotaleDatiFond = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotalePiccolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotaleMontanti = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            StyleRiepilogoTotaleMontantiG = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Row 1 holds five captions over the row 2 values; its widths, 15, 15, 40, 20 and 10,
            ' differ from the seven line-table columns.
            Row = Table.AddRow()

            Cell = Row.AddCell

            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("totalemerce") Then
                Text.AddContent(Language.Item("totalemerce").ToUpper)
            Else
                Text.AddContent("TOTALE MERCE")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("totaleavalore") Then
                Text.AddContent(Language.Item("totaleavalore").ToUpper)
            Else
                Text.AddContent("TOTALE A VALORE")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            Text.AddContent(" ")

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("totalesconti") Then
                Text.AddContent(Language.Item("totalesconti").ToUpper)
            Else
                Text.AddContent("TOTALE SCONTI")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("ncapi") Then
                Text.AddContent(Language.Item("ncapi").ToUpper)
            Else
                Text.AddContent("N° CAPI")
            End If

            ' ---------- RIGA 2 
            Row = Table.AddRow()

            ' Row 2 holds the values under the row 1 captions with the same five widths; the
            ' numeric cells are right-aligned.
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            ' A total of zero prints as a blank. A non-zero total is rounded to 2 decimals before
            ' formatting, the same way the line amounts are rounded.
            If TotaleMerce <> 0 Then
                Text.AddContent(Math.Round(TotaleMerce, 2).ToString("N" & NumeroDecimaliValori))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            If TotaleAValore <> 0 Then
                Text.AddContent(Math.Round(TotaleAValore, 2).ToString("N" & NumeroDecimaliValori))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            ' The 40-wide middle cell prints a fixed dictionary text with no value; when the key
            ' is missing, the key itself is printed.
            If Language.ContainsKey("elrelin_doccontributoconai") Then
                Text.AddContent(Language.Item("elrelin_doccontributoconai").ToUpper)
            Else
                Text.AddContent("elrelin_doccontributoconai")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            If TotaleSconti <> 0 Then
                ' TotaleSconti collects only negative amounts, so negating it prints the discounts
                ' as a positive figure; for example, a total of −15.50 prints as 15.50.
                Text.AddContent((-System.Math.Round(TotaleSconti, 2)).ToString("N" & NumeroDecimaliValori))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            ' NCapi is a whole number but is formatted with the quantity decimals, so 4 pieces
            ' print as 4.00 when NumeroDecimaliQta is 2.
            If NCapi <> 0 Then
                Text.AddContent(NCapi.ToString("N" & NumeroDecimaliQta))
            Else
                Text.AddContent(" ")
            End If

            ' ---------- RIGA 3
            Row = Table.AddRow()

            ' Row 3 switches to four columns, 30, 20, 20 and 30, holding the captions of the VAT
            ' summary and the due dates.
            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("codiceivadesc") Then
                Text.AddContent(Language.Item("codiceivadesc").ToUpper)
            Else
                Text.AddContent("CODICE IVA / DESCRIZIONE ")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("htpdoc_imponibile") Then
                Text.AddContent(Language.Item("htpdoc_imponibile").ToUpper)
            Else
                Text.AddContent("IMPONIBILE")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("importoiva") Then
                Text.AddContent(Language.Item("importoiva").ToUpper)
            Else
                Text.AddContent("IMPORTO  IVA")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("datascadimporto") Then
                Text.AddContent(Language.Item("datascadimporto").ToUpper)
            Else
                Text.AddContent("DATA SCAD. IMPORTO")
            End If

            ' ---------- RIGA 4

            Dim RiepilogoCodiceIva As String
            RiepilogoCodiceIva = ""
            Dim RiepilogoImponibile As String
            RiepilogoImponibile = ""
            Dim RiepilogoImportoIva As String
            RiepilogoImportoIva = ""
            Dim PresenzaCodiceIva As Boolean
            PresenzaCodiceIva = False
            Dim TotaleImposte As Decimal
            TotaleImposte = 0

            Dim CodiceAssogiva As String

            Dim Dictionary As System.Collections.IDictionaryEnumerator
            Dim Imponibile As Decimal
            Dim Aliquota As Decimal
            Dim ImportoIva As Decimal

            ' The VAT summary is built as three parallel multi-line strings: codes with
            ' descriptions, taxable amounts, and VAT amounts. Every non-empty key appends exactly
            ' one line to each of the three strings, with " " standing in for a zero amount, so
            ' the three cells line up row by row. Any change must keep one line per key in every
            ' column.
            If ElencoImponibili IsNot Nothing Then
                Dictionary = ElencoImponibili.GetEnumerator
                ' The codes come out in Hashtable enumeration order, which is not sorted. The
                ' three columns stay aligned only because they are filled in the same pass.
                While Dictionary.MoveNext = True
                    ' Keys that are blank, which come from rows without a VAT code, are skipped.
                    ' Their amounts do not reach the summary or TotaleImposte.
                    If (Dictionary.Current.key.ToString & "").Trim() <> "" Then
                        ' The additional description is fetched first to decide the layout, so the
                        ' main description is looked up separately in each branch below.
                        CodiceAssogiva = (Utility.GetCodeValue(DBData, "an_assogiva", Dictionary.Current.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "").ToString
                        ' When the VAT code has an additional description, it is placed between
                        ' the code and the main description. Otherwise the line is just the code
                        ' and the main description.
                        If (CodiceAssogiva & "").Trim() <> "" Then
                            ' For a code V1 with additional text A and main description B, the
                            ' line reads "V1 - A - B"; without additional text it reads "V1 - B".
                            RiepilogoCodiceIva = RiepilogoCodiceIva & Dictionary.Current.key.ToString() & " - " & CodiceAssogiva & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Dictionary.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString & System.Environment.NewLine
                        Else
                            RiepilogoCodiceIva = RiepilogoCodiceIva & Dictionary.Current.key.ToString() & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Dictionary.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString & System.Environment.NewLine
                        End If
                        Imponibile = CDec(Dictionary.Current.value)
                        ' A rate that CDec cannot convert throws, which abandons the rest of the
                        ' totals table, since this method's Catch only logs.
                        Aliquota = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Dictionary.Current.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                        ' VAT is computed per code as taxable / 100 × rate, rounded to 2 decimals
                        ' with midpoint away from zero. For example, 123.45 at a rate of 10 gives
                        ' 12.345, which prints as 12.35; the default to-even rounding would give
                        ' 12.34.
                        ImportoIva = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)
                        ' TotaleImposte is recomputed here from the summary lines. It is used for
                        ' the computed due dates and for the grand total, while the TOTALE IVA
                        ' cell further down prints TestataFattura.TotaleImposte as stored on the
                        ' invoice.
                        TotaleImposte = TotaleImposte + ImportoIva
                        If Imponibile <> 0 Then
                            RiepilogoImponibile = RiepilogoImponibile & Imponibile.ToString("N" & NumeroDecimaliValori) & System.Environment.NewLine
                        Else
                            RiepilogoImponibile = RiepilogoImponibile & " " & System.Environment.NewLine
                        End If
                        If ImportoIva <> 0 Then
                            RiepilogoImportoIva = RiepilogoImportoIva & ImportoIva.ToString("N" & NumeroDecimaliValori) & System.Environment.NewLine
                        Else
                            RiepilogoImportoIva = RiepilogoImportoIva & " " & System.Environment.NewLine
                        End If
                    End If
                End While
            End If

            ' CondizioniPagamento collects one line per instalment in the form "dd/MM/yyyy
            ' amount", with three spaces between date and amount.
            Dim CondizioniPagamento As String
            CondizioniPagamento = ""
            Dim IndexCondizioniPag As Integer = 1
            ' GeneraStampa already rejects header keys of zero or less, so on that path this test
            ' always passes and the due-date cell is filled.
            If TestataFattura.Chiave > 0 Then
                Dim SqlQuery As String
                Dim CommandScadenza As System.Data.Odbc.OdbcCommand
                Dim ValoreGiaPagato As Object
                Dim ValoreGiaPagatoDecimal As Decimal

                ' This adds up every advance payment recorded for the invoice. SUM returns DBNull
                ' when there are no rows, which the check below turns into zero.
                SqlQuery = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                CommandScadenza = New System.Data.Odbc.OdbcCommand(SqlQuery, DBData)

                ValoreGiaPagato = CommandScadenza.ExecuteScalar
                ValoreGiaPagatoDecimal = 0
                If ValoreGiaPagato IsNot System.DBNull.Value Then
                    ValoreGiaPagatoDecimal = CDec(ValoreGiaPagato)
                End If

                Dim Scadenze As ArrayList
                Scadenze = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                ' Stored due dates are printed as they are. Only when the invoice has none are
                ' instalments computed from the payment method. That computed path alone uses
                ' Totale minus the advances already paid: for example, a Totale of 1000 with 300
                ' in advances passes 700 as the base, while VAT is passed separately as
                ' TotaleImposte.
                If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then
                    For Each Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita In Scadenze
                        ' DataScadenza must be an eight-digit yyyyMMdd value. ParseExact throws on
                        ' anything else, and the throw abandons the rest of the footer table.
                        CondizioniPagamento = CondizioniPagamento & Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N" & NumeroDecimaliValori) & System.Environment.NewLine
                    Next
                Else
                    Dim ListaScadenze As ArrayList
                    ListaScadenze = FunzioniModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, (TestataFattura.Totale - ValoreGiaPagatoDecimal), TotaleImposte, Intestatario.AttributiFinanziari, 0, 0)
                    If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                        For Each ScadenzaR As PWKernel.FunzioniModalitaPagamento.Scadenza In ListaScadenze
                            ' Each computed instalment prints its date and the sum of its taxable
                            ' share and VAT share. Stored instalments print their own Importo.
                            CondizioniPagamento = CondizioniPagamento & Date.ParseExact(ScadenzaR.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (ScadenzaR.ValoreRata + ScadenzaR.ValoreIva).ToString("N" & NumeroDecimaliValori) & System.Environment.NewLine
                        Next
                    End If
                End If
            End If


            ' Row 4 puts the three VAT strings and the due dates side by side in the same four
            ' widths as row 3; each string ends with a line break after its last entry.
            Row = Table.AddRow()

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            ' Trim also strips line breaks, so a column whose entries are all " " placeholders,
            ' such as VAT amounts that are all zero, prints as a single blank instead.
            If (RiepilogoCodiceIva & "").trim() <> "" Then
                Text.AddContent(RiepilogoCodiceIva)
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            If (RiepilogoImponibile & "").trim() <> "" Then
                Text.AddContent(RiepilogoImponibile)
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            If (RiepilogoImportoIva & "").trim() <> "" Then
                Text.AddContent(RiepilogoImportoIva)
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            If (CondizioniPagamento & "").trim() <> "" Then
                Text.AddContent(CondizioniPagamento)
            Else
                Text.AddContent(" ")
            End If

            ' ---------- RIGA 5

            Row = Table.AddRow()

            ' Row 5 returns to five captions, 15, 15, 20, 20 and 30, matching the value widths of
            ' row 6 below.
            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("pesolordokg") Then
                Text.AddContent(Language.Item("pesolordokg").ToUpper)
            Else
                Text.AddContent("PESO LORDO KG ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("pesonettokg") Then
                Text.AddContent(Language.Item("pesonettokg").ToUpper)
            Else
                Text.AddContent("PESO NETTO KG")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("totaleimponibile") Then
                Text.AddContent(Language.Item("totaleimponibile").ToUpper)
            Else
                Text.AddContent("TOTALE IMPONIBILE")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("totaleiva") Then
                Text.AddContent(Language.Item("totaleiva").ToUpper)
            Else
                Text.AddContent("TOTALE IVA")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontantiG
            If Language.ContainsKey("totalefattura") Then
                Text.AddContent(Language.Item("totalefattura").ToUpper)
            Else
                Text.AddContent("TOTALE FATTURA")
            End If

            ' ---------- RIGA 6

            Row = Table.AddRow()

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            ' The weights and the number of packages are printed only when they are above zero; a
            ' zero or negative value leaves the cell blank.
            If TestataFattura.PesoLordo > 0 Then
                Text.AddContent(TestataFattura.PesoLordo.ToString("N" & NumeroDecimaliValori))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(15)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            If TestataFattura.PesoNetto > 0 Then
                Text.AddContent(TestataFattura.PesoNetto.ToString("N" & NumeroDecimaliValori))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            ' The taxable total is always printed from the stored header value, even when zero,
            ' unlike the goods and value totals in row 2.
            Text.AddContent(TestataFattura.Totale.ToString("N" & NumeroDecimaliValori))

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            Text.AddContent(TestataFattura.TotaleImposte.ToString("N" & NumeroDecimaliValori))

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotale
            ' The grand total is the stored taxable Totale, plus the VAT recomputed above, minus
            ' the payment discount value vaScontoPag. For example, 1000.00 + 220.00 − 20.00 gives
            ' 1200.00.
            Text.AddContent((TestataFattura.Totale + TotaleImposte - TestataFattura.vaScontoPag).ToString("N" & NumeroDecimaliValori))


            ' ---------- RIGA 7

            Row = Table.AddRow()

            ' Row 7 uses three columns, 30, 40 and 30, for the transport captions; row 8 repeats
            ' the same widths for their values.
            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("trasportoacura") Then
                Text.AddContent(Language.Item("trasportoacura").ToUpper)
            Else
                Text.AddContent("TRASPORTO A CURA DEL ")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("iniziodeltrasporto") Then
                Text.AddContent(Language.Item("iniziodeltrasporto").ToUpper)
            Else
                Text.AddContent("INIZIO DEL TRASPORTO O CONSEGNA")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("firmaconducente") Then
                Text.AddContent(Language.Item("firmaconducente").ToUpper)
            Else
                Text.AddContent("FIRMA DEL CONDUCENTE")
            End If

            ' ---------- RIGA 8

            Row = Table.AddRow()

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            If (TestataFattura.ModalitaConsegna & "").Trim() <> "" Then
                ' Only the delivery terms are filled in row 8; the start-of-transport and
                ' driver-signature cells print a blank.
                Text.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString().Trim())
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            Text.AddContent(" ")

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            Text.AddContent(" ")

            ' ---------- RIGA 9

            Row = Table.AddRow()

            ' Rows 9 and 10 use three columns of 50, 20 and 30 for the appearance of goods, the
            ' number of packages and the recipient's signature.
            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("aspettoestbeni") Then
                Text.AddContent(Language.Item("aspettoestbeni").ToUpper)
            Else
                Text.AddContent("ASPETTOESTERIOREBENI")
            End If


            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("numerocolli") Then
                Text.AddContent(Language.Item("numerocolli").ToUpper)
            Else
                Text.AddContent("NUMERO COLLI")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleMontanti
            If Language.ContainsKey("firmadestinatario") Then
                Text.AddContent(Language.Item("firmadestinatario").ToUpper)
            Else
                Text.AddContent("FIRMA DEL DESTINATARIO")
            End If

            ' ------ RIGA 10

            Row = Table.AddRow()

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            ' Boolean.Parse accepts only "True" or "False" in any letter case. Any other value
            ' throws and abandons the remaining cells of the totals table.
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb.Item("ASPETTOESTERIOREBENITABELLATO")) Then
                ' In tabled mode both appearance codes are looked up and printed on separate
                ' lines. The line break is added even when the first code is empty, so the second
                ' code always prints on the second line.
                If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim() <> "" Then
                    Text.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
                End If
                Text.AddContent(System.Environment.NewLine)
                If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim() <> "" Then
                    Text.AddContent((Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
                End If
            Else
                ' In free-text mode only the first appearance field is printed. VB treats Nothing
                ' as equal to "" here, so a missing value prints a blank cell.
                If TestataFattura.AspettoEsterioreDeiBeni1 <> "" Then
                    Text.AddContent(TestataFattura.AspettoEsterioreDeiBeni1)
                Else
                    Text.AddContent(" ")
                End If
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleRiepilogoTotaleDati
            ' The number of packages is formatted with the quantity decimals.
            If TestataFattura.Colli > 0 Then
                Text.AddContent(TestataFattura.Colli.ToString("N" & NumeroDecimaliQta))
            Else
                Text.AddContent(" ")
            End If

            Cell = Row.AddCell
            Text = Cell.AddText
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleRiepilogoTotaleDati
            ' The recipient signature cell is left blank; its bottom border, with those of the two
            ' cells before it, closes the totals table.
            Text.AddContent(" ")

        Catch ex As Exception
            ' Any exception here is logged and swallowed; rows already added stay in the report,
            ' so the totals table can be published cut short.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region
    End Class
