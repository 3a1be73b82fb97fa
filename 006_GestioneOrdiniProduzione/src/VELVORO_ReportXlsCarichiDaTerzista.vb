' Builds a one-sheet spreadsheet that lists the rows of a carico/scarico document from
' velvoro_ordprz_cocate, and returns the generated file's path after Utility.CryptData, or an
' empty string on failure. The GeneraStampa overload without a connection opens one from the login
' and delegates to the overload that takes a connection. That overload reads the document number
' and date, composes the file path and calls GeneraExcel. GeneraExcel fills two shared structures
' in a fixed order: the title row, the column header row, then one row per table record. Righe
' holds each row as a list of cell values, and Cella maps "row/column" keys to cell formatting,
' while a ByRef row counter is advanced by each step. It then passes them, with the styles from
' GeneraExcel_CreaStile, to ExcelMaker under the sheet key CarichiDaTerzista.
Imports System.Data.Odbc

Public Class VELVORO_ReportXlsCarichiDaTerzista
    ''' <summary>
    ''' Supplies the company database connection string and the user name written with logged
    ''' errors; the helper objects below are built from it.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    Dim Language As Dictionary(Of String, String)
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' Stores the login and creates the helpers from it, so Utility and the kernel helpers act for
    ''' the same user and company as the report; every other method relies on these fields being set
    ''' here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
    End Sub

    ''' <summary>
    ''' Prepara la stampa xls dei carichi da terzista
    ''' </summary>
    ''' <param name="ChiaveDocumento">Chiave del documento carico/scarico</param>
    ''' <returns>Percorso cifrato del file xls generato</returns>
    ''' <remarks>Wrapper della funzione reale</remarks>
    Public Function GeneraStampa(ByVal ChiaveDocumento As Integer) As String
        ' Only the Catch assigns this. The success path leaves through the Return inside Try, so
        ' reaching the final Return means a failure happened and the result is an empty string.
        Dim ReturnValue As String
        Dim DBData As New OdbcConnection

        Try
            '-------------------
            ' Connessione db
            '-------------------
            DBData.ConnectionString = Login.DBAziendaString
            ' Opening the connection is the main step that can throw out to this Catch, since the
            ' overload catches its own errors and returns an empty string instead.
            DBData.Open()

            '-----------------------
            ' Invoca la funzione overload che effettivamente prepara il file
            '-----------------------
            Dim ReturnFunction As String = GeneraStampa(DBData, ChiaveDocumento)

            '-------------------
            ' chiude il db
            '-------------------
            DBData.Close()

            '-----------------------
            ' Ritorna il file
            '-----------------------
            Return ReturnFunction

        Catch tr As Exception
            ' Errors are logged and turned into an empty string, so callers detect failure by
            ' testing for "" rather than by catching.
            Utility.LogRecord(tr, Login.Utente)
            ReturnValue = ""
        Finally
            '--------------------------------
            ' Sicurezza: chiude il db
            '--------------------------------
            If DBData.State <> ConnectionState.Closed Then
                ' Closes the connection when an exception interrupted the Try after Open
                ' succeeded. Finally also runs after the Return above, where the connection is
                ' already closed and this test skips the call.
                DBData.Close()
            End If
        End Try

        '--------------------------------
        ' Resituisce il ritorno della funzione
        '--------------------------------
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Prepara la stampa xls dei carichi da terzista
    ''' </summary>
    ''' <param name="DBData">Connessione al db</param>
    ''' <param name="ChiaveDocumento">Chiave del documento carico/scarico</param>
    ''' <returns>Percorso cifrato del file xls generato</returns>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByVal ChiaveDocumento As Integer) As String

        ' DBData is passed ByRef but never reassigned; the caller owns the connection, must open
        ' it beforehand and closes it afterwards, and this overload leaves it open even on
        ' failure.
        Try

            '------------------------------
            'recuperao il codice documento
            '------------------------------
            Dim NumeroDocumento As String = ""
            Dim DataDocumento As Integer = 0
            ' The same table and filter are read again in GeneraExcel_Body. Here only the first
            ' matching row is used, and its number and date are taken as the values for the whole
            ' document.
            Dim Query As String = "SELECT * FROM velvoro_ordprz_cocate WHERE CHIAVEDOCUMENTO=" & ChiaveDocumento
            Dim Adapter As New OdbcDataAdapter(Query, DBData)
            Dim TableData As New DataTable
            Adapter.Fill(TableData)
            For Each Riga As DataRow In TableData.Rows
                NumeroDocumento = Riga("NUMERODOCUMENTO")
                DataDocumento = Riga("DATADOCUMENTO")
                ' If no row matches, NumeroDocumento stays "" and DataDocumento stays 0. The file
                ' is then named CarichiDaTerzista_.xls, and the title row cannot parse the date
                ' (see GeneraExcel_Intestazione).
                Exit For
            Next

            '-----------------------
            ' Indirizzo di salvataggio del file da generare
            '-----------------------
            Dim NomeFile As String = "CarichiDaTerzista_" & NumeroDocumento & ".xls"
            ' The folder comes from Utility.CreatePath for the Generic path type, and the file
            ' name is appended to it directly with no separator added here.
            Dim IndirizzoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & NomeFile

            '---------------------
            ' Crea file Excel
            '---------------------
            GeneraExcel(DBData, ChiaveDocumento, IndirizzoFile, NumeroDocumento, DataDocumento)

            'Stampo
            Return Utility.CryptData(IndirizzoFile)

        Catch tr As Exception
            Utility.LogRecord(tr, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Prepara la stampa xls
    ''' </summary>
    ''' <param name="DBData"> connessione al database</param>
    ''' <param name="ChiaveDocumento">Chiave del documento carico/scarico</param>
    ''' <param name="IndirizzoFile">Indirizzo File Excel da creare</param>
    ''' <remarks>La funzione crea un file in formato orizzontale, il portrait non e' gestito</remarks>
    Private Sub GeneraExcel(ByRef DBData As OdbcConnection, ByVal ChiaveDocumento As Integer, ByVal IndirizzoFile As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer)
        Try

            '-----------------------------
            ' Dichiara e crea le variabili ed oggetti che conterranno il file Excel
            '-----------------------------
            Dim Righe As New ArrayList
            Dim Cella As New Hashtable
            Dim ContaRighe As Integer = 0

            '------------------------
            ' Stampa Intestazione
            '------------------------
            GeneraExcel_Intestazione(DBData, Righe, Cella, ContaRighe, ChiaveDocumento, NumeroDocumento, DataDocumento)

            '------------------------
            ' Stampa Header
            '------------------------
            GeneraExcel_Header(Righe, Cella, ContaRighe)

            '------------------------
            ' Stampa dettaglio
            '------------------------
            GeneraExcel_Body(DBData, Righe, Cella, ContaRighe, ChiaveDocumento)

            '-----------------------
            ' Genera il file Excel
            '-----------------------
            Dim Excel As New ExcelMaker.ExcelMaker
            ' All three collections use the same sheet key, CarichiDaTerzista, and IndexPage lists
            ' it as the only sheet.
            Dim DataExcel As New Hashtable
            DataExcel.Add("CarichiDaTerzista", Righe)
            Dim ApplyStyleCollection As New Hashtable
            ApplyStyleCollection.Add("CarichiDaTerzista", Cella)
            Dim IndexPage As New ArrayList
            IndexPage.Add("CarichiDaTerzista")

            With Excel
                ' GeneraExcel_CreaStile returns Nothing if it fails, and that Nothing is assigned
                ' here. The StyleName given to each cell refers to a Name defined there.
                .StyleCollection = GeneraExcel_CreaStile()
                .DataCollection = DataExcel
                .IndexCollection = IndexPage
                .ApplyStyleCollection = ApplyStyleCollection
                .Orientamento = ExcelMaker.ExcelMaker.ValoreOrientamento.Landscape
                ' Eight widths, one per column, in the order written by GeneraExcel_Header and
                ' GeneraExcel_Body: line, line description, order number, order date, product,
                ' product description, quantity and scrap quantity.
                Dim ltwidthcolonne As New ArrayList
                ltwidthcolonne.Add(40)
                ltwidthcolonne.Add(120)
                ltwidthcolonne.Add(70)
                ltwidthcolonne.Add(70)
                ltwidthcolonne.Add(100)
                ltwidthcolonne.Add(160)
                ltwidthcolonne.Add(60)
                ltwidthcolonne.Add(60)

                .WidthColonne = ltwidthcolonne
                .GenerateFile(IndirizzoFile)
            End With

        Catch tr As Exception
            ' Logged with the fixed label PWNET instead of the login user, then rethrown, so
            ' GeneraStampa turns the failure into an empty string.
            Utility.LogRecord(tr, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Crea lo Stile del documento excel
    ''' </summary>
    ''' <returns>ArrayList degli stili</returns>
    Private Function GeneraExcel_CreaStile() As ArrayList
        Try
            ' Styles are matched to cells by Name. The cells of this report use styletitleblue,
            ' styleheader, styleblack and decimalstyleblack.
            Dim StyleCollection As New ArrayList
            '-----------------------
            ' Creazione Bordature
            '-----------------------
            Dim BorderCollection As New ArrayList
            Dim Border As ExcelMaker.ExcelMaker.Border
            'Bordature colore nero
            Border = New ExcelMaker.ExcelMaker.Border
            Border.Color = Drawing.Color.Black
            Border.LineStyle = "Continuous"
            Border.Position = "Top"
            Border.Weight = 1
            BorderCollection.Add(Border)
            Border = New ExcelMaker.ExcelMaker.Border
            Border.Color = Drawing.Color.Black
            Border.LineStyle = "Continuous"
            Border.Position = "Left"
            Border.Weight = 1
            BorderCollection.Add(Border)
            Border = New ExcelMaker.ExcelMaker.Border
            Border.Color = Drawing.Color.Black
            Border.LineStyle = "Continuous"
            Border.Position = "Right"
            Border.Weight = 1
            BorderCollection.Add(Border)
            Border = New ExcelMaker.ExcelMaker.Border
            Border.Color = Drawing.Color.Black
            Border.LineStyle = "Continuous"
            Border.Position = "Bottom"
            Border.Weight = 1
            BorderCollection.Add(Border)

            '---------------------
            ' Creazione Stile
            '---------------------
            Dim Style As ExcelMaker.ExcelMaker.StyleSheet

            'Stile Titolo
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Red
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = True
            Style.Font.Enable = True
            Style.BackColor = Drawing.Color.LightCyan
            Style.Name = "styletitlered"
            Style.Font.Size = 8
            StyleCollection.Add(Style)

            'Stile Titolo blu
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Navy
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = True
            Style.Font.Enable = True
            Style.Name = "styletitleblue"
            Style.Font.Size = 8
            StyleCollection.Add(Style)

            'Stile Header
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            ' Header cells are centred on both axes, with a beige background and size 8 text, and
            ' use the shared border list.
            Style.Font.Size = 8
            Style.Font.Color = Drawing.Color.Black
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.BackColor = Drawing.Color.Beige
            Style.Name = "styleheader"
            Style.Alignment.Vertical = "Center"
            Style.Alignment.Horizontal = "Center"
            Style.Alignment.Enable = True
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile Black
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            ' Text cells of the body use this style: size 6 and bordered, with no background
            ' colour.
            Style.Font.Color = Drawing.Color.Black
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "styleblack"
            Style.Font.Size = 6
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile Black bold
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Black
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "styleblackbold"
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile green bold
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Green
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "stylegreenbold"
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile blu bold
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Navy
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "stylebluebold"
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile blu
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Navy
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "styleblue"
            Style.Font.Size = 6
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile red
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Red
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "stylered"
            Style.Font.Size = 6
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile Elementi decimali black
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            ' Numeric body cells use this style, which is right-aligned with the Standard number
            ' format. The quantities arrive as strings already formatted with N0 in
            ' GeneraExcel_Body.
            Style.Font.Color = Drawing.Color.Black
            Style.NumberFormat = "Standard"
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "decimalstyleblack"
            Style.Alignment.Horizontal = "Right"
            Style.Alignment.Enable = True
            Style.Font.Size = 6
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)


            'Stile Elementi decimali black bold
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Black
            Style.NumberFormat = "Standard"
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "decimalstyleblackbold"
            Style.Alignment.Horizontal = "Right"
            Style.Alignment.Enable = True
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile Elementi decimali green
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Green
            Style.NumberFormat = "Standard"
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "decimalstylegreenbold"
            Style.Alignment.Horizontal = "Right"
            Style.Alignment.Enable = True
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            'Stile Elementi decimali blu
            Style = New ExcelMaker.ExcelMaker.StyleSheet
            Style.Font.Color = Drawing.Color.Navy
            Style.NumberFormat = "Standard"
            Style.Font.Family = "Arial Unicode MS"
            Style.Font.Bold = False
            Style.Font.Enable = True
            Style.Name = "decimalstylebluebold"
            Style.Alignment.Horizontal = "Right"
            Style.Alignment.Enable = True
            Style.Font.Size = 7
            Style.Borders = BorderCollection
            StyleCollection.Add(Style)

            Return StyleCollection
        Catch tr As Exception
            Utility.LogRecord(tr, Login.Utente)
            ' On failure the error is logged and Nothing is returned instead of a partial list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Genera l'intestazione del file excel
    ''' </summary>
    ''' <param name="Righe">Raccolta delle righe excel</param>
    ''' <param name="Cella">Raccolta delle celle in cui ogni voce contiene il collegamento alla riga</param>
    ''' <param name="ContaRighe">Contatortre riga</param>
    ''' <remarks>Senza margine sinistro</remarks>
    Private Sub GeneraExcel_Intestazione(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal ChiaveDocumento As Integer, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer)
        ' ContaRighe is the index of the title row, which is 0 when called from GeneraExcel.
        Try
            Dim ContaCelle As Integer = 0

            '-----------------------
            ' Dichiara e crea le singole righe che saranno infine inserite nell'arraylist Righe
            '-----------------------
            Dim Riga As ArrayList
            Dim World As ExcelMaker.ExcelMaker.CellProperty

            '------------------------
            ' Crea Intestazione
            '------------------------

            '------------------------
            ' Riga 0 ' RIGA IN CUI SCRIVO IL TITOLO DEL DOCUMENTO
            '------------------------
            Riga = New ArrayList

            'Scrivo titolo
            World = New ExcelMaker.ExcelMaker.CellProperty
            ' The title is the only cell in its row. It gets CellSpan 7, while every header and
            ' body cell gets 0.
            World.CellSpan = 7
            World.RowSpan = 0
            World.StyleName = "styletitleblue"
            ' DataDocumento is an integer in yyyyMMdd form. It is converted to text, parsed with
            ' that pattern and written back as dd/MM/yyyy. A value of 0, which is left when no
            ' document row was found, does not match the pattern and throws here, before the row
            ' or its cell key are added.
            Riga.Add("DOCUMENTO N. " & NumeroDocumento & " DEL " & Date.ParseExact(DataDocumento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            ' Cell keys have the form row/column, so the title is keyed "0/0".
            Cella.Add(ContaRighe & "/" & ContaCelle, World)

            ContaCelle += 1
            ' AGGIUNGO LA RIGA DELL'INTESTAZIONE ALLE RIGHE DEL FOGLIO EXCEL
            Righe.Add(Riga)
            ' Moves the counter past the title so the header lands on the next row.
            ContaRighe += 1

        Catch tr As Exception
            ' Not rethrown. On failure the title row and the counter increment are skipped, and
            ' the header takes over this row index.
            Utility.LogRecord(tr, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Genera la parte dell'header del file excel
    ''' </summary>
    ''' <param name="Righe">Raccolta delle righe excel</param>
    ''' <param name="Cella">Raccolta delle celle in cui ogni voce contiene il collegamento alla riga</param>
    ''' <param name="ContaRighe">Contatortre riga</param>
    Private Sub GeneraExcel_Header(ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer)
        Try
            ' Adds one row of eight column titles. Their order must match the cell order in
            ' GeneraExcel_Body and the widths set in GeneraExcel.
            Dim ContaCelle As Integer = 0

            '-----------------------
            ' Dichiara e crea le singole righe che saranno infine inserite nell'arraylist Righe
            '-----------------------
            Dim Riga As ArrayList
            Dim World As ExcelMaker.ExcelMaker.CellProperty

            '------------------------
            ' Riga header ' RIGA IN CUI SCRIVO I TITOLI DELLE COLONNE
            '------------------------
            Riga = New ArrayList

            'Scrivo l'Header
            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("LINEA")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("DESCRIZIONE LINEA")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("N. ORDINE")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("DATA ORDINE")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("ARTICOLO")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("DESCRIZIONE ARTICOLO")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("QUANTITA'")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            World = New ExcelMaker.ExcelMaker.CellProperty
            World.CellSpan = 0
            World.RowSpan = 0
            World.StyleName = "styleheader"
            Riga.Add("QTA' SCARTI")
            Cella.Add(ContaRighe & "/" & ContaCelle, World)
            ContaCelle += 1

            ' AGGIUNGO LA RIGA DELL'HEADER ALLE RIGHE DEL FOGLIO EXCEL
            Righe.Add(Riga)
            ' Leaves ContaRighe at the index of the first body row.
            ContaRighe += 1

        Catch tr As Exception
            ' Errors are logged and swallowed. If the row breaks off partway, some of its keys are
            ' already in Cella while ContaRighe has not advanced, so the first body row would
            ' reuse those keys and Cella.Add would throw there.
            Utility.LogRecord(tr, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Estrae tutti i documenti generando le righe excel
    ''' </summary>
    ''' <remarks>Senza margine sinistro</remarks>
    Private Sub GeneraExcel_Body(ByRef DBData As OdbcConnection, ByRef Righe As ArrayList, ByRef Cella As Hashtable, ByRef ContaRighe As Integer, ByVal ChiaveDocumento As Integer)
        Try
            '----------------------------
            ' Cerca le righe nella tabella
            '----------------------------
            Dim Query As String = "SELECT * FROM velvoro_ordprz_cocate WHERE CHIAVEDOCUMENTO=" & ChiaveDocumento
            Query += " ORDER BY CODICEPRODOTTO,CHIAVEORDINE"
            Dim Adapter As New OdbcDataAdapter(Query, DBData)
            Dim TableData As New DataTable
            Adapter.Fill(TableData)
            ' Each table row becomes exactly one sheet row. With no rows, the sheet holds only the
            ' title and header.
            For Each RigaTabella As DataRow In TableData.Rows

                '----------------------
                ' Recupero l'ordine di produzione
                '----------------------
                Dim OP As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, RigaTabella("CHIAVEORDINE"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' A production order that cannot be read throws. The Catch below logs it and
                ' passes it on, so the report as a whole fails.
                If OP.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione")
                End If

                '-----------------------
                ' Stampa il dettaglio delle righe
                '-----------------------
                Dim ContaCelle As Integer = 0

                '-----------------------
                ' Dichiara e crea le singole righe che saranno infine inserite nell'arraylist Righe documento
                '-----------------------
                Dim Riga As ArrayList
                Dim World As ExcelMaker.ExcelMaker.CellProperty

                '------------------------
                ' Riga documento
                '------------------------
                Riga = New ArrayList

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                Riga.Add(OP.LineaProduzione)
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                ' GetCodeValue looks up DESCRIZIONE by CODICE in an_prz_linee. Appending "" turns
                ' a Nothing result into an empty string before ToString.
                Riga.Add((Utility.GetCodeValue(DBData, "an_prz_linee", OP.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                Riga.Add(OP.NumeroOrdine)
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                ' DataOrdine is expected in yyyyMMdd form, like the document date. A value that
                ' does not parse throws and fails the whole report.
                Riga.Add(Date.ParseExact(OP.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                ' The product code is the table row's own field, the same one used for sorting,
                ' not a value from the production order.
                Riga.Add(RigaTabella("CODICEPRODOTTO").ToString)
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "styleblack"
                ' Same lookup pattern as the line description, against an_prod.
                Riga.Add((Utility.GetCodeValue(DBData, "an_prod", RigaTabella("CODICEPRODOTTO").ToString, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "decimalstyleblack"
                ' The field is converted to text and parsed back as Decimal, both under the
                ' current culture, then formatted with N0, which gives no decimals and adds group
                ' separators. For example, 1234.6 is shown as 1,235 under an English culture.
                Riga.Add(Decimal.Parse(RigaTabella("QUANTITA")).ToString("N0"))
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                World = New ExcelMaker.ExcelMaker.CellProperty
                World.CellSpan = 0
                World.RowSpan = 0
                World.StyleName = "decimalstyleblack"
                ' The scrap quantity goes through the same parse-and-format steps as the quantity.
                Riga.Add(Decimal.Parse(RigaTabella("QUANTITASCARTI")).ToString("N0"))
                Cella.Add(ContaRighe & "/" & ContaCelle, World)
                ContaCelle += 1

                ' The cell keys above use the index from before this increment, so each body row
                ' gets its own row prefix.
                ContaRighe += 1
                Righe.Add(Riga)

            Next

        Catch tr As Exception
            ' Logged with the login user and rethrown. GeneraExcel then logs it again and
            ' rethrows, so GeneraStampa returns an empty string.
            Utility.LogRecord(tr, Login.Utente)
            Throw
        End Try
    End Sub
End Class
