' Builds the WebForms markup for a production order's card: a defect-total table, the open/closed
' state of production phases, the grid of planned production phases and the bill-of-materials
' toolbar with its display-mode caption. Each top-level printing method opens its own ODBC
' connection from Login.DBAziendaString, builds a toolbar, then adds a ScrollTable to Controls and
' fills its Header and Body, so the toolbar renders above the grid. Toolbar buttons run
' AjaxExecute on query strings assembled from the current request and completed by GeneraUrl.
' Errors are logged through Utility.LogRecord and swallowed: table builders then return Nothing,
' and Finally blocks close any connection still open.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region " Declarations "

#End Region

#Region " Diffettosità "
    ''' <summary>
    ''' Returns a one-row table with two cells: the localized "totale" label at 80% width and the
    ''' given total, right-aligned, in the remaining 20%. If anything throws, the error is logged
    ''' and Nothing is returned.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Totale(TotaleDifettosita As Integer) As System.Web.UI.WebControls.Table
        Try

            Dim Tabella As New System.Web.UI.WebControls.Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            'creazione tabella
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            'creazione riga
            Riga = New TableRow

            'creazione cella
            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            Cella.CssClass = "BoldBlueCell"
            ' Localization pattern used throughout: take the translation when the key exists,
            ' otherwise show the key itself.
            If Language.ContainsKey("totale") Then
                Cella.Text = Language("totale")
            Else
                Cella.Text = "totale"
            End If
            Riga.Cells.Add(Cella)
            'creazione cella
            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.CssClass = "BoldCell"
            Cella.HorizontalAlign = HorizontalAlign.Right
            ' Relies on VB's implicit Integer-to-String conversion, so a total of 7 is shown as
            ' "7".
            Cella.Text = TotaleDifettosita
            Riga.Cells.Add(Cella)

            'aggiunta riga
            Tabella.Rows.Add(Riga)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the order, program and phase keys from the request, opens a connection and adds the
    ''' defect table built from them to this control.
    ''' </summary>
    Private Sub VisualizzaDifettosita()

        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim OrdineChiave As Integer = 0
            Dim ProgrammaChiave As Integer = 0
            Dim FasiChiave As Integer = 0

            ' TryParse sets the key to 0 when the parameter is missing or not numeric, so the
            ' table builder receives 0 rather than an exception being raised.
            Integer.TryParse(Request("chiaverilevazione"), OrdineChiave)
            Integer.TryParse(Request("chiaveprogramma"), ProgrammaChiave)
            Integer.TryParse(Request("chiavefase"), FasiChiave)

            ' The connection must still be open here because the builder receives it. It is closed
            ' only after the table has been added.
            Me.Controls.Add(CreaTabellaDifettosita(DBData, FasiChiave, ProgrammaChiave, OrdineChiave))

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Covers the path where an exception skipped the Close inside Try. On the normal path
            ' the connection is already closed and nothing happens.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub
#End Region

