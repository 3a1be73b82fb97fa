' Builds the pick-list part of a production-order control: it creates a stock-movement list from
' an order's bill of materials, shows a popup window listing the lists already tied to the order,
' and opens a list in another tab. CreaListaMovimentazione reads configuration, order, programme
' and counter inside one ODBC transaction, writes a header and one row per material, then commits.
' GeneraWindowListePrelievo builds the popup, then calls the table builder, which adds a title
' strip and joins a header table and a body table into a ScrollTable. Both the header and the body
' lay out the same eight columns in the same order, so a column change must be made in both.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    'Dictionary delle costanti
    'Dictionary delle funzioni specifiche dell'applicazione
    'Dichiarazione libreria funzioni

#End Region

#Region "Liste di Movimentazione"

    ''' <summary>
    ''' Sends the client to the GestioneMagazzino application in a tab, through an injected SCRIPT
    ''' element. A missing, blank or "0" chiavelista request value selects page 23. Any other value
    ''' selects page 24 and passes the key along. For example, chiavelista=" 0 " trims to "0" and
    ''' gives page 23, while chiavelista=15 gives
    ''' "app=GestioneMagazzino&amp;page=24&amp;chiavelista=15". Errors are logged and no script is
    ''' added.
    ''' </summary>
    Private Sub ApriSchedaListaMovimentazione()
        Try
            Dim MyScript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Parametri As String = "app=GestioneMagazzino"
            If If(Request.Item("chiavelista"), "").Trim = "" OrElse If(Request.Item("chiavelista"), "").Trim = "0" Then
                Parametri &= "&page=" & 23
            Else
                Parametri &= "&page=" & 24
                Parametri &= "&chiavelista=" & Request.Item("chiavelista")
            End If
            ' GeneraUrl gets the query string before it goes into the tab-change script.
            GeneraUrl(Parametri, False, False, False)
            MyScript.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & Parametri, "")
            ' The script runs only because it is added to this control's tree and so rendered with
            ' the page output.
            Me.Controls.Add(MyScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Every read and insert uses the same connection and transaction, and the commit comes only
    ''' after the header and every row are written. Any exception, including the coded ones thrown
    ''' below, leads to a rollback, so no partial list is left behind. Both success and failure then
    ''' return to the order card, and failure also adds an error window. The order comes from the
    ''' chiaveordine request value.
    ''' </summary>
    Private Sub CreaListaMovimentazione()
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTransaction = DBData.BeginTransaction

            'recupero dictionary di GestioneMagazzino
            Dim DictionaryMagazzino As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneMagazzino\Dictionary"), "application")

            'recupero la configurazione per la nuova lista
            Dim ListaParametriGM As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' Origin and destination locations stay empty strings unless a list configuration is
            ' named by the CONFLISTPRELORDPROD parameter.
            Dim ConfigurazioneLista As PWKernel.FunzioniMagazzino.ListaMagazzinoDefault = Nothing
            Dim UbiUltAgg As String = "" : Dim UbiFinale As String = ""
            If ListaParametriGM.ContainsKey("CONFLISTPRELORDPROD") AndAlso If(ListaParametriGM.Item("CONFLISTPRELORDPROD"), "").Trim <> "" Then
                ConfigurazioneLista = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBData, DBTransaction, ListaParametriGM.Item("CONFLISTPRELORDPROD"))
                ' An empty Codice means the configuration was not found. The message carries the
                ' configured code after an underscore, for example
                ' "er_RecuperaConfigurazioneListaDefault_" followed by that code.
                If If(ConfigurazioneLista.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault" & "_" & ListaParametriGM.Item("CONFLISTPRELORDPROD"))
                UbiUltAgg = ConfigurazioneLista.UbicazioneOrigine
                UbiFinale = ConfigurazioneLista.UbicazioneDestinazione
            End If

            'recupero informazioni magazzino
            Dim MovimentazioneMaga As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, DBTransaction, ConfigurazioneLista.MagazzinoDestinazione)
            ' An empty warehouse Codice means the destination warehouse was not found.
            If If(MovimentazioneMaga.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino" & "_" & ConfigurazioneLista.MagazzinoDestinazione)
            ' When the destination warehouse is managed by locations, the configuration must
            ' supply a destination location, otherwise the list is refused.
            If MovimentazioneMaga.Ubicazioni AndAlso UbiFinale = "" Then Throw New Exception("er_NoUbicazioneDestinazione_AllVen")

            'parametro DISABILITACONTROLLOLISTE di ListaParametri
            Dim DisabilitaControlloListe As Boolean = False
            Dim MyParRicInv As Boolean
            ' Boolean.Parse accepts only True or False, in any case and with surrounding spaces
            ' allowed. Any other text throws, which rolls the whole operation back.
            If ListaParametri.ContainsKey("DISABILITACONTROLLOLISTE") AndAlso If(ListaParametri.Item("DISABILITACONTROLLOLISTE"), "").Trim <> "" Then
                MyParRicInv = Boolean.Parse(ListaParametri.Item("DISABILITACONTROLLOLISTE"))
            Else
                MyParRicInv = False
            End If
            If MyParRicInv Then
                ' The string value is converted to Boolean on assignment. This is reached only
                ' when the parse above gave True.
                DisabilitaControlloListe = ListaParametri.Item("DISABILITACONTROLLOLISTE")
            End If

            'Recupero l'ordine di produzione
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, DBTransaction, Request.Item("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.HTML)
            ' A key of zero or less means the order row was not found.
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione" & "_" & Request.Item("chiaveordine"))

            'Controllo se esiste un programma di produzione
            Dim ListaProgrammaProduzione As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(DBData, DBTransaction, Request.Item("chiaveordine"))
            ' The order needs at least one production programme, otherwise no list is created.
            If ListaProgrammaProduzione Is Nothing OrElse ListaProgrammaProduzione.Count = 0 Then Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveOrdine" & "_" & Request.Item("chiaveordine"))

            'Recupero la chiave del primo programma di produzione non sospeso
            Dim ChiaveProgramma As Integer = 0
            ' Takes the first programme whose state is not SOSP, in the order returned. For
            ' example, states [SOSP, A, B] give the key of the second entry. If every programme is
            ' suspended, ChiaveProgramma stays 0 and the list is still created with 0.
            For Each ElementoProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammaProduzione
                If ElementoProgramma.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.SOSP Then
                    ChiaveProgramma = ElementoProgramma.Chiave
                    Exit For
                End If
            Next

            'Ultimo numero lista
            Dim NumeroLista As String = FunzioniMagazzino.RecuperaProssimoNumeroLista(DBData, DBTransaction, If(ConfigurazioneLista.CodiceContatore, "").Trim, True)
            ' A blank number means the counter named in the configuration gave no value.
            If If(NumeroLista, "").Trim = "" Then Throw New Exception("er_RecuperaProssimoNumeroLista" & "_" & If(ConfigurazioneLista.CodiceContatore, "").Trim)

            'Creo la descrizione della lista
            Dim DescrizioneLista As String = ConfigurazioneLista.DescrizioneLista
            ' The configured description is a template whose %NUMERO% placeholder is filled with
            ' the order number. A False result aborts the creation.
            Dim Chiavi As New Hashtable
            Chiavi.Add("%NUMERO%", OrdineProduzione.NumeroOrdine)
            If Not FunzioniMagazzino.CreaDescrizioneLista(DescrizioneLista, Chiavi, True) Then Throw New Exception("er_CreaDescrizioneLista" & "_" & "OrdineProduzione")

            ' The header is stored with today's date as a yyyyMMdd string, which is the same
            ' format the grid parses back. It gets the pick-for-production-order type, the
            ' configured warehouses (null becomes ""), the chosen programme key and the APERTA
            ' state. A key of zero or less is treated as a failed insert.
            Dim NuovaChiave As Integer = FunzioniMagazzino.InserisciListaMovimentazione(DBData, DBTransaction, NumeroLista, Date.Now.ToString("yyyyMMdd"), DescrizioneLista, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.PRELEVORDINEPRODUZIONE, If(ConfigurazioneLista.MagazzinoOrigine, ""), If(ConfigurazioneLista.MagazzinoDestinazione, ""), "", ChiaveProgramma, "", If(ConfigurazioneLista.Codice, "").Trim, Nothing, PWKernel.FunzioniMagazzino.TipoListaChiaviOrigine.LISTAINDIVIDUALE, ConfigurazioneLista.TipoRiaperturaListeDerivate, 0, PWKernel.FunzioniMagazzino.StatoListaMovimentazione.APERTA)
            If NuovaChiave <= 0 Then Throw New Exception("er_InserisciListaMovimentazione")

            'Recupero distinta associata all'ordine di produzione
            Dim ListaMateriali As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, DBTransaction, OrdineProduzione.Chiave, "")
            ' Writes one list row per bill-of-materials line, copying product, unit and quantity,
            ' and linking back through the material's key. Every row takes the same origin and
            ' destination locations and origin warehouse from the configuration. An empty bill
            ' leaves a header with no rows.
            For Each Materiale As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaMateriali
                Dim NuovaChiaveRiga As Integer = FunzioniMagazzino.InserisciRigaListaMovimentazione(DBData, DBTransaction, NuovaChiave, Materiale.CodiceProdotto, Materiale.UnitaMisura, Materiale.Quantita, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.PRELEVORDINEPRODUZIONE, 0, Materiale.Chiave, 0, 0, False, UbiUltAgg, UbiFinale, ConfigurazioneLista.MagazzinoOrigine, PWKernel.FunzioniMagazzino.TipoListaChiaviOrigine.LISTAINDIVIDUALE)
                ' A failed row aborts the loop, and the rollback also removes the header inserted
                ' above.
                If NuovaChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione" & "_" & Materiale.Chiave)
            Next

            ' Commit before Close, because closing first would end the transaction without
            ' committing it.
            DBTransaction.Commit()
            DBData.Close()
            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTransaction is still Nothing when the failure happened before BeginTransaction,
            ' for example while opening the connection.
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            VaiSchedaOrdine("")
            ' The error window is added after navigating back, so it is rendered along with the
            ' order card.
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_CreaListaDaProgrammiProd", Request, "", "", "", "", "", ""))
        Finally
            ' Closes the connection on the error path, and on success as well if it is still open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the popup with id windowcrealistaprelievo, 1400 by 500, inside the container named
    ''' by the container2 request value. The title is localised, falling back to the key itself. The
    ''' table must be built before the window is added to the control tree. The close handler
    ''' appends client script that switches off the action and function key lists registered for
    ''' this window. Enter is bound to a client id made from this control's ClientID. Two empty
    ''' DIVs, Container4 and Container5, are added after the window. Errors are logged only.
    ''' </summary>
    Private Sub GeneraWindowListePrelievo()
        Try
            Dim cWebWindowListePrelievo As New WebWindow.WebWindow(Login, "windowcrealistaprelievo", True, Request.Item("container2"))
            If Language.ContainsKey("crealistaprelievo") Then
                cWebWindowListePrelievo.Title = Language.Item("crealistaprelievo")
            Else
                cWebWindowListePrelievo.Title = "crealistaprelievo"
            End If
            cWebWindowListePrelievo.Width = 1400
            cWebWindowListePrelievo.Height = 500

            'genera tabella principale
            GeneraWindowListePrelievo_Tabella(cWebWindowListePrelievo)

            cWebWindowListePrelievo.OnCloseWindow &= "DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');"
            Me.Controls.Add(cWebWindowListePrelievo)

            'tastiera
            Dim ActionKeys As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ActionKeys.EnterKey = Me.ClientID & "_ButtonCercaCarico"
            Dim WebKeyboardManager As New ControlliGrafici.KeyboardManager(Login, ActionKeys, "windowcrealistaprelievo")
            Me.Controls.Add(WebKeyboardManager)

            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection just for the body query, since the title strip and header need no data.
    ''' The ScrollTable takes its width from the window, 1400 here. If the body builder fails it
    ''' returns Nothing, which becomes the Body, and the title strip is still added.
    ''' </summary>
    Private Sub GeneraWindowListePrelievo_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ControlloTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollcrealistaprelievo", 367, True, Window.Width, True, True)

            'Genera controlli Intestazione
            GeneraWindowListePrelievo_Tabella_Intestazione(Window)

            'Creo l'header ed il body della table per lo ScrollTable
            ControlloTable.Header = GeneraWindowListePrelievo_Tabella_Header()
            ControlloTable.Body = GeneraWindowListePrelievo_Tabella_Body(DBData)

            'Aggiungo i controlli nel container
            Window.Controls.Add(ControlloTable)
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a single-row table above the grid. The row holds a 60-pixel icon cell styled by CSS
    ''' classes and a cell with the localised title, which falls back to its key when the
    ''' translation is missing.
    ''' </summary>
    Private Sub GeneraWindowListePrelievo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 3
            Dim MyRow As New TableRow

            Dim MyCell As New TableCell
            MyCell.Width = Unit.Pixel(60)
            Dim cDiv As New HtmlGenericControl("DIV")
            cDiv.Attributes.Add("Class", "IconDiv Scatolone")
            MyCell.Controls.Add(cDiv)
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            If Language.ContainsKey("listeprelievoordineproduzione") Then
                MyCell.Text = Language.Item("listeprelievoordineproduzione")
            Else
                MyCell.Text = "listeprelievoordineproduzione"
            End If
            MyRow.Cells.Add(MyCell)

            'Aggiungo la riga ad Tabella
            TableIntestazione.Rows.Add(MyRow)

            'Aggiungo la Table al Container
            Window.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the single header row with eight cells: spacer 2%, number 10%, description with no
    ''' width, date 10%, origin warehouse 10%, destination warehouse 10%, state 5% and spacer 2%.
    ''' The fixed widths add up to 49%, so description takes about the other 51%. The warehouse and
    ''' state columns show a short label and put the full localised label in the tooltip. Each text
    ''' falls back to its key when no translation exists. Returns Nothing after logging if anything
    ''' fails.
    ''' </summary>
    Private Function GeneraWindowListePrelievo_Tabella_Header() As Table
        Try
            Dim TablePrincipale As New Table
            TablePrincipale.CssClass = "CoolGrid"
            TablePrincipale.Width = Unit.Percentage(100)
            TablePrincipale.CellPadding = 0
            TablePrincipale.CellSpacing = 0
            Dim MyRow As New TableRow
            MyRow.CssClass = "HeaderRow"
            Dim MyCell As TableHeaderCell


            'prima cella
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            'numero
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("numero") Then
                MyCell.Text = Language.Item("numero")
            Else
                MyCell.Text = "numero"
            End If
            MyRow.Cells.Add(MyCell)

            'descrizione
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            If Language.ContainsKey("descrizione") Then
                MyCell.Text = Language.Item("descrizione")
            Else
                MyCell.Text = "descrizione"
            End If
            MyRow.Cells.Add(MyCell)

            'data
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("data") Then
                MyCell.Text = Language.Item("data")
            Else
                MyCell.Text = "data"
            End If
            MyRow.Cells.Add(MyCell)

            'magazzino origine
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("magaori") Then
                MyCell.Text = Language.Item("magaori")
            Else
                MyCell.Text = "magaori"
            End If
            If Language.ContainsKey("magazzinoorigine") Then
                MyCell.ToolTip = Language.Item("magazzinoorigine")
            Else
                MyCell.ToolTip = "magazzinoorigine"
            End If
            MyRow.Cells.Add(MyCell)

            'magazzino destinazione
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("magadest") Then
                MyCell.Text = Language.Item("magadest")
            Else
                MyCell.Text = "magadest"
            End If
            If Language.ContainsKey("magazzinodestinazione") Then
                MyCell.ToolTip = Language.Item("magazzinodestinazione")
            Else
                MyCell.ToolTip = "magazzinodestinazione"
            End If
            MyRow.Cells.Add(MyCell)

            'st lista
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(5)
            If Language.ContainsKey("stlista") Then
                MyCell.Text = Language.Item("stlista")
            Else
                MyCell.Text = "stlista"
            End If
            If Language.ContainsKey("statolista") Then
                MyCell.ToolTip = Language.Item("statolista")
            Else
                MyCell.ToolTip = "statolista"
            End If
            MyRow.Cells.Add(MyCell)

            'seconda cella
            MyCell = New TableHeaderCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)


            TablePrincipale.Rows.Add(MyRow)

            Return TablePrincipale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per list tied to the order in chiaveordine, in the same eight-column order as
    ''' the header. A Nothing result from the query throws, gets logged and returns Nothing, while
    ''' an empty result gives an empty table. DictMaga caches warehouse descriptions by code and is
    ''' shared by the origin and destination columns. For example, three lists all going from A to B
    ''' cost two lookups instead of six.
    ''' </summary>
    Private Function GeneraWindowListePrelievo_Tabella_Body(ByRef DBData As Odbc.OdbcConnection) As Table
        Try
            Dim DictMaga As New Hashtable
            Dim DescMagazzino As String = ""
            Dim TableBody As New Table
            TableBody.ID = "TableCreaListaPrelievo"
            TableBody.CssClass = "CoolGrid"
            TableBody.Width = Unit.Percentage(100)
            TableBody.CellPadding = 0
            TableBody.CellSpacing = 0
            Dim MyRow As New TableRow
            Dim MyCell As New TableCell
            Dim cHtmlButton As New HtmlInputButton

            Dim ListaLMO As ArrayList =
                FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(DBData, Request.Item("chiaveordine"), False, False)
            If ListaLMO Is Nothing Then Throw New Exception("er_RecuperaListeMovimentazioneOrdineProduzione" & "_" & Request.Item("chiaveordine"))

            For Each LMO As PWKernel.FunzioniMagazzino.ListaMovimentazione In ListaLMO
                MyRow = New TableRow
                MyCell = New TableCell

                'prima cella
                MyCell.Text = ""
                MyCell.Width = Unit.Percentage(2)
                MyRow.Cells.Add(MyCell)

                'numero
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(10)
                MyCell.CssClass = "LinkCell"
                MyCell.Text = LMO.Numero
                ' Double-clicking the number opens page 24 of GestioneMagazzino for this list's
                ' key in view mode.
                MyCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneMagazzino&page=" & 24 & "&chiavelista=" & LMO.Chiave & "&modalitascheda=visualizza", ""))
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyRow.Cells.Add(MyCell)

                'descrizione
                MyCell = New TableCell
                MyCell.CssClass = "textTruncate"
                MyCell.Text = LMO.Descrizione
                MyCell.ToolTip = LMO.Descrizione
                MyRow.Cells.Add(MyCell)


                'data
                MyCell = New TableCell
                ' The stored date must be exactly yyyyMMdd and is shown as dd/MM/yyyy. A value in
                ' any other shape throws, which discards the whole body and returns Nothing.
                Dim MyDate As String = Date.ParseExact(LMO.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                MyCell.Text = MyDate
                MyCell.Width = Unit.Percentage(10)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyRow.Cells.Add(MyCell)

                'magazzino origine
                If DictMaga.ContainsKey(LMO.MagazzinoOrigine) Then
                    DescMagazzino = DictMaga.Item(LMO.MagazzinoOrigine)
                Else
                    ' A blank or missing description is cached as "", so later rows with that code
                    ' do not query again.
                    DescMagazzino = If(FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, LMO.MagazzinoOrigine).Descrizione, "").Trim
                    DictMaga.Add(LMO.MagazzinoOrigine, DescMagazzino)
                End If
                MyCell = New TableCell
                MyCell.CssClass = "textTruncate"
                ' Shows "code - description", or only the code when the description is blank.
                MyCell.Text = LMO.MagazzinoOrigine & If(If(DescMagazzino, "").Trim <> "", " - " & DescMagazzino, "")
                MyCell.Width = Unit.Percentage(10)
                MyRow.Cells.Add(MyCell)

                'magazzino destinazione
                If DictMaga.ContainsKey(LMO.MagazzinoDestinazione) Then
                    DescMagazzino = DictMaga.Item(LMO.MagazzinoDestinazione)
                Else
                    DescMagazzino = If(FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, LMO.MagazzinoDestinazione).Descrizione, "").Trim
                    DictMaga.Add(LMO.MagazzinoDestinazione, DescMagazzino)
                End If
                MyCell = New TableCell
                MyCell.CssClass = "textTruncate"
                MyCell.Text = LMO.MagazzinoDestinazione & If(If(DescMagazzino, "").Trim <> "", " - " & DescMagazzino, "")
                MyCell.Width = Unit.Percentage(10)
                MyRow.Cells.Add(MyCell)

                'st lista
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(5)
                MyCell.HorizontalAlign = HorizontalAlign.Center

                'stato lista
                Select Case LMO.StatoLista
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.APERTA
                        If Language.ContainsKey("statolista_aperta") Then
                            MyCell.ToolTip = Language.Item("statolista_aperta")
                        Else
                            MyCell.ToolTip = "statolista_aperta"
                        End If
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.PARZIALMENTECHIUSA
                        cHtmlButton = New HtmlInputButton
                        cHtmlButton.Attributes.Add("class", "ButtonRettangolo")
                        MyCell.Controls.Add(cHtmlButton)
                        If Language.ContainsKey("statolista_parziale") Then
                            MyCell.ToolTip = Language.Item("statolista_parziale")
                        Else
                            MyCell.ToolTip = "statolista_parziale"
                        End If
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.DACONFERMARE
                        cHtmlButton = New HtmlInputButton
                        cHtmlButton.Attributes.Add("class", "ButtonRedAsteriskBlink")
                        MyCell.Controls.Add(cHtmlButton)
                        If Language.ContainsKey("statolista_daconfermare") Then
                            MyCell.ToolTip = Language.Item("statolista_daconfermare")
                        Else
                            MyCell.ToolTip = "statolista_daconfermare"
                        End If
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.INCHIUSURA
                        cHtmlButton = New HtmlInputButton
                        cHtmlButton.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                        MyCell.Controls.Add(cHtmlButton)
                        If Language.ContainsKey("statolista_inchiusura") Then
                            MyCell.ToolTip = Language.Item("statolista_inchiusura")
                        Else
                            MyCell.ToolTip = "statolista_inchiusura"
                        End If
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.CHIUSA
                        cHtmlButton = New HtmlInputButton
                        cHtmlButton.Attributes.Add("class", "ButtonTick")
                        MyCell.Controls.Add(cHtmlButton)
                        If Language.ContainsKey("statolista_chiusa") Then
                            MyCell.ToolTip = Language.Item("statolista_chiusa")
                        Else
                            MyCell.ToolTip = "statolista_chiusa"
                        End If
                    Case PWKernel.FunzioniMagazzino.StatoListaMovimentazione.ATTESA
                        cHtmlButton = New HtmlInputButton
                        cHtmlButton.Attributes.Add("class", "ButtonPause")
                        MyCell.Controls.Add(cHtmlButton)
                        If Language.ContainsKey("statolista_attesa") Then
                            MyCell.ToolTip = Language.Item("statolista_attesa")
                        Else
                            MyCell.ToolTip = "statolista_attesa"
                        End If
                End Select
                MyRow.Cells.Add(MyCell)

                'seconda cella
                MyCell = New TableCell
                MyCell.Text = ""
                MyCell.Width = Unit.Percentage(2)
                MyRow.Cells.Add(MyCell)

                'aggiungo la riga alla tabella
                TableBody.Rows.Add(MyRow)
            Next

            Return TableBody
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
