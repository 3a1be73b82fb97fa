' Renders one document, chosen by the request, as a table of its rows with their quantities. Each
' row shows a marker when the label quantities stored for it do not add up, and has a menu that
' opens label generation for that row. Page_Load reads the login from session, loads the
' dictionary and builds the kernel helpers in InizializzaValori, then calls StampaCorpo.
' StampaCorpo adds a toolbar and a ScrollTable, takes its header from TableHeader and picks one of
' four body builders by tiporiferimento. Each builder opens its own ODBC connection, reads rows
' through a kernel helper, sums dt_label quantities per row and calls its companion _CascadeMenu
' method to append the action cell. Most methods log failures through Utility.LogRecord and carry
' on, so a failing builder returns Nothing instead of raising.
Imports System.Web.UI
Imports TelnoVan
''' <summary>
''' The fields are filled during Load (Login, Utility and Language in Page_Load, the rest in
''' InizializzaValori) and are only read afterwards by the builders, so nothing here may be used
''' before Load has run.
''' </summary>
Public Class GestioneEtichette
    Inherits System.Web.UI.UserControl
    'Variabili di oggetto
    Dim Utility As TelnoVan.TelnoVan 'Utility da utilizzare nella classe
    Dim Language As Dictionary(Of String, String) 'Dizionario dei linguaggi
    Dim ListaFunzioni As Dictionary(Of String, String) 'Dizionario per le funzioni legate all'utente
    Dim ListaParametri As Dictionary(Of String, String) 'Dizionario per i parametri legati alla Web Application
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin 'Struttura di login 
    'Variabili di istanza al kernel
    Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Each kernel helper is constructed from Login in InizializzaValori. The body builders use
    ''' them to fetch document rows and to compute the card mode, so they must exist before
    ''' StampaCorpo runs.
    ''' </summary>
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FunzioniDDTFornitore As PWKernel.FunzioniDDTFornitore
    Dim FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Dim FunzioniFattureVendita As PWKernel.FunzioniFattureVendita

    ''' <summary>
    ''' Fixing the ID keeps Me.ClientID predictable. StampaCorpo and the three-argument menu
    ''' builders pass that ClientID to ScrollTable and CascadeMenu.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        Me.ID = "GestioneEtichette"
    End Sub
    ''' <summary>
    ''' Order matters: Login and Utility first, then the dictionary, then InizializzaValori, and
    ''' only then StampaCorpo, because the builders index Language and call the kernel helpers set
    ''' up by the earlier steps.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Login comes from the session entry PWLOGIN and is handed to Utility and to every kernel
        ' and graphics control, so all of them act for the same user and company database.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' The dictionary folder is resolved with Server.MapPath relative to the current
            ' request, and Login.Lingua selects the language to load.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")
            ' If InizializzaValori fails partway, it logs the error itself, so StampaCorpo still
            ' runs and any builder that needs a missing helper fails and logs in turn.
            InizializzaValori()
            'L'applicativo non può avere un azione vuota, in quanto verrebbe invocata questa load
            Dim Azione As String = CStr(Request.Item("azione")) & ""
            StampaCorpo()
        Catch ex As Exception
            ' Errors at this level are logged under the fixed tag PWNET, as in InizializzaValori,
            ' while the later methods log under Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Loads the function and parameter lists for the application named by the request parameter
    ''' app, then creates one kernel helper per document area, each bound to Login.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'Inizial parametri e funzioni da verificare
            ListaFunzioni = Utility.GetFunctions(Request.Item("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request.Item("app"), "", True)
            ' If one constructor throws, the helpers after it stay Nothing until the next request.
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniDDTFornitore = New PWKernel.FunzioniDDTFornitore(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the visible page: toolbar, then a ScrollTable with a shared header and one body
    ''' chosen by the request parameter tiporiferimento.
    ''' </summary>
    Private Sub StampaCorpo()
        Try
            ' The toolbar is added to Controls before the table, so it precedes the table in the
            ' control tree.
            InserisciToolBar()
            Dim ScrollTable As ControlliGrafici.ScrollTable = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScrollTable", 96, False, 0, True, True)
            Me.Controls.Add(ScrollTable)
            ' The header is a separate table whose column widths (86, 10, 2 and 2 percent) match
            ' the cells every body builder creates, so the header and body columns line up.
            ScrollTable.Header = TableHeader()
            ' Values 1, 3, 5 and 6 select a body builder. Any other numeric value leaves
            ' ScrollTable with a header and no body.
            Select Case (Request.Item("tiporiferimento") & "")
                Case 1 'Ddt Fornitore
                    ScrollTable.Body = TableBodyDDTFornitore()
                Case 3 'Ddt Vendita
                    ScrollTable.Body = TableBodyDDTVendita()
                Case 5 'Fattura Vendita
                    ScrollTable.Body = TableBodyFatturaVendita()
                ' Type 6 lists the production deposits of one order, which is read through
                ' chiaveordine rather than chiavetestatariferimento.
                Case 6
                    ScrollTable.Body = TableBodyOrdineProduzione()
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the main toolbar with the function-key structure set to NonAttivare. Errors are logged
    ''' and the page continues without it.
    ''' </summary>
    Private Sub InserisciToolBar()
        Try
            Dim ToolBar As ControlliGrafici.ToolBar = New ControlliGrafici.ToolBar(Login, "MainToolBar", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the one-row header: product, quantity and two blank narrow columns that sit above the
    ''' status marker and the menu button of each body row.
    ''' </summary>
    Private Function TableHeader() As WebControls.Table
        Try
            Dim Table As WebControls.Table = New WebControls.Table
            Table.Width = WebControls.Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "TableGenerica"
            Dim Row As New WebControls.TableRow()
            Row.CssClass = "HeaderRow"
            Dim Cell As New WebControls.TableHeaderCell()
            Cell.Width = WebControls.Unit.Percentage(86)
            ' Language is indexed directly here, unlike the menu builders that fall back on
            ' ContainsKey, so a missing prodotto or quantita key throws, is logged, and the method
            ' returns Nothing.
            Cell.Text = Language("prodotto")
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableHeaderCell()
            Cell.Width = WebControls.Unit.Percentage(10)
            Cell.Text = Language("quantita")
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableHeaderCell()
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.Text = ""
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableHeaderCell()
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.Text = ""
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Return (Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Lists the rows of a supplier delivery note (type 1). Each row gets a product cell, a
    ''' quantity cell, a status cell and, through TableBodyDDTFornitore_CascadeMenu, a menu cell.
    ''' </summary>
    Private Function TableBodyDDTFornitore() As WebControls.Table
        ' The connection is created before Try so the Finally block can always reach it and close
        ' it.
        Dim CnAZI As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            CnAZI.ConnectionString = Login.DBAziendaString
            CnAZI.Open()
            Dim Mode As TelnoVan.TelnoVan.ModalitaScheda
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            Dim Table As New WebControls.Table()
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing
            Dim _Sbagliato As Boolean = False
            Dim _SQL As String = ""
            Dim _comm As Odbc.OdbcCommand = Nothing
            Dim _dr As Object = Nothing
            Dim _Ql_Stampate As Decimal = 0
            ' The card mode is computed from chiaveddt, while the rows below are read with
            ' chiavetestatariferimento. Both come from the request and are expected to refer to
            ' the same document.
            Mode = FunzioniDDTFornitore.ImpostaModalitaDDT(CInt(Request.Item("chiaveddt")), RecordLock, "")
            Dim Righe As ArrayList
            ' Rows come back as an ArrayList of RigaDDT read over the open connection. An empty
            ' list gives a body table with no rows.
            Righe = FunzioniDDTFornitore.RecuperaRigheDDTFornitore(CnAZI, CInt(Request.Item("chiavetestatariferimento")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, True, "", "", "", "")
            For Each RigaDDT As PWKernel.FunzioniDDTFornitore.RigaDDT In Righe
                Row = New WebControls.TableRow()
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(86)
                ' Shows the product code followed by the value Utility.GetCodeValue returns from
                ' an_prod for that code, mapping the CODICE column to DESCRIZIONE.
                Cell.Text = RigaDDT.Prodotto & " - " & Utility.GetCodeValue(CnAZI, "an_prod", RigaDDT.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(10)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' Format N applies the current culture's group separator and two decimals, so
                ' 1234.5 becomes 1,234.50 under an English culture.
                Cell.Text = Decimal.Parse(RigaDDT.Quantita).ToString("N")
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(2)
                ''Eseguo Controlli per gestire lo stato della riga
                _Sbagliato = False
                ' Totals the quantities already recorded in dt_label for this row, limited to
                ' reference type 1 so keys from other document types are not counted.
                _SQL = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=1 AND CHIAVERIGARIFERIMENTO=" & RigaDDT.Chiave
                _comm = New Odbc.OdbcCommand(_SQL, CnAZI)
                _dr = _comm.ExecuteScalar()
                _Ql_Stampate = 0
                ' ExecuteScalar may give Nothing, and SUM over no matching rows gives DBNull. Both
                ' cases leave the total at 0.
                If _dr IsNot Nothing AndAlso _dr IsNot DBNull.Value Then
                    _Ql_Stampate = CType(_dr, Decimal)
                End If
                ' A row is flagged when nothing is recorded or the total is not an exact multiple
                ' of the row quantity. For quantity 10: total 0 is flagged, 20 gives 20 Mod 10 = 0
                ' and passes, 15 gives 5 and is flagged.
                If _Ql_Stampate = 0 Then
                    _Sbagliato = True
                ElseIf _Ql_Stampate Mod RigaDDT.Quantita <> 0 Then
                    _Sbagliato = True
                End If
                ' The marker is a blinking red asterisk div placed inside the third cell.
                ' Unflagged rows keep that cell empty.
                If _Sbagliato Then
                    Dim divAsterisk As New HtmlControls.HtmlGenericControl("DIV")
                    divAsterisk.Attributes.Add("class", "ButtonRedAsteriskBlink")
                    Cell.Controls.Add(divAsterisk)
                End If
                Row.Cells.Add(Cell)
                ' The menu builder appends the fourth cell to the same row object before the row
                ' is added to the table.
                TableBodyDDTFornitore_CascadeMenu(Row, RigaDDT, Mode)
                Table.Rows.Add(Row)
            Next
            ' The connection is closed on success here and again in Finally whenever its State is
            ' not Closed, which covers exits through the Catch.
            CnAZI.Close()
            Return (Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If CnAZI.State Then CnAZI.Close()
        End Try
    End Function
    ''' <summary>
    ''' Appends the menu cell for one supplier delivery-note row. Its button opens a cascade menu
    ''' whose single entry posts the label-generation action for that row into container2.
    ''' </summary>
    Private Sub TableBodyDDTFornitore_CascadeMenu(ByRef Row As WebControls.TableRow, ByVal RigaDDT As PWKernel.FunzioniDDTFornitore.RigaDDT, ByRef ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda)
        Try
            Dim Cell As New WebControls.TableCell
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            Dim Button As New HtmlControls.HtmlInputButton()
            ' The button and menu IDs are built from the row key, so each row key must be unique
            ' on the page for the menu to bind to the right button.
            Button.ID = "ButtonMenu_" & RigaDDT.Chiave
            Button.Attributes.Add("class", "ButtonDownload")
            Dim Descrizione As String = ""
            ' Uses the translated label when the dictionary has the key and the key itself
            ' otherwise, so a missing translation never throws here.
            If Language.ContainsKey("azioni") Then Descrizione = Language("azioni") Else Descrizione = "azioni"
            Dim CascadeMenu As ControlliGrafici.CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaDDT.Chiave, Me.ClientID, True, False, Descrizione, 0)
            ' Example result before GeneraUrl:
            ' app=A&page=2&azione=generaetichetteperrigadocumento&tiporigariferimento=1&rigariferimento=42,
            ' plus &sololettura=true when the card is only being viewed.
            Dim Url As String = "app=" & Request.Item("app")
            Url += "&page=2"
            Url += "&azione=generaetichetteperrigadocumento"
            Url += "&tiporigariferimento=1"
            Url += "&rigariferimento=" & RigaDDT.Chiave
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione Then Url += "&sololettura=true" 'Modalità sola lettura
            GeneraUrl(Url, True)
            If Language.ContainsKey("gestioneetichette") Then Descrizione = Language("gestioneetichette") Else Descrizione = "gestioneetichette"
            ' The URL and the target container are JavaScript-string encoded because they are
            ' embedded in single-quoted arguments of the AjaxExecute call.
            CascadeMenu.AddButton("AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST')", "ButtonBarcode", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)
            ' The menu is added to the user control itself, not to the cell, and LinkToControl
            ' then ties it to the button for a left click.
            Me.Controls.Add(CascadeMenu)
            CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Lists a sales delivery note (type 3): first a header row summarising the note, then one row
    ''' per note line, each with the same status check and menu as the other builders.
    ''' </summary>
    Private Function TableBodyDDTVendita() As WebControls.Table
        Dim CnAZI As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            CnAZI.ConnectionString = Login.DBAziendaString
            CnAZI.Open()
            Dim TestataDDTVendita As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(CnAZI, CInt(Request.Item("chiavetestatariferimento")))
            ' A header key of zero or less raises an error whose text carries the requested key.
            ' The error is logged and the body is returned as Nothing.
            If (TestataDDTVendita.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Request.Item("chiavetestatariferimento"))
            Dim _Sbagliato As Boolean = False
            Dim _SQL As String = ""
            Dim _comm As Odbc.OdbcCommand = Nothing
            Dim _dr As Object = Nothing
            Dim _Ql_Stampate As Decimal = 0
            Dim Table As New WebControls.Table()
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            ' Both the card mode and the rows use chiavetestatariferimento, unlike the supplier
            ' builder, which takes the mode from chiaveddt.
            Dim Mode As TelnoVan.TelnoVan.ModalitaScheda = FunzioniDDTVendita.ImpostaModalitaDDTVendita(CInt(Request.Item("chiavetestatariferimento")), RecordLock, "")
            ' The header row shows the testata label and, as its quantity, ColliSfusi plus Pallet
            ' from the note header. For example, 3 and 2 display as 5.00.
            Dim Row As New WebControls.TableRow()
            Dim Cell As New WebControls.TableCell()
            Cell.Width = WebControls.Unit.Percentage(86)
            If Language.ContainsKey("testata") Then Cell.Text = Language("testata") Else Cell.Text = "testata"
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell()
            Cell.Width = WebControls.Unit.Percentage(10)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
            Cell.Text = Decimal.Parse(TestataDDTVendita.ColliSfusi + TestataDDTVendita.Pallet).ToString("N")
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell()
            Cell.Width = WebControls.Unit.Percentage(2)
            ' The header row's status cell is left empty because no dt_label check runs for it.
            Row.Cells.Add(Cell)
            ' The header row is passed as the second argument with no line, and False as the flag,
            ' so its link can carry sololettura when the note is being viewed.
            TableBodyDDTVendita_CascadeMenu(Row, TestataDDTVendita, Nothing, Mode, False)
            Table.Rows.Add(Row)
            Dim Righe As ArrayList
            ' The line rows are read with the same header key and appended after the header row.
            Righe = FunzioniDDTVendita.RecuperaRigheDDTVendita(CnAZI, CInt(Request.Item("chiavetestatariferimento")), "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "", 0, "")
            For Each RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT In Righe
                Row = New WebControls.TableRow()
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(86)
                Cell.Text = RigaDDT.Prodotto & " - " & Utility.GetCodeValue(CnAZI, "an_prod", RigaDDT.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(10)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Cell.Text = Decimal.Parse(RigaDDT.Quantita).ToString("N")
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(2)
                ''Eseguo Controlli per gestire lo stato della riga
                _Sbagliato = False
                ' Same total as the supplier builder, restricted to reference type 3.
                _SQL = "Select SUM(QUANTITA) As QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=3 And CHIAVERIGARIFERIMENTO=" & RigaDDT.Chiave
                _comm = New Odbc.OdbcCommand(_SQL, CnAZI)
                _dr = _comm.ExecuteScalar()
                _Ql_Stampate = 0
                If _dr IsNot Nothing AndAlso _dr IsNot DBNull.Value Then
                    _Ql_Stampate = CType(_dr, Decimal)
                End If
                ' Same rule as the supplier builder, written as one condition: no recorded
                ' quantity, or a total that is not a multiple of the line quantity, flags the row.
                If _Ql_Stampate = 0 OrElse _Ql_Stampate Mod RigaDDT.Quantita <> 0 Then
                    _Sbagliato = True
                End If
                If _Sbagliato Then
                    Dim divAsterisk As New HtmlControls.HtmlGenericControl("DIV")
                    divAsterisk.Attributes.Add("class", "ButtonRedAsteriskBlink")
                    Cell.Controls.Add(divAsterisk)
                End If
                Row.Cells.Add(Cell)
                ' The flag is passed on so the menu link stays editable for flagged rows even when
                ' the note is only being viewed.
                TableBodyDDTVendita_CascadeMenu(Row, Nothing, RigaDDT, Mode, _Sbagliato)
                Table.Rows.Add(Row)
            Next
            CnAZI.Close()
            Return (Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If CnAZI.State Then CnAZI.Close()
        End Try
    End Function
    ''' <summary>
    ''' Appends the menu cell for either the header or a line of a sales delivery note. The URL
    ''' carries the line key when the line key is positive, otherwise the header key.
    ''' </summary>
    Private Sub TableBodyDDTVendita_CascadeMenu(ByRef Row As WebControls.TableRow, ByVal ObjDDTVen As PWKernel.FunzioniDDTVendita.TestataDDTVendita, ByVal RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT, ByRef ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda, ByVal Sbagliato As Boolean)
        Try
            Dim Cell As New WebControls.TableCell
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            Dim Button As New HtmlControls.HtmlInputButton()
            Button.ID = "ButtonMenu_" & RigaDDT.Chiave
            Button.Attributes.Add("class", "ButtonDownload")
            Dim Descrizione As String = ""
            If Language.ContainsKey("azioni") Then Descrizione = Language("azioni") Else Descrizione = "azioni"
            Dim CascadeMenu As ControlliGrafici.CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaDDT.Chiave, Me.ClientID, True, False, Descrizione, 0)
            Dim Url As String = "app=" & Request.Item("app")
            Url += "&page=2"
            Url += "&azione=generaetichetteperrigadocumento"
            Url += "&tiporigariferimento=3"
            ' When the line key is positive the header is never read, which is why line rows can
            ' pass no header object.
            If RigaDDT.Chiave > 0 Then
                Url &= "&rigariferimento=" & RigaDDT.Chiave
            ElseIf ObjDDTVen.Chiave > 0 Then
                Url &= "&testatariferimento=" & ObjDDTVen.Chiave
            End If
            ' The link is read-only only in view mode and only when the row is not flagged. A
            ' flagged row stays editable so its labels can be corrected.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione AndAlso Sbagliato = False Then Url += "&sololettura=true" 'Modalità sola lettura
            GeneraUrl(Url, True)
            If Language.ContainsKey("gestioneetichette") Then Descrizione = Language("gestioneetichette") Else Descrizione = "gestioneetichette"
            CascadeMenu.AddButton("AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST')", "ButtonBarcode", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Me.Controls.Add(CascadeMenu)
            CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the lines of a sales invoice (type 5). Only lines with no linked delivery note get the
    ''' status check and a menu, while the others show product and quantity with empty trailing
    ''' cells.
    ''' </summary>
    Private Function TableBodyFatturaVendita() As WebControls.Table
        Dim CnAZI As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            CnAZI.ConnectionString = Login.DBAziendaString
            CnAZI.Open()
            Dim Table As New WebControls.Table()
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing
            Dim _Sbagliato As Boolean = False
            Dim _SQL As String = ""
            Dim _comm As Odbc.OdbcCommand = Nothing
            Dim _dr As Object = Nothing
            Dim _Ql_Stampate As Decimal = 0
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            ' The card mode comes from chiavefattura and the lines from chiavetestatariferimento,
            ' so both request values must point to the same invoice.
            Dim Mode As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(CInt(Request.Item("chiavefattura")), RecordLock, "")
            Dim Righe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(CnAZI, CInt(Request.Item("chiavetestatariferimento")), "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "", "")
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In Righe
                Row = New WebControls.TableRow()
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(86)
                Cell.Text = RigaFattura.Prodotto & " - " & Utility.GetCodeValue(CnAZI, "an_prod", RigaFattura.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(10)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Cell.Text = Decimal.Parse(RigaFattura.Quantita).ToString("N")
                Row.Cells.Add(Cell)
                Cell = New WebControls.TableCell()
                Cell.Width = WebControls.Unit.Percentage(2)
                ''Eseguo Controlli per gestire lo stato della riga 
                If RigaFattura.ChiaveDDT = 0 Then
                    _Sbagliato = False
                    ' Same total as the other builders, restricted to reference type 5 and the
                    ' invoice line key.
                    _SQL = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=5 AND CHIAVERIGARIFERIMENTO=" & RigaFattura.Chiave
                    _comm = New Odbc.OdbcCommand(_SQL, CnAZI)
                    _dr = _comm.ExecuteScalar()
                    _Ql_Stampate = 0
                    If _dr IsNot Nothing AndAlso _dr IsNot DBNull.Value Then
                        _Ql_Stampate = CType(_dr, Decimal)
                    End If
                    If _Ql_Stampate = 0 Then
                        _Sbagliato = True
                    ElseIf _Ql_Stampate Mod RigaFattura.Quantita <> 0 Then
                        _Sbagliato = True
                    End If
                    If _Sbagliato Then
                        Dim divAsterisk As New HtmlControls.HtmlGenericControl("DIV")
                        divAsterisk.Attributes.Add("class", "ButtonRedAsteriskBlink")
                        Cell.Controls.Add(divAsterisk)
                    End If
                End If
                ' The status cell is added whether or not the check ran, keeping four cells per
                ' row in line with the header.
                Row.Cells.Add(Cell)
                TableBodyFatturaVendita_CascadeMenu(Row, RigaFattura, Mode)
                Table.Rows.Add(Row)
            Next
            CnAZI.Close()
            Return (Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If CnAZI.State Then CnAZI.Close()
        End Try
    End Function
    ''' <summary>
    ''' Appends the fourth cell for an invoice line. The button and menu are built only when
    ''' ChiaveDDT is 0, so lines linked to a delivery note get an empty cell.
    ''' </summary>
    Private Sub TableBodyFatturaVendita_CascadeMenu(ByRef Row As WebControls.TableRow, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByRef ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda)
        Try
            Dim Cell As New WebControls.TableCell
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            If RigaFattura.ChiaveDDT = 0 Then
                Dim Button As New HtmlControls.HtmlInputButton()
                Button.ID = "ButtonMenu_" & RigaFattura.Chiave
                Button.Attributes.Add("class", "ButtonDownload")
                Dim Descrizione As String = ""
                If Language.ContainsKey("azioni") Then Descrizione = Language("azioni") Else Descrizione = "azioni"
                Dim CascadeMenu As ControlliGrafici.CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFattura.Chiave, Me.ClientID, True, False, Descrizione, 0)
                Dim Url As String = "app=" & Request.Item("app")
                Url += "&page=2"
                Url += "&azione=generaetichetteperrigadocumento"
                Url += "&tiporigariferimento=5"
                ' The link targets the invoice line with row type 5, and GeneraUrl adds
                ' chiavefattura and the payment filters for this type.
                Url += "&rigariferimento=" & RigaFattura.Chiave
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione Then Url += "&sololettura=true" 'Modalità sola lettura
                GeneraUrl(Url, True)
                If Language.ContainsKey("gestioneetichette") Then Descrizione = Language("gestioneetichette") Else Descrizione = "gestioneetichette"
                CascadeMenu.AddButton("AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST')", "ButtonBarcode", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)
                Me.Controls.Add(CascadeMenu)
                CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)
                Cell.Controls.Add(Button)
            End If
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the production deposits of one order (type 6). The product comes from the order, and
    ''' quantities and the status check come from each deposit of each storage phase.
    ''' </summary>
    Private Function TableBodyOrdineProduzione() As WebControls.Table
        Dim CnAZI As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            CnAZI.ConnectionString = Login.DBAziendaString
            CnAZI.Open()
            Dim Table As New WebControls.Table()
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing
            Dim _SQL As String = ""
            Dim _comm As Odbc.OdbcCommand = Nothing
            Dim _dr As Object = Nothing
            Dim _Ql_Stampate As Decimal = 0
            ' The order is read by chiaveordine. A key of zero or less raises an error, which is
            ' logged, and the body is returned as Nothing.
            Dim OrdP As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CnAZI, CInt(Request.Item("chiaveordine")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto)
            If OrdP.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            Dim Mode As TelnoVan.TelnoVan.ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(OrdP.Chiave, RecordLock, "")
            Dim Versamenti As ArrayList = Nothing
            ' Deposits are gathered phase by phase. An empty or Nothing phase list, or a phase
            ' with no deposits, simply adds no rows.
            Dim FasiProd As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneStoccaggioDaChiaveOrdine(CnAZI, OrdP.Chiave)
            If FasiProd IsNot Nothing AndAlso FasiProd.Count > 0 Then
                For Each FasP As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In FasiProd
                    Versamenti = FunzioniOrdiniProduzione.RecuperaVersamentiFaseProduzione(CnAZI, FasP.Chiave)
                    If Versamenti IsNot Nothing AndAlso Versamenti.Count > 0 Then
                        For Each Vers As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione In Versamenti
                            Row = New WebControls.TableRow()
                            Cell = New WebControls.TableCell()
                            Cell.Width = WebControls.Unit.Percentage(86)
                            ' Every deposit row repeats the order's product code and description,
                            ' because deposits are told apart only by their quantity and key.
                            Cell.Text = OrdP.CodiceProdotto & " - " & Utility.GetCodeValue(CnAZI, "an_prod", OrdP.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                            Row.Cells.Add(Cell)
                            Cell = New WebControls.TableCell()
                            Cell.Width = WebControls.Unit.Percentage(10)
                            Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                            Cell.Text = Decimal.Parse(Vers.Quantita).ToString("N")
                            Row.Cells.Add(Cell)
                            Cell = New WebControls.TableCell()
                            Cell.Width = WebControls.Unit.Percentage(2)
                            ''Eseguo Controlli per gestire lo stato della riga 
                            _SQL = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=6 AND CHIAVERIGARIFERIMENTO=" & Vers.Chiave
                            _SQL &= " AND CHIAVETESTATARIFERIMENTO=" & OrdP.Chiave
                            _comm = New Odbc.OdbcCommand(_SQL, CnAZI)
                            _dr = _comm.ExecuteScalar()
                            _Ql_Stampate = 0
                            If _dr IsNot Nothing AndAlso _dr IsNot DBNull.Value Then
                                _Ql_Stampate = CType(_dr, Decimal)
                            End If
                            ' Same flag rule as the other builders: a zero total, or one that is
                            ' not a multiple of the deposit quantity, adds the blinking marker.
                            If _Ql_Stampate = 0 OrElse _Ql_Stampate Mod Vers.Quantita <> 0 Then
                                Dim divAsterisk As New HtmlControls.HtmlGenericControl("DIV")
                                divAsterisk.Attributes.Add("class", "ButtonRedAsteriskBlink")
                                Cell.Controls.Add(divAsterisk)
                            End If
                            Row.Cells.Add(Cell)
                            ' The deposit, not the order, is passed on, so the menu and its button
                            ' are keyed by the deposit.
                            TableBodyOrdineProduzione_CascadeMenu(Row, Vers, Mode)
                            Table.Rows.Add(Row)
                        Next
                    End If
                Next
            End If
            CnAZI.Close()
            Return (Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (Nothing)
        Finally
            If CnAZI.State Then CnAZI.Close()
        End Try
    End Function
    ''' <summary>
    ''' Appends the menu cell for one production deposit, linking label generation to the deposit
    ''' key with row type 6.
    ''' </summary>
    Private Sub TableBodyOrdineProduzione_CascadeMenu(ByRef Row As WebControls.TableRow, ByVal Versamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione, ByRef ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda)
        Try
            Dim Cell As New WebControls.TableCell
            Cell.Width = WebControls.Unit.Percentage(2)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            Dim Button As New HtmlControls.HtmlInputButton()
            Button.ID = "ButtonMenu_" & Versamento.Chiave
            Button.Attributes.Add("class", "ButtonDownload")
            Dim Descrizione As String = ""
            If Language.ContainsKey("azioni") Then Descrizione = Language("azioni") Else Descrizione = "azioni"
            Dim CascadeMenu As ControlliGrafici.CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & Versamento.Chiave, Me.ClientID, True, False, Descrizione, 0)
            Dim Url As String = "app=" & Request.Item("app")
            Url += "&page=2"
            Url += "&azione=generaetichetteperrigadocumento"
            Url += "&tiporigariferimento=6"
            Url += "&rigariferimento=" & Versamento.Chiave
            ' Read-only follows the order's card mode alone. There is no per-row flag here as
            ' there is in the sales delivery-note menu.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione Then Url += "&sololettura=true" 'Modalità sola lettura
            GeneraUrl(Url, True)
            If Language.ContainsKey("gestioneetichette") Then Descrizione = Language("gestioneetichette") Else Descrizione = "gestioneetichette"
            CascadeMenu.AddButton("AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST')", "ButtonBarcode", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Me.Controls.Add(CascadeMenu)
            CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' GENERA URL - Procedura generica utilizzabile in tutto l'applicativo per generare l'url ed
    ''' abilitare l'inserimento del link all'interno di CascadeMenu per garantire la pulizia del codice
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean)
        If Container Then
            ' The three container ids are copied from the current request so the label page
            ' renders into the same client areas. They are URL-encoded because they become query
            ' values.
            Url &= "&container1=" & System.Web.HttpUtility.UrlEncode(Request.Item("container1"))
            Url &= "&container2=" & System.Web.HttpUtility.UrlEncode(Request.Item("container2"))
            Url &= "&container3=" & System.Web.HttpUtility.UrlEncode(Request.Item("container3"))
            ' Types 1 and 3 carry the same list and filter values. Type 5 sends chiavefattura and
            ' the payment filters in place of findfatturazione. Type 6 sends only the order key
            ' and the tab. Each value is copied from the current request and URL-encoded.
            Select Case Request.Item("tiporiferimento")
                Case 1 'DDT Fornitore
                    Url &= "&chiaveddt=" & System.Web.HttpUtility.UrlEncode(Request.Item("chiaveddt"))
                    Url &= "&tab=" & System.Web.HttpUtility.UrlEncode(Request.Item("tab"))
                    Url &= "&actualpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("actualpage"))
                    Url &= "&totalpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("totalpage"))
                    Url &= "&orddettaglio=" & System.Web.HttpUtility.UrlEncode(Request.Item("orddettaglio"))
                    Url &= "&ordverso=" & System.Web.HttpUtility.UrlEncode(Request.Item("ordverso"))
                    Url &= "&findnumeroddt=" & System.Web.HttpUtility.UrlEncode(Request.Item("findnumeroddt"))
                    Url &= "&findcausale=" & System.Web.HttpUtility.UrlEncode(Request.Item("findcausale"))
                    Url &= "&findintestatario=" & System.Web.HttpUtility.UrlEncode(Request.Item("findintestatario"))
                    Url &= "&findclientefatturazione=" & System.Web.HttpUtility.UrlEncode(Request.Item("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnafine"))
                    Url &= "&findinviomail=" & System.Web.HttpUtility.UrlEncode(Request.Item("findinviomail"))
                    Url &= "&findfatturazione=" & System.Web.HttpUtility.UrlEncode(Request.Item("findfatturazione"))
                Case 3 'DDT Vendita
                    Url &= "&chiaveddt=" & System.Web.HttpUtility.UrlEncode(Request.Item("chiaveddt"))
                    Url &= "&tab=" & System.Web.HttpUtility.UrlEncode(Request.Item("tab"))
                    Url &= "&actualpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("actualpage"))
                    Url &= "&totalpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("totalpage"))
                    Url &= "&orddettaglio=" & System.Web.HttpUtility.UrlEncode(Request.Item("orddettaglio"))
                    Url &= "&ordverso=" & System.Web.HttpUtility.UrlEncode(Request.Item("ordverso"))
                    Url &= "&findnumeroddt=" & System.Web.HttpUtility.UrlEncode(Request.Item("findnumeroddt"))
                    Url &= "&findcausale=" & System.Web.HttpUtility.UrlEncode(Request.Item("findcausale"))
                    Url &= "&findintestatario=" & System.Web.HttpUtility.UrlEncode(Request.Item("findintestatario"))
                    Url &= "&findclientefatturazione=" & System.Web.HttpUtility.UrlEncode(Request.Item("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnafine"))
                    Url &= "&findinviomail=" & System.Web.HttpUtility.UrlEncode(Request.Item("findinviomail"))
                    Url &= "&findfatturazione=" & System.Web.HttpUtility.UrlEncode(Request.Item("findfatturazione"))
                Case 5 'Fatture Vendita
                    Url &= "&chiavefattura=" & System.Web.HttpUtility.UrlEncode(Request.Item("chiavefattura"))
                    Url &= "&tab=" & System.Web.HttpUtility.UrlEncode(Request.Item("tab"))
                    Url &= "&actualpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("actualpage"))
                    Url &= "&totalpage=" & System.Web.HttpUtility.UrlEncode(Request.Item("totalpage"))
                    Url &= "&orddettaglio=" & System.Web.HttpUtility.UrlEncode(Request.Item("orddettaglio"))
                    Url &= "&ordverso=" & System.Web.HttpUtility.UrlEncode(Request.Item("ordverso"))
                    Url &= "&findnumeroddt=" & System.Web.HttpUtility.UrlEncode(Request.Item("findnumeroddt"))
                    Url &= "&findcausale=" & System.Web.HttpUtility.UrlEncode(Request.Item("findcausale"))
                    Url &= "&findintestatario=" & System.Web.HttpUtility.UrlEncode(Request.Item("findintestatario"))
                    Url &= "&findclientefatturazione=" & System.Web.HttpUtility.UrlEncode(Request.Item("findclientefatturazione"))
                    Url &= "&finddatacreazioneinizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazioneinizio"))
                    Url &= "&finddatacreazionefine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddatacreazionefine"))
                    Url &= "&finddataconsegnainizio=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnainizio"))
                    Url &= "&finddataconsegnafine=" & System.Web.HttpUtility.UrlEncode(Request.Item("finddataconsegnafine"))
                    Url &= "&findinviomail=" & System.Web.HttpUtility.UrlEncode(Request.Item("findinviomail"))
                    Url &= "&findstatopagamento=" & System.Web.HttpUtility.UrlEncode(Request.Item("findstatopagamento"))
                    Url &= "&findesitopagamento=" & System.Web.HttpUtility.UrlEncode(Request.Item("findesitopagamento"))
                Case 6 'OrdP
                    Url &= "&chiaveordine=" & System.Web.HttpUtility.UrlEncode(Request.Item("chiaveordine"))
                    Url &= "&tab=" & System.Web.HttpUtility.UrlEncode(Request.Item("tab"))
            End Select
        End If
    End Sub
End Class
