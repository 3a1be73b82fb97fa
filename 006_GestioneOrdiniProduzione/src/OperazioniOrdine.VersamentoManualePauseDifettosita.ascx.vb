' Builds two grids for the manual-deposit window. The first takes new pauses, each with a start
' and end date and time and a reason picked through a lookup popup. The second sits inside a
' padded frame and takes new defects, each with a count. Each builder creates its controls fresh
' on every call and refills every input from the request value whose key carries the same row
' index, while the number of rows arrives as a parameter. The add and remove buttons post back
' through AjaxExecute with a confermato action appended to the given Url. Each grid is padded with
' blank rows to at least seven body rows.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Versamento manuale"

    ''' <summary>
    ''' Appends to CellPrincipale a 16-column grid with one row per new pause, numbered 1 to
    ''' NumNuovePause. Each row holds a start block of seven cells (label, date, label, hour, colon,
    ''' minutes, spacer), an end block laid out the same way, a reason popup and a button cell.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Pause_Dati(ByRef DBData As Odbc.OdbcConnection,
                                                    ByRef CellPrincipale As TableCell, ByVal NumNuovePause As Integer,
                                                         ByRef Url As String)
        ' Any exception is logged and swallowed; because the table is attached only at the very
        ' end, a failure leaves CellPrincipale without this grid rather than with a partial one.
        Try

            'Dichiarazione variabili
            Dim ObjTable As Table
            Dim ObjRow As TableRow
            Dim ObjCell As TableCell
            Dim ObjHC As TableHeaderCell


            ' The fixed pixel width and the CoolGrid class give the grid the same size and styling
            ' on every redraw, whatever the row count.
            ObjTable = New Table
            ObjTable.Width = Unit.Pixel(685)
            ObjTable.CssClass = "CoolGrid"

            '-------------------------------------------------
            ' RIGA UNICA
            '-------------------------------------------------

            ObjRow = New TableRow
            ' The header has three cells but must line up with the 16 body columns.
            ObjRow.CssClass = "HeaderRow"

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(50)
            ' Spanning 14 columns puts this title over both seven-cell time blocks, so the reason
            ' and button headers land above the last two body columns.
            ObjHC.ColumnSpan = 14
            ' Every caption uses the same pattern: look the key up in Language and fall back to
            ' the key itself, so a missing translation shows the raw key instead of raising an
            ' error.
            If Language.ContainsKey("oraripausa") Then
                ObjHC.Text = Language("oraripausa")
            Else
                ObjHC.Text = "oraripausa"
            End If
            ObjRow.Cells.Add(ObjHC)

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(150)
            If Language.ContainsKey("motivo") Then
                ObjHC.Text = Language("motivo")
            Else
                ObjHC.Text = "motivo"
            End If
            ObjRow.Cells.Add(ObjHC)

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(35)
            ' A plain HTML button rather than a server control, so clicking it runs only the
            ' client script set below and does not cause a normal postback.
            Dim TmpButton As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton()
            TmpButton.Attributes.Add("class", "ButtonAdd")
            If Language.ContainsKey("aggiungipausa") Then
                TmpButton.Attributes.Add("title", Language("aggiungipausa"))
            Else
                TmpButton.Attributes.Add("title", "aggiungipausa")
            End If
            ' Disables the window's key handlers, then posts Url plus confermato=aggiungipausa.
            ' The container value from the request goes through JavaScriptStringEncode so that a
            ' quote in it cannot end the script string literal.
            TmpButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&confermato=aggiungipausa','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentomanuale');")
            ObjHC.Controls.Add(TmpButton)
            ObjRow.Cells.Add(ObjHC)

            ObjTable.Rows.Add(ObjRow)

            ' Counts the data rows written; the blank-row loop below starts from this value.
            Dim CountDifetto As Integer = 0
            ' Runs zero times when NumNuovePause is 0 or less, leaving just the header and the
            ' blank rows.
            For I As Integer = 1 To NumNuovePause

                ''''''''''''' prima per inizio 


                ObjRow = New TableRow
                ObjRow.CssClass = "WhiteRow"

                ObjCell = New TableCell
                ObjCell.CssClass = "BlueCell"
                ObjCell.Width = Unit.Pixel(40)
                If Language.ContainsKey("inizio") Then
                    ObjCell.Text = Language("inizio")
                Else
                    ObjCell.Text = "inizio"
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(110)
                Dim SelData As SelezionaData.SelezionaData = New SelezionaData.SelezionaData(Login, "SelDataPausaIniNuo" & I, Me.ClientID & "_Container5", False)
                SelData.Width = Unit.Percentage(90)
                SelData.HighLight = True
                ' The value is concatenated with "" so that a missing request value becomes empty
                ' text before the date check. When no valid start date was posted for this row,
                ' the picker falls back to the request's datarilevazioneini value.
                If Utility.IsDate(Request("datapausaininuo" & I) & "") = True Then
                    SelData.Parse(Request("datapausaininuo" & I))
                Else
                    SelData.Parse(Request("datarilevazioneini"))
                End If
                ObjCell.Controls.Add(SelData)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                If Language.ContainsKey("ora") Then
                    ObjCell.Text = Language("ora")
                Else
                    ObjCell.Text = "ora"
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                Dim TextOre As TextBox = New TextBox()
                ' Indexed ids keep the hour and minute boxes of different rows and of start versus
                ' end apart.
                TextOre.ID = "TextOraPausaIniNuo" & I
                TextOre.CssClass = "InputRed"
                ' The client-side check runs on each keystroke, with 'hour' and 'minute' selecting
                ' the kind of value expected.
                TextOre.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                TextOre.Width = Unit.Percentage(90)
                ' The box is filled only when the posted value is non-blank after trimming;
                ' otherwise it stays empty.
                If (Request("orapausaininuo" & I) & "").Trim <> "" Then TextOre.Text = Request("orapausaininuo" & I)
                ObjCell.Controls.Add(TextOre)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(10)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                ObjCell.Text = " : "
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                TextOre = New TextBox()
                TextOre.ID = "TextMinutiPausaIniNuo" & I
                TextOre.CssClass = "InputRed"
                TextOre.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                TextOre.Width = Unit.Percentage(90)
                If (Request("minutipausaininuo" & I) & "").Trim <> "" Then TextOre.Text = Request("minutipausaininuo" & I)
                ObjCell.Controls.Add(TextOre)
                ObjRow.Cells.Add(ObjCell)

                ' This empty spacer closes the seven-cell start block, matching the seven columns
                ' a blank row covers with its first three cells plus one spanning four.
                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(10)
                ObjCell.Text = ""
                ObjRow.Cells.Add(ObjCell)


                '''''''''''' poi per fine 
                ObjCell = New TableCell
                ' The end block mirrors the start block cell for cell, so that both halves sit
                ' under the 14-column header span.
                ObjCell.Width = Unit.Pixel(40)
                ObjCell.CssClass = "BlueCell"
                If Language.ContainsKey("fine") Then
                    ObjCell.Text = Language("fine")
                Else
                    ObjCell.Text = "fine"
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(110)
                ' Reuses the SelData variable for a new end-date picker; the start picker is
                ' already in its cell, so reassigning the variable does not remove it.
                SelData = New SelezionaData.SelezionaData(Login, "SelDataPausaFineNuo" & I, Me.ClientID & "_Container5", False)
                SelData.Width = Unit.Percentage(90)
                SelData.HighLight = True
                ' Same fallback as the start date: with no valid posted end date, the end picker
                ' also starts from datarilevazioneini.
                If Utility.IsDate(Request("datapausafinenuo" & I) & "") = True Then
                    SelData.Parse(Request("datapausafinenuo" & I))
                Else
                    SelData.Parse(Request("datarilevazioneini"))
                End If
                ObjCell.Controls.Add(SelData)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                If Language.ContainsKey("ora") Then
                    ObjCell.Text = Language("ora")
                Else
                    ObjCell.Text = "ora"
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                TextOre = New TextBox()
                TextOre.ID = "TextOraPausaFineNuo" & I
                TextOre.CssClass = "InputRed"
                TextOre.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                TextOre.Width = Unit.Percentage(90)
                If (Request("orapausafinenuo" & I) & "").Trim <> "" Then TextOre.Text = Request("orapausafinenuo" & I)
                ObjCell.Controls.Add(TextOre)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(10)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                ObjCell.Text = " : "
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(25)
                TextOre = New TextBox()
                TextOre.ID = "TextMinutiPausaFineNuo" & I
                TextOre.CssClass = "InputRed"
                TextOre.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                TextOre.Width = Unit.Percentage(90)
                If (Request("minutipausafinenuo" & I) & "").Trim <> "" Then TextOre.Text = Request("minutipausafinenuo" & I)
                ObjCell.Controls.Add(TextOre)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(10)
                ObjCell.Text = ""
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(150)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                ' The reason lookup gets an indexed id and the an_prz_pause argument. CodeField
                ' and DescriptionField below name the CODICE and DESCRIZIONE columns it works
                ' with.
                Dim PopupMotivazPausa As New PopUpRicerca.PopupRicerca(Login, "RicercaMotivazPausaNuo" & I, "an_prz_pause", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                PopupMotivazPausa.Width = Unit.Percentage(90)
                PopupMotivazPausa.HighLight = True
                PopupMotivazPausa.CodeField = "CODICE"
                PopupMotivazPausa.DescriptionField = "DESCRIZIONE"
                ' A previously chosen reason is restored only when the posted value for this index
                ' is non-blank.
                If (Request("motivazpausanuo" & I) & "").Trim <> "" Then PopupMotivazPausa.Value = Request("motivazpausanuo" & I)
                ObjCell.Controls.Add(PopupMotivazPausa)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(35)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                ' Only the last row gets a delete button, so pauses can be removed only from the
                ' end. The other rows keep an empty button cell so that every row still has 16
                ' columns.
                If I = NumNuovePause Then '// Visualizzazione ed assegnazione corretta del bottono.
                    TmpButton = New HtmlControls.HtmlInputButton()
                    TmpButton.Attributes.Add("class", "ButtonDelete")
                    If Language.ContainsKey("eliminapausa") Then
                        TmpButton.Attributes.Add("title", Language("eliminapausa"))
                    Else
                        TmpButton.Attributes.Add("title", "eliminapausa")
                    End If
                    ' Posts confermato=eliminapausanuo with no row index, which is consistent with
                    ' only the last row carrying the button.
                    TmpButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&confermato=eliminapausanuo','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentomanuale');")
                    ObjCell.Controls.Add(TmpButton)
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjTable.Rows.Add(ObjRow)

                ' Counts the rows written so far; CountDifetto ends equal to NumNuovePause
                ' whenever NumNuovePause is positive.
                CountDifetto += 1

            Next


            '// Generazione eventuali righe vuote per completezza della tabella.
            For I As Integer = CountDifetto To 6
                ' Filler rows run from CountDifetto to 6, topping the body up to seven rows. For 3
                ' pauses the loop runs for 3 to 6, adding four blank rows for seven in all; for 0
                ' it adds seven; for 7 or more it adds none.
                ObjRow = New TableRow
                ObjRow.CssClass = "WhiteRow"

                Dim ObjCell1 As TableCell = New TableCell
                ObjCell1.CssClass = "BlueCell"
                ObjCell1.Width = Unit.Pixel(40)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(110)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(25)
                ObjCell1.HorizontalAlign = HorizontalAlign.Center
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(70)
                ' Spanning four columns stands in for the hour, colon, minutes and spacer cells,
                ' so each blank half still covers seven columns.
                ObjCell1.ColumnSpan = 4
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(40)
                ObjCell1.CssClass = "BlueCell"
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(110)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(25)
                ObjCell1.HorizontalAlign = HorizontalAlign.Center
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(70)
                ObjCell1.ColumnSpan = 4
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(150)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(35)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjTable.Rows.Add(ObjRow)
            Next

            ' The grid is attached only after every row has been built.
            CellPrincipale.Controls.Add(ObjTable)

        Catch ex As Exception
            ' The error is recorded with the current user and not rethrown, so the calling page
            ' carries on without this grid.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the defect grid in a 415-pixel frame: two blank full-width rows on top, a title row
    ''' and a data row each made of a 20-pixel spacer, a 375-pixel centre cell and another 20-pixel
    ''' spacer, then one blank row below. The two spacers plus the centre cell add up to exactly the
    ''' 415-pixel frame width.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Difettosita(ByRef DBData As Odbc.OdbcConnection,
                                                    ByRef CellPrincipale As TableCell, ByVal NumNuoveDifettosita As Integer, ByVal Url As String, ByVal ImpiantoSel As String)
        Try

            'Dichiarazione variabili
            Dim ObjTable As Table
            Dim ObjRow As TableRow
            Dim ObjCell As TableCell


            ObjTable = New Table
            ObjTable.Width = Unit.Pixel(415)
            ObjTable.CssClass = "InTable"

            ' The blank rows use ColumnSpan 3 to cover the spacer, centre and spacer columns of
            ' the rows below.
            ObjRow = New TableRow
            ObjCell = New TableCell
            ObjCell.ColumnSpan = 3
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)
            ObjTable.Controls.Add(ObjRow)

            ObjRow = New TableRow
            ObjCell = New TableCell
            ObjCell.ColumnSpan = 3
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)
            ObjTable.Controls.Add(ObjRow)

            ' The title row puts the translated defect-list caption in the centre cell, styled
            ' like the pause grid's labels.
            ObjRow = New TableRow
            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(20)
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)

            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(375)
            ObjCell.CssClass = "BlueCell"
            If Language.ContainsKey("elencodifettosita") Then
                ObjCell.Text = Language("elencodifettosita")
            Else
                ObjCell.Text = "elencodifettosita"
            End If
            ObjRow.Controls.Add(ObjCell)

            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(20)
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)

            ObjTable.Rows.Add(ObjRow)

            ObjRow = New TableRow
            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(20)
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)

            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(375)
            ' The inner grid is built straight into the centre cell, which is only then added to
            ' its row. If the inner builder fails, it logs the error itself and this cell stays
            ' empty.
            GeneraWindowVersamentoManuale_Tabella_Difettosita_Dati(DBData, ObjCell, NumNuoveDifettosita, Url, ImpiantoSel)
            ObjRow.Controls.Add(ObjCell)

            ObjCell = New TableCell
            ObjCell.Width = Unit.Pixel(20)
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)

            ObjTable.Rows.Add(ObjRow)

            ObjRow = New TableRow
            ObjCell = New TableCell
            ObjCell.ColumnSpan = 3
            ObjCell.Text = "&nbsp;"
            ObjRow.Controls.Add(ObjCell)
            ObjTable.Controls.Add(ObjRow)


            ' As in the pause grid, the frame is attached only once it is complete.
            CellPrincipale.Controls.Add(ObjTable)

        Catch ex As Exception
            ' Errors here are logged with the current user and swallowed, leaving CellPrincipale
            ' without the frame.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the three-column defect grid: a defect lookup popup, a count box and a button cell.
    ''' The header widths of 290, 50 and 35 pixels fill the 375-pixel centre cell of the frame. One
    ''' row is built per new defect, numbered 1 to NumNuoveDifettosita.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Difettosita_Dati(ByRef DBData As Odbc.OdbcConnection,
                                                        ByRef CellPrincipale As TableCell, ByVal NumNuoveDifettosita As Integer,
                                                             ByVal Url As String, ByVal ImpiantoSel As String)
        Try

            'Dichiarazione variabili
            Dim ObjTable As Table
            Dim ObjRow As TableRow
            Dim ObjCell As TableCell
            Dim ObjHC As TableHeaderCell


            ObjTable = New Table
            ObjTable.Width = Unit.Pixel(375)
            ObjTable.CssClass = "CoolGrid"

            '-------------------------------------------------
            ' RIGA UNICA
            '-------------------------------------------------

            ObjRow = New TableRow
            ObjRow.CssClass = "HeaderRow"

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(290)
            If Language.ContainsKey("difettosita") Then
                ObjHC.Text = Language("difettosita")
            Else
                ObjHC.Text = "difettosita"
            End If
            ObjRow.Cells.Add(ObjHC)

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(50)
            ObjHC.Text = "Num"
            ObjRow.Cells.Add(ObjHC)

            ObjHC = New TableHeaderCell()
            ObjHC.Width = Unit.Pixel(35)
            ' The add button in the header posts Url plus confermato=aggiungidifettosita, after
            ' disabling the window's key lists as the pause grid does.
            Dim TmpButton As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton()
            TmpButton.Attributes.Add("class", "ButtonAdd")
            If Language.ContainsKey("aggiungidifettosita") Then
                TmpButton.Attributes.Add("title", Language("aggiungidifettosita"))
            Else
                TmpButton.Attributes.Add("title", "aggiungidifettosita")
            End If
            TmpButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&confermato=aggiungidifettosita','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentomanuale');")
            ObjHC.Controls.Add(TmpButton)
            ObjRow.Cells.Add(ObjHC)

            ObjTable.Rows.Add(ObjRow)

            '-----------------------------------------
            ' righe nuova difettosità

            'Righe difettosità 
            Dim CountDifetto As Integer = 0
            ' Runs zero times when NumNuoveDifettosita is 0 or less, so the grid then shows only
            ' its header and seven blank rows.
            For I As Integer = 1 To NumNuoveDifettosita

                ObjRow = New TableRow
                ObjRow.CssClass = "WhiteRow"

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(290)
                ' The row index is part of the popup id, for example RicercaDifettositaNuo1, so
                ' each row's lookup is distinct. The an_prz_difetti argument selects what this
                ' popup searches.
                Dim PopupDifettosita As New PopUpRicerca.PopupRicerca(Login, "RicercaDifettositaNuo" & I, "an_prz_difetti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                PopupDifettosita.Width = Unit.Percentage(90)
                ' The lookup is narrowed to entries whose IMPIANTO contains ImpiantoSel. Single
                ' quotes are doubled so that a quote cannot end the literal: A'1 becomes IMPIANTO
                ' LIKE'%A''1%'. Concatenating "" turns Nothing into text before Replace runs.
                PopupDifettosita.Filter = "IMPIANTO LIKE'%" & Replace(ImpiantoSel & "", "'", "''") & "%'"
                ' The chosen defect is restored only when the posted value for this index is
                ' non-blank after trimming.
                If (Request("difettositanuo" & I) & "").Trim <> "" Then PopupDifettosita.Value = Request("difettositanuo" & I)
                ObjCell.Controls.Add(PopupDifettosita)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(50)
                Dim TextDifettosita As TextBox = New TextBox()
                TextDifettosita.ID = "TextNumDifNuo" & I
                TextDifettosita.CssClass = "InputRedRight"
                TextDifettosita.Width = Unit.Percentage(90)
                ' The count box is right-aligned through its CSS class and checked as a number on
                ' each keystroke.
                TextDifettosita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                If (Request("numdifnuo" & I) & "").Trim <> "" Then TextDifettosita.Text = Request("numdifnuo" & I)
                ObjCell.Controls.Add(TextDifettosita)
                ObjRow.Cells.Add(ObjCell)

                ObjCell = New TableCell
                ObjCell.Width = Unit.Pixel(35)
                ObjCell.HorizontalAlign = HorizontalAlign.Center
                ' As with pauses, only the last row gets the delete button, so defects are removed
                ' from the end; earlier rows keep an empty cell to hold the three-column layout.
                If I = NumNuoveDifettosita Then '// Visualizzazione ed assegnazione corretta del bottono.
                    TmpButton = New HtmlControls.HtmlInputButton()
                    TmpButton.Attributes.Add("class", "ButtonDelete")
                    If Language.ContainsKey("eliminadifettosita") Then
                        TmpButton.Attributes.Add("title", Language("eliminadifettosita"))
                    Else
                        TmpButton.Attributes.Add("title", "eliminadifettosita")
                    End If
                    ' Posts confermato=eliminadifettositanuo without a row index, since only the
                    ' last row offers deletion.
                    TmpButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&confermato=eliminadifettositanuo','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentomanuale');")
                    ObjCell.Controls.Add(TmpButton)
                End If
                ObjRow.Cells.Add(ObjCell)

                ObjTable.Rows.Add(ObjRow)

                CountDifetto += 1
            Next


            '// Generazione eventuali righe vuote per completezza della tabella.
            For I As Integer = CountDifetto To 6
                ' Filler rows again run from CountDifetto to 6. Two defects give five blank rows
                ' for seven body rows in all, while seven or more defects add none.
                ObjRow = New TableRow
                ObjRow.CssClass = "WhiteRow"

                Dim ObjCell1 As TableCell = New TableCell
                ObjCell1.Width = Unit.Pixel(290)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(50)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjCell1 = New TableCell
                ObjCell1.Width = Unit.Pixel(35)
                ObjCell1.Text = "&nbsp;"
                ObjRow.Cells.Add(ObjCell1)

                ObjTable.Rows.Add(ObjRow)
            Next

            ' The finished grid goes into the cell passed in by the frame builder.
            CellPrincipale.Controls.Add(ObjTable)

        Catch ex As Exception
            ' Logs with the current user and swallows the error, so the frame still renders with
            ' an empty centre cell.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
