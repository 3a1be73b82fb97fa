' Renders a search popup and its companion pieces, picking the output from the "azione" request
' value: an autocomplete list of matching rows, a product preview panel, or by default a full
' popup window. The full popup is a WebWindow that holds a ScrollTable. Its header is classic
' (code and description) or advanced, depending on whether configuration rows exist in
' an_popupricavz for the "popupricercaavanzato" code. Its body is filled only after a count query
' stays within the row limit, and a footer is added for multi-selection or for the preview div.
' Page_Load sets the shared fields Login, Utility, Language and the row limit before any mode
' runs, and every builder reads request values directly. The search button rebuilds a client-side
' URL from the same request values and posts it back with AjaxExecute, so each search renders this
' control again with page=1.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports System.Globalization
Imports PWKernel

''' <summary>
''' User control whose whole output is decided per request. It has no persistent state beyond the
''' four fields filled in Page_Load, and every builder method reads its parameters straight from
''' Request.
''' </summary>
Public Class PopupGenerico
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Login structure taken from the "PWLOGIN" session entry. It supplies the connection strings
    ''' (DBString, DBAziendaString, DBGlobalString), the user language, the company code used in
    ''' company filters and the user name passed to LogRecord.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from Login in Page_Load. It decrypts the encrypted request values (dbconn,
    ''' filter, column names, onchange), escapes strings for JavaScript with ValidateString, looks
    ''' up code descriptions with GetCodeValue and logs every caught exception.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Labels for the "application" section of the popup dictionary. Every lookup is guarded with
    ''' ContainsKey and falls back to the key text itself, so a missing entry shows the raw key (for
    ''' example "makeachoose") instead of failing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Upper bound on the number of rows the grid will list. When the count query returns more than
    ''' this, both data builders show a single message row asking for a filter instead of the data.
    ''' </summary>
    Private NumeroMassimoRigheSenzaFiltro As Integer

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Fixes the control ID on every request. The generated scripts build element names from
        ' Me.ClientID and Me.ID (for example ClientID & "_HiddenValue", "_CODE", "_TableDati" and
        ' "GruppoCheck_" & Me.ID), so these must come out the same on the page that receives the
        ' AJAX response.
        Me.ID = "PopupGenerico"
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Must come first: every other method reads Login and Utility, and the dictionary path and
        ' all connection strings depend on them.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' Loads the "application" section of the dictionary for the user's language from the
            ' popup's Dictionary folder. If this throws, the catch below logs it and no mode runs,
            ' so the response is empty.
            Language = Utility.GetDictionary(Login.Lingua, Me.Page.Server.MapPath("Applications\PopUpRicerca\Dictionary"), "application")
            ' Row limit is read before dispatching, because both grid builders compare against it.
            InizializzaValori()
            ' Appending "" turns a missing parameter (Nothing) into an empty string, so Trim
            ' cannot fail. Any value other than the two named modes, including none, renders the
            ' full popup.
            Select Case (Request("azione") & "").Trim
                Case "autocomplete"
                    Autocomplete()
                Case "anteprimaelos"
                    AnteprimaMellalia()
                Case Else
                    GeneraPopup()
            End Select
        Catch ex As Exception
            ' Exceptions are logged and not rethrown. Whatever controls were already added before
            ' the failure are still rendered.
            Utility.LogRecord(ex)
        End Try
    End Sub

    Private Sub InizializzaValori()
        Try
            ' Default limit is 600. It is assigned before the parse, so a non-numeric
            ' "numeromaxrighesenzafiltro" throws, is logged, and leaves 600 in place. A value of
            ' "0" makes any non-empty result exceed the limit, so only the message row appears.
            NumeroMassimoRigheSenzaFiltro = 600
            If (Request("numeromaxrighesenzafiltro") & "").Trim <> "" Then
                NumeroMassimoRigheSenzaFiltro = Integer.Parse(Request("numeromaxrighesenzafiltro"))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

    Private Function CodificaJs(Valore As String) As String
        ' Escapes quotes, backslashes and control characters so the value can sit inside a
        ' single-quoted JavaScript literal in the generated onclick code. Appending "" makes
        ' Nothing become an empty string before encoding.
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

#Region "Anteprima Mellalia"

    ''' <summary>
    ''' Genera la parte di anteprima mellalia
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AnteprimaMellalia()
        ' Created outside the Try so the Finally block can check its state and close it even when
        ' opening or a later query fails.
        Dim DBGlobal As New OdbcConnection
        Try
            DBGlobal.ConnectionString = Login.DBGlobalString
            DBGlobal.Open()
            ' Both helper objects are bound to the same Login, and all their lookups below run on
            ' the one global connection opened above.
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            ' Loads the product whose code arrives in "prodottoselezionato". That same raw request
            ' value is reused below for the image lookup and the heading.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBGlobal, Request("prodottoselezionato"), True, True)
            ' Layout of six columns made of three label/value pairs at 10% and 20% each. The image
            ' cell added by StampaTabella_Dati_ImmagineAnteprima sits to their left and spans the
            ' following rows.
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Dim Row As New System.Web.UI.WebControls.TableRow
            Dim Cell As New System.Web.UI.WebControls.TableCell

            'Riga vuota
            Cell.ColumnSpan = 6
            ' First row is a single spacer cell spanning all six columns.
            Cell.Text = "<BR>"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Riga con intestazione e immagine
            Row = New System.Web.UI.WebControls.TableRow
            ' Image cell goes into this row first with RowSpan 5. That covers exactly the five
            ' rows added after it here: heading, description/type, short description/class/brand,
            ' dates, and reference. If the helper fails it logs and adds nothing, so this row
            ' starts with the heading cell instead.
            Me.StampaTabella_Dati_ImmagineAnteprima(DBGlobal, Row, Request("prodottoselezionato"))

            'Descrizione codice prodotto
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 6
            Cell.CssClass = "BoldBlueCell"
            ' Heading shows the HTML-encoded code, then the description looked up in an_prod by
            ' CODICE.
            Cell.Text = Server.HtmlEncode(Request("prodottoselezionato") & "") & " - " & Utility.GetCodeValue(DBGlobal, "an_prod", Request("prodottoselezionato") & "", "CODICE", "DESCRIZIONE")
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Riga con le descrizione e le varie label etc etc
            Row = New System.Web.UI.WebControls.TableRow

            'Descrizione
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Descrizione:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.ColumnSpan = 3
            ' Scans every localized description and keeps the one whose language matches the login
            ' language, ignoring case. If several match, the last wins; if none match, the cell
            ' stays empty.
            For Each Esiste As FunzioniLingue.StrutturaLingua In Prodotto.DescrizioniInLingua
                If Esiste.Lingua.ToLower = Login.Lingua.ToLower Then
                    Cell.Text = Esiste.Valore
                End If
            Next
            Row.Cells.Add(Cell)

            'Tipo prodotto
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Tipo prodotto:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' Type description is appended to the empty text of the new cell, looked up in
            ' an_prod_tipo by the product type code.
            Cell.Text &= Utility.GetCodeValue(DBGlobal, "an_prod_tipo", Prodotto.TipoProdotto, "CODICE", "DESCRIZIONE") & ""
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Descrizione breve
            Row = New System.Web.UI.WebControls.TableRow
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Descrizione Breve:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' Same language match as the long description, applied to the short descriptions.
            For Each Esiste As FunzioniLingue.StrutturaLingua In Prodotto.DescrizioniBreviInLingua
                If Esiste.Lingua.ToLower = Login.Lingua.ToLower Then
                    Cell.Text = Esiste.Valore
                End If
            Next
            Row.Cells.Add(Cell)

            'Cl. merceologica
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Cl. Merceologica:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' The lookup result is kept as Object so DBNull and Nothing can both be detected. When
            ' either comes back, the raw class code is shown instead of a description.
            Dim Objstr As Object = Utility.GetCodeValue(DBGlobal, "an_prod_clsme", Prodotto.ClasseMerceologica, "CODICE", "DESCRIZIONE")
            If (Objstr IsNot DBNull.Value) AndAlso (Objstr IsNot Nothing) Then
                Cell.Text &= Objstr.ToString
            Else
                Cell.Text &= Prodotto.ClasseMerceologica
            End If
            Row.Cells.Add(Cell)

            'Marca
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Marca"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' Same fallback for the brand: description from an_prod_marca when found, otherwise
            ' the brand code itself.
            Objstr = Utility.GetCodeValue(DBGlobal, "an_prod_marca", Prodotto.Marca, "CODICE", "DESCRIZIONE")
            If (Objstr IsNot DBNull.Value) AndAlso (Objstr IsNot Nothing) Then
                Cell.Text &= Objstr.ToString
            Else
                Cell.Text &= Prodotto.Marca
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Prendo le date dalla tabella di servizio
            Dim DataObsolescenza As Integer = 0
            Dim PubblicatoDa As Integer = 0
            Dim PubblicatoA As Integer = 0
            ' an_prod_pagg holds name/value pairs per product (CAMPO and VALORE). The "?" is an
            ' ODBC positional placeholder, so only the order of added parameters matters, not
            ' their names.
            Dim Query As String = "SELECT * FROM an_prod_pagg WHERE CODICEPRODOTTO = ?"
            Dim Adapter As New OdbcDataAdapter(Query, DBGlobal)
            Adapter.SelectCommand.Parameters.AddWithValue("CODICEPRODOTTO", Prodotto.Codice & "")
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            ' Each service row is tested against all three names, and a later duplicate overwrites
            ' an earlier one. VALORE is converted implicitly to Integer, so a non-numeric value
            ' throws and the whole preview is abandoned in the catch.
            For Each Riga As DataRow In Tabella.Rows
                If Riga.Item("CAMPO") = "DATAOBSOLESCENZA" Then DataObsolescenza = Riga.Item("VALORE")
                If Riga.Item("CAMPO") = "PUBBLICATOA" Then PubblicatoA = Riga.Item("VALORE")
                If Riga.Item("CAMPO") = "PUBBLICATODA" Then PubblicatoDa = Riga.Item("VALORE")
            Next

            'Render delle date
            Row = New System.Web.UI.WebControls.TableRow
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Dt. Obsolescenza:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' The integer is converted to text and read with the fixed "yyyyMMdd" pattern, then
            ' written as "dd/MM/yyyy". An eight-digit year-month-day value therefore comes out as
            ' day/month/year.
            If Utility.IsDate(DataObsolescenza) = True Then
                Dim objData As DateTime = DateTime.ParseExact(DataObsolescenza, "yyyyMMdd", New DateTimeFormatInfo)
                Cell.Text = objData.ToString("dd/MM/yyyy")
            End If
            Row.Cells.Add(Cell)

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Dt. Pubb. Da:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' Same conversion for the start of publication.
            If Utility.IsDate(PubblicatoDa) = True Then
                Dim objData As DateTime = DateTime.ParseExact(PubblicatoDa, "yyyyMMdd", New DateTimeFormatInfo)
                Cell.Text = objData.ToString("dd/MM/yyyy")
            End If
            Row.Cells.Add(Cell)

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Dt. Pubb. A:"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            ' Same conversion for the end of publication.
            If Utility.IsDate(PubblicatoA) = True Then
                Dim objData As DateTime = DateTime.ParseExact(PubblicatoA, "yyyyMMdd", New DateTimeFormatInfo)
                Cell.Text = objData.ToString("dd/MM/yyyy")
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            'Riga finale con elenco delle referenze
            Row = New System.Web.UI.WebControls.TableRow
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = "Referenza"
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)
            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 5
            ' Fetches the product's reference list, but only its first entry is shown.
            Dim Referenze As ArrayList = FunzProdotti.RecuperaListaReferenzeProdotto(DBGlobal, Prodotto.Codice, 0)
            If Referenze.Count > 0 Then
                ' Loads the element the first reference points to, with address retrieval turned
                ' off and every optional load flag set to False.
                Dim Elemento As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBGlobal, Referenze(0).CodiceElemeto, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NoRecupero, False, False, False, False, False)
                ' An empty Codice means the element was not found, and the reference cell then
                ' stays empty.
                If Elemento.Codice <> "" Then
                    ' Builds "Cod. <reference code> per <element type description> <element code>
                    ' - <name from an_enti>". Each description comes from its own GetCodeValue
                    ' lookup on the global connection.
                    Cell.Text &= "Cod. " & Referenze(0).CodiceReferenzaProdotto & " per " & Utility.GetCodeValue(DBGlobal, "an_enti_tipo", Elemento.Tipo, "CODICE", "DESCRIZIONE") & " " & Referenze(0).CodiceElemeto & " - " & Utility.GetCodeValue(DBGlobal, "an_enti", Referenze(0).CodiceElemeto, "CODICE", "RAGIONE") & ""
                End If
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            ' Table is added only after every row is built. A failure part way leaves nothing from
            ' this table in the output.
            Me.Controls.Add(Table)
            ' Explicit close on success. The Finally block covers the paths that throw.
            DBGlobal.Close()
        Catch ex As Exception
            ' Logged together with the user name.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Genera la tabella con l'immagine e i dati dell'anteprima
    ''' </summary>
    ''' <param name="DBGlobal"></param>
    ''' <param name="Row"></param>
    ''' <param name="Prodotto"></param>
    ''' <remarks></remarks>
    Private Sub StampaTabella_Dati_ImmagineAnteprima(ByRef DBGlobal As OdbcConnection, ByRef Row As System.Web.UI.WebControls.TableRow, Prodotto As String)
        ' Adds one image cell to the given row. Its source is the product's image document when
        ' one exists, otherwise a placeholder, and it is scaled to fit an 80-pixel box.
        Try
            'Preparo le funzioni 
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim FunzDocumentale As New FunzioniDocumentale(Login)

            Dim Cell As New System.Web.UI.WebControls.TableCell
            ' RowSpan 5 matches the five rows AnteprimaMellalia adds from this row onward.
            ' Changing that row count requires changing this value too.
            Cell.RowSpan = 5
            Cell.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
            Cell.VerticalAlign = System.Web.UI.WebControls.VerticalAlign.Middle
            Cell.Width = Unit.Pixel(100)

            ' Physical path and browser URL are kept as a pair. The path is used to measure the
            ' image and the URL is what the browser loads, so every branch below updates both
            ' together. Both start at the placeholder image.
            Dim Percorso As String = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
            Dim AliasPath As String = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"

            'Gestione delle immagini
            Dim Categoria As String = ""
            ' A document code of 0 means the product has no image document, so the placeholder is
            ' kept.
            Dim CodeDoc As Integer = FunzProdotti.RecuperaCodiceDocumentoImmaginePerScheda(DBGlobal, Prodotto, Categoria)

            'Prendo le informazioni sul documento e gestisco le varie casistiche
            If CodeDoc <> 0 Then
                Dim Document As FunzioniDocumentale.DocumentProperty
                Document = FunzDocumentale.ProprietaDocumento(DBGlobal, CodeDoc)
                ' Document types other than the two handled here leave the placeholder in place.
                Select Case Document.TipoPercorso
                    Case FunzioniDocumentale.TipoPercorso.Relativo
                        ' A relative document lives under Login.RootPath. The browser gets it
                        ' through Fileviewer.aspx with the full path encrypted and the MIME type
                        ' attached. An empty file name keeps the placeholder.
                        If Document.File <> "" Then
                            AliasPath = "~\Fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "\" & Document.File & "") & "&mime=" & Document.Mime & "&contenttype=image"
                            Percorso = Login.RootPath & "\" & Document.File & ""
                        End If
                    Case FunzioniDocumentale.TipoPercorso.Database
                        Dim PathFile As String = Utility.CreatePath(TypePath.Generic, "") & "immagine_" & Document.Codice & "." & Document.Mime
                        Dim FileInfo As New System.IO.FileInfo(PathFile)
                        If FileInfo.Exists = False Then FunzDocumentale.RecuperaFileFromDatabase(Document.Codice, PathFile)
                        AliasPath = "~\Fileviewer.aspx?file=" & Utility.CryptData(PathFile) & "&mime=" & Document.Mime & "&contenttype=image"
                        Percorso = PathFile
                End Select
            End If

            ' The image file is opened only to read its size. A missing or unreadable file throws,
            ' and the catch logs it, so no image cell is added to the row.
            Dim imgin As System.Drawing.Image = System.Drawing.Image.FromFile(Percorso)
            Dim nobreak As Boolean = False
            Dim DimX As Double = 1
            Dim DimY As Double = 1

            ' Fits the image inside an 80×80 box while keeping its aspect ratio. DimX is the
            ' larger of width/80 and height/80. For example, 400×200 gives ratios 5 and 2.5, so
            ' DimX is 5 and the result is 80×40. An image of 60×200 gives DimX 2.5 and becomes
            ' 24×80. Images already within 80×80 keep DimX 1 and their own size.
            If imgin.Width <= 80 AndAlso imgin.Height <= 80 Then
                DimX = 1
            Else
                If (imgin.Width / 80) >= (imgin.Height / 80) Then
                    DimX = imgin.Width / 80
                Else
                    DimX = imgin.Height / 80
                End If
            End If

            ' Both sides are divided by the same factor, which is what keeps the proportions. CInt
            ' rounds to the nearest integer.
            Dim X As Integer = CInt(imgin.Width / DimX)
            Dim Y As Integer = CInt(imgin.Height / DimX)

            ' Releases the file handle right after measuring, because only the size is needed and
            ' the browser fetches the picture separately through AliasPath.
            imgin.Dispose()

            Dim Img As New System.Web.UI.WebControls.Image

            ' The URL may start with "~", which the Image control resolves against the application
            ' root when it renders.
            Img.ImageUrl = AliasPath
            Img.Height = Unit.Pixel(Y)
            Img.Width = Unit.Pixel(X)
            Cell.Controls.Add(Img)
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Funzioni autompletamento"

    ''' <summary>
    ''' Builds the autocomplete list: one table row per matching record. Clicking a row fills the
    ''' target control's text and hidden fields and closes the list, and the row at index "itemsel"
    ''' is marked as selected by a client script.
    ''' </summary>
    Private Sub Autocomplete()
        Dim DBConn As New OdbcConnection
        Try
            ' Connection string arrives encrypted in "dbconn" and is decrypted here. GeneraPopup
            ' uses the same parameter.
            DBConn.ConnectionString = Utility.DecryptData(Request("dbconn"))
            DBConn.Open()
            ' Index of the row to highlight, 0 by default. A non-numeric value throws and nothing
            ' is rendered.
            Dim ItemSel As Integer = 0
            If (Request("itemsel") & "").Trim() <> "" Then
                ItemSel = Integer.Parse(Request("itemsel") & "")
            End If
            Dim Tabella As New System.Web.UI.WebControls.Table
            ' Table ID is based on "idpopup" so the selection script can find the table by
            ' ClientID.
            Tabella.ID = Request("idpopup") & "_Table"
            Tabella.CssClass = "PopUpWhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim Code As String = ""
            Dim Description As String = ""
            Dim Row As System.Web.UI.WebControls.TableRow = Nothing
            Dim Cell As System.Web.UI.WebControls.TableCell = Nothing
            Dim Script As String = ""
            Dim ClientAction As String = ""
            Dim ScriptSetItemSel As System.Web.UI.HtmlControls.HtmlGenericControl = Nothing
            Dim Button As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim OnChange As String = ""
            If (Request("onchange") & "").Trim <> "" Then
                ' Decrypted JavaScript that runs after a row is chosen. It is appended as-is at
                ' the end of each row's click action.
                OnChange = Utility.DecryptData(Request("onchange") & "")
            End If
            ' Column names for code, description and company arrive encrypted, like the connection
            ' string.
            Dim cCodice As String = Utility.DecryptData(Request("campcodice") & "")
            Dim cDescrizione As String = Utility.DecryptData(Request("campdesc") & "")
            Dim cDitta As String = Utility.DecryptData(Request("campditta") & "")
            Dim cCodeAlias As String = ""
            ' CheckUsaAlias decides whether the code expression needs an alias. When it does, the
            ' generated query exposes it as COD and the reader below reads COD instead of the raw
            ' expression. The description uses DESCR in the same way.
            If PopupRicerca.CheckUsaAlias((cCodice & "").Trim) Then
                cCodeAlias = "COD"
            End If
            Dim cDescrAlias As String = ""
            If PopupRicerca.CheckUsaAlias((cDescrizione & "").Trim) Then
                cDescrAlias = "DESCR"
            End If

            Dim i As Integer = 0
            'Gestione filtri avanzati
            Dim ArrayConfigurazione As ArrayList = RecuperaConfigurazionePopUpRicercaAvanzato((Request("popupricercaavanzato") & "").Trim, Login, Utility)
            Dim ArrayFiltriImputati As New ArrayList
            ' Each entry is a structure, so the loop variable is a copy. The typed value is set on
            ' that copy, and the copy is what gets added to ArrayFiltriImputati, which is the list
            ' passed to GeneraSql. A value under the plain field name wins over the "PF_" one.
            For Each ConfigurazioneFiltro As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                If (Request(ConfigurazioneFiltro.Campo) & "").Trim <> "" Then
                    ConfigurazioneFiltro.ValoreInputatoFiltro = Request(ConfigurazioneFiltro.Campo)
                ElseIf (Request("PF_" & ConfigurazioneFiltro.Campo) & "").Trim <> "" Then
                    ConfigurazioneFiltro.ValoreInputatoFiltro = Request("PF_" & ConfigurazioneFiltro.Campo)
                End If
                ArrayFiltriImputati.Add(ConfigurazioneFiltro)
            Next

            ' Text typed by the user, passed to GeneraSql as the search value.
            Dim Valore As String = Request("valtext") & ""
            Dim Ordinamento As String = ""
            ' Base filter is decrypted so extra conditions can be appended, then encrypted again
            ' when it is passed to GeneraSql, which takes the filter in encrypted form.
            Dim Filtro As String = Utility.DecryptData(Request("filter") & "")

            If String.IsNullOrWhiteSpace(Request("PF_CODICE")) = False OrElse String.IsNullOrWhiteSpace(Request("PF_DESCRIZIONE")) = False Then
                If String.IsNullOrWhiteSpace(Request("PF_CODICE")) = False Then
                    ' Appends a contains-match on the code column. For example, PF_CODICE "AB"
                    ' adds " AND (<code column> LIKE '%AB%')", with the value passed through
                    ' ValidateString first.
                    Filtro &= " AND (" & cCodice & " LIKE '%" & Utility.ValidateString(Request("PF_CODICE"), MatchType.DBQueryString) & "%')"
                End If
                If String.IsNullOrWhiteSpace(Request("PF_DESCRIZIONE")) = False Then
                    ' Same contains-match on the description column for PF_DESCRIZIONE. Both
                    ' conditions are joined with AND when both are given.
                    Filtro &= " AND (" & cDescrizione & " LIKE '%" & Utility.ValidateString(Request("PF_DESCRIZIONE"), MatchType.DBQueryString) & "%')"
                End If
            End If

            Dim Raggruppamento As String = ""
            If (Request("groupby") & "").Trim() <> "" Then
                ' Optional GROUP BY text, decrypted. It stays empty when the parameter is missing.
                Raggruppamento = Utility.DecryptData(Request("groupby") & "")
            End If
            Dim OrderBy As String = ""
            If (Request("orderby") & "").Trim <> "" Then
                ' Optional ORDER BY text, decrypted in the same way.
                OrderBy = Utility.DecryptData(Request("orderby") & "")
            End If

            Dim ClasGen As New GeneraSql(Login)
            ' CBool needs "usafiltrostato" and "usafiltroditta" to hold Boolean text such as
            ' "True" or "False"; an empty value throws and no list is rendered. The twelfth
            ' argument is False here, as in the row queries of the grid builders, where True is
            ' used only for the count query. Ordinamento is always empty on this path.
            Dim Query As String = ClasGen.GeneraSql(Request("tabella") & "", cCodice, cCodeAlias, cDescrizione, cDescrAlias, CBool(Request("usafiltrostato") & ""), CBool(Request("usafiltroditta") & ""), Utility.CryptData(Filtro), Valore, Ordinamento, ArrayFiltriImputati, False, OrderBy & "", Raggruppamento, cDitta, True)
            Dim Comando As New OdbcCommand(Query, DBConn)
            Dim Lettore As OdbcDataReader = Comando.ExecuteReader
            While Lettore.Read
                ' Reads the code through its alias when one was set, otherwise by the column name
                ' itself, so this must match how GeneraSql named the columns.
                Code = Lettore.Item(If((cCodeAlias & "").Trim <> "", (cCodeAlias & "").Trim, cCodice))
                ' Description is read only when a description column is configured. Otherwise it
                ' stays the empty string it started as.
                If (cDescrizione & "").Trim <> "" Then Description = Lettore.Item(If((cDescrAlias & "").Trim <> "", (cDescrAlias & "").Trim, cDescrizione)) & ""

                Row = New System.Web.UI.WebControls.TableRow
                ' Row ID combines the popup ID with the row's code.
                Row.ID = Request("idpopup") & "_Row" & Code

                'Inserisco le celle per le descrizioni
                Dim ValoreVisualizzato As String = ""
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.HorizontalAlign = HorizontalAlign.Left
                ' "visualizza" picks what the row shows and what is copied to the text field: code
                ' only, description only, or "code - description". Any other value, including
                ' none, behaves like "coddesc".
                Select Case Request("visualizza") & ""
                    Case "cod"
                        Cell.Text = Code
                        ValoreVisualizzato = Code
                    Case "desc"
                        Cell.Text = Description
                        ValoreVisualizzato = Description
                    Case "coddesc"
                        Cell.Text = Code & " - " & Description
                        ValoreVisualizzato = Code & " - " & Description
                    Case Else
                        Cell.Text = Code & " - " & Description
                        ValoreVisualizzato = Code & " - " & Description
                End Select
                ' Click action writes the shown value into "<idpopup>_Text" and the code into
                ' "<idpopup>_Hidden", hides the list container, then runs the decrypted onchange
                ' script. Both values pass through ValidateString before going inside the quotes.
                ClientAction = "$('" & CodificaJs(Request("idpopup")) & "_Text').value='" & Utility.ValidateString(ValoreVisualizzato & "", MatchType.StrictMatch) & "';"
                ClientAction &= "$('" & CodificaJs(Request("idpopup")) & "_Hidden').value='" & Utility.ValidateString(Code & "", MatchType.StrictMatch) & "';"
                ClientAction &= "VisContainerAuto('" & CodificaJs(Request("idcontainer")) & "',false,'');" & OnChange
                Cell.Attributes.Add("onclick", ClientAction)
                Row.Cells.Add(Cell)
                ' TabIndex records the row's position (0, 1, 2, …), the same index that "itemsel"
                ' refers to.
                Row.TabIndex = i

                'Imposto il Flag per settare l'index se deve essere selezionato
                If i = ItemSel Then
                    ScriptSetItemSel = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    ' Target table's client ID is written as this control's ClientID plus "_" plus
                    ' the table ID, because the table is added as a child of this control.
                    ScriptSetItemSel.InnerHtml = "SelezionaAutocomplete('" & CodificaJs(Me.ClientID & "_" & Tabella.ID) & "','" & i & "','','" & CodificaJs(Request("idcontainer")) & "');"
                    Me.Controls.Add(ScriptSetItemSel)
                End If

                'Inserisco il button
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Style.Add("display", "none")
                Button = New System.Web.UI.HtmlControls.HtmlInputButton
                Button.Attributes.Add("onclick", ClientAction)
                Cell.Controls.Add(Button)
                Row.Cells.Add(Cell)

                'Inserisco la cella con l'immagine
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Style.Add("display", "none")
                Cell.Text = ""
                Row.Cells.Add(Cell)
                Tabella.Rows.Add(Row)
                ' Incremented only after the row is complete, so indices run from 0 to count-1 in
                ' reader order.
                i += 1
            End While
            ' Table is added after the loop. A read failure part way drops the whole list,
            ' although a selection script may already have been added.
            Me.Controls.Add(Tabella)
            DBConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Sub

#End Region

#Region "Generazione grafica popup"

    ''' <summary>
    ''' Builds the full search window: the window itself, its table (via GeneraPopup_Tabella), and
    ''' the keyboard managers tied to the window and toolbar IDs.
    ''' </summary>
    Private Sub GeneraPopup()
        Dim DBConn As New OdbcConnection
        Try
            ' The data connection comes from the encrypted "dbconn". It is opened once here and
            ' passed down to the grid builders, and the Finally block closes it.
            DBConn.ConnectionString = Utility.DecryptData(Request("dbconn"))
            DBConn.Open()
            ' Window ID is "Window_" plus "idpopupricerca". The close script, the keyboard manager
            ' and each row's accept action all refer to this same name.
            Dim PopupRicerca As New WebWindow.WebWindow(Login, "Window_" & Request("idpopupricerca"), True, Request("container"))
            PopupRicerca.Width = Request("larghezzawindow")
            PopupRicerca.Height = Request("altezzawindow")
            PopupRicerca.Movibile = True
            PopupRicerca.Chiudibile = True
            PopupRicerca.Massimizzabile = True
            PopupRicerca.Minimizzabile = True
            ' Title uses the "makeachoose" label, or the key itself when the dictionary lacks it.
            If Language.ContainsKey("makeachoose") Then
                PopupRicerca.Title = Language("makeachoose")
            Else
                PopupRicerca.Title = "makeachoose"
            End If

            ' Window content is built before the window is added to the page. The connection stays
            ' open for the whole build.
            Me.GeneraPopup_Tabella(DBConn, PopupRicerca)

            ' Closing the window switches off the key lists registered for "Window_<id>" and
            ' "toolWindow_<id>", matching the managers created below and the toolbar ID.
            PopupRicerca.OnCloseWindow = "DeActivateActionKeyList('Window_" & CodificaJs(Request("idpopupricerca")) & "');DeActivateFunctionKeyList('toolWindow_" & CodificaJs(Request("idpopupricerca")) & "');"
            Me.Controls.Add(PopupRicerca)

            'Tasti scelta rapida per la ricerca
            Dim Action As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the search button, whose client ID is ClientID & "_ButtonSearch"
            ' because both filter-row builders give the button the ID "ButtonSearch".
            Action.EnterKey = Me.ClientID & "_ButtonSearch"
            Dim Kb As New ControlliGrafici.KeyboardManager(Login, Action, "Window_" & Request("idpopupricerca"))
            Me.Controls.Add(Kb)

            'Tasti funzione
            If Request("selection").ToLower <> "multiple" Then
                Dim ButtonSearch As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
                Dim KbFunction As New ControlliGrafici.KeyboardManager(Login, ButtonSearch, "toolWindow_" & Request("idpopupricerca"))
                Me.Controls.Add(KbFunction)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex)
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try
    End Sub

#Region "Funzioni base della tabella"

    ''' <summary>
    ''' Fills the window: an optional toolbar and hidden selection field, then a ScrollTable with
    ''' header, body and optional footer. It also opens the three extra connections that advanced
    ''' cells use to resolve codes.
    ''' </summary>
    Private Sub GeneraPopup_Tabella(ByRef DBConn As OdbcConnection, ByRef Window As WebWindow.WebWindow)
        Dim DBSys As New OdbcConnection
        Dim DBFact As New OdbcConnection
        Dim DBGlobal As New OdbcConnection
        Dim ScrollTable As ControlliGrafici.ScrollTable
        Try
            'Header da inserire nella tabella dei risultati
            Dim ArrayConfigurazione As ArrayList = RecuperaConfigurazionePopUpRicercaAvanzato((Request("popupricercaavanzato") & "").Trim, Login, Utility)
            Dim LanguageAvanzato As New Dictionary(Of String, String)
            'Carico il dizionario per eventuali parti di configurazione avanzata
            If ArrayConfigurazione.Count > 0 Then
                DBSys.ConnectionString = Login.DBString
                DBSys.Open()
                DBFact.ConnectionString = Login.DBAziendaString
                DBFact.Open()
                DBGlobal.ConnectionString = Login.DBGlobalString
                DBGlobal.Open()
                ' Advanced labels come from a dictionary section named after the configuration
                ' code of the first row. All rows share that code because they were selected by
                ' it.
                LanguageAvanzato = Utility.GetDictionary(Login.Lingua, Me.Page.Server.MapPath("Applications\PopUpRicerca\Dictionary"), ArrayConfigurazione(0).codice)
            End If
            ' Scroll height arrives as text and is converted implicitly to Integer. It is reduced
            ' below for the toolbar and the preview area.
            Dim AltezzaScroll As Integer = Request("altezzascroll")

            'Gestisco l'altezza dello scroll e il toolbar per i casi in cui ci sia la selezione multipla
            If Request("selection").ToLower = "multiple" OrElse Request("selection").ToLower = "mixed" Then
                ' Multiple and mixed selection need the select/deselect toolbar and a hidden field
                ' holding the selected codes.
                AltezzaScroll -= 50 'Quando c’è la selezione multipla devo togliere 50 pixel di altezza
                Me.GeneraPopup_Tabella_ToolBar(Window)
                ' HiddenValue collects the selected codes. The toolbar buttons, the checkboxes,
                ' the search URL and the footer OK button all read it through ClientID &
                ' "_HiddenValue".
                Dim Hidden As New System.Web.UI.HtmlControls.HtmlInputHidden
                Hidden.ID = "HiddenValue"
                Hidden.Value = Request("values") & ""
                If (Request("values") & "").Trim <> "" Then
                    Hidden.Value = (Request("values") & "").Trim
                    ' Normalizes a non-empty list so every code sits between two commas. For
                    ' example "A,B" becomes ",A,B,". An empty value stays empty.
                    If Hidden.Value.EndsWith(",") = False Then Hidden.Value &= ","
                    If Hidden.Value.StartsWith(",") = False Then Hidden.Value = "," & Hidden.Value
                End If
                Window.Controls.Add(Hidden)
            End If
            'Controllo che sia configurato per eliminare i 100 px di altezza anche nel caso non sia amultiselezione
            If (Request("popupricercaavanzato") & "") = "PRODOTTOELOS" AndAlso Request("selection").ToLower <> "multiple" AndAlso Request("selection").ToLower <> "mixed" Then
                ' With the "PRODOTTOELOS" configuration and single selection, another 100 pixels
                ' are removed to make room for the preview div that GeneraTabella_Footer adds.
                AltezzaScroll -= 100 'Quando c’è la selezione mellalia devo togliere 100 pixel di altezza o cmq se lo vogliono in quel caso
            End If

            'Scrolltable della tabella che visualizza i risultati
            ScrollTable = New ControlliGrafici.ScrollTable(Login, Me.ClientID, Request("idpopupricerca") & "_ContainerScrollPopupRicerca", AltezzaScroll, True, Request("larghezzawindow"), True, True)
            Window.Controls.Add(ScrollTable)

            'Header della tabella
            ScrollTable.Header = Me.GeneraPopup_Tabella_HeaderRow(Window, ArrayConfigurazione, LanguageAvanzato)

            'Dati della tabella
            ScrollTable.Body = Me.GeneraPopup_Tabella_Dati(DBConn, DBSys, DBFact, DBGlobal, ArrayConfigurazione, LanguageAvanzato)

            'Inserisco il footer tranne nel caso non sia multiselezione e non sia anteprima mellalia
            If Not ((Request("popupricercaavanzato") & "") <> "PRODOTTOELOS" AndAlso Request("selection").ToLower <> "multiple") OrElse Request("selection").ToLower = "mixed" Then
                'Inserisco il footer
                ScrollTable.Footer = Me.GeneraTabella_Footer
            End If

            'Questo div lo uso per appoggio per chi mi smatta con dati inseriti male nei vari parametri od oggetti visti che le message box usano parecchio di queste cose ed essendoci il div costruito lato server funge da container ma visibile subito praticamente
            If ArrayConfigurazione.Count > 0 Then
                ' Two empty divs act as containers, by the IDs ClientID & "_ContainerAppoggio1"
                ' and "_ContainerAppoggio2", for the nested PopupRicerca controls in advanced
                ' filter cells. They exist only in the advanced layout, which is the only one that
                ' creates those controls.
                Dim DivAppoggio As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                DivAppoggio.ID = "ContainerAppoggio1"
                Window.Controls.Add(DivAppoggio)
                DivAppoggio = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                DivAppoggio.ID = "ContainerAppoggio2"
                Window.Controls.Add(DivAppoggio)
            End If

            'Chiudo tutte le varie connessioni che ho aperto per la gestione della parte dizionari e compagnia cantante
            DBSys.Close()
            DBFact.Close()
            DBGlobal.Close()
        Catch ex As Exception
            Utility.LogRecord(ex)
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBFact.State <> ConnectionState.Closed Then DBFact.Close()
            If DBGlobal.State <> ConnectionState.Closed Then DBGlobal.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the select-all and deselect-all toolbar used in multiple and mixed selection.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            ' Toolbar ID "toolWindow_<id>" is the one the close script and the function-key
            ' manager deactivate.
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolWindow_" & Request("idpopupricerca"), False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            'Bottoni aggiunti al toolbar
            Dim TastoAggiunto As String = ""
            'Seleziona tutti
            If Language.ContainsKey("selezionatutti") Then
                TastoAggiunto = Language("selezionatutti")
            Else
                TastoAggiunto = "selezionatutti"
            End If
            ' Select-all calls PRCheckboxSelection with the data table ID (ClientID &
            ' "_TableDati"), the checkbox group "GruppoCheck_" & Me.ID and the hidden field. These
            ' must match the IDs and Group attribute given to the grid and its checkboxes.
            ToolBar.AddButton("PRCheckboxSelection(true,'" & Me.ClientID & "_TableDati','GruppoCheck_" & Me.ID & "','" & Me.ClientID & "_HiddenValue');", "ButtonCheck", TastoAggiunto, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
            'Deseleziona tutti
            If Language.ContainsKey("deselezionatutti") Then
                TastoAggiunto = Language("deselezionatutti")
            Else
                TastoAggiunto = "deselezionatutti"
            End If
            ' Deselect-all uses the same arguments with false.
            ToolBar.AddButton("PRCheckboxSelection(false,'" & Me.ClientID & "_TableDati','GruppoCheck_" & Me.ID & "','" & Me.ClientID & "_HiddenValue');", "ButtonUncheck", TastoAggiunto, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
            'Aggiunta del toolbar alla finestra
            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

#Region "Header"

    ''' <summary>
    ''' Ritorna il generatore per l'header delle tabelle
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <param name="ArrayConfigurazione"></param>
    ''' <param name="LanguageAvanzato"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraPopup_Tabella_HeaderRow(ByRef Window As WebWindow.WebWindow, ArrayConfigurazione As ArrayList, LanguageAvanzato As Dictionary(Of String, String)) As System.Web.UI.WebControls.Table
        Dim DBConn As New OdbcConnection
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            If ArrayConfigurazione.Count > 0 Then
                Me.GeneraPopup_Tabella_HeaderRow_Avanzata(Window, Tabella, ArrayConfigurazione, LanguageAvanzato)
            Else
                Me.GeneraPopup_Tabella_HeaderRow_Classica(Window, Tabella)
            End If
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Genera l'header standard della PopupRicerca, cla classica praticamente che lista code description con base sulle tabelle standard e campi stabiliti
    ''' </summary>
    ''' <param name="Window">Controllo che stampa la finestra</param>
    ''' <param name="Table">Controllo che stampa la tabella</param>
    ''' <remarks></remarks>
    Private Sub GeneraPopup_Tabella_HeaderRow_Classica(ByRef Window As WebWindow.WebWindow, ByRef Table As System.Web.UI.WebControls.Table)
        Dim DBConn As New OdbcConnection
        Try
            Dim TableRow As New System.Web.UI.WebControls.TableRow
            TableRow.CssClass = "HeaderRow"
            Dim TableCell As System.Web.UI.WebControls.TableHeaderCell
            'Header code
            If (Request("visualizza") & "").Trim() <> "desc" Then
                TableCell = New System.Web.UI.WebControls.TableHeaderCell
                TableCell.Width = Unit.Percentage(35)
                If Language.ContainsKey("code") Then
                    TableCell.Text = Language("code")
                Else
                    TableCell.Text = "code"
                End If
                TableRow.Cells.Add(TableCell)
            End If

            'Header Description
            TableCell = New System.Web.UI.WebControls.TableHeaderCell
            If (Request("visualizza") & "").Trim() <> "desc" Then
                TableCell.Width = Unit.Percentage(60)
            Else
                TableCell.Width = Unit.Percentage(95)
            End If
            If Language.ContainsKey("description") Then
                TableCell.Text = Language("description")
            Else
                TableCell.Text = "description"
            End If
            TableRow.Cells.Add(TableCell)

            'Preparo la parte delle modifiche alla popupricerca
            TableCell = New System.Web.UI.WebControls.TableHeaderCell
            TableCell.Width = Unit.Percentage(5)
            TableCell.Text = ""
            ' Edit-table button appears only when "abilitaedittable" parses as a Boolean and is
            ' true. Text other than "true" or "false" throws, which ends the header in the catch.
            If (Request("abilitaedittable") & "") <> "" AndAlso Boolean.Parse(Request("abilitaedittable") & "") Then
                Dim ButtonOpenTable As New System.Web.UI.HtmlControls.HtmlInputButton
                ButtonOpenTable.Attributes.Add("Class", "ButtonTableEdit")
                ' Session login is read late-bound for its DBString, the same system database as
                ' Login.DBString.
                DBConn.ConnectionString = Session("PWLOGIN").DBString
                DBConn.Open()
                Dim Programma As String = ""
                Dim Pagina As Integer = 0
                Dim Url As String = ""
                Dim NomeTabella As String = Utility.DecryptData(Request("table") & "") & ""
                ' Finds the program and page registered for the decrypted table name as an
                ' an_app_conf row with CODICE 'Table'. With several matches the last one read
                ' wins. With none, Programma stays empty.
                Dim Query As String = "SELECT * FROM an_app_conf WHERE CODICE='Table' AND VALORE = ?"
                Dim Comand As New OdbcCommand(Query, DBConn)
                Comand.Parameters.AddWithValue("VALORE", NomeTabella)
                Dim dbread As OdbcDataReader = Comand.ExecuteReader
                While dbread.Read
                    Programma = dbread.Item("PROGRAMMA")
                    Pagina = dbread.Item("PAGINA")
                End While
                dbread.Close()
                ' Second lookup reads the 'Table_Url' entry for that program and page. Pagina is
                ' an Integer, so it is appended directly to the statement.
                Query = "SELECT VALORE FROM an_app_conf WHERE CODICE = 'Table_Url' AND PROGRAMMA = ? AND PAGINA = " & Pagina
                Comand = New OdbcCommand(Query, DBConn)
                Comand.Parameters.AddWithValue("PROGRAMMA", Programma & "")
                Dim ob As Object
                ob = Comand.ExecuteScalar
                If ob Is Nothing = False AndAlso ob IsNot DBNull.Value Then
                    Url = ob.ToString
                End If
                DBConn.Close()
                ' A program found means the button gets a script that switches to that program and
                ' page. Otherwise the button shows an alert with the localized "er_applicazione"
                ' text.
                If Programma IsNot Nothing AndAlso Programma.Trim <> "" Then
                    ButtonOpenTable.Attributes.Add("OnClick", Utility.CreaScriptCambioTab(Programma, Pagina))
                Else
                    Dim LastError As String = ""
                    If Language.ContainsKey("er_applicazione") Then
                        LastError = Language("er_applicazione")
                    Else
                        LastError = "er_applicazione"
                    End If
                    ButtonOpenTable.Attributes.Add("OnClick", "alert('" & LastError & "');")
                End If
                TableCell.Controls.Add(ButtonOpenTable)
            End If
            TableRow.Cells.Add(TableCell)

            'Header finale
            Table.Rows.Add(TableRow)

            'Prendo la riga dell'header per la riga per la selection
            Me.GeneraPopup_Tabella_HeaderRow_Classica_Filtri(Window, Table)
        Catch ex As Exception
            Utility.LogRecord(ex)
        Finally
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the classic filter row: code and description text boxes, plus the search button whose
    ''' click repeats the request with the typed values.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_HeaderRow_Classica_Filtri(ByRef Window As WebWindow.WebWindow, ByRef Table As System.Web.UI.WebControls.Table)
        Try
            Dim TableRow As New System.Web.UI.WebControls.TableRow
            TableRow.CssClass = "TrSearch"
            Dim TableCell As System.Web.UI.WebControls.TableCell = Nothing
            Dim TextBox As System.Web.UI.WebControls.TextBox = Nothing

            ' Current search values are echoed back into the boxes so they keep what was typed.
            ' The "PF_" values are used only when the normal ones are empty.
            Dim ValoreSearchCode As String = Request("code") & ""
            Dim ValoreSearchDescription As String = Request("description") & ""
            'Gestione per chiamata mobile
            If (Request("PF_CODICE") & "") <> "" AndAlso (ValoreSearchCode & "") = "" Then
                ValoreSearchCode = (Request("PF_CODICE") & "")
            End If
            If (Request("PF_DESCRIZIONE") & "") <> "" AndAlso (ValoreSearchDescription & "") = "" Then
                ValoreSearchDescription = (Request("PF_DESCRIZIONE") & "")
            End If

            'Header searc hcode se configurato
            If (Request("visualizza") & "").Trim() <> "desc" Then
                TableCell = New System.Web.UI.WebControls.TableCell
                TextBox = New System.Web.UI.WebControls.TextBox
                ' ID "CODE" gives the client ID ClientID & "_CODE", which the search URL reads at
                ' click time. Focus goes here whenever the box exists.
                TextBox.ID = "CODE"
                TextBox.CssClass = "FieldSearch"
                Window.AttivaFocus = Me.ClientID & "_CODE"
                TextBox.Width = Unit.Percentage(90)
                TextBox.EnableViewState = False
                TextBox.MaxLength = 255
                TextBox.Text = ValoreSearchCode
                TableCell.Controls.Add(TextBox)
                TableRow.Cells.Add(TableCell)
            End If
            'Header descrizione
            TableCell = New System.Web.UI.WebControls.TableCell
            ' Description box appears only when a description column is configured. It takes focus
            ' only when no code box exists. The cell is added even when empty, so the columns stay
            ' aligned with the header.
            If (Request("campodescrizione") & "").Trim() <> "" Then
                TextBox = New System.Web.UI.WebControls.TextBox
                TextBox.ID = "DESCRIPTION"
                TextBox.CssClass = "FieldSearch"
                TextBox.Width = Unit.Percentage(90)
                TextBox.EnableViewState = False
                TextBox.MaxLength = 255
                If (Window.AttivaFocus & "").Trim = "" Then
                    Window.AttivaFocus = Me.ClientID & "_DESCRIPTION"
                End If
                TextBox.Text = ValoreSearchDescription
                TableCell.Controls.Add(TextBox)
            End If
            TableRow.Cells.Add(TableCell)

            'Bottone per il search
            TableCell = New System.Web.UI.WebControls.TableCell
            TableCell.HorizontalAlign = HorizontalAlign.Right
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonSearch"
            Button.Attributes.Add("Class", "ButtonSearch")
            ' Url is the body of a single-quoted JavaScript string. Each
            ' "'+encodeURIComponent(...)+'" piece closes the literal, inserts an encoded value
            ' evaluated when clicked, and reopens it. Server-side values go through ValidateString
            ' before being placed inside the quotes.
            Dim Url As String = "app=PopupRicerca"
            Url &= "&page=1"
            ' In multiple or mixed mode the values are taken from the hidden field when clicked,
            ' so ticks made in the list carry over to the new search. Otherwise the original
            ' "values" parameter is sent back.
            If Request("selection").ToLower = "multiple" OrElse Request("selection").ToLower = "mixed" Then
                Url &= "&values='+ encodeURIComponent($('" & Me.ClientID & "_HiddenValue').value)+'"
            Else
                Url &= "&values='+encodeURIComponent('" & Utility.ValidateString(Request("values") & "", MatchType.StrictMatch) & "')+'"
            End If
            Url &= "&filter='+encodeURIComponent('" & Utility.ValidateString(Request("filter") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&selection='+encodeURIComponent('" & Utility.ValidateString(Request("selection") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&container='+encodeURIComponent('" & Utility.ValidateString(Request("container") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&campocodice='+encodeURIComponent('" & Utility.ValidateString(Request("campocodice"), MatchType.StrictMatch) & "')+'"
            Url &= "&campodescrizione='+encodeURIComponent('" & Utility.ValidateString(Request("campodescrizione"), MatchType.StrictMatch) & "')+'"
            Url &= "&campoditta='+encodeURIComponent('" & Utility.ValidateString(Request("campoditta") & "", MatchType.StrictMatch) & "')+'"
            ' These values are still in their encrypted form from the incoming request and are
            ' passed on with JavaScript escaping.
            Url &= "&onchange=" & CodificaJs(Request("onchange"))
            Url &= "&dbconn=" & CodificaJs(Request("dbconn"))
            Url &= "&massimizzato=" & CodificaJs(Request("massimizzato"))
            Url &= "&control='+encodeURIComponent('" & Utility.ValidateString(Request("control"), MatchType.StrictMatch) & "')+'"
            Url &= "&abilitaedittable='+encodeURIComponent('" & Utility.ValidateString(Request("abilitaedittable"), MatchType.StrictMatch) & "')+'"
            Url &= "&table='+encodeURIComponent('" & Utility.ValidateString(Request("table"), MatchType.StrictMatch) & "')+'"
            Url &= "&usafiltroditta='+encodeURIComponent('" & Utility.ValidateString(Request("usafiltroditta"), MatchType.StrictMatch) & "')+'"
            Url &= "&usafiltrostato='+encodeURIComponent('" & Utility.ValidateString(Request("usafiltrostato"), MatchType.StrictMatch) & "')+'"
            Url &= "&idpopupricerca='+encodeURIComponent('" & Utility.ValidateString(Request("idpopupricerca"), MatchType.StrictMatch) & "')+'"
            Url &= "&altezzawindow='+encodeURIComponent('" & Utility.ValidateString(Request("altezzawindow"), MatchType.StrictMatch) & "')+'"
            Url &= "&larghezzawindow='+encodeURIComponent('" & Utility.ValidateString(Request("larghezzawindow"), MatchType.StrictMatch) & "')+'"
            Url &= "&altezzascroll='+encodeURIComponent('" & Utility.ValidateString(Request("altezzascroll"), MatchType.StrictMatch) & "')+'"
            Url &= "&orderby='+encodeURIComponent('" & Utility.ValidateString(Request("orderby") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&visualizza='+encodeURIComponent('" & Utility.ValidateString(Request("visualizza") & "", MatchType.StrictMatch) & "')+'"
            ' Code value is read from the box only when the box exists. Otherwise an empty "code"
            ' is sent.
            If (Request("visualizza") & "").Trim() <> "desc" Then
                Url &= "&code='+encodeURIComponent($('" & Me.ClientID & "_CODE').value)+'"
            Else
                Url &= "&code="
            End If
            ' The same rule applies to the description box.
            If (Request("campodescrizione") & "").Trim() <> "" Then
                Url &= "&description='+encodeURIComponent($('" & Me.ClientID & "_DESCRIPTION').value)+'"
            Else
                Url &= "&description="
            End If
            Url &= "&popupricercaavanzato=" & CodificaJs(Request("popupricercaavanzato"))
            ' AjaxExecute posts the URL, puts the response into the container and passes the
            ' window ID. The response is this control rendered again with the new filter values.
            Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaJs(Request("container")) & "','POST','Window_" & CodificaJs(Request("idpopupricerca")) & "');")
            TableCell.Controls.Add(Button)
            TableRow.Cells.Add(TableCell)
            Table.Rows.Add(TableRow)

        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the advanced header: code and description columns, one column per configuration row,
    ''' and the edit-button column. Then it adds the advanced filter row.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_HeaderRow_Avanzata(ByRef Window As WebWindow.WebWindow, ByRef Table As System.Web.UI.WebControls.Table, ArrayConfigurazione As ArrayList, LanguageAvanzato As Dictionary(Of String, String))
        Dim DBConn As New OdbcConnection
        Try
            Dim TableRow As New System.Web.UI.WebControls.TableRow
            TableRow.CssClass = "HeaderRow"
            Dim TableCell As System.Web.UI.WebControls.TableHeaderCell
            'Header code
            TableCell = New System.Web.UI.WebControls.TableHeaderCell
            ' Code column is fixed at 10%. Together with the 5% edit column, that leaves 85% for
            ' the description and the configured columns.
            TableCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("code") Then
                TableCell.Text = Language("code")
            Else
                TableCell.Text = "code"
            End If
            TableRow.Cells.Add(TableCell)

            'Sistemo il calcolo di larghezza avanzato
            Dim Dimensione As Double = 85
            Dim DimensioneOccupata As Double = 0
            Dim DimensioneCalcolata As Double = 0
            Dim NumeroSenzaDimensioneDefinita As Integer = 1
            Dim ValoreRimanente As Double
            If ArrayConfigurazione.Count > 0 Then
                'Costruisco
                For Each Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                    If Configurazione.Dimensione = 0 Then
                        NumeroSenzaDimensioneDefinita += 1
                    Else
                        DimensioneOccupata += Configurazione.Dimensione
                    End If
                Next
            End If
            ValoreRimanente = Dimensione - DimensioneOccupata
            If NumeroSenzaDimensioneDefinita > 0 Then
                DimensioneCalcolata = ValoreRimanente / NumeroSenzaDimensioneDefinita
            End If
            DimensioneOccupata += (DimensioneCalcolata * NumeroSenzaDimensioneDefinita)

            'Header Description
            TableCell = New System.Web.UI.WebControls.TableHeaderCell
            TableCell.Width = Unit.Percentage(DimensioneCalcolata)
            If Language.ContainsKey("description") Then
                TableCell.Text = Language("description")
            Else
                TableCell.Text = "description"
            End If
            TableRow.Cells.Add(TableCell)

            'Inserisco le varie configurazioni presenti
            For Each Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                TableCell = New System.Web.UI.WebControls.TableHeaderCell
                If Configurazione.Dimensione = 0 Then
                    TableCell.Width = Unit.Percentage(DimensioneCalcolata)
                Else
                    TableCell.Width = Unit.Percentage(Configurazione.Dimensione)
                End If
                ' Column label comes from the advanced dictionary keyed by field name, falling
                ' back to the field name itself.
                If LanguageAvanzato IsNot Nothing AndAlso LanguageAvanzato.Count > 0 Then
                    If LanguageAvanzato.ContainsKey(Configurazione.Campo) Then
                        TableCell.Text = LanguageAvanzato(Configurazione.Campo)
                    Else
                        TableCell.Text = Configurazione.Campo
                    End If
                Else
                    TableCell.Text = Configurazione.Campo
                End If
                TableRow.Cells.Add(TableCell)
            Next

            'Preparo la parte delle moidifiche nella popupricerca
            TableCell = New System.Web.UI.WebControls.TableHeaderCell
            TableCell.Width = Unit.Percentage(5)
            TableCell.Text = ""
            ' Same edit-table button logic as the classic header, including the Boolean parse of
            ' "abilitaedittable".
            If (Request("abilitaedittable") & "") <> "" AndAlso Boolean.Parse(Request("abilitaedittable") & "") Then
                Dim ButtonOpenTable As New System.Web.UI.HtmlControls.HtmlInputButton
                ButtonOpenTable.Attributes.Add("Class", "ButtonTableEdit")
                DBConn.ConnectionString = Session("PWLOGIN").DBString
                DBConn.Open()
                Dim Programma As String = ""
                Dim Pagina As Integer = 0
                Dim Url As String = ""
                Dim NomeTabella As String = Utility.DecryptData(Request("table") & "") & ""
                Dim Query As String = "SELECT * FROM an_app_conf WHERE CODICE='Table' AND VALORE = ?"
                Dim Comand As New OdbcCommand(Query, DBConn)
                Comand.Parameters.AddWithValue("VALORE", NomeTabella)
                Dim dbread As OdbcDataReader = Comand.ExecuteReader
                While dbread.Read
                    Programma = dbread.Item("PROGRAMMA")
                    Pagina = dbread.Item("PAGINA")
                End While
                dbread.Close()
                Query = "SELECT VALORE FROM an_app_conf WHERE CODICE = 'Table_Url' AND PROGRAMMA = ? AND PAGINA = " & Pagina
                Comand = New OdbcCommand(Query, DBConn)
                Comand.Parameters.AddWithValue("PROGRAMMA", Programma & "")
                Dim ob As Object
                ob = Comand.ExecuteScalar
                If ob Is Nothing = False AndAlso ob IsNot DBNull.Value Then
                    Url = ob.ToString
                End If
                DBConn.Close()
                If Programma IsNot Nothing AndAlso Programma.Trim <> "" Then
                    ButtonOpenTable.Attributes.Add("OnClick", Utility.CreaScriptCambioTab(Programma, Pagina))
                Else
                    Dim LastError As String = ""
                    If Language.ContainsKey("er_applicazione") Then
                        LastError = Language("er_applicazione")
                    Else
                        LastError = "er_applicazione"
                    End If
                    ButtonOpenTable.Attributes.Add("OnClick", "alert('" & LastError & "');")
                End If
                TableCell.Controls.Add(ButtonOpenTable)
            End If
            TableRow.Cells.Add(TableCell)

            'Header finale
            Table.Rows.Add(TableRow)
            'Prendo la riga dell'header per la riga per la selection
            Me.GeneraPopup_Tabella_HeaderRow_Avanzata_Filtri(Window, Table, ArrayConfigurazione, LanguageAvanzato)

        Catch ex As Exception
            Utility.LogRecord(ex)
        Finally
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the advanced filter row: code and description boxes, one input per configuration row,
    ''' then the search button. The button's URL collects every input.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_HeaderRow_Avanzata_Filtri(ByRef Window As WebWindow.WebWindow, ByRef Table As System.Web.UI.WebControls.Table, ArrayConfigurazione As ArrayList, LanguageAvanzato As Dictionary(Of String, String))
        Try
            Dim TableRow As New System.Web.UI.WebControls.TableRow
            TableRow.CssClass = "TrSearch"

            Dim ValoreSearchCode As String = Request("code") & ""
            Dim ValoreSearchDescription As String = Request("description") & ""
            'Gestione per chiamata mobile
            If (Request("PF_CODICE") & "") <> "" AndAlso (ValoreSearchCode & "") = "" Then
                ValoreSearchCode = (Request("PF_CODICE") & "")
            End If
            If (Request("PF_DESCRIZIONE") & "") <> "" AndAlso (ValoreSearchDescription & "") = "" Then
                ValoreSearchDescription = (Request("PF_DESCRIZIONE") & "")
            End If

            Dim TableCell As System.Web.UI.WebControls.TableCell = Nothing
            Dim TextBox As System.Web.UI.WebControls.TextBox = Nothing
            'Header searc hcode
            TableCell = New System.Web.UI.WebControls.TableCell
            TextBox = New System.Web.UI.WebControls.TextBox
            TextBox.ID = "CODE"
            ' The code box always exists in the advanced layout, so focus always starts there.
            Window.AttivaFocus = Me.ClientID & "_CODE"
            TextBox.CssClass = "FieldSearch"
            TextBox.Width = Unit.Percentage(90)
            TextBox.EnableViewState = False
            TextBox.MaxLength = 255
            TextBox.Text = ValoreSearchCode
            TableCell.Controls.Add(TextBox)
            TableRow.Cells.Add(TableCell)

            'Header descrizione
            TableCell = New System.Web.UI.WebControls.TableCell
            ' Description box appears only when a description column is configured. The cell is
            ' added either way to keep alignment.
            If (Request("campodescrizione") & "").Trim <> "" Then
                TextBox = New System.Web.UI.WebControls.TextBox
                TextBox.ID = "DESCRIPTION"
                TextBox.CssClass = "FieldSearch"
                TextBox.Width = Unit.Percentage(90)
                TextBox.EnableViewState = False
                TextBox.MaxLength = 255
                TextBox.Text = ValoreSearchDescription
                TableCell.Controls.Add(TextBox)
            End If
            TableRow.Cells.Add(TableCell)

            'Costruisco la barra dei filtri
            Dim Url As String = "app=PopupRicerca"
            Url &= "&page=1"
            If Request("selection").ToLower = "multiple" OrElse Request("selection").ToLower = "mixed" Then
                Url &= "&values='+ encodeURIComponent($('" & Me.ClientID & "_HiddenValue').value)+'"
            Else
                Url &= "&values='+encodeURIComponent('" & Utility.ValidateString(Request("values") & "", MatchType.StrictMatch) & "')+'"
            End If
            Url &= "&filter='+encodeURIComponent('" & Utility.ValidateString(Request("filter") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&selection='+encodeURIComponent('" & Utility.ValidateString(Request("selection") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&container='+encodeURIComponent('" & Utility.ValidateString(Request("container") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&campocodice='+encodeURIComponent('" & Utility.ValidateString(Request("campocodice"), MatchType.StrictMatch) & "')+'"
            Url &= "&campodescrizione='+encodeURIComponent('" & Utility.ValidateString(Request("campodescrizione"), MatchType.StrictMatch) & "')+'"
            Url &= "&onchange=" & CodificaJs(Request("onchange"))
            Url &= "&dbconn=" & CodificaJs(Request("dbconn"))
            Url &= "&massimizzato=" & CodificaJs(Request("massimizzato"))
            Url &= "&control='+encodeURIComponent('" & Utility.ValidateString(Request("control"), MatchType.StrictMatch) & "')+'"
            Url &= "&abilitaedittable='+encodeURIComponent('" & Utility.ValidateString(Request("abilitaedittable"), MatchType.StrictMatch) & "')+'"
            Url &= "&table='+encodeURIComponent('" & Utility.ValidateString(Request("table"), MatchType.StrictMatch) & "')+'"
            Url &= "&usafiltroditta='+encodeURIComponent('" & Utility.ValidateString(Request("usafiltroditta"), MatchType.StrictMatch) & "')+'"
            Url &= "&usafiltrostato='+encodeURIComponent('" & Utility.ValidateString(Request("usafiltrostato"), MatchType.StrictMatch) & "')+'"
            Url &= "&idpopupricerca='+encodeURIComponent('" & Utility.ValidateString(Request("idpopupricerca"), MatchType.StrictMatch) & "')+'"
            Url &= "&altezzawindow='+encodeURIComponent('" & Utility.ValidateString(Request("altezzawindow"), MatchType.StrictMatch) & "')+'"
            Url &= "&larghezzawindow='+encodeURIComponent('" & Utility.ValidateString(Request("larghezzawindow"), MatchType.StrictMatch) & "')+'"
            Url &= "&altezzascroll='+encodeURIComponent('" & Utility.ValidateString(Request("altezzascroll"), MatchType.StrictMatch) & "')+'"
            Url &= "&orderby='+encodeURIComponent('" & Utility.ValidateString(Request("orderby") & "", MatchType.StrictMatch) & "')+'"
            Url &= "&code='+encodeURIComponent($('" & Me.ClientID & "_CODE').value)+'"
            If (Request("campodescrizione") & "").Trim() <> "" Then
                Url &= "&description='+encodeURIComponent($('" & Me.ClientID & "_DESCRIPTION').value)+'"
            Else
                Url &= "&description="
            End If
            Url &= "&popupricercaavanzato=" & CodificaJs(Request("popupricercaavanzato"))

            'I filtri avanzati
            For Each ConfigurazioneFiltro As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                Me.GeneraPopup_Tabella_HeaderRow_Avanzata_Filtri_CampoFiltro(TableRow, ConfigurazioneFiltro, LanguageAvanzato, Url)
            Next

            'Inserisco il bottone per la ricerca
            TableCell = New System.Web.UI.WebControls.TableCell
            TableCell.HorizontalAlign = HorizontalAlign.Right
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonSearch"
            Button.Attributes.Add("Class", "ButtonSearch")
            Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaJs(Request("container")) & "','POST','Window_" & CodificaJs(Request("idpopupricerca")) & "');")
            TableCell.Controls.Add(Button)
            TableRow.Cells.Add(TableCell)

            Table.Rows.Add(TableRow)
        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one filter cell for a configuration row and appends the matching URL parameter. The
    ''' input type depends on TipoCampo. Types with no case here, such as Data, get an empty cell
    ''' and no parameter.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_HeaderRow_Avanzata_Filtri_CampoFiltro(ByRef Row As System.Web.UI.WebControls.TableRow, Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato, LanguageAvanzato As Dictionary(Of String, String), ByRef Url As String)
        Try
            Dim Cell As New System.Web.UI.WebControls.TableCell
            Select Case Configurazione.TipoCampo
                Case TelnoVan.TelnoVan.TipologiaCampo.Testo, TelnoVan.TelnoVan.TipologiaCampo.Numero, TelnoVan.TelnoVan.TipologiaCampo.Decimale
                    'Testo
                    Dim CampoTesto As New System.Web.UI.WebControls.TextBox
                    ' ID "Text" plus the field name. The URL reads the box through ClientID & "_"
                    ' & that ID.
                    CampoTesto.ID = "Text" & Configurazione.Campo
                    CampoTesto.Width = Unit.Percentage(90)
                    CampoTesto.CssClass = "FieldSearch"

                    ' Number and decimal boxes run CheckTextBoxValue on each keyup with "number"
                    ' or "decimal".
                    Select Case Configurazione.TipoCampo
                        Case TelnoVan.TelnoVan.TipologiaCampo.Numero
                            CampoTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                        Case TelnoVan.TelnoVan.TipologiaCampo.Decimale
                            CampoTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    End Select

                    'Preparo il filtro corretto in base agli imput dell'utente
                    If (Request(Configurazione.Campo) & "").Trim() <> "" Then
                        CampoTesto.Text = Request(Configurazione.Campo)
                    ElseIf (Request("PF_" & Configurazione.Campo) & "").Trim() <> "" Then  'Di seguito controllo che serve solo per la vista mobile
                        CampoTesto.Text = Request("PF_" & Configurazione.Campo)
                    End If
                    Cell.Controls.Add(CampoTesto)
                    'Costruisco la stringa filtro
                    Url &= "&" & Configurazione.Campo & "='+ encodeURIComponent($('" & Me.ClientID & "_" & CampoTesto.ID & "').value) + '"
                Case TelnoVan.TelnoVan.TipologiaCampo.Logico
                    'Logico (Dropw down list)
                    Dim Drop As New System.Web.UI.WebControls.DropDownList
                    Drop.ID = "Drop" & Configurazione.Campo
                    Drop.Width = Unit.Percentage(90)
                    Drop.CssClass = "FieldSearch"
                    ' Boolean filter offers an empty entry (no filter), "true" and "false", with
                    ' localized labels when the dictionary has them.
                    Dim ListItem As System.Web.UI.WebControls.ListItem = New System.Web.UI.WebControls.ListItem
                    ListItem.Value = ""
                    ListItem.Text = ""
                    Drop.Items.Add(ListItem)
                    ListItem = New System.Web.UI.WebControls.ListItem
                    ListItem.Value = "true"
                    If Language.ContainsKey("true") Then
                        ListItem.Text = Language("true")
                    Else
                        ListItem.Text = "true"
                    End If
                    Drop.Items.Add(ListItem)
                    ListItem = New System.Web.UI.WebControls.ListItem
                    ListItem.Value = "false"
                    If Language.ContainsKey("false") Then
                        ListItem.Text = Language("false")
                    Else
                        ListItem.Text = "false"
                    End If
                    Drop.Items.Add(ListItem)
                    'Preparo il filtro corretto in base agli imput dell'utente
                    If (Request(Configurazione.Campo) & "").Trim() <> "" Then
                        ' SelectedValue must be one of "", "true" or "false". Any other value
                        ' throws, the catch logs it, and this filter cell is not added.
                        Drop.SelectedValue = Request(Configurazione.Campo)
                    ElseIf (Request("PF_" & Configurazione.Campo) & "").Trim() <> "" Then  'Di seguito controllo che serve solo per la vista mobile
                        Drop.SelectedValue = Request("PF_" & Configurazione.Campo)
                    End If
                    Cell.Controls.Add(Drop)
                    Url &= "&" & Configurazione.Campo & "='+$('" & Me.ClientID & "_" & Drop.ID & "').value + '"
                Case TelnoVan.TelnoVan.TipologiaCampo.DropDownList, TelnoVan.TelnoVan.TipologiaCampo.PopMulti, TelnoVan.TelnoVan.TipologiaCampo.PopMix
                    'Tabella (Riferimento alla PopupRicerca)
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Dim StringConnessione As String = ""
                    ' Maps the configured database name, ignoring case, to a login connection
                    ' string. An unknown name leaves the string empty.
                    Select Case (Configurazione.DataBase & "").Trim.ToUpper
                        Case "PWDB", "PWSYS"
                            StringConnessione = Login.DBString
                        Case "PWDBFACTORY", "PWDATA"
                            StringConnessione = Login.DBAziendaString
                        Case "PWGLOBAL"
                            StringConnessione = Login.DBGlobalString
                    End Select

                    ' Nested search control with ID "Ricerca" plus the field name, using Valori as
                    ' its table. Its two containers are the ContainerAppoggio divs that
                    ' GeneraPopup_Tabella adds in the advanced layout.
                    Dim RicercaTabella As New PopupRicerca(Login, "Ricerca" & Configurazione.Campo, Configurazione.Valori, Me.ClientID & "_ContainerAppoggio1", StringConnessione, Application, Me.ClientID & "_ContainerAppoggio2", True)
                    ' DropDownList maps to single selection, PopMulti to multiple and PopMix to
                    ' mixed.
                    Select Case Configurazione.TipoCampo
                        Case TelnoVan.TelnoVan.TipologiaCampo.DropDownList
                            RicercaTabella.SelectionMode = PopupRicerca.SelectionType.Single
                        Case TelnoVan.TelnoVan.TipologiaCampo.PopMulti
                            RicercaTabella.SelectionMode = PopupRicerca.SelectionType.Multiple
                        Case TelnoVan.TelnoVan.TipologiaCampo.PopMix
                            RicercaTabella.SelectionMode = PopupRicerca.SelectionType.Mixed
                    End Select
                    ' Each configured search column or condition overrides the nested control's
                    ' setting only when it is not blank.
                    If (Configurazione.CampoRicercaCodice & "").Trim() <> "" Then
                        RicercaTabella.CodeField = Configurazione.CampoRicercaCodice
                    End If
                    If (Configurazione.CampoRicercaDescrizione & "").Trim() <> "" Then
                        RicercaTabella.DescriptionField = Configurazione.CampoRicercaDescrizione
                    End If
                    If (Configurazione.Condizione & "").Trim() <> "" Then
                        RicercaTabella.Filter = Configurazione.Condizione
                    End If
                    If (Configurazione.CampoRicercaDitta & "").Trim() <> "" Then
                        RicercaTabella.CompanyField = Configurazione.CampoRicercaDitta
                    End If
                    RicercaTabella.EnableAdv = False
                    RicercaTabella.FiltraDitta = Configurazione.FiltraDitta
                    RicercaTabella.Width = Unit.Percentage(90)
                    'Preparo il filtro corretto in base agli imput dell'utente
                    If (Request(Configurazione.Campo) & "").Trim() <> "" Then
                        RicercaTabella.Value = Request(Configurazione.Campo)
                    ElseIf (Request("PF_" & Configurazione.Campo) & "").Trim() <> "" Then  'Di seguito controllo che serve solo per la vista mobile
                        RicercaTabella.Value = Request("PF_" & Configurazione.Campo)
                    End If
                    Cell.Controls.Add(RicercaTabella)
                    ' The nested control's chosen code is read from its "_Hidden" element, the
                    ' same field its own selection action fills.
                    Url &= "&" & Configurazione.Campo & "='+$('" & Me.ClientID & "_" & RicercaTabella.ID & "_Hidden').value +'"
                Case TelnoVan.TelnoVan.TipologiaCampo.Lista
                    'lista Valori
                    Dim Drop As New System.Web.UI.WebControls.DropDownList
                    Drop.ID = "Drop" & Configurazione.Campo
                    Drop.Width = Unit.Percentage(90)
                    Drop.CssClass = "FieldSearch"
                    Dim ListItem As System.Web.UI.WebControls.ListItem = New System.Web.UI.WebControls.ListItem
                    ListItem.Value = ""
                    ListItem.Text = ""
                    Drop.Items.Add(ListItem)
                    ' Valori is a comma-separated list of choices. Each label is looked up as
                    ' "<field>_<value>", so for field STATO and values "A,C" the keys are
                    ' "STATO_A" and "STATO_C". Without a label the value itself is shown.
                    Dim Valori() As String = Configurazione.Valori.Split(",")
                    For Each Valore As String In Valori
                        ListItem = New System.Web.UI.WebControls.ListItem
                        ListItem.Value = Valore
                        If LanguageAvanzato IsNot Nothing AndAlso LanguageAvanzato.Count > 0 Then
                            If LanguageAvanzato.ContainsKey(Configurazione.Campo & "_" & Valore) Then
                                ListItem.Text = LanguageAvanzato(Configurazione.Campo & "_" & Valore)
                            Else
                                ListItem.Text = Valore
                            End If
                        Else
                            ListItem.Text = Valore
                        End If
                        Drop.Items.Add(ListItem)
                    Next
                    ' As with the Boolean list, a request value that is not one of the choices
                    ' throws, and the cell is not added.
                    If (Request(Configurazione.Campo) & "").Trim() <> "" Then
                        Drop.SelectedValue = Request(Configurazione.Campo)
                    ElseIf (Request("PF_" & Configurazione.Campo) & "").Trim() <> "" Then  'Di seguito controllo che serve solo per la vista mobile
                        Drop.SelectedValue = Request("PF_" & Configurazione.Campo)
                    End If
                    Cell.Controls.Add(Drop)
                    Url &= "&" & Configurazione.Campo & "='+$('" & Me.ClientID & "_" & Drop.ID & "').value + '"
            End Select
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Dati"

    ''' <summary>
    ''' Ritorna il generatore per le tabelle
    ''' </summary>
    ''' <param name="ArrayConfigurazione">Array con le configurazioni delle colonne da fare il matching per la ricerca</param>
    ''' <param name="DBSysAppoggio">Connessione al database principale</param>
    ''' <param name="DBFactAppoggio">Connessione al database fatture</param>
    ''' <param name="DBGlobalAppoggio">Connessione al database globale macro</param>
    ''' <returns>Il controllo con la lista di risultati</returns>
    ''' <remarks></remarks>
    Private Function GeneraPopup_Tabella_Dati(ByRef DBConn As OdbcConnection, ByRef DBSysAppoggio As OdbcConnection, ByRef DBFactAppoggio As OdbcConnection, ByRef DBGlobalAppoggio As OdbcConnection, ArrayConfigurazione As ArrayList, LanguageAvanzato As Dictionary(Of String, String)) As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            ' ID "TableDati" is what the toolbar scripts reach through ClientID & "_TableDati".
            Tabella.ID = "TableDati"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            If ArrayConfigurazione.Count > 0 Then
                Me.GeneraPopup_Tabella_Dati_Avanzata(DBConn, DBSysAppoggio, DBFactAppoggio, DBGlobalAppoggio, Tabella, ArrayConfigurazione, LanguageAvanzato)
                Tabella.CssClass = "CoolGridSmall"
            Else
                Tabella.CssClass = "CoolGrid"
                Me.GeneraPopup_Tabella_Dati_Classica(DBConn, Tabella)
            End If

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Classic body: it counts the matches first, then either shows the too-many-rows message or
    ''' lists each record with an accept button (single) or a checkbox (other modes).
    ''' </summary>
    Private Sub GeneraPopup_Tabella_Dati_Classica(ByRef DBConn As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table)
        Dim Query As String = ""
        Try
            'Creo la connessione al database, il visualizzatore
            Dim ClasseGenerica As New GeneraSql(Login)

            'Aggiorno il filtro per i parametri di ricerca
            Dim cCodice As String = Utility.DecryptData(Request("campocodice") & "")
            ' Drops a table prefix, because reader columns carry no prefix. "t.CODICE" becomes
            ' "CODICE". Only the first dot is cut, so "a.b.c" becomes "b.c".
            If cCodice.IndexOf(".") <> -1 Then
                cCodice = cCodice.Substring(cCodice.IndexOf(".") + 1, cCodice.Length - cCodice.IndexOf(".") - 1)
            End If
            Dim cDescrizione As String = Utility.DecryptData(Request("campodescrizione") & "")
            If cDescrizione.IndexOf(".") <> -1 Then
                cDescrizione = cDescrizione.Substring(cDescrizione.IndexOf(".") + 1, cDescrizione.Length - cDescrizione.IndexOf(".") - 1)
            End If
            Dim cDitta As String = Utility.DecryptData(Request("campoditta") & "")
            Dim cCodeAlias As String = ""
            If PopupRicerca.CheckUsaAlias((cCodice & "").Trim) Then
                cCodeAlias = "COD"
            End If
            Dim cDescrAlias As String = ""
            If PopupRicerca.CheckUsaAlias((cDescrizione & "").Trim) Then
                cDescrAlias = "DESCR"
            End If
            ' Name used to read the reader: the alias when CheckUsaAlias asked for one, otherwise
            ' the stripped column name. The same rule applies to the description.
            Dim cCodiceFinale As String = If((cCodeAlias & "").Trim <> "", (cCodeAlias & "").Trim, (cCodice & "").Trim)
            Dim cDescrizioneFinale As String = If((cDescrAlias & "").Trim <> "", (cDescrAlias & "").Trim, (cDescrizione & "").Trim)
            Dim GroupBy As String = ""
            If (Request("groupby") & "").Trim() <> "" Then
                GroupBy = Utility.DecryptData((Request("groupby") & "").Trim)
            End If
            Dim orderby As String = ""
            If (Request("orderby") & "").Trim <> "" Then
                orderby = Utility.DecryptData((Request("orderby") & "").Trim)
            End If
            ' Typed search values, with the "PF_" fallback used only when the normal value is
            ' empty.
            Dim ValoreForzatoCode As String = Request("code") & ""
            Dim ValoreForzatoDescr As String = Request("description") & ""
            'Gestione per chiamata mobile
            If (Request("PF_CODICE") & "") <> "" AndAlso (ValoreForzatoCode & "") = "" Then
                ValoreForzatoCode = (Request("PF_CODICE") & "")
            End If
            If (Request("PF_DESCRIZIONE") & "") <> "" AndAlso (ValoreForzatoDescr & "") = "" Then
                ValoreForzatoDescr = (Request("PF_DESCRIZIONE") & "")
            End If
            'Recupero query e adapter
            Query = ClasseGenerica.GeneraSql(Request("table") & "", cCodice, cCodeAlias, cDescrizione, cDescrAlias, CBool(Request("usafiltrostato") & ""), CBool(Request("usafiltroditta") & ""), Request("filter") & "", ValoreForzatoCode, ValoreForzatoDescr, New ArrayList, True, orderby & "", GroupBy, cDitta, False)

            'Creo l'adapter e verifico che nn abbiamo troppi elementi 
            Dim Comando As New OdbcCommand(Query, DBConn)
            ' Count is converted implicitly to Integer. With the default limit, 601 matches shows
            ' the message row and 600 lists every row.
            Dim total As Integer = Comando.ExecuteScalar
            If total > NumeroMassimoRigheSenzaFiltro Then
                Dim Row As New System.Web.UI.WebControls.TableRow
                Dim Cell As New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(100)
                Cell.CssClass = "BoldBlueCell"
                If Language.ContainsKey("tropperigheinserisciunfiltro") Then
                    Cell.Text = Language("tropperigheinserisciunfiltro")
                Else
                    Cell.Text = "tropperigheinserisciunfiltro"
                End If
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            Else
                'Creo le variabili di appoggio per inserire le righe nella tabella 
                Dim CodeItem As String = ""
                Dim Descriptem As String = ""
                Dim AzioneClient As String = ""
                Dim ValoriPassati As New ArrayList
                ' Passed codes are split on commas after trimming the whole string. A normalized
                ' value such as ",A,B," yields "", "A", "B" and "", so codes A and B are found.
                ValoriPassati.AddRange((Request("values") & "").Trim.Split(","))

                Comando = New OdbcCommand(ClasseGenerica.GeneraSql(Request("table") & "", cCodice, cCodeAlias, cDescrizione, cDescrAlias, CBool(Request("usafiltrostato") & ""), CBool(Request("usafiltroditta") & ""), Request("filter") & "", ValoreForzatoCode, ValoreForzatoDescr, New ArrayList, False, orderby & "", GroupBy, cDitta, False), DBConn)
                Dim dbread As OdbcDataReader = Comando.ExecuteReader
                'Eseguo il ciclo di riempimento delle informazioni  della lista della popup ricerca
                While dbread.Read
                    'Preparo il codice della riga corrente
                    Dim Row As New System.Web.UI.WebControls.TableRow

                    'Inserisco le celle per le descrizioni
                    Dim Cell As System.Web.UI.WebControls.TableCell = Nothing
                    ' Code cell is skipped when "visualizza" is "desc", matching the classic
                    ' header. A null code shows as empty text.
                    If (Request("visualizza") & "").Trim() <> "desc" Then
                        Cell = New System.Web.UI.WebControls.TableCell
                        Cell.CssClass = "textTruncate"
                        Cell.Width = Unit.Percentage(35)
                        If dbread.Item(cCodiceFinale) IsNot DBNull.Value Then
                            Cell.Text = (dbread.Item(cCodiceFinale) & "").Trim
                        Else
                            Cell.Text = ""
                        End If
                        Cell.ToolTip = Cell.Text
                        Cell.Wrap = False
                        Row.Cells.Add(Cell)
                    End If

                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.CssClass = "textTruncate"
                    If (Request("visualizza") & "").Trim() <> "desc" Then
                        Cell.Width = Unit.Percentage(60)
                    Else
                        Cell.Width = Unit.Percentage(95)
                    End If
                    Dim MaxLength As String = ""
                    ' Description is filled only when the code is not null. With
                    ' "lunghezzamaxdescrizione" at 10, a 25-character description keeps its first
                    ' 10 characters. A non-numeric limit throws, and the catch ends the list with
                    ' the rows built so far.
                    If dbread.Item(cCodiceFinale) IsNot DBNull.Value Then
                        'Gestione nuova lunghezza descrizione
                        If (Request("lunghezzamaxdescrizione") & "").Trim() <> "" AndAlso Integer.Parse(Request("lunghezzamaxdescrizione")) > 0 Then
                            If (dbread.Item(cDescrizioneFinale) & "").Trim.Length > Integer.Parse(Request("lunghezzamaxdescrizione")) Then
                                MaxLength = (dbread.Item(cDescrizioneFinale) & "").Trim.Substring(0, Integer.Parse(Request("lunghezzamaxdescrizione")))
                            Else
                                MaxLength = (dbread.Item(cDescrizioneFinale) & "").Trim
                            End If
                        Else
                            MaxLength = (dbread.Item(cDescrizioneFinale) & "").Trim
                        End If
                    End If
                    Cell.Text = (MaxLength & "").Trim
                    Cell.ToolTip = Cell.Text
                    Row.Cells.Add(Cell)

                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    Cell.Width = Unit.Percentage(5)
                    'Nella selezione multipla gli passo i valori del codice da visualizzare e utilizzare
                    If Request("selection").ToLower = "single" Then
                        Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                        Button.Attributes.Add("Class", "ButtonAccept")
                        ' Accept action closes the window, switches off its key lists, writes the
                        ' display value into "<control>_Text" and the code into
                        ' "<control>_Hidden", marks the text field "texton", then runs the
                        ' decrypted onchange script.
                        AzioneClient = "ChiudiPopup('Window_" & CodificaJs(Request("idpopupricerca")) & "','" & CodificaJs(Request("container")) & "');"
                        AzioneClient &= "DeActivateActionKeyList('Window_" & CodificaJs(Request("idpopupricerca")) & "');DeActivateFunctionKeyList('toolWindow_" & CodificaJs(Request("idpopupricerca")) & "');"
                        ' Display choice mirrors "visualizza": code, description, or "code -
                        ' description" for "coddesc" and anything else. The shown description is
                        ' the possibly shortened one.
                        Select Case (Request("visualizza") & "").Trim().ToLower
                            Case "coddesc"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & (dbread.Item(cCodiceFinale) & "").Trim() & " - " & Utility.ValidateString((MaxLength & "").Trim(), MatchType.StrictMatch) & "';"
                            Case "cod"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & (dbread.Item(cCodiceFinale) & "").Trim() & "';"
                            Case "desc"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & Utility.ValidateString((MaxLength & "").Trim(), MatchType.StrictMatch) & "';"
                            Case Else
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & (dbread.Item(cCodiceFinale) & "").Trim() & " - " & Utility.ValidateString((MaxLength & "").Trim(), MatchType.StrictMatch) & "';"
                        End Select
                        AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Hidden').value='" & (dbread.Item(cCodiceFinale) & "").Trim() & "';"
                        AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').className='texton';"
                        AzioneClient &= Utility.DecryptData(Request("onchange"))
                        Button.Attributes.Add("OnClick", AzioneClient)
                        Row.Attributes.Add("ondblclick", AzioneClient)
                        Cell.Controls.Add(Button)
                    Else
                        'Aggiungo il checkbox se sono in selezione multipla
                        Dim Check As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                        ' Checkbox ID is the trimmed code. Its Group attribute matches the one the
                        ' toolbar selects by, and its "code" attribute carries the value.
                        Check.ID = (dbread.Item(cCodiceFinale) & "").Trim()
                        Check.Attributes.Add("Group", "GruppoCheck_" & Me.ID)
                        Check.Attributes.Add("code", (dbread.Item(cCodiceFinale) & "").Trim())
                        ' Pre-ticked when its code is in the passed values. The onchange handler
                        ' then updates HiddenValue through MultiSelect.
                        If dbread.Item(cCodiceFinale) IsNot DBNull.Value AndAlso ValoriPassati.IndexOf((dbread.Item(cCodiceFinale) & "").Trim) > -1 Then
                            Check.Checked = True
                        End If
                        Cell.Controls.Add(Check)
                        Check.Attributes.Add("onchange", "MultiSelect('" & Me.ClientID & "_HiddenValue','" & Me.ClientID & "_" & Check.ID & "','" & (dbread.Item(cCodiceFinale) & "").Trim() & "');")
                    End If

                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End While
            End If
        Catch ex As Exception
            Utility.LogRecord(ex)
            ' Query holds the count statement built at the top. It is logged only at the
            ' ExtendedDebug level, after the exception.
            Utility.LogRecord("SQL", Query, LogLevel.ExtendedDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Advanced body: the same count-then-list flow as the classic one, plus one value cell per
    ''' configuration row and the optional preview loader on row click.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_Dati_Avanzata(ByRef DBConn As OdbcConnection, ByRef DBSysAppoggio As OdbcConnection, ByRef DBFactAppoggio As OdbcConnection, ByRef DBGlobalAppoggio As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ArrayConfigurazione As ArrayList, LanguageAvanzato As Dictionary(Of String, String))
        Dim Query As String = ""
        Try
            'Preparo l'elenco dei valori per la configurazione della query
            Dim ConfigurazionePerQuery As New ArrayList
            Dim Attivafiltro As Boolean = False
            ' Copies of the configuration structures, with the typed filter values set, go into
            ' ConfigurazionePerQuery for GeneraSql. ArrayConfigurazione keeps copies without typed
            ' values, which the cell loop uses later.
            For Each Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                If (Request(Configurazione.Campo) & "").Trim() <> "" Then
                    Attivafiltro = True
                    Configurazione.ValoreInputatoFiltro = Request(Configurazione.Campo)
                ElseIf (Request("PF_" & Configurazione.Campo) & "").Trim() <> "" Then  'Di seguito controllo che serve solo per la vista mobile
                    Attivafiltro = True
                    Configurazione.ValoreInputatoFiltro = Request("PF_" & Configurazione.Campo)
                End If
                ConfigurazionePerQuery.Add(Configurazione)
            Next

            'Aggiorno il filtro per i parametri di ricerca
            Dim cCodice As String = Utility.DecryptData(Request("campocodice") & "")
            ' Table prefix is stripped exactly as in the classic builder.
            If cCodice.IndexOf(".") <> -1 Then
                cCodice = cCodice.Substring(cCodice.IndexOf(".") + 1, cCodice.Length - cCodice.IndexOf(".") - 1)
            End If
            Dim cDescrizione As String = Utility.DecryptData(Request("campodescrizione") & "")
            If cDescrizione.IndexOf(".") <> -1 Then
                cDescrizione = cDescrizione.Substring(cDescrizione.IndexOf(".") + 1, cDescrizione.Length - cDescrizione.IndexOf(".") - 1)
            End If
            Dim cDitta As String = Utility.DecryptData(Request("campoditta") & "")
            Dim cCodeAlias As String = ""
            If PopupRicerca.CheckUsaAlias((cCodice & "").Trim) Then
                cCodeAlias = "COD"
            End If
            Dim cDescrAlias As String = ""
            If PopupRicerca.CheckUsaAlias((cDescrizione & "").Trim) Then
                cDescrAlias = "DESCR"
            End If
            Dim GroupBy As String = ""
            If (Request("groupby") & "").Trim() <> "" Then
                GroupBy = Utility.DecryptData((Request("groupby") & "").Trim)
            End If
            Dim orderby As String = ""
            If (Request("orderby") & "").Trim <> "" Then
                orderby = Utility.DecryptData(Request("orderby") & "")
            End If
            Dim cCodiceFinale As String = If((cCodeAlias & "").Trim <> "", (cCodeAlias & "").Trim, (cCodice & "").Trim)
            Dim cDescrizioneFinale As String = If((cDescrAlias & "").Trim <> "", (cDescrAlias & "").Trim, (cDescrizione & "").Trim)
            Dim ValoreForzatoCode As String = Request("code") & ""
            Dim ValoreForzatoDescr As String = Request("description") & ""
            'Gestione per chiamata mobile
            If (Request("PF_CODICE") & "") <> "" AndAlso (ValoreForzatoCode & "") = "" Then
                ValoreForzatoCode = (Request("PF_CODICE") & "")
            End If
            If (Request("PF_DESCRIZIONE") & "") <> "" AndAlso (ValoreForzatoDescr & "") = "" Then
                ValoreForzatoDescr = (Request("PF_DESCRIZIONE") & "")
            End If

            'Preparo la qyery
            Dim GeneratoreQuery As New GeneraSql(Login)
            ' Count statement (twelfth argument True) carries the advanced filter values, so the
            ' row limit applies after filtering.
            Query = GeneratoreQuery.GeneraSql(Request("table") & "", cCodice, cCodeAlias, cDescrizione, cDescrAlias, CBool(Request("usafiltrostato") & ""), CBool(Request("usafiltroditta") & ""), Request("filter") & "", ValoreForzatoCode, ValoreForzatoDescr, ConfigurazionePerQuery, True, orderby & "", GroupBy, cDitta, False)
            Dim Comando As New OdbcCommand(Query, DBConn)
            Dim total As Integer = Comando.ExecuteScalar
            If total > NumeroMassimoRigheSenzaFiltro Then
                Dim Row As New System.Web.UI.WebControls.TableRow
                Dim Cell As New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(100)
                Cell.CssClass = "BoldBlueCell"
                If Language.ContainsKey("tropperigheinserisciunfiltro") Then
                    Cell.Text = Language("tropperigheinserisciunfiltro")
                Else
                    Cell.Text = "tropperigheinserisciunfiltro"
                End If
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            Else
                'Preparo i valori utiili alla creazione della tabella
                Dim ValoriPassati As New ArrayList
                ' Passed codes are split here without trimming the whole string first.
                ValoriPassati.AddRange((Request("values") & "").Split(","))
                ' Recomputes the same width split as GeneraPopup_Tabella_HeaderRow_Avanzata, so
                ' each data cell matches its header. Both computations must change together.
                Dim DimensioneMassima As Double = 85
                Dim DimensioneOccupata As Double = 0
                Dim DimensioneCalcolata As Double = 0
                Dim NumeroSenzaDimensioneDefinita As Integer = 1
                Dim ValoreRimanente As Double
                If ArrayConfigurazione.Count > 0 Then
                    For Each Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                        If Configurazione.Dimensione = 0 Then
                            NumeroSenzaDimensioneDefinita += 1
                        Else
                            DimensioneOccupata += Configurazione.Dimensione
                        End If
                    Next
                End If
                ValoreRimanente = DimensioneMassima - DimensioneOccupata
                If NumeroSenzaDimensioneDefinita > 0 Then
                    DimensioneCalcolata = ValoreRimanente / NumeroSenzaDimensioneDefinita
                End If
                DimensioneOccupata += (DimensioneCalcolata * NumeroSenzaDimensioneDefinita)

                'Preparo il comando da mandare in esecuzione
                Comando = New OdbcCommand(GeneratoreQuery.GeneraSql(Request("table") & "", cCodice, cCodeAlias, cDescrizione, cDescrAlias, CBool(Request("usafiltrostato") & ""), CBool(Request("usafiltroditta") & ""), Request("filter") & "", ValoreForzatoCode, ValoreForzatoDescr, ConfigurazionePerQuery, False, orderby & "", GroupBy, cDitta, False), DBConn)
                Dim DBRead As OdbcDataReader = Comando.ExecuteReader
                Dim AzioneClient As String = ""
                While DBRead.Read
                    Dim Row As New System.Web.UI.WebControls.TableRow

                    Dim Cell As New System.Web.UI.WebControls.TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.Width = Unit.Percentage(10)
                    ' Code cell is 10% wide, matching the code header.
                    Cell.Text = DBRead(cCodiceFinale)
                    Cell.ToolTip = Cell.Text
                    Cell.Wrap = False
                    Row.Cells.Add(Cell)


                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.Width = Unit.Percentage(DimensioneCalcolata)
                    Cell.Text = DBRead(cDescrizioneFinale) & ""
                    Cell.ToolTip = Cell.Text
                    Row.Cells.Add(Cell)

                    'Gestione delle varie parti dinamiche
                    For Each Configurazione As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In ArrayConfigurazione
                        Cell = New System.Web.UI.WebControls.TableCell
                        If Configurazione.Dimensione = 0 Then
                            Cell.Width = Unit.Percentage(DimensioneCalcolata)
                        Else
                            Cell.Width = Unit.Percentage(Configurazione.Dimensione)
                        End If
                        Me.GeneraPopup_Tabella_Dati_Avanzata_CellaValore(DBSysAppoggio, DBFactAppoggio, DBGlobalAppoggio, Cell, Configurazione, LanguageAvanzato, DBRead)
                        Row.Cells.Add(Cell)
                    Next

                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    Cell.Width = Unit.Percentage(5)
                    'Nella selezione multipla gli passo i valori del codice da visualizzare e utilizzare
                    If Request("selection").ToLower = "single" Then
                        Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                        Button.Attributes.Add("Class", "ButtonAccept")
                        ' Same accept action as the classic grid, except that the text field's
                        ' class is not changed.
                        AzioneClient = "ChiudiPopup('Window_" & CodificaJs(Request("idpopupricerca")) & "','" & CodificaJs(Request("container")) & "');"
                        AzioneClient &= "DeActivateActionKeyList('Window_" & CodificaJs(Request("idpopupricerca")) & "');DeActivateFunctionKeyList('toolWindow_" & CodificaJs(Request("idpopupricerca")) & "');"
                        Select Case Request("visualizza") & ""
                            Case "coddesc"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & DBRead(cCodiceFinale) & " - " & Utility.ValidateString(DBRead(cDescrizioneFinale) & "", MatchType.StrictMatch) & "';"
                            Case "cod"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & DBRead(cCodiceFinale) & "';"
                            Case "desc"
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & Utility.ValidateString(DBRead(cDescrizioneFinale) & "", MatchType.StrictMatch) & "';"
                            Case Else
                                AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Text').value='" & DBRead(cCodiceFinale) & " - " & Utility.ValidateString(DBRead(cDescrizioneFinale) & "", MatchType.StrictMatch) & "';"
                        End Select
                        AzioneClient &= "$('" & CodificaJs(Request("control")) & "_Hidden').value='" & DBRead(cCodiceFinale) & "';"
                        AzioneClient &= Utility.DecryptData(Request("onchange"))
                        Button.Attributes.Add("OnClick", AzioneClient)
                        Row.Attributes.Add("ondblclick", AzioneClient)
                        ' With the "PRODOTTOELOS" configuration, a single click asks for
                        ' azione=anteprimaelos with the row's code. Page_Load routes that to
                        ' AnteprimaMellalia, and the result fills ClientID &
                        ' "_DivAnteprimaMellalia", the div added by GeneraTabella_Footer.
                        If (Request("popupricercaavanzato") & "") = "PRODOTTOELOS" AndAlso Request("selection").ToLower <> "multiple" Then
                            Row.Attributes.Add("onclick", "AjaxExecute('app=PopupRicerca&azione=anteprimaelos&prodottoselezionato=" & DBRead(cCodiceFinale) & "','" & Me.ClientID & "_DivAnteprimaMellalia','POST',null,false);")
                        End If
                        Cell.Controls.Add(Button)
                    Else
                        'Aggiungo il checkbox se sono in selezione multipla
                        Dim Check As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                        ' Checkbox ID and "code" attribute come from the row's code. The click
                        ' runs MultiSelect on HiddenValue.
                        Check.ID = DBRead(cCodiceFinale)
                        Check.Attributes.Add("Group", "GruppoCheck_" & Me.ID)
                        Check.Attributes.Add("code", (DBRead(cCodiceFinale) & "").Trim)
                        ' Pre-ticked when the code text appears in the passed values.
                        If ValoriPassati.IndexOf(DBRead(cCodiceFinale).ToString) > -1 Then
                            Check.Checked = True
                        End If
                        Check.Attributes.Add("onclick", "MultiSelect('" & Me.ClientID & "_HiddenValue','" & Me.ClientID & "_" & Check.ID & "','" & DBRead(cCodiceFinale) & "');")
                        Cell.Controls.Add(Check)
                    End If
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End While
            End If
        Catch ex As Exception
            Utility.LogRecord(ex)
            Utility.LogRecord("SQL", Query, LogLevel.ExtendedDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Fills one advanced data cell from the current reader row according to the field type. The
    ''' configuration arrives as a copy, so setting ValoreInputatoFiltro here changes only this
    ''' call's copy.
    ''' </summary>
    Private Sub GeneraPopup_Tabella_Dati_Avanzata_CellaValore(ByRef DBSysAppoggio As OdbcConnection, ByRef DBFactAppoggio As OdbcConnection, ByRef DBGlobalAppoggio As OdbcConnection, ByRef Cell As System.Web.UI.WebControls.TableCell, ConfigrurazioneFiltro As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato, LanguageAvanzato As Dictionary(Of String, String), DBRead As OdbcDataReader)
        Try
            'Preparo il valore in cella in base alla modalità data all'oggetto
            If (DBRead(ConfigrurazioneFiltro.Campo) & "").Trim() <> "" Then
                ConfigrurazioneFiltro.ValoreInputatoFiltro = DBRead(ConfigrurazioneFiltro.Campo)
                Select Case ConfigrurazioneFiltro.TipoCampo
                    Case TelnoVan.TelnoVan.TipologiaCampo.Logico
                        Cell.HorizontalAlign = HorizontalAlign.Center
                        Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                        ' Boolean columns show a tick or a cross div, chosen by converting the
                        ' stored value to Boolean.
                        If CType(DBRead(ConfigrurazioneFiltro.Campo), Boolean) Then
                            Container.Attributes.Add("class", "ButtonTick")
                        Else
                            Container.Attributes.Add("class", "ButtonClose")
                        End If
                        Cell.Controls.Add(Container)
                    Case TelnoVan.TelnoVan.TipologiaCampo.Numero, TelnoVan.TelnoVan.TipologiaCampo.Decimale
                        Cell.HorizontalAlign = HorizontalAlign.Right
                        Cell.Text = DBRead(ConfigrurazioneFiltro.Campo)
                    Case TelnoVan.TelnoVan.TipologiaCampo.Data
                        If Utility.IsDate(DBRead(ConfigrurazioneFiltro.Campo)) = True Then
                            ' Stored yyyyMMdd text is shown as dd/MM/yyyy and centered. Values
                            ' that IsDate rejects leave the cell empty.
                            Cell.Text = DateTime.ParseExact(DBRead(ConfigrurazioneFiltro.Campo), "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            Cell.HorizontalAlign = HorizontalAlign.Center
                        End If
                    Case TelnoVan.TelnoVan.TipologiaCampo.DropDownList
                        ' Code value is replaced by its description from the table named in
                        ' Valori, using the configured code and description columns.
                        Dim Response As String = ""
                        Dim CondArray As New System.Collections.Specialized.StringCollection
                        If (ConfigrurazioneFiltro.Condizione & "").Trim <> "" Then
                            CondArray.Add(ConfigrurazioneFiltro.Condizione)
                        End If

                        'Preparo il filtro per la ditta se serve
                        Dim FiltraDitta As Boolean = ConfigrurazioneFiltro.FiltraDitta
                        ' When company filtering is on and the company column is not "DITTA", the
                        ' condition "(col IS NULL OR col = '' OR col = '<login company>')" is
                        ' added and the flag is cleared so GetCodeValue does not filter again.
                        ' With "DITTA" the flag is passed on unchanged.
                        If FiltraDitta AndAlso (ConfigrurazioneFiltro.CampoRicercaDitta & "").Trim <> "" AndAlso (ConfigrurazioneFiltro.CampoRicercaDitta & "").Trim.ToUpper <> "DITTA" Then
                            CondArray.Add("(" & ConfigrurazioneFiltro.CampoRicercaDitta & " IS NULL OR " & ConfigrurazioneFiltro.CampoRicercaDitta & " = '' OR " & ConfigrurazioneFiltro.CampoRicercaDitta & "='" & Login.Azienda & "')")
                            FiltraDitta = False
                        End If

                        ' Database name picks which of the three extra connections runs the
                        ' lookup. An unknown name leaves Response empty.
                        Select Case (ConfigrurazioneFiltro.DataBase & "").Trim.ToUpper
                            Case "PWDB", "PWSYS"
                                Response = Utility.GetCodeValue(DBSysAppoggio, ConfigrurazioneFiltro.Valori, ConfigrurazioneFiltro.ValoreInputatoFiltro, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray) & ""
                            Case "PWDBFACTORY", "PWDATA"
                                Response = Utility.GetCodeValue(DBFactAppoggio, ConfigrurazioneFiltro.Valori, ConfigrurazioneFiltro.ValoreInputatoFiltro, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray) & ""
                            Case "PWGLOBAL"
                                Response = Utility.GetCodeValue(DBGlobalAppoggio, ConfigrurazioneFiltro.Valori, ConfigrurazioneFiltro.ValoreInputatoFiltro, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray)
                        End Select

                        ' Without a description, the raw code is shown.
                        If Response <> "" Then
                            Cell.Text = Response
                        Else
                            Cell.Text = ConfigrurazioneFiltro.ValoreInputatoFiltro
                        End If
                    Case TelnoVan.TelnoVan.TipologiaCampo.PopMulti, TelnoVan.TelnoVan.TipologiaCampo.PopMix
                        Dim ComponenteValore As String = ""
                        ' Multi-value fields hold comma-separated codes, and each is resolved on
                        ' its own. For example "A,B" with only A found as "Alpha" shows "Alpha,
                        ' B".
                        Dim Valori() As String = ConfigrurazioneFiltro.ValoreInputatoFiltro.Split(",")
                        For Each Valore As String In Valori
                            Dim Response As String = ""
                            Dim CondArray As New System.Collections.Specialized.StringCollection
                            If (ConfigrurazioneFiltro.Condizione & "").Trim <> "" Then
                                CondArray.Add(ConfigrurazioneFiltro.Condizione)
                            End If

                            'Preparo il filtro per la ditta se serve
                            Dim FiltraDitta As Boolean = ConfigrurazioneFiltro.FiltraDitta
                            If FiltraDitta AndAlso (ConfigrurazioneFiltro.CampoRicercaDitta & "").Trim <> "" AndAlso (ConfigrurazioneFiltro.CampoRicercaDitta & "").Trim.ToUpper <> "DITTA" Then
                                CondArray.Add("(" & ConfigrurazioneFiltro.CampoRicercaDitta & " IS NULL OR " & ConfigrurazioneFiltro.CampoRicercaDitta & " = '' OR " & ConfigrurazioneFiltro.CampoRicercaDitta & "='" & Login.Azienda & "')")
                                FiltraDitta = False
                            End If


                            Select Case (ConfigrurazioneFiltro.DataBase & "").Trim.ToUpper
                                Case "PWDB", "PWSYS"
                                    Response = Utility.GetCodeValue(DBSysAppoggio, ConfigrurazioneFiltro.Valori, Valore, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray) & ""
                                Case "PWDBFACTORY", "PWDATA"
                                    Response = Utility.GetCodeValue(DBFactAppoggio, ConfigrurazioneFiltro.Valori, Valore, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray) & ""
                                Case "PWGLOBAL"
                                    Response = Utility.GetCodeValue(DBGlobalAppoggio, ConfigrurazioneFiltro.Valori, Valore, ConfigrurazioneFiltro.CampoRicercaCodice, ConfigrurazioneFiltro.CampoRicercaDescrizione, FiltraDitta, CondArray)
                            End Select
                            ' Separator is added before every part except the first.
                            If ComponenteValore <> "" Then ComponenteValore &= ", "
                            If Response <> "" Then
                                ComponenteValore &= Response
                            Else
                                ComponenteValore &= Valore
                            End If
                        Next
                        Cell.Text = ComponenteValore
                    Case TelnoVan.TelnoVan.TipologiaCampo.Lista
                        If LanguageAvanzato IsNot Nothing AndAlso LanguageAvanzato.Count > 0 Then
                            ' List values are shown by their "<field>_<value>" label when the
                            ' advanced dictionary has one, otherwise as stored, with the same text
                            ' in the tooltip.
                            If LanguageAvanzato.ContainsKey(ConfigrurazioneFiltro.Campo & "_" & ConfigrurazioneFiltro.ValoreInputatoFiltro) Then
                                Cell.Text = LanguageAvanzato(ConfigrurazioneFiltro.Campo & "_" & ConfigrurazioneFiltro.ValoreInputatoFiltro)
                                Cell.ToolTip = LanguageAvanzato(ConfigrurazioneFiltro.Campo & "_" & ConfigrurazioneFiltro.ValoreInputatoFiltro)
                            Else
                                Cell.Text = ConfigrurazioneFiltro.ValoreInputatoFiltro
                                Cell.ToolTip = ConfigrurazioneFiltro.ValoreInputatoFiltro
                            End If
                        Else
                            Cell.Text = ConfigrurazioneFiltro.ValoreInputatoFiltro
                            Cell.ToolTip = ConfigrurazioneFiltro.ValoreInputatoFiltro
                        End If
                    Case TelnoVan.TelnoVan.TipologiaCampo.Testo
                        Cell.Text = DBRead(ConfigrurazioneFiltro.Campo)
                End Select
            Else
                Cell.Text = ""
            End If
            ' Only non-empty text gets the truncation class and a trimmed tooltip. Tick and cross
            ' cells have no text, so they get neither.
            If (Cell.Text & "").Trim <> "" Then
                Cell.CssClass = "textTruncate"
                Cell.ToolTip = (Cell.Text & "").Trim
            End If
        Catch ex As Exception
            Utility.LogRecord(ex)
        End Try
    End Sub

#End Region

#Region "Footers"

    ''' <summary>
    ''' Builds the footer. Multiple or mixed selection gets an OK button that hands the selected
    ''' codes to the target control. The "PRODOTTOELOS" configuration otherwise gets the div that
    ''' receives the product preview.
    ''' </summary>
    Private Function GeneraTabella_Footer() As System.Web.UI.WebControls.Table
        Try
            Dim TabellaFooter As New System.Web.UI.WebControls.Table
            TabellaFooter.CssClass = "FooterTable"
            TabellaFooter.Width = Unit.Percentage(100)
            TabellaFooter.CellSpacing = 0
            TabellaFooter.CellPadding = 0

            Dim InserisciFooterInAjax As Boolean = False
            If Request("selection").ToLower = "multiple" OrElse Request("selection").ToLower = "mixed" Then
                'Controllo la multiselezione e inserisco il bottone per farlo
                Dim TableRow As New System.Web.UI.WebControls.TableRow
                Dim TableCell As New System.Web.UI.WebControls.TableCell
                ' Span of 3 matches the code, description and action columns of the classic grid.
                TableCell.ColumnSpan = 3
                TableCell.HorizontalAlign = HorizontalAlign.Center
                Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                Button.Attributes.Add("Class", "ButtonGreen")
                If Language.ContainsKey("ok") Then
                    Button.Value = Language("ok")
                Else
                    Button.Value = "ok"
                End If
                ' OK passes the current HiddenValue list to CheckedData for the target control. It
                ' then switches off the key lists, closes the window and runs the decrypted
                ' onchange script, in that order.
                Dim AzioneClient As String = "CheckedData('" & CodificaJs(Request("control")) & "',''+$('" & Me.ClientID & "_HiddenValue').value+'');"
                AzioneClient &= "DeActivateActionKeyList('Window_" & CodificaJs(Request("idpopupricerca")) & "');DeActivateFunctionKeyList('toolWindow_" & CodificaJs(Request("idpopupricerca")) & "');"
                AzioneClient &= "ChiudiPopup('Window_" & CodificaJs(Request("idpopupricerca")) & "','" & CodificaJs(Request("container")) & "');"
                AzioneClient &= Utility.DecryptData(Request("onchange"))
                Button.Attributes.Add("OnClick", AzioneClient)
                TableCell.Controls.Add(Button)
                TableRow.Cells.Add(TableCell)
                TabellaFooter.Rows.Add(TableRow)
            ElseIf (Request("popupricercaavanzato") & "") = "PRODOTTOELOS" Then
                InserisciFooterInAjax = True
            End If

            If InserisciFooterInAjax = True Then
                Dim TableRow As New System.Web.UI.WebControls.TableRow
                Dim TableCell As New System.Web.UI.WebControls.TableCell
                TableCell.ColumnSpan = 3
                Dim Div As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                ' ID "DivAnteprimaMellalia" gives the client ID ClientID &
                ' "_DivAnteprimaMellalia", which the row click in
                ' GeneraPopup_Tabella_Dati_Avanzata targets.
                Div.ID = "DivAnteprimaMellalia"
                TableCell.Controls.Add(Div)
                TableRow.Cells.Add(TableCell)
                TabellaFooter.Rows.Add(TableRow)
            End If
            'Ritorno la funzione generatrice del footer
            Return TabellaFooter
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#End Region

    ''' <summary>
    ''' Recupera la configurazione dei filtri avanzati della popup ricerca
    ''' </summary>
    ''' <param name="Codice">Codice della configurazione avanzata</param>
    ''' <param name="Login"></param>
    ''' <param name="Utility"></param>
    ''' <returns>Lista di ConfigurazioneFiltroPopUpAvanzato</returns>
    ''' <remarks></remarks>
    Friend Shared Function RecuperaConfigurazionePopUpRicercaAvanzato(Codice As String, Login As StrutturaLogin, Utility As TelnoVan.TelnoVan) As ArrayList
        Dim DBConn As New OdbcConnection
        Try
            DBConn.ConnectionString = Login.DBString
            DBConn.Open()
            Dim Lista As New ArrayList
            ' Rows for one configuration code, ordered by ORDINE. That order becomes the column
            ' order of the header, the filter row and the data cells.
            Dim Query As String = "SELECT * FROM an_popupricavz WHERE CODICE=? ORDER BY ORDINE"
            Dim Adapter As New OdbcDataAdapter(Query, DBConn)
            Adapter.SelectCommand.Parameters.AddWithValue("CODICE", Codice & "")
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            ' Each column is copied into a new structure through implicit conversions. A null in
            ' any of them throws, so the catch logs it and the function returns Nothing instead of
            ' a partial list.
            For Each Riga As Object In Tabella.Rows
                Dim Configurazione As New ConfigurazioneFiltroPopUpAvanzato
                Configurazione.Codice = Riga("CODICE")
                Configurazione.Campo = Riga("CAMPO")
                ' Field type is mapped from its code, trimmed and lower-cased.
                Configurazione.TipoCampo = Utility.RecuperaTipologiaCampoDaCodice((Riga("TIPOCAMPO") & "").Trim.ToLower)
                Configurazione.Valori = Riga("VALORI")
                Configurazione.DataBase = Riga("DB")
                Configurazione.Condizione = Riga("CONDIZIONE")
                Configurazione.CampoRicercaCodice = Riga("RICERCACODICE")
                Configurazione.CampoRicercaDescrizione = Riga("RICERCADESCRIZIONE")
                Configurazione.CampoRicercaDitta = Riga("RICERCADITTA")
                Configurazione.FiltraDitta = Riga("FILTRADITTA")
                Configurazione.Dimensione = Riga("DIMENSIONE")
                Lista.Add(Configurazione)
            Next
            DBConn.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return Nothing
        Finally
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Struttura che definisce una configurazione di filtro avanzato
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ConfigurazioneFiltroPopUpAvanzato
        ''' <summary>
        ''' Configuration code shared by all rows of one setup. The first row's value also names the
        ''' advanced dictionary section.
        ''' </summary>
        Public Codice As String
        ''' <summary>
        ''' Column name used in several roles: the reader column for data cells, the request
        ''' parameter for typed filters, the suffix of filter control IDs and the dictionary key for
        ''' labels.
        ''' </summary>
        Public Campo As String
        ''' <summary>
        ''' Decides which filter input GeneraPopup_Tabella_HeaderRow_Avanzata_Filtri_CampoFiltro
        ''' builds and how GeneraPopup_Tabella_Dati_Avanzata_CellaValore formats the value.
        ''' </summary>
        Public TipoCampo As TelnoVan.TelnoVan.TipologiaCampo
        ''' <summary>
        ''' For Lista, the comma-separated choices. For DropDownList, PopMulti and PopMix, the table
        ''' searched by the nested popup and by GetCodeValue.
        ''' </summary>
        Public Valori As String
        ''' <summary>
        ''' Compared case-insensitively: PWDB or PWSYS means the system database, PWDBFACTORY or
        ''' PWDATA the company database, and PWGLOBAL the global one.
        ''' </summary>
        Public DataBase As String
        ''' <summary>
        ''' Extra SQL condition given to the nested popup as its filter and to GetCodeValue when
        ''' resolving descriptions.
        ''' </summary>
        Public Condizione As String
        Public CampoRicercaCodice As String
        Public CampoRicercaDescrizione As String
        ''' <summary>
        ''' Company column of the lookup table. "DITTA" leaves company filtering to GetCodeValue,
        ''' and any other name gets the explicit company condition.
        ''' </summary>
        Public CampoRicercaDitta As String
        Public FiltraDitta As Boolean
        ''' <summary>
        ''' Filled while running: from the request when building the query, or from the reader when
        ''' formatting a cell.
        ''' </summary>
        Public ValoreInputatoFiltro As String
        ''' <summary>
        ''' Column width in percent. 0 means the column shares what is left of the 85% with the
        ''' description.
        ''' </summary>
        Public Dimensione As Decimal
    End Structure


End Class
