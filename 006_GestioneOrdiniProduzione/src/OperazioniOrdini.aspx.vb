' Builds a popup window listing the "mancanti" for one production order, picked by the
' "chiaveordine" request value, in two layouts. Each window routine creates a WebWindow with the
' id "windowmancanti" in the container named by the "container2" request value. It then fills the
' window through a _Tabella routine and adds the window to this control, followed by two keyboard
' managers and two empty DIVs. The _Tabella routines open ODBC connections and build a ScrollTable
' whose header and body come from separate builder functions. Every routine logs exceptions with
' Utility.LogRecord and swallows them, and failing builder functions return Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports WebWindow.WebWindow
Imports System.Data.Odbc

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Funzioni"

#Region "Visualizza Mancanti"
    ''' <summary>
    ''' Window size is 1200x500; the content is built before the window is added to Controls, and a
    ''' failure inside the table routine is logged there, so the window is still added, possibly
    ''' partial or empty.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaManacanti()
        Try
            Dim Win As New WebWindow.WebWindow(Login, "windowmancanti", True, Request("container2"))
            ' Missing translations fall back to showing the key itself, here "mancanti", as the
            ' title.
            If Language.ContainsKey("mancanti") = True Then
                Win.Title = Language("mancanti")
            Else
                Win.Title = "mancanti"
            End If
            Win.Width = 1200
            Win.Height = 500
            GeneraWindowVisualizzaManacanti_Tabella(Win)
            ' These deactivation scripts use the same ids, "windowmancanti" and
            ' "toolwindowmancanti", passed to the two keyboard managers below, so renaming one
            ' side means renaming the other.
            Win.OnCloseWindow &= "DeActivateActionKeyList('windowmancanti');DeActivateFunctionKeyList('toolwindowmancanti');"
            Me.Controls.Add(Win)
            'Gestione tastiera
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets a client id built from this control's ClientID; for ClientID
            ' "Ctl1" it becomes "Ctl1_ButtonCercaCarico".
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonCercaCarico"

            Dim GestioneTastieraWindow As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowmancanti")
            Me.Controls.Add(GestioneTastieraWindow)

            Dim GestioneTastieraFunzioni As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmancanti")
            Me.Controls.Add(GestioneTastieraFunzioni)

            Dim NewContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container4"
            Me.Controls.Add(NewContainer)

            ' Reusing the variable does not remove Container4: both DIVs stay in Controls, added
            ' after the window and keyboard managers.
            NewContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container5"
            Me.Controls.Add(NewContainer)

        Catch ex As Exception
            ' Controls added before a failure remain on the page, since nothing is rolled back.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens two connections: the DBAziendaString one for the order lookup and the DBAzienda2String
    ''' one for the SRPS680R query, both handed to the body builder. On success they are closed
    ''' explicitly; the Finally closes whichever is still open after a failure, e.g. if DBAS400.Open
    ''' throws, DBData is closed there.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaManacanti_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New Odbc.OdbcConnection
        Dim DBAS400 As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()

            GeneraWindowVisualizzaManacanti_Tabella_Intestazione(Window)

            ' The 1200 width matches the window width set by the caller and the sum of the header
            ' column widths. If the header or body builder fails, it logs and returns Nothing, and
            ' that Nothing is what gets assigned here.
            Dim TabellaLista As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollcaricoprod", 400, True, 1200, True, True)
            TabellaLista.Header = GeneraWindowVisualizzaManacanti_Tabella_Header()
            TabellaLista.Body = GeneraWindowVisualizzaManacanti_Tabella_Body(DBData, DBAS400)
            Window.Controls.Add(TabellaLista)

            DBAS400.Close()
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBAS400.State <> ConnectionState.Closed Then DBAS400.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table above the list: a 60px icon cell and a text cell holding the
    ''' "spiegazionecaricosettimanale" translation or the key itself.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaManacanti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'Header Table
            Dim HeaderTable As New System.Web.UI.WebControls.Table
            HeaderTable.CssClass = "WhiteTable"
            HeaderTable.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            HeaderTable.CellPadding = 3
            HeaderTable.CellSpacing = 3
            'Riga
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim Icona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The class joins the fixed "IconDiv " with the user's icon; Login.Icona "x" yields
            ' class "IconDiv x".
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionecaricosettimanale") = True Then
                Cell.Text = Language("spiegazionecaricosettimanale")
            Else
                Cell.Text = "spiegazionecaricosettimanale"
            End If
            Row.Cells.Add(Cell)
            HeaderTable.Rows.Add(Row)
            Window.Controls.Add(HeaderTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the single column-header row of nine cells. Widths 100+500+190+30+120+80+80+80+20 add
    ''' up to 1200, the ScrollTable width used by the caller.
    ''' </summary>
    Private Function GeneraWindowVisualizzaManacanti_Tabella_Header() As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"
            Dim Cell As New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(100)
            Cell.Text = ""
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(500)
            If Language.ContainsKey("prodotto") = True Then
                Cell.Text = Language("prodotto")
            Else
                Cell.Text = "prodotto"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(190)
            If Language.ContainsKey("ordine") = True Then
                Cell.Text = Language("ordine")

            Else
                Cell.Text = "ordine"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(30)
            ' This label is fixed text and does not go through the Language lookup.
            Cell.Text = "L."
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(120)
            If Language.ContainsKey("turno") = True Then
                Cell.Text = Language("turno")
            Else
                Cell.Text = "turno"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Pixel(80)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") = True Then
                Cell.Text = Language("quantita")
            Else
                Cell.Text = "quantita"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(80)
            If Language.ContainsKey("qprodotta") = True Then
                Cell.Text = Language("qprodotta")
            Else
                Cell.Text = "qprodotta"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(80)
            If Language.ContainsKey("numoperai") = True Then
                Cell.Text = Language("numoperai")
            Else
                Cell.Text = "numoperai"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(20)
            Cell.Text = ""
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the order key from the request with CInt, so a non-numeric value throws, is logged,
    ''' and the function returns Nothing. A record with Chiave &lt;= 0 is treated as not found and
    ''' takes the same path. Each SRPS680R row with type 'P' and the order's number becomes one
    ''' table row holding a single cell.
    ''' </summary>
    Private Function GeneraWindowVisualizzaManacanti_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByRef DBAS400 As Odbc.OdbcConnection) As Table
        Try
            Dim OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt(Request("chiaveordine")))
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            ' ODBC binds "?" placeholders by position, so the parameter name given below is not
            ' used for matching; adding parameters in a different order would change the binding.
            Dim SQLChiediStorico1 As String = "SELECT * FROM SRPS680R WHERE TPORDP='P' AND CDORDP=?"
            Dim Adapter As New Odbc.OdbcDataAdapter(SQLChiediStorico1, DBAS400)
            Adapter.SelectCommand.Parameters.AddWithValue("@CDORDP", OrdineProduzione.NumeroOrdine)
            Dim DS_Storico1 As New DataTable
            ' All matching rows are loaded into memory first; the data reader below then walks the
            ' DataTable in its stored order, without a live database cursor.
            Adapter.Fill(DS_Storico1)

            Dim Reader As IDataReader = DS_Storico1.CreateDataReader
            While Reader.Read
                Dim Row As New TableRow
                Dim Cell As TableCell

                Cell = New TableCell
                ' The two columns are joined with " - "; CDPARP "A1" and DEPARP "Vite" give "A1 -
                ' Vite".
                Cell.Text = Reader("CDPARP") & " - " & Reader("DEPARP")
                Row.Cells.Add(Cell)

                Tabella.Rows.Add(Row)
            End While
            Reader.Close()
            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Second layout at 1400x510. It reuses the same window, keyboard and container ids as the
    ''' first layout, so client scripts keyed on those ids handle both alike.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaMancantiOrdine()
        Try
            Dim Win As New WebWindow.WebWindow(Login, "windowmancanti", True, Request("container2"))
            If Language.ContainsKey("mancanti") = True Then
                Win.Title = Language("mancanti")
            Else
                Win.Title = "mancanti"
            End If
            Win.Width = 1400
            Win.Height = 510
            ' Width must be set before this call, because the table routine sizes its ScrollTable
            ' from Window.Width.
            GeneraWindowVisualizzaMancantiOrdine_Tabella(Win)
            Win.OnCloseWindow &= "DeActivateActionKeyList('windowmancanti');DeActivateFunctionKeyList('toolwindowmancanti');"
            Me.Controls.Add(Win)
            'Gestione tastiera
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonCercaCarico"

            Dim GestioneTastieraWindow As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowmancanti")
            Me.Controls.Add(GestioneTastieraWindow)

            Dim GestioneTastieraFunzioni As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmancanti")
            Me.Controls.Add(GestioneTastieraFunzioni)

            Dim NewContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container4"
            Me.Controls.Add(NewContainer)

            NewContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container5"
            Me.Controls.Add(NewContainer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Uses one connection and looks the order up once here, then passes the same record to both
    ''' the intestazione and body builders. If the lookup fails, the exception skips all content, so
    ''' the window stays empty.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaMancantiOrdine_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt(Request("chiaveordine")))
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            GeneraWindowVisualizzaMancantiOrdine_Tabella_Intestazione(Window, DBData, OrdineProduzione)

            ' The table width follows Window.Width, which is 1400 as set by the caller, rather
            ' than a fixed number.
            Dim TabellaLista As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollmancanti", 360, True, Window.Width)
            TabellaLista.Header = GeneraWindowVisualizzaMancantiOrdine_Tabella_Header()
            TabellaLista.Body = GeneraWindowVisualizzaMancantiOrdine_Tabella_Body(DBData, OrdineProduzione)
            Window.Controls.Add(TabellaLista)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on both paths; after a successful explicit Close the state is already Closed
            ' and nothing more happens.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

#End Region

#End Region

End Class