#Region "Funzioni/campi produzione "

    ''' <summary>
    ''' Marks a phase as expanded by appending its key and a trailing comma to the comma-separated
    ''' list posted in fasiaperte. For example, "3,5," with chiavefase 8 becomes "3,5,8,". The list
    ''' is written into the hidden field by an emitted script, and the phases are printed again.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione_ApriFase()
        Try

            Dim HTMLLib As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' JavaScriptStringEncode keeps quotes or backslashes in the request values from
            ' breaking out of the single-quoted script literal. The target element id is this
            ' control's ClientID plus "_HiddenFasiAperte".
            HTMLLib.InnerHtml = "$('" & Me.ClientID & "_HiddenFasiAperte').value='" & System.Web.HttpUtility.JavaScriptStringEncode(Request("fasiaperte") & Request("chiavefase") & ",") & "';"
            Me.Controls.Add(HTMLLib)

            'stampa fasi
            StampaTabellaFasiProduzione()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Collapses a phase by removing its key from the open list while keeping the trailing-comma
    ''' format that ApriFase produces, then prints the phases again.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione_ChiudiFase()
        Try

            Dim HTMLLib As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' A comma is prepended so every key, including the first, has a comma on both sides;
            ' ",key," is replaced by ","; Substring(1) drops the added comma. Example: "3,5,8,"
            ' closing 5 gives ",3,5,8," then ",3,8," then "3,8,". Closing 3 also works because of
            ' the leading comma. An empty or missing list becomes "," and then "".
            HTMLLib.InnerHtml = "$('" & Me.ClientID & "_HiddenFasiAperte').value='" & System.Web.HttpUtility.JavaScriptStringEncode(("," & (Request("fasiaperte") & "").Trim).Replace("," & Request("chiavefase") & ",", ",").Substring(1)) & "';"
            Me.Controls.Add(HTMLLib)

            'stampa fasi
            StampaTabellaFasiProduzione()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Funzioni fasi produzione prevista"

    ''' <summary>
    ''' Prints the planned-phase grid. The toolbar is added first so it renders above the
    ''' ScrollTable, and the table is added to Controls before its Header and Body are assigned. The
    ''' body builder opens a second connection of its own, so two connections are open while it
    ''' runs.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzionePreviste()

        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try

            'apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'imposto toolbar
            StampaTabellaFasiProduzionePreviste_ToolBar()

            'creo tabella e inserisco FKZ
            Dim MioScrollTable As New ScrollTable(Login, Me.ClientID, "scrolltablefasiprodprev", 90, False, 0, True, True)
            Me.Controls.Add(MioScrollTable)
            'imposto header
            MioScrollTable.Header = StampaTabellaFasiProduzionePreviste_Header()
            'imposto corpo
            MioScrollTable.Body = StampaTabellaFasiProduzionePreviste_Dati()

            'chiusura connessione
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Creates the toolbar for the planned-phase grid and adds it to the page ahead of the grid.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzionePreviste_ToolBar()
        Try

            Dim MyToolBar As New ToolBar(Login, "toolfasiprodprev", False, ToolBar.AttivaStutturaTastiFunzione.Attiva)

            'aggiunta nuova riga
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.FullEdit Then
            End If

            'aggiunta tool in pagina
            Me.Controls.Add(MyToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the six header cells with widths 2, 12, 24, 24, 24 and 2 percent. These widths match
    ''' the body cells in StampaTabellaFasiProduzionePreviste_Dati, so the header and body columns
    ''' line up in the ScrollTable. The narrow sequence column shows only "S", with the localized
    ''' word as its tooltip.
    ''' </summary>
    Private Function StampaTabellaFasiProduzionePreviste_Header() As System.Web.UI.WebControls.Table
        Try

            Dim Tabella As New System.Web.UI.WebControls.Table
            Dim Riga As TableRow
            Dim Cella As TableHeaderCell

            'creazione tabella
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            'creazione riga
            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            'colonna sequenza
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = "S"
            If Language.ContainsKey("sequenza") Then
                Cella.ToolTip = Language("sequenza")
            Else
                Cella.ToolTip = "sequenza"
            End If
            ' Cells.Add takes a TableCell; the cast is an upcast, because TableHeaderCell derives
            ' from TableCell.
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'colonna centro di lavoro
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(12)
            If Language.ContainsKey("centrodilavoroprevisto") Then
                Cella.Text = Language("centrodilavoroprevisto")
            Else
                Cella.Text = "centrodilavoroprevisto"
            End If
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'colonna descrizione operazione
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(24)
            If Language.ContainsKey("descrizioneoperazione") Then
                Cella.Text = Language("descrizioneoperazione")
            Else
                Cella.Text = "descrizioneoperazione"
            End If
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'colonna attrezzatura
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(24)
            If Language.ContainsKey("attrezzatura") Then
                Cella.Text = Language("attrezzatura")
            Else
                Cella.Text = "attrezzatura"
            End If
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'colonna istruzioni
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(24)
            If Language.ContainsKey("istruzioni") Then
                Cella.Text = Language("istruzioni")
            Else
                Cella.Text = "istruzioni"
            End If
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'colonna vuota
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = ""
            Riga.Cells.Add(DirectCast(Cella, TableCell))

            'aggiunta riga
            Tabella.Rows.Add(Riga)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the planned phases of the current order (Ordine.Chiave) and adds one row per phase, in
    ''' the order returned. Work center, phase and tool codes are each shown as "code -
    ''' description". The description is looked up with Utility.GetCodeValue, matching CODICE and
    ''' reading DESCRIZIONE in an_prz_impianti, an_prz_fasi and an_prod respectively. The
    ''' instructions column and the last column are always empty. If an error occurs, the body is
    ''' Nothing.
    ''' </summary>
    Private Function StampaTabellaFasiProduzionePreviste_Dati() As System.Web.UI.WebControls.Table

        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try

            'apertura connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Tabella As New System.Web.UI.WebControls.Table
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing

            Dim RecordAree As ArrayList

            'creazione tabella
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            'recupero elenco fasi previste
            RecordAree = FunzioniOrdiniProduzione.RecuperaFasidiProduzionePrevisteDaChiaveOrdine(DBData, Ordine.Chiave)

            'ciclo sulle righe
            For Each RecordArea As PWKernel.FunzioniOrdiniProduzione.FasediProduzionePrevista In RecordAree

                'creazione riga
                Riga = New TableRow

                'colonna sequenza
                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.Text = RecordArea.Sequenza
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'colonna centro di lavoro
                Cella = New TableCell
                Cella.Width = Unit.Percentage(12)
                ' Concatenating "" turns a Nothing code into an empty string before Trim. A blank
                ' or whitespace-only code leaves the cell empty and skips the lookup.
                If (RecordArea.CentroDiLavoro & "").Trim <> "" Then
                    Cella.Text = RecordArea.CentroDiLavoro & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", RecordArea.CentroDiLavoro, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                End If
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'colonna descrizione operazione
                Cella = New TableCell
                Cella.Width = Unit.Percentage(24)
                ' Same blank-code rule as the work-center column, here for the phase code.
                If (RecordArea.CodiceFase & "").Trim <> "" Then
                    Cella.Text = RecordArea.CodiceFase & " - " & Utility.GetCodeValue(DBData, "an_prz_fasi", RecordArea.CodiceFase, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                End If
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'colonna attrezzatura
                Cella = New TableCell
                Cella.Width = Unit.Percentage(24)
                ' Same blank-code rule, here for the tool code.
                If (RecordArea.CodiceAttrezzo & "").Trim <> "" Then
                    Cella.Text = RecordArea.CodiceAttrezzo & " - " & Utility.GetCodeValue(DBData, "an_prod", RecordArea.CodiceAttrezzo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                End If
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'colonna istruzioni
                Cella = New TableCell
                Cella.Width = Unit.Percentage(24)
                Cella.Text = ""
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'colonna vuota
                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.Text = ""
                Riga.Cells.Add(DirectCast(Cella, TableCell))

                'aggiunta riga
                Tabella.Rows.Add(Riga)

            Next

            'chiusura connessione
            DBData.Close()

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when the loop or a lookup threw before the Close in Try was
            ' reached.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region

#Region " Distinta Ordine "

    ''' <summary>
    ''' Loads the order's bill-of-materials lines once and passes the same list and the same open
    ''' connection to both the toolbar and the body, so the buttons and the rows reflect the same
    ''' data.
    ''' </summary>
    Private Sub StampaTabellaDistinta()

        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'recupero distinta
            Dim ArrayListDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, Ordine.Chiave, "")

            'toolbar distinta
            StampaTabellaDistinta_ToolBar(DBData, ArrayListDistinta)

            'creo tabella e inserisco FKZ
            Dim MioScrollTable As New ScrollTable(Login, Me.ClientID, "scrolltabledistinta", 90, False, 0, True, True)
            Me.Controls.Add(MioScrollTable)
            'imposto header
            MioScrollTable.Header = StampaTabellaDistinta_Header()
            'imposto corpo
            MioScrollTable.Body = StampaTabellaDistinta_Dati(DBData, ArrayListDistinta)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Editing buttons appear only in FullEdit mode, when both the GESTISCIORDINE parameter and the
    ''' GESTISCIORDINE function are true and MODALITAELCO is not true. Inside that branch,
    ''' azione=eliminacomponentidistintamassivo switches the toolbar to a selection mode with select
    ''' all, deselect all, confirm and cancel. In all other cases, the normal buttons (pick, barcode
    ''' pick, add and bulk delete) are shown. The report button depends only on not being in
    ''' selection mode.
    ''' </summary>
    Private Sub StampaTabellaDistinta_ToolBar(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ListaDistinta As ArrayList)
        Try

            Dim MyToolBar As New ToolBar(Login, "toolschedaordine_distinta", False, ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim buttonText As String = ""
            Dim Url As String = ""

            'tasto apertura nuova pagina
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.FullEdit AndAlso If(ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE"), Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & ""), False) AndAlso Not If(ListaParametri.ContainsKey("MODALITAELCO"), Boolean.Parse(ListaParametri("MODALITAELCO")), False) Then

                If (Request("azione") & "").Trim = "eliminacomponentidistintamassivo" Then

                    MyToolBar.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TableRigheDistinta','righecomponenti','EQU');", "ButtonCheck", Language.Translate("selezionatutte", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    MyToolBar.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TableRigheDistinta','righecomponenti','EQU');", "ButtonUncheck", Language.Translate("deselezionatutte", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                    'creazione url
                    Url = "app=" & Request("app")
                    Url &= "&page=2"
                    Url &= "&azione=eliminacomponentidistintamassivo"
                    ' The fragment closes the JavaScript string literal, appends the checked
                    ' component keys URL-encoded at click time, and reopens the literal. This
                    ' depends on the URL being wrapped in single quotes in the AddButton call
                    ' below.
                    Url &= "&chiavicomponenti='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableRigheDistinta','chiavecomponente')) + '"
                    'generazione url con parametri standard
                    GeneraUrl(Url, True, True, True, False)

                    ' Confirm posts the selected keys to page 2 and loads the response into
                    ' container2.
                    MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container2") & "','POST')", "ButtonAccept", Language.Translate("conferma", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                    'creazione url
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=caricatabelladistinta"
                    'generazione url con parametri standard
                    GeneraUrl(Url, True, True, True, False)

                    MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonCancel", Language.Translate("annulla", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                Else

                    'prelievo componenti per produzione
                    '------------------------------------
                    If Not ObjLinea.PrelieviAutomaticiProduzione Then
                        Dim ChiaveDistinta As String = ""
                        Dim ChiaveDistinataNumero As Integer = 0
                        ' Only the first line's key is kept as a number. The pick buttons then
                        ' appear only when the list is not empty and that first key is positive;
                        ' an empty list leaves the number at 0.
                        For Each RecordDistinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaDistinta
                            If ChiaveDistinataNumero = 0 Then ChiaveDistinataNumero = RecordDistinta.Chiave
                            ChiaveDistinta &= RecordDistinta.Chiave & ","
                        Next

                        If ChiaveDistinataNumero > 0 Then

                            Url = "app=" & Request("app")
                            Url &= "&page=2"
                            Url &= "&azione=prelievoperproduzione"
                            GeneraUrl(Url, True, True, False, True)

                            If Language.ContainsKey("prelevacomponentiperproduzione") Then
                                buttonText = Language("prelevacomponentiperproduzione")
                            Else
                                buttonText = "prelevacomponentiperproduzione"
                            End If
                            MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container2") & "','POST');", "ButtonPackageUp", buttonText, KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                            'prelievo componenti per produzione + lettura barcode
                            '------------------------------------

                            If ListaParametri.ContainsKey("ABILITAPRELIEVOBARCODE") AndAlso (ListaParametri("ABILITAPRELIEVOBARCODE") & "").Trim <> "" AndAlso Boolean.Parse(ListaParametri("ABILITAPRELIEVOBARCODE")) Then

                                Url = "app=" & Request("app")
                                Url &= "&page=2"
                                Url &= "&azione=prelievoperproduzioneconbarcode"
                                GeneraUrl(Url, True, True, True, True)

                                If Language.ContainsKey("prelevaconbarcode") Then
                                    buttonText = Language("prelevaconbarcode")
                                Else
                                    buttonText = "prelevaconbarcode"
                                End If
                                MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container2") & "','POST');", "ButtonBarcode", buttonText, KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                            End If

                        End If

                    End If

                    'aggiunge un nuovo componente in distinta
                    If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Sospeso Then
                        Url = "app=" & Request("app")
                        Url &= "&page=2"
                        Url &= "&azione=aggiungicomponentedistintaordine"
                        GeneraUrl(Url, True, True, True, True)

                        If Language.ContainsKey("aggiungicomponente") Then
                            buttonText = Language("aggiungicomponente")
                        Else
                            buttonText = "aggiungicomponente"
                        End If
                        MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container2") & "','POST');", "ButtonAdd", buttonText, KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    End If

                    'elimina righe selezionate
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=eliminacomponentidistintamassivo"
                    GeneraUrl(Url, True, True, True, True)

                    MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonDelete", Language.Translate("eliminacomponenti", ""), KeyboardManager.KeyboardButtonsFunction.None, Nothing)

                End If

            End If

            ' The report button is shown whenever the toolbar is not in selection mode, even
            ' without edit rights.
            If (Request("azione") & "").Trim <> "eliminacomponentidistintamassivo" Then
                'report distinta ordine di produzione
                Url = "app=" & Request("app")
                Url &= "&page=2"
                Url &= "&azione=reportdistinta"
                GeneraUrl(Url, True, True, True, True)

                If Language.ContainsKey("reportdistinta") Then
                    buttonText = Language("reportdistinta")
                Else
                    buttonText = "reportdistinta"
                End If
                MyToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container2") & "','POST');", "ButtonFilePdf", buttonText, KeyboardManager.KeyboardButtonsFunction.None, Nothing)
            End If

            ' The caption is attached before the toolbar is added to Controls.
            StampaTabellaDistinta_ToolBar_Caption(MyToolBar)

            'aggiunta tool in pagina
            Me.Controls.Add(MyToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Puts a right-aligned label and a display-mode dropdown (classica or dettagliata) into the
    ''' toolbar caption. Changing the selection re-requests the same app, page, azione and tab,
    ''' keeps modalitavisualizza, sends the new modalitavisualizza_dis, and loads the result into
    ''' ContainerTableDati.
    ''' </summary>
    Private Sub StampaTabellaDistinta_ToolBar_Caption(ByRef ToolBar As ToolBar)
        Try

            Dim Script As String = ""

            'creazione tabella
            Dim MyTable As New Table
            MyTable.Width = Unit.Percentage(100)

            'creazione riga
            Dim MyRow As New TableRow

            'creazione cella
            Dim MyCell As New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Right

            'creazione status bar dropdownlist
            Dim MyLabel As New Label
            If Language.ContainsKey("modalita") Then
                MyLabel.Text = Language("modalita")
            Else
                MyLabel.Text = "modalita"
            End If
            MyCell.Controls.Add(MyLabel)

            Dim MyDropDownList As New DropDownList
            MyDropDownList.ID = "DropModalita"
            MyDropDownList.CssClass = "InputWhite"
            MyDropDownList.Items.Add(New ListItem(If(Language.ContainsKey("visualclassica"), Language("visualclassica"), "visualclassica"), "classica"))
            MyDropDownList.Items.Add(New ListItem(If(Language.ContainsKey("visualdettagliata"), Language("visualdettagliata"), "visualdettagliata"), "dettagliata"))
            ' A missing or blank request value selects "classica". A value that matches neither
            ' item makes the SelectedValue setter throw, and the Catch then leaves the toolbar
            ' without a caption.
            MyDropDownList.SelectedValue = If((Request("modalitavisualizza_dis") & "").Trim <> "", Request("modalitavisualizza_dis"), "classica")

            Script = "app=" & Request("app")
            Script &= "&page=" & Request("page")
            Script &= "&azione=" & Request("azione")
            Script &= "&tab=" & Request("tab")
            Script &= "&modalitavisualizza=" & Request("modalitavisualizza")
            ' The dropdown value is read in the browser when the change fires, by splicing a
            ' script expression into the single-quoted URL. The element id is ClientID plus
            ' "_DropModalita", matching the ID assigned above.
            Script &= "&modalitavisualizza_dis='+ $('" & Me.ClientID & "_DropModalita').value +'"
            GeneraUrl(Script, True, True, False, True)
            MyDropDownList.Attributes.Add("onchange", "AjaxExecute('" & Script & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            MyCell.Controls.Add(MyDropDownList)
            MyRow.Cells.Add(MyCell)
            MyTable.Rows.Add(MyRow)

            'aggiungo caption alla toolbar
            ToolBar.Caption = MyTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
