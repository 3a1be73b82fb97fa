' Builds the web views for linking presses, molds and compounds into combinations and for listing
' the machine parameters attached to one combination. The methods take their keys and options from
' Request values such as app, page, azione, chiavecombinazione and the container ids. The
' parameter window puts together a toolbar, a header naming the combination and a scrolling grid.
' Each row has delete and modify buttons that post new azione values back through AjaxExecute. The
' insert and delete methods call FunzioniOrdiniProduzione and then emit a script that reloads the
' combination list. Every method catches its exceptions and logs them through Utility.LogRecord,
' so a failure yields missing output rather than an error page.
Imports System.Data.Odbc
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici.ToolBar
Imports ControlliGrafici.ToolBar.ToolBarButton
Imports ControlliGrafici.KeyboardManager
Imports WebWindow
Imports ControlliGrafici
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports TelnoVan.TelnoVan.TipoCampo
Imports ControlliGrafici.ButtonList
Imports ControlliGrafici.ButtonList.GroupedList
Imports ControlliGrafici.ButtonList.ButtonListItem
Imports GestioneOrdiniProduzione.CollaudiOrdiniProduzione
Imports TelnoVan.TelnoVan.ColumnAlign
Imports System.Web.UI
Imports System.Web

Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Every method reads Login for the user name, the icon CSS class and the company connection
    ''' string, so it must hold a value before any method runs.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Utility is used for logging caught exceptions and for code-to-description lookups. The catch
    ''' blocks depend on it, so it too must be set first.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Language maps translation keys to text. Some lookups guard with ContainsKey and fall back to
    ''' the key itself, while others index directly.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As FunzioniAnagrafiche

#Region "Maschera Inserimento"

    ''' <summary>
    ''' Builds a one-row header of an icon cell and a title cell. The title switches to the copy
    ''' wording only when azione is exactly copiaabbinamento, and any other value, including none,
    ''' shows the link title.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim TRow As New TableRow

            Dim Tcell As New TableCell
            Tcell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlGenericControl("DIV")
            ' The icon is chosen purely by CSS class: the fixed IconDiv class plus whatever class
            ' name Login.Icona holds.
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Tcell.Controls.Add(IconDiv)
            TRow.Cells.Add(Tcell)

            Tcell = New TableCell
            Tcell.CssClass = "BlueCell"
            If Request("azione") = "copiaabbinamento" Then
                Tcell.Text = Language.Translate("copiaabbinamento", "")
            Else
                Tcell.Text = Language.Translate("abbinaparametrimacchine", "")
            End If
            TRow.Cells.Add(Tcell)

            Table.Rows.Add(TRow)

            Table.Rows.Add(TRow)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits an inline script that, once rendered, asks the client to load azione=caricatabella
    ''' into the element named by container1. Both the insert and delete flows use it to return to
    ''' the list.
    ''' </summary>
    Private Sub VaiElencoCombinazioni()
        Try
            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim url As String


            ' Only app and page are carried over from the current request, so the list request
            ' loses any other query value.
            url = "app=" & Request("app")
            url = url & "&page=" & Request("page")
            url = url & "&azione=caricatabella"

            GeneraUrl(url, True, True, True, True)

            ' The container id is escaped with JavaScriptStringEncode because it sits inside a
            ' single-quoted JavaScript literal. A missing value becomes an empty string through
            ' the & "" concatenation.
            Script.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a combination from the pressa, stampo, mescola, prodotto and fornitore request
    ''' values plus an optional alert flag and a count of negative outcomes. On success and on
    ''' failure alike it ends by reloading the list.
    ''' </summary>
    Private Sub InserisciCombinazionePresseStampiMescole()
        Try
            Dim OrdProd As New FunzioniOrdiniProduzione(Login)
            Dim NumEsitiNegatividaGenerare As Integer = 0
            Dim AttivaSegnalazione As Boolean = False
            ' TryParse leaves the defaults when parsing fails. For example,
            ' numeroesitinegativi="abc" gives 0 and a missing attivasegnalazione gives False, so
            ' bad input never stops the insert.
            Integer.TryParse(Request("numeroesitinegativi"), NumEsitiNegatividaGenerare)
            Boolean.TryParse(Request("attivasegnalazione"), AttivaSegnalazione)
            Dim IDCombinazione As Integer = OrdProd.InserisciCombinazionePresseStampiMescole(Request("pressa"), Request("stampo"), Request("mescola"), Request("prodotto"), Request("fornitore") & "", AttivaSegnalazione, NumEsitiNegatividaGenerare)

            ' A returned id of zero or less counts as failure. Throwing sends control to the
            ' catch, which logs the fixed message key and still shows the list.
            If IDCombinazione <= 0 Then
                Throw New Exception("er_InserisciCombinazionePresseStampiMescole")
            End If

            Me.VaiElencoCombinazioni()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Me.VaiElencoCombinazioni()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the combination named by chiavecombinazione. A False result is turned into an
    ''' exception, so every failure is logged before the list is reloaded.
    ''' </summary>
    Private Sub EliminaCombinazionePresseStampiMescole()
        Try
            Dim Ogg As New FunzioniOrdiniProduzione(Login)
            Dim ris As Boolean
            ris = Ogg.EliminaCombinazionePresseStampiMescole(Request("chiavecombinazione"))
            If Not ris Then
                Throw New Exception("er_EliminaCombinazionePresseStampiMescole")
            End If
            Me.VaiElencoCombinazioni()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Me.VaiElencoCombinazioni()
        End Try
    End Sub

#End Region

#Region "Maschera Ricerca param"

    ''' <summary>
    ''' Opens a 1200x530 window in container2 for one combination's parameters. It registers
    ''' keyboard handling for the window and its toolbar, then appends two empty DIVs after the
    ''' window.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento_Parametri()
        ' The connection is created outside the Try so the Finally block can still see it and
        ' close it if a build step throws.
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString

            DbData.Open()

            Dim Window As New WebWindow.WebWindow(Login, "windowabbinamentoparametri", True, Request("container2"))
            If Language.ContainsKey("abbinamentoparametri") Then
                Window.Title = Language("abbinamentoparametri")
            Else
                Window.Title = "abbinamentoparametri"
            End If
            Window.Width = 1200
            Window.Height = 530

            GeneraWindowAbbinamento_Parametri_Tabella(Window, DbData)

            ' These ids must match the ones given to the two KeyboardManager instances below and
            ' to the toolbar. Closing the window then switches off exactly the key lists this
            ' method registered.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowabbinamentoparametri');DeActivateFunctionKeyList('toolwindowabbinamentoparametri');"

            Me.Controls.Add(Window)

            Dim SortedListTastiAction As KeyboardManager.KeyboardButtonsListAction
            SortedListTastiAction = New KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose id is this control's ClientID followed by
            ' _ButtonConferma.
            SortedListTastiAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Tastiera As New KeyboardManager(Login, SortedListTastiAction, "windowabbinamentoparametri")
            Me.Controls.Add(Tastiera)

            ' The toolbar gets its own function-key manager with an empty function list, keyed by
            ' the toolbar id.
            Dim Tastiera2 As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowabbinamentoparametri")
            Me.Controls.Add(Tastiera2)

            ' Container4 and Container5 are added after the window, so they render as its
            ' siblings. They are rendered empty here.
            Dim ContainerModifica As New HtmlGenericControl("DIV")
            ContainerModifica.ID = "Container4"
            Me.Controls.Add(ContainerModifica)

            Dim ContainerAbbina As New HtmlGenericControl("DIV")
            ContainerAbbina.ID = "Container5"
            Me.Controls.Add(ContainerAbbina)

            ' Closing here on success makes the Finally check a no-op. After an exception the
            ' Finally closes the still-open connection instead.
            DbData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the window in order: the toolbar with a PDF button, then the header table, then the
    ''' parameter grid. The shared open connection is passed down to each builder.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento_Parametri_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)
        Try
            Dim ToolBar As New ToolBar(Login, "toolwindowabbinamentoparametri", False, AttivaStutturaTastiFunzione.Attiva)
            ToolBar.Style = ToolbarStyle.Standard

            'Stampa Pdf
            Dim StampaPDFUrl As String = ""
            Dim StampaPDFMessage As String = ""
            ' The PDF request reuses app, page and the combination key and sets azione=stampapdf.
            ' The toolbar button loads its result into container3.
            StampaPDFUrl = "app=" & Request("app")
            StampaPDFUrl = StampaPDFUrl & "&page=" & Request("page")
            StampaPDFUrl = StampaPDFUrl & "&azione=stampapdf"


            StampaPDFUrl = StampaPDFUrl & "&chiavecombinazione=" & Request("chiavecombinazione")

            GeneraUrl(StampaPDFUrl, True, True, True, True)


            If Language.ContainsKey("stampapdf") Then
                StampaPDFMessage = Language("stampapdf")
            Else
                StampaPDFMessage = "stampapdf"
            End If

            ToolBar.AddButton("AjaxExecute('" & StampaPDFUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container3") & "") & "','POST');", "ButtonFilePdf", StampaPDFMessage, KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            Window.Controls.Add(ToolBar)

            Me.GeneraWindowAbbinamento_Parametri_Tabella_Intestazione(Window, DBData)
            ' If the grid builder fails it logs and returns Nothing, and that value is still
            ' handed to Controls.Add.
            Dim ScrollTableParametri As ScrollTable = Me.GeneraWindowAbbinamento_Parametri_Tabella_Parametri(DBData, Request("chiavecombinazione"))
            Window.Controls.Add(ScrollTableParametri)

            ' A further builder for new-parameter input receives the same connection, combination
            ' key and window, after the grid.
            Me.GeneraWindowAbbinamento_Parametri_Tabella_NuovoParametro(DBData, Request("chiavecombinazione"), Window)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a ScrollTable with a fixed header table and a body table holding one row per
    ''' parameter of the combination. On any exception it logs and returns Nothing.
    ''' </summary>
    Private Function GeneraWindowAbbinamento_Parametri_Tabella_Parametri(ByRef DBData As OdbcConnection, ChiaveCombinazione As String) As ScrollTable
        Try
            ' Most arguments are positional. Of them, 330 and 1000 are the numeric settings passed
            ' to the scroll container.
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "ContainerScroll", 330, True, 1000, True, True)
            Dim Table As New WebControls.Table
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Table.CssClass = "CoolGridSmall"

            Dim TRow As New TableRow
            TRow.CssClass = "HeaderRow"
            Dim Thead As New TableHeaderCell

            ' These header lookups index Language directly. A missing key raises
            ' KeyNotFoundException, and the whole grid is then lost to the catch.
            Thead.Text = Language("parametro")
            ' Header and body widths match column by column: 20+20+16+20+20+2+2 = 100 percent. Any
            ' change must be made in both places or the columns drift apart.
            Thead.Width = Unit.Percentage(20)
            TRow.Cells.Add(Thead)
            Thead = New TableHeaderCell
            Thead.Text = Language("tipo")
            Thead.Width = Unit.Percentage(20)
            TRow.Cells.Add(Thead)
            Thead = New TableHeaderCell
            Thead.Text = Language("um")
            Thead.Width = Unit.Percentage(16)
            TRow.Cells.Add(Thead)
            Thead = New TableHeaderCell
            Thead.Text = Language("valore")
            Thead.Width = Unit.Percentage(20)
            TRow.Cells.Add(Thead)
            Thead = New TableHeaderCell
            Thead.Text = Language("tolleranza")
            Thead.Width = Unit.Percentage(20)
            TRow.Cells.Add(Thead)

            Thead = New TableHeaderCell
            Thead.Width = Unit.Percentage(2)
            TRow.Cells.Add(Thead)

            Thead = New TableHeaderCell
            Thead.Width = Unit.Percentage(2)
            TRow.Cells.Add(Thead)

            Table.Rows.Add(TRow)
            ScrollTable.Header = Table

            Table = New WebControls.Table
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Table.CssClass = "CoolGridSmall"

            Dim ListaCombinazioniParametri As List(Of FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro)
            ListaCombinazioniParametri = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBData, ChiaveCombinazione)

            For Each CombinazioneParam As FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In ListaCombinazioniParametri
                TRow = New TableRow

                ' The & "" turns a missing azione into an empty string. The row being edited is
                ' highlighted when the action is modificaparametro and its key equals the chiave
                ' request value.
                If (Request("azione") & "" = "modificaparametro") AndAlso CombinazioneParam.Chiave = Request("chiave") Then
                    TRow.CssClass = "OrangeRow"
                End If

                Dim Tcell As WebControls.TableCell

                Tcell = New WebControls.TableCell
                Tcell.Text = CombinazioneParam.Parametro & " - " & CombinazioneParam.DescrizioneParametro
                Tcell.Width = Unit.Percentage(20)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                ' There is no Case Else, so a type outside these five leaves the type cell empty.
                Select Case CombinazioneParam.TipoSpecificaTecnica
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Descrittivo
                        Tcell.Text = Language.Translate("descrittivo", "")
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Logico
                        Tcell.Text = Language.Translate("booleana", "")
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValorePredefinito
                        Tcell.Text = Language.Translate("valorepredefinito", "")
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico
                        Tcell.Text = Language.Translate("numerico", "")
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Tabellato
                        Tcell.Text = Language.Translate("tabellato", "")
                End Select
                Tcell.Width = Unit.Percentage(20)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                ' A unit is shown only for numeric parameters with a non-empty UM. The code goes
                ' to GetCodeValue with table an_unitmisura and columns CODICE and DESCRIZIONE to
                ' get the displayed text.
                If CombinazioneParam.TipoSpecificaTecnica = FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico Then
                    If CombinazioneParam.UM <> "" Then
                        Tcell.Text = Utility.GetCodeValue(DBData, "an_unitmisura", CombinazioneParam.UM, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                    End If
                End If
                Tcell.Width = Unit.Percentage(16)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                Select Case CombinazioneParam.TipoSpecificaTecnica
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Descrittivo
                        Tcell.Text = CombinazioneParam.ValoreTestuale
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Logico
                        Dim Ticker As New HtmlInputButton
                        ' Boolean.Parse accepts only true or false, in any letter case. Any other
                        ' stored text throws FormatException, and the catch then discards the
                        ' whole grid.
                        Ticker.Attributes.Add("class", If(Boolean.Parse(CombinazioneParam.ValoreTestuale), "ButtonTick", "ButtonClose"))

                        Tcell.Controls.Add(Ticker)
                        Tcell.HorizontalAlign = HorizontalAlign.Center
                        Tcell.ToolTip = CombinazioneParam.ValoreTestuale
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValorePredefinito
                        Tcell.Text = CombinazioneParam.ValoreTestuale
                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico
                        Select Case CombinazioneParam.TipoConfrontoParametro
                            Case FunzioniAnagrafiche.TipoConfronto.Uguale
                                ' The format string is "N" followed by Decimali. With Decimali =
                                ' 2, the value 1234.5 prints as 1,234.50 or 1.234,50, depending on
                                ' the current culture's separators.
                                Tcell.Text = Language.Translate("uguale", "") & " : " & CombinazioneParam.ValoreNumerico1.ToString("N" & CombinazioneParam.Decimali)
                            Case FunzioniAnagrafiche.TipoConfronto.minore
                                Tcell.Text = Language.Translate("minore", "") & " : " & CombinazioneParam.ValoreNumerico1.ToString("N" & CombinazioneParam.Decimali)
                            Case FunzioniAnagrafiche.TipoConfronto.maggiore
                                Tcell.Text = Language.Translate("maggiore", "") & " : " & CombinazioneParam.ValoreNumerico1.ToString("N" & CombinazioneParam.Decimali)
                            Case FunzioniAnagrafiche.TipoConfronto.Compresotra
                                ' A range prints both bounds with the same decimals. For example,
                                ' with Decimali 1, values 10 and 12 give "<compresotra> : 10.0 <e>
                                ' 12.0".
                                Tcell.Text = Language.Translate("compresotra", "") & " : " & CombinazioneParam.ValoreNumerico1.ToString("N" & CombinazioneParam.Decimali) & " " & Language.Translate("e", "") & " " & CombinazioneParam.ValoreNumerico2.ToString("N" & CombinazioneParam.Decimali)
                        End Select

                    Case FunzioniAnagrafiche.TipoSpecificaTecnica.Tabellato
                        Tcell.Text = CombinazioneParam.ValoreTestuale
                End Select

                Tcell.Width = Unit.Percentage(20)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                If CombinazioneParam.TipoSpecificaTecnica = FunzioniAnagrafiche.TipoSpecificaTecnica.Numerico Then
                    ' MenoPiu and any unrecognised tolerance type both print ±. For example, Piu
                    ' with Tolleranza 0.5 and Decimali 1 yields " + 0.5".
                    Select Case CombinazioneParam.TipoTolleranza
                        Case FunzioniOrdiniProduzione.TipoTolleranza.Meno
                            Tcell.Text = " - "
                        Case FunzioniOrdiniProduzione.TipoTolleranza.Piu
                            Tcell.Text = " + "
                        Case FunzioniOrdiniProduzione.TipoTolleranza.MenoPiu
                            Tcell.Text = " ± "
                        Case Else
                            Tcell.Text = " ± "
                    End Select
                    ' The formatted tolerance is appended after the sign, using the same decimals
                    ' as the value column.
                    Tcell.Text &= CombinazioneParam.Tolleranza.ToString("N" & CombinazioneParam.Decimali)
                End If

                Tcell.Width = Unit.Percentage(20)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                Tcell.Width = Unit.Percentage(2)
                Tcell.HorizontalAlign = HorizontalAlign.Center
                Dim IconDelete As New HtmlInputButton
                IconDelete.Attributes.Add("class", "ButtonDelete")
                Dim urlDelete As String
                ' The delete link carries both the combination key and the parameter key. After
                ' the request the grid can be rebuilt for the same combination with one parameter
                ' removed.
                urlDelete = "app=" & Request("app")
                urlDelete = urlDelete & "&page=" & Request("page")
                urlDelete = urlDelete & "&azione=eliminaparametro"
                urlDelete = urlDelete + "&chiavecombinazione=" + ChiaveCombinazione
                urlDelete = urlDelete + "&chiave=" + CombinazioneParam.Chiave
                GeneraUrl(urlDelete, True, True, True, True)
                ' The keyboard lists are switched off before the Ajax call replaces container2.
                ' The window id is passed as a fourth argument alongside the target.
                IconDelete.Attributes.Add("onclick", "DeActivateActionKeyList('windowabbinamentoparametri');DeActivateFunctionKeyList('toolwindowabbinamentoparametri');AjaxExecute('" + urlDelete + "','" + HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST','windowabbinamentoparametri');")
                Tcell.Controls.Add(IconDelete)
                TRow.Cells.Add(Tcell)

                Tcell = New WebControls.TableCell
                Tcell.Width = Unit.Percentage(2)
                Tcell.HorizontalAlign = HorizontalAlign.Center
                ' Modify and row double-click share one URL with azione=modificaparametro. On the
                ' next render that matches the highlight rule above, so the edited row shows in
                ' orange.
                Dim IconModify As New HtmlInputButton
                IconModify.Attributes.Add("class", "ButtonModify")
                Dim url As String
                url = "app=" & Request("app")
                url = url & "&page=" & Request("page")
                url = url & "&azione=modificaparametro"
                url = url + "&chiavecombinazione=" + ChiaveCombinazione
                url = url + "&chiave=" + CombinazioneParam.Chiave
                GeneraUrl(url, True, True, True, True)
                IconModify.Attributes.Add("onclick", "DeActivateActionKeyList('windowabbinamentoparametri');DeActivateFunctionKeyList('toolwindowabbinamentoparametri');AjaxExecute('" + url + "','" + HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST','windowabbinamentoparametri');")
                ' Double-clicking anywhere on the row does exactly what the modify button does.
                TRow.Attributes.Add("ondblclick", "DeActivateActionKeyList('windowabbinamentoparametri');DeActivateFunctionKeyList('toolwindowabbinamentoparametri');AjaxExecute('" + url + "','" + HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST','windowabbinamentoparametri');")
                Tcell.Controls.Add(IconModify)
                TRow.Cells.Add(Tcell)

                Table.Rows.Add(TRow)
            Next

            ScrollTable.Body = Table
            Return ScrollTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a header whose icon cell spans two rows. The first row holds a title spanning three
    ''' columns, and the second names the mold, press and compound of the combination, each code
    ''' followed by its looked-up description.
    ''' </summary>
    Private Sub GeneraWindowAbbinamento_Parametri_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim TRow As New TableRow

            Dim Tcell As New TableCell
            Tcell.RowSpan = 2
            Tcell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Tcell.Controls.Add(IconDiv)
            TRow.Cells.Add(Tcell)

            Tcell = New TableCell
            Tcell.ColumnSpan = 3
            Tcell.CssClass = "BlueCell"
            If Language.ContainsKey("abbinaparametrimacchineparametri") Then
                Tcell.Text = Language("abbinaparametrimacchineparametri")
            Else
                Tcell.Text = "abbinaparametrimacchineparametri"
            End If
            TRow.Cells.Add(Tcell)

            Table.Rows.Add(TRow)


            Dim Ofp As New FunzioniOrdiniProduzione(Login)
            Dim Ogg As FunzioniOrdiniProduzione.CombinazionePresseStampiMescole
            ' & "" turns a missing chiavecombinazione into an empty string before the lookup.
            Ogg = Ofp.RecuperaCombinazionePresseStampiMescole(DBData, Request("chiavecombinazione") & "")

            ''intestazione
            TRow = New TableRow

            Tcell = New TableCell
            Tcell.CssClass = "BlueCell"
            ' If the lookup returned Nothing, reading Ogg.Stampo throws here. The header table is
            ' then never added, because the window add comes last.
            Tcell.Text = "Stampo : " & Ogg.Stampo & " - " & Utility.GetCodeValue(DBData, "an_prod", Ogg.Stampo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            TRow.Cells.Add(Tcell)

            Tcell = New TableCell
            Tcell.CssClass = "BlueCell"
            ' The press code is resolved against an_prz_impianti, while the mold and compound
            ' codes are both resolved against an_prod.
            Tcell.Text = "Pressa : " & Ogg.Pressa & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", Ogg.Pressa, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            TRow.Cells.Add(Tcell)

            Tcell = New TableCell
            Tcell.CssClass = "BlueCell"
            Tcell.Text = "Mescola : " & Ogg.Mescola & " - " & Utility.GetCodeValue(DBData, "an_prod", Ogg.Mescola, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
            TRow.Cells.Add(Tcell)

            Table.Rows.Add(TRow)

            Table.Rows.Add(TRow)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
