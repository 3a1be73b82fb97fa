' Builds the editable production-programming table inside the release-order window, for one
' production order and one of its phases, both taken from request keys. Existing programs for the
' phase are drawn as editable rows, followed by a number of blank rows for new plant assignments;
' that number travels in the request and changes with the add and remove buttons. Every button
' posts back through AjaxExecute with a query string in which request values are fixed at render
' time and field values are read from the browser at click time. The same method then redraws the
' window from those values, so the request always takes priority over stored data. Quantity
' defaults come from a running remainder of the phase quantity. An optional error code adds a
' warning row that links to the calendar.
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports TelnoVan
Imports ComponiStringhe.ParseLinguaggioWhere
Imports PWKernel.FunzioniOrdiniProduzione
Imports GestioneOrdiniProduzione.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Rilascio Ordine"

  
  ''' <summary>
  ''' Draws the programming table into Window, reading the order key, phase key, row count and every
  ''' field value from Request. Errore is only checked for "at_caricoproduzione", which adds the
  ''' calendar warning row and makes the confirm button send confermato2=true. The method throws
  ''' nothing to its caller: any failure is logged and the table is left out.
  ''' </summary>
  Private Sub GeneraWindowRilasciaOrdine_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)
    Dim Conn As New Odbc.OdbcConnection
    Try
      ' The connection is opened once and shared by every lookup below. The Finally block closes
      ' it on all paths.
      Conn.ConnectionString = Login.DBAziendaString
      Conn.Open()

      ' CInt fails on a missing or non-numeric chiaveordine or chiavefase. That exception, like
      ' the explicit throws below, goes to the Catch, is logged, and no table is drawn.
      Dim OrdineProduzione As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Conn, CInt(Request("chiaveordine")))
      ' A key of zero or less is treated as "record not found". The message is an error key, not
      ' text for the user.
      If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
      Dim FasediProduzione As FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Conn, CInt(Request("chiavefase")))
      If FasediProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
      'Nel caso però l'ordine sia già stato generato
      Dim ListaProgrammazione As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(Conn, FasediProduzione.Chiave)
      ' Programs stay editable unless the function list holds DISABILITARIPROGFASE set to true. A
      ' value that is not true/false text makes Boolean.Parse throw, which ends the rendering
      ' through the Catch.
      Dim DisabilitaModificaProgrammaFase As Boolean = False
      If ListaFunzioni.ContainsKey("DISABILITARIPROGFASE") AndAlso Boolean.Parse(ListaFunzioni("DISABILITARIPROGFASE")) Then DisabilitaModificaProgrammaFase = CBool(ListaFunzioni("DISABILITARIPROGFASE"))
      ' Shared by every text box created below. Each use assigns a New instance before it is
      ' configured and added.
      Dim txt As New WebControls.TextBox
      ' The header part is drawn before the table, using the same connection and the same order
      ' and phase records.
      GeneraWindowRilasciaOrdine_Tabella_Intestazione(Window, Conn, OrdineProduzione, FasediProduzione)

      ' The default is one blank new-plant row when the phase has no programs yet, and none when
      ' it has some. A numeroimpianti value in the request always replaces the default. For
      ' example, with two stored programs and no request value, no blank row is shown until the
      ' user clicks add.
      Dim NumeroImpianti As Integer = 1
      If ListaProgrammazione.Count > 0 Then NumeroImpianti = 0
      If (Request("numeroimpianti") & "").Trim <> "" Then NumeroImpianti = CInt(Request("numeroimpianti"))
     
      ' The add and remove actions only change the count, by one, on the redraw that follows the
      ' click. Removing drops the last blank row, whichever row's button was pressed, because only
      ' rows 1..N-1 are redrawn. A count of zero or less draws no blank rows.
      If (Request("confermato") & "").Trim = "aggiungiimpianto" Then
        NumeroImpianti += 1
      ElseIf (Request("confermato") & "").Trim = "rimuoviimpianto" Then
        NumeroImpianti -= 1
      End If

      ' Url is not a finished URL. It is the inside of a single-quoted JavaScript string literal
      ' that later goes into AjaxExecute('...'). Request values are therefore encoded with
      ' JavaScriptStringEncode so they cannot close the literal.
      Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
      Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
      Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
      Url &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
      Url &= "&chiavefase=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavefase"))
      ' Target container for the AJAX reply, taken from the request and encoded the same way,
      ' because it is also placed inside a JS literal.
      Dim Contenitore As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))
      ' For each blank row, each "'+ expr +'" pair closes the literal, adds the browser-side value
      ' of the matching control and reopens the literal. The control is found by ClientID plus its
      ' server ID, and the value is read when the button is clicked.
      For Contatore As Integer = 1 To NumeroImpianti
        Url &= "&impianto" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_RicercaImpianto" & Contatore & "_Hidden').value)+'"
        Url &= "&turno" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_RicercaTurno" & Contatore & "_Hidden').value)+'"
        Url &= "&quantita" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita" & Contatore & "').value)+'"
        Url &= "&numpersone" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextNumPersone" & Contatore & "').value)+'"
        ' The date picker is read as three separate elements: year, month and day. Each is
        ' left-padded to 4, 2 and 2 digits, giving a yyyyMMdd string; for example, month "3" and
        ' day "7" become "03" and "07".
        Url &= "&datainizioprod" & Contatore & "=' + PadLeftNumber($('" & ClientID & "_SelDataInizioProd" & Contatore & "_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataInizioProd" & Contatore & "_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataInizioProd" & Contatore & "_Giorno').value, 2) +'"
        ' In single-day mode (PROGRAMMAPRODSINGOLAGIORNATA true) no end-date picker is drawn, so
        ' no end-date parameter is sent either.
        If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then _
          Url &= "&datafineprod" & Contatore & "=' + PadLeftNumber($('" & ClientID & "_SelDataFineProd" & Contatore & "_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataFineProd" & Contatore & "_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataFineProd" & Contatore & "_Giorno').value, 2) +'"
      Next
      ' Sends the count of blank rows back, so the next redraw rebuilds the same number of rows
      ' before any add or remove adjustment.
      Url &= "&numeroimpianti=" & NumeroImpianti
      ' GeneraUrl receives the string as it stands here: base keys, blank-row fields and the
      ' count. It does not get the per-program and hour parameters appended further down.
      GeneraUrl(Url)
      ' Outer one-cell layout table that wraps the programming table. It is attached to Window
      ' only at the very end.
      Dim Table As New WebControls.Table
      Table.CssClass = "PadTable"
      Table.Width = WebControls.Unit.Percentage(100)
      Dim Row As New WebControls.TableRow
      Dim Cell As New WebControls.TableCell
      Cell.CssClass = "PadCell"
      Dim TableProgramma As New WebControls.Table
      TableProgramma.CssClass = "WhiteTable"
      TableProgramma.Width = WebControls.Unit.Percentage(100)
      TableProgramma.CellPadding = 1
      TableProgramma.CellSpacing = 0
      Dim RowProgramma As New WebControls.TableRow
      RowProgramma.CssClass = "HeaderRow"
      Dim CellHeaderProgramma As New WebControls.TableCell
      CellHeaderProgramma.Width = WebControls.Unit.Percentage(100)
      ' The header spans the whole row. Single-day mode uses two fewer columns because each row
      ' loses the "fine" label cell and the end-date picker cell.
      If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
        CellHeaderProgramma.ColumnSpan = 19
      Else
        CellHeaderProgramma.ColumnSpan = 17
      End If
      ' Every caption follows this pattern: the translated text if the Language dictionary has the
      ' key, otherwise the key itself.
      If Language.ContainsKey("programmadellafase") Then
        CellHeaderProgramma.Text = Language("programmadellafase")
      Else
        CellHeaderProgramma.Text = "programmadellafase"
      End If
      RowProgramma.Cells.Add(CellHeaderProgramma)
      TableProgramma.Rows.Add(RowProgramma)
      ' Running remainder of the phase quantity. Each stored program subtracts its quantity, and
      ' each blank row whose quantity was posted subtracts that quantity. The remainder then
      ' prefills blank rows. Example: phase 100 with programs of 30 and 50 leaves 20.
      Dim QuantitaFase As Decimal = FasediProduzione.Quantita
      Dim ContatoreProgrammi As Integer = 0
      ' One read-mostly row per stored program. All control IDs and request keys are suffixed with
      ' the program's Chiave, so rows stay distinct and a redraw finds each row's posted values
      ' again.
      For Each Programma As ProgrammaProduzione In ListaProgrammazione
        'quantità residua
        RowProgramma = New WebControls.TableRow
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("impianto") Then
          CellHeaderProgramma.Text = Language("impianto")
        Else
          CellHeaderProgramma.Text = "impianto"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(12)
        CellHeaderProgramma.CssClass = "textTruncate"
        ' Shows "code - description" with the description fetched from an_prz_impianti. An empty
        ' code leaves the cell blank. The tooltip repeats the text because the cell truncates it.
        If (Programma.Impianto & "").Trim <> "" Then
          Dim DescrizioneCentroLavoro As String = Utility.GetCodeValue(Conn, "an_prz_impianti", Programma.Impianto) & ""
          CellHeaderProgramma.Text = Programma.Impianto & " - " & DescrizioneCentroLavoro
          CellHeaderProgramma.ToolTip = CellHeaderProgramma.Text
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("turno") Then
          CellHeaderProgramma.Text = Language("turno")
        Else
          CellHeaderProgramma.Text = "turno"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(12)
        CellHeaderProgramma.CssClass = "textTruncate"
        If (Programma.Turno & "").Trim <> "" Then
          CellHeaderProgramma.Text = Programma.Turno & " - " & Utility.GetCodeValue(Conn, "an_prz_turni", Programma.Turno) & ""
          CellHeaderProgramma.ToolTip = CellHeaderProgramma.Text
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        CellHeaderProgramma.Attributes.Add("style", "margin-right:5px")
        If Language.ContainsKey("inizio") Then
          CellHeaderProgramma.Text = Language("inizio") & " "
        Else
          CellHeaderProgramma.Text = "inizio "
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        ' Date cells shrink from 11% to 5% when USAOREPERPROGRAMMAZIONE adds hour and minute boxes
        ' next to them.
        CellHeaderProgramma.Width = If(Not ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") OrElse Not Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim), WebControls.Unit.Percentage(11), WebControls.Unit.Percentage(5))
        ' The picker ID embeds the program key. Its _Anno/_Mese/_Giorno child elements are the
        ' ones the script fragment below reads.
        Dim SelData2 As New SelezionaData.SelezionaData(Login, "SelDataInizioProdProg" & Programma.Chiave, ClientID & "_Container5",False)
        SelData2.Width = WebControls.Unit.Percentage(80)
        SelData2.HighLight = True
        ' A posted start date wins over the stored one. The stored DataInizio is formatted as
        ' yyyyMMdd for Parse.
        If IsDate(Request("datainizioprodprog" & Programma.Chiave) & "") Then
          SelData2.Parse(Request("datainizioprodprog" & Programma.Chiave))
        ElseIf (Programma.DataInizio & "").Trim <> "" Then
          SelData2.Parse(Programma.DataInizio.ToString("yyyyMMdd"))
        End If
        ' Read-only mode keeps the values visible but blocks editing. The parameters are still
        ' appended, so they are posted back unchanged.
        If DisabilitaModificaProgrammaFase Then SelData2.Enable = False
        CellHeaderProgramma.Controls.Add(SelData2)
        ' Each onclick copies Url at the moment its button is built. Parameters appended later in
        ' this loop, or for later programs, are therefore not sent by earlier buttons. Only the
        ' final confirm button carries the complete set.
        Url &= "&datainizioprodprog" & Programma.Chiave & "=' + PadLeftNumber($('" & ClientID & "_SelDataInizioProdProg" & Programma.Chiave & "_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataInizioProdProg" & Programma.Chiave & "_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataInizioProdProg" & Programma.Chiave & "_Giorno').value, 2) +'"
        RowProgramma.Cells.Add(CellHeaderProgramma)
        ' With hour-level programming, separate hour and minute boxes follow the start date. Their
        ' defaults come from the request, otherwise from the hour and minute part of DataInizio.
        If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
          Url &= "&oreinizioprodprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextOreInizio" & Programma.Chiave & "').value)+'"
          Url &= "&minutiinizioprodprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextMinutiInizio" & Programma.Chiave & "').value)+'"
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextOreInizio" & Programma.Chiave
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          ' CheckTextBoxValue is called on each key press with a 'hour' or 'minute' mode.
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
          If (Request("oreinizioprodprog" & Programma.Chiave) & "").Trim <> "" Then
            txt.Text = Request("oreinizioprodprog" & Programma.Chiave)
          ElseIf (Programma.DataInizio & "").Trim <> "" Then
            ' "HH" is the 24-hour hour and "mm" the minutes of the stored start time.
            txt.Text = Programma.DataInizio.ToString("HH")
          End If
          If DisabilitaModificaProgrammaFase Then txt.Enabled = False
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
          CellHeaderProgramma.Text = ":"
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextMinutiInizio" & Programma.Chiave
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
          If (Request("minutiinizioprodprog" & Programma.Chiave) & "").Trim <> "" Then
            txt.Text = Request("minutiinizioprodprog" & Programma.Chiave)
          ElseIf (Programma.DataInizio & "").Trim <> "" Then
            txt.Text = Programma.DataInizio.ToString("mm")
          End If
          If DisabilitaModificaProgrammaFase Then txt.Enabled = False
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        ' End date and its recalculation button exist only when the program spans several days.
        If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
          CellHeaderProgramma.CssClass = "BlueCell"
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
          CellHeaderProgramma.Attributes.Add("style", "margin-right:5px")
          If Language.ContainsKey("fine") Then
            CellHeaderProgramma.Text = Language("fine") & " "
          Else
            CellHeaderProgramma.Text = "fine "
          End If
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = If(Not ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") OrElse Not Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim), WebControls.Unit.Percentage(11), WebControls.Unit.Percentage(5))
          SelData2 = New SelezionaData.SelezionaData(Login, "SelDataFineProdProg" & Programma.Chiave, ClientID & "_Container5",False)
          SelData2.Width = WebControls.Unit.Percentage(80)
          SelData2.HighLight = True
          ' Recalculation runs only for the row whose button was pressed, identified by
          ' "ricalcoladatafineprog" plus this program's key, and only when a start date was
          ' posted. The "prog" prefix keeps these triggers apart from the blank rows'
          ' "ricalcoladatafine" plus row number.
          If (Request("confermato") & "").ToString.Trim = "ricalcoladatafineprog" & Programma.Chiave AndAlso IsDate(Request("datainizioprodprog" & Programma.Chiave) & "") Then
            Dim data As Integer = 0
            ' The recalculation uses the posted quantity when present, so an edited quantity
            ' drives the new end date, otherwise the stored program quantity.
            Dim QuantitaProgramma As Decimal = Programma.Quantita
            If (Request("quantitaprog" & Programma.Chiave) & "").Trim <> "" Then QuantitaProgramma = CDec(Request("quantitaprog" & Programma.Chiave))
            ' The posted yyyyMMdd start is passed as an integer, and the computed end comes back
            ' through the ByRef data argument. A False return aborts the whole table through the
            ' Catch.
            If Not FunzioniOrdiniProduzione.CalcolaDataInizioFineFaseProdDaDataInizio(Conn, Nothing, OrdineProduzione.CodiceProdotto, QuantitaProgramma, FasediProduzione.CodiceFase, CInt(Request("datainizioprodprog" & Programma.Chiave)), data) Then Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")
            SelData2.Parse(data)
          ElseIf IsDate(Request("datafineprodprog" & Programma.Chiave) & "") Then
            SelData2.Parse(Request("datafineprodprog" & Programma.Chiave))
          ElseIf (Programma.DataFine & "").Trim <> "" Then
            SelData2.Parse(Programma.DataFine.ToString("yyyyMMdd"))
          End If
          If DisabilitaModificaProgrammaFase Then SelData2.Enable = False
          CellHeaderProgramma.Controls.Add(SelData2)
          Url &= "&datafineprodprog" & Programma.Chiave & "=' + PadLeftNumber($('" & ClientID & "_SelDataFineProdProg" & Programma.Chiave & "_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataFineProdProg" & Programma.Chiave & "_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataFineProdProg" & Programma.Chiave & "_Giorno').value, 2) +'"
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        ' End hour and minute boxes mirror the start ones, with defaults from DataFine.
        If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
          Url &= "&orefineprodprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextOreFine" & Programma.Chiave & "').value)+'"
          Url &= "&minutifineprodprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextMinutiFine" & Programma.Chiave & "').value)+'"
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextOreFine" & Programma.Chiave
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
          If (Request("orefineprodprog" & Programma.Chiave) & "").Trim <> "" Then
            txt.Text = Request("orefineprodprog" & Programma.Chiave)
          ElseIf (Programma.DataFine & "").Trim <> "" Then
            txt.Text = Programma.DataFine.ToString("HH")
          End If
          If DisabilitaModificaProgrammaFase Then txt.Enabled = False
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          CellHeaderProgramma.Text = ":"
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextMinutiFine" & Programma.Chiave
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
          If (Request("minutifineprodprog" & Programma.Chiave) & "").Trim <> "" Then
            txt.Text = Request("minutifineprodprog" & Programma.Chiave)
          ElseIf (Programma.DataFine & "").Trim <> "" Then
            txt.Text = Programma.DataFine.ToString("mm")
          End If
          If DisabilitaModificaProgrammaFase Then txt.Enabled = False
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        ' The refresh button is omitted in read-only mode and in single-day mode. The empty cell
        ' is still added so the columns stay aligned.
        If Not DisabilitaModificaProgrammaFase AndAlso (Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA"))) Then
          Dim Bottone As New HtmlControls.HtmlInputButton
          Bottone.Attributes.Add("class", "ButtonRefresh")
          If Language.ContainsKey("ricalcoladatafine") Then
            Bottone.Attributes.Add("title", Language("ricalcoladatafine"))
          Else
            Bottone.Attributes.Add("title", "ricalcoladatafine")
          End If
          ' Before posting, both key lists of the release window are switched off. The trigger
          ' value makes the redraw recalculate only this program's end date.
          Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=ricalcoladatafineprog" & Programma.Chiave & "','" & Contenitore & "','POST','windowrilasciaordine');")
          CellHeaderProgramma.Controls.Add(Bottone)
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("quantita") Then
          CellHeaderProgramma.Text = Language("quantita")
        Else
          CellHeaderProgramma.Text = "quantita"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        txt = New WebControls.TextBox
        txt.ID = "TextQuantitaProg" & Programma.Chiave
        txt.CssClass = "InputRedRight"
        txt.Width = WebControls.Unit.Percentage(80)
        ' A posted quantity is shown and subtracted from the remainder as typed. Otherwise the
        ' stored quantity is subtracted and shown rounded to NumeroDecimali.
        If (Request("quantitaprog" & Programma.Chiave) & "").Trim <> "" Then
          txt.Text = Request("quantitaprog" & Programma.Chiave)
          QuantitaFase -= CDec(Request("quantitaprog" & Programma.Chiave))
        Else
          txt.Text = Math.Round(Programma.Quantita, NumeroDecimali)
          QuantitaFase -= Programma.Quantita
        End If
        If DisabilitaModificaProgrammaFase Then txt.Enabled = False
        CellHeaderProgramma.Controls.Add(txt)
        Url &= "&quantitaprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaProg" & Programma.Chiave & "').value)+'"
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(7)
        CellHeaderProgramma.CssClass = "BlueCell"
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        If Language.ContainsKey("npersone") Then
          CellHeaderProgramma.Text = Language("npersone")
        Else
          CellHeaderProgramma.Text = "n° pers."
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(7)
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
        txt = New WebControls.TextBox
        txt.ID = "TextNumPersoneProg" & Programma.Chiave
        txt.CssClass = "InputRedRight"
        txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
        txt.Width = WebControls.Unit.Percentage(80)
        ' The people count defaults to the program's stored NumeroOperai rounded to two decimals.
        If (Request("numpersoneprog" & Programma.Chiave) & "").Trim <> "" Then
          txt.Text = Request("numpersoneprog" & Programma.Chiave)
        Else
          txt.Text = Math.Round(Programma.NumeroOperai, 2)
        End If
        If DisabilitaModificaProgrammaFase Then txt.Enabled = False
        CellHeaderProgramma.Controls.Add(txt)
        Url &= "&numpersoneprog" & Programma.Chiave & "='+ encodeURIComponent($('" & ClientID & "_TextNumPersoneProg" & Programma.Chiave & "').value)+'"
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        ' Deleting is offered only while editing is allowed, nothing has been produced on the
        ' program yet, and its state is not Sospeso.
        If Not DisabilitaModificaProgrammaFase AndAlso Programma.QuantitaProdotta = 0 AndAlso Programma.StatoProgramma <> StatoOrdineProduzione.Sospeso Then
          Dim Bottone As New HtmlControls.HtmlInputButton
          Bottone.Attributes.Add("class", "ButtonDelete")
          If Language.ContainsKey("eliminaprogramma") Then
            Bottone.Attributes.Add("title", Language("eliminaprogramma"))
          Else
            Bottone.Attributes.Add("title", "eliminaprogramma")
          End If
          ' Sends eliminaprogramma with the program key as chiaveprogramma, plus whatever has been
          ' appended to Url so far.
          Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=eliminaprogramma&chiaveprogramma=" & Programma.Chiave & "','" & Contenitore & "','POST','windowrilasciaordine');")
          CellHeaderProgramma.Controls.Add(Bottone)
        End If
        'Se non sono stati richiesti manualmente degli impianti (numeroimpianti=0) ed è l'ultimo programma che disegno, allora metto in ogni caso il tasto per aggiungere impianti
        If NumeroImpianti = 0 AndAlso ContatoreProgrammi = ListaProgrammazione.Count - 1 Then
          Dim Bottone As New HtmlControls.HtmlInputButton
          Bottone.Attributes.Add("class", "ButtonAdd")
          If Language.ContainsKey("aggiungiimpianto") Then
            Bottone.Attributes.Add("title", Language("aggiungiimpianto"))
          Else
            Bottone.Attributes.Add("title", "aggiungiimpianto")
          End If
          Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=aggiungiimpianto','" & Contenitore & "','POST','windowrilasciaordine');")
          CellHeaderProgramma.Controls.Add(Bottone)
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        TableProgramma.Rows.Add(RowProgramma)
        ' Counts the drawn programs so the check above can recognise the last one (Count - 1).
        ContatoreProgrammi += 1
      Next

      ' Blank rows for new plant assignments, numbered from 1. The row number is the suffix for
      ' control IDs and request keys, which matches the parameters appended to Url before the
      ' program loop.
      For Contatore As Integer = 1 To NumeroImpianti
        'quantità missing

        'Creazione della riga di immissione dati
        RowProgramma = New WebControls.TableRow
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("impianto") Then
          CellHeaderProgramma.Text = Language("impianto")
        Else
          CellHeaderProgramma.Text = "impianto"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(12)
        ' la ricerca impianto, per gestire meglio il default, se ho una linea di produzione, applico il filter sulla ricerca impianto con quella linea 
        Dim RicercaImpianto As New PopUpRicerca.PopupRicerca(Login, "RicercaImpianto" & Contatore, "an_prz_impianti", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5",False)
        RicercaImpianto.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
        RicercaImpianto.Width = WebControls.Unit.Percentage(90)
        RicercaImpianto.HighLight = True
        ' Limits the popup's search to plants whose LINEAPRODUZIONE contains the order's
        ' production line.
        RicercaImpianto.Filter= "LINEAPRODUZIONE LIKE'%" & OrdineProduzione.LineaProduzione & "%'"
        Dim ImpiantoDefault As String = ""
        ' Default plant order: posted value, then the phase's planned work centre, then the single
        ' plant found for the order's line. ImpiantoDefault keeps the choice so the people count
        ' can be derived from it below.
        If (Request("impianto" & Contatore) & "").Trim <> "" Then
          RicercaImpianto.Value = Request("impianto" & Contatore)
          ImpiantoDefault = Request("impianto" & Contatore)
        ElseIf (FasediProduzione.CentroDiLavoroPrevisto & "").Trim <> "" Then
          RicercaImpianto.Value = FasediProduzione.CentroDiLavoroPrevisto
          ImpiantoDefault = FasediProduzione.CentroDiLavoroPrevisto
        Else
          Dim conta As Integer = 0
          Dim codice As String = ""
          ' Same line match as the popup filter, run with an ODBC positional parameter, with the %
          ' wildcards added around the line value.
          Dim select1 As String = "SELECT CODICE FROM an_prz_impianti WHERE LINEAPRODUZIONE LIKE ?"
          Dim DAd As New Data.Odbc.OdbcDataAdapter(select1, Conn)
          DAd.SelectCommand.Parameters.AddWithValue("?", "%" & OrdineProduzione.LineaProduzione & "%")
          Dim DTable As New DataTable
          DAd.Fill(DTable)
          Dim DReader As IDataReader = DTable.CreateDataReader
          Do While DReader.Read
            codice = DReader.Item("CODICE")
            conta += 1
          Loop
          DReader.Close()
          ' A plant is preselected only when exactly one matches. With none, or with two or more,
          ' the field stays empty and no people default is looked up.
          If conta = 1 Then
            RicercaImpianto.Value = codice
            ImpiantoDefault = codice
          End If
        End If
        CellHeaderProgramma.Controls.Add(RicercaImpianto)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("turno") Then
          CellHeaderProgramma.Text = Language("turno")
        Else
          CellHeaderProgramma.Text = "turno"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(12)
        ' The variable is reused for the shift popup, which searches an_prz_turni.
        RicercaImpianto = New PopUpRicerca.PopupRicerca(Login, "RicercaTurno" & Contatore, "an_prz_turni", ClientID & "_Container4", Login.DBAziendaString, Me.Application, ClientID & "_Container5",False)
        RicercaImpianto.VisualizzaValue = PopupRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
        RicercaImpianto.Width = WebControls.Unit.Percentage(90)
        If (Request("turno" & Contatore) & "").Trim <> "" Then
          RicercaImpianto.Value = Request("turno" & Contatore)
        Else
          ' When no shift is posted, the fixed code "GI" is preselected.
          RicercaImpianto.Value = "GI"
        End If
        CellHeaderProgramma.Controls.Add(RicercaImpianto)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        CellHeaderProgramma.Attributes.Add("style", "margin-right:5px")
        If Language.ContainsKey("inizio") Then
          CellHeaderProgramma.Text = Language("inizio") & " "
        Else
          CellHeaderProgramma.Text = "inizio "
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = If(Not ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") OrElse Not Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim), WebControls.Unit.Percentage(11), WebControls.Unit.Percentage(5))
        Dim SelDot As New SelezionaData.SelezionaData(Login, "SelDataInizioProd" & Contatore, ClientID & "_Container5",False)
        SelDot.Width = WebControls.Unit.Percentage(90)
        SelDot.HighLight = True
        ' The start date comes from the posted value, otherwise from the phase's planned start
        ' when IsDate accepts it.
        If IsDate(Request("datainizioprod" & Contatore) & "") Then
          SelDot.Parse(Request("datainizioprod" & Contatore))
        ElseIf IsDate(FasediProduzione.DataInizioPrevista) Then
          SelDot.Parse(FasediProduzione.DataInizioPrevista)
        End If
        CellHeaderProgramma.Controls.Add(SelDot)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
          ' The hour and minute parameters of blank rows are appended only here, inside this loop.
          ' The buttons of row k therefore send the hours of rows 1..k only.
          Url &= "&oreinizioprod" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextOreInizioProd" & Contatore & "').value)+'"
          Url &= "&minutiinizioprod" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextMinutiInizioProd" & Contatore & "').value)+'"
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextOreInizioProd" & Contatore
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
          ' Unlike stored programs, blank rows have no stored time, so the boxes stay empty unless
          ' values were posted.
          If (Request("oreinizioprod" & Contatore) & "").Trim <> "" Then txt.Text = Request("oreinizioprod" & Contatore)
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
          CellHeaderProgramma.Text = ":"
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Left
          txt = New WebControls.TextBox
          txt.ID = "TextMinutiInizioProd" & Contatore
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
          If (Request("minutiinizioprod" & Contatore) & "").Trim <> "" Then txt.Text = Request("minutiinizioprod" & Contatore)
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
          CellHeaderProgramma.CssClass = "BlueCell"
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
          CellHeaderProgramma.Attributes.Add("style", "margin-right:5px")
          If Language.ContainsKey("fine") Then
            CellHeaderProgramma.Text = Language("fine") & " "
          Else
            CellHeaderProgramma.Text = "fine "
          End If
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = If(Not ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") OrElse Not Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim), WebControls.Unit.Percentage(11), WebControls.Unit.Percentage(5))
          SelDot = New SelezionaData.SelezionaData(Login, "SelDataFineProd" & Contatore, ClientID & "_Container5",False)
          SelDot.Width = WebControls.Unit.Percentage(90)
          SelDot.HighLight = True
          ' Triggered by "ricalcoladatafine" plus this row number with a posted start date. The
          ' quantity is the posted row quantity, otherwise the full phase quantity, not the
          ' remainder.
          If (Request("confermato") & "").ToString.Trim = "ricalcoladatafine" & Contatore AndAlso IsDate(Request("datainizioprod" & Contatore) & "") Then
            Dim data As Integer = 0
            Dim QuantitaProgramma As Decimal = FasediProduzione.Quantita
            If (Request("quantita" & Contatore) & "").Trim <> "" Then QuantitaProgramma = CDec(Request("quantita" & Contatore))
            If Not FunzioniOrdiniProduzione.CalcolaDataInizioFineFaseProdDaDataInizio(Conn, Nothing, OrdineProduzione.CodiceProdotto, QuantitaProgramma, FasediProduzione.CodiceFase, CInt(Request("datainizioprod" & Contatore)), data) Then Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")
            SelDot.Parse(data)
          ElseIf IsDate(Request("datafineprod" & Contatore) & "") Then
            ' Without a recalculation, the posted end date is used first, then the phase's planned
            ' end.
            SelDot.Parse(Request("datafineprod" & Contatore))
          ElseIf IsDate(FasediProduzione.DataFinePrevista) Then
            SelDot.Parse(FasediProduzione.DataFinePrevista)
          End If
          CellHeaderProgramma.Controls.Add(SelDot)
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
          Url &= "&orefineprod" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextOreFineProd" & Contatore & "').value)+'"
          Url &= "&minutifineprod" & Contatore & "='+ encodeURIComponent($('" & ClientID & "_TextMinutiFineProd" & Contatore & "').value)+'"
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextOreFineProd" & Contatore
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
          If (Request("orefineprod" & Contatore) & "").Trim <> "" Then txt.Text = Request("orefineprod" & Contatore)
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          CellHeaderProgramma.Text = ":"
          CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
          RowProgramma.Cells.Add(CellHeaderProgramma)
          CellHeaderProgramma = New WebControls.TableCell
          CellHeaderProgramma.Width = WebControls.Unit.Percentage(2)
          txt = New WebControls.TextBox
          txt.ID = "TextMinutiFineProd" & Contatore
          txt.CssClass = "InputRedRight"
          txt.Width = WebControls.Unit.Percentage(80)
          txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
          If (Request("minutifineprod" & Contatore) & "").Trim <> "" Then txt.Text = Request("minutifineprod" & Contatore)
          CellHeaderProgramma.Controls.Add(txt)
          RowProgramma.Cells.Add(CellHeaderProgramma)
        End If
        CellHeaderProgramma = New WebControls.TableCell
        ' In single-day mode no refresh button is drawn, and the cell widens to 16% to take up the
        ' space of the missing end-date columns.
        CellHeaderProgramma.Width = If(ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") AndAlso Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")), WebControls.Unit.Percentage(16), WebControls.Unit.Percentage(5))
        If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
          Dim Bottone As New HtmlControls.HtmlInputButton
          Bottone.Attributes.Add("class", "ButtonRefresh")
          If Language.ContainsKey("ricalcoladatafine") Then
            Bottone.Attributes.Add("title", Language("ricalcoladatafine"))
          Else
            Bottone.Attributes.Add("title", "ricalcoladatafine")
          End If
          Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=ricalcoladatafine" & Contatore & "','" & Contenitore & "','POST','windowrilasciaordine');")
          CellHeaderProgramma.Controls.Add(Bottone)
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.CssClass = "BlueCell"
        If Language.ContainsKey("quantita") Then
          CellHeaderProgramma.Text = Language("quantita")
        Else
          CellHeaderProgramma.Text = "quantita"
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        txt = New WebControls.TextBox
        txt.ID = "TextQuantita" & Contatore
        txt.CssClass = "InputRedRight"
        txt.Width = WebControls.Unit.Percentage(80)
        ' A posted quantity is shown and subtracted from the remainder. Otherwise the current
        ' remainder prefills the field when it is positive. A prefill does not reduce the
        ' remainder, so each later blank row without a posted value shows the same figure.
        If (Request("quantita" & Contatore) & "").Trim <> "" Then
          txt.Text = Request("quantita" & Contatore)
          QuantitaFase -= CDec(Request("quantita" & Contatore))
        ElseIf QuantitaFase > 0 Then
          txt.Text = Math.Round(QuantitaFase, NumeroDecimali)
        End If
        CellHeaderProgramma.Controls.Add(txt)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(7)
        CellHeaderProgramma.CssClass = "BlueCell"
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        If Language.ContainsKey("npersone") Then
          CellHeaderProgramma.Text = Language("npersone")
        Else
          CellHeaderProgramma.Text = "n° pers."
        End If
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(7)
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Center
        Dim NumeroOperai As Decimal = 0
        ' The people count defaults to the selected plant's NumeroOperai. A code that
        ' RecuperaImpiantoProduzione cannot resolve (empty Codice) throws and aborts the table.
        ' With no plant chosen, the default is 0.
        If (ImpiantoDefault & "").Trim <> "" Then
          Dim Impianto As ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(Conn, ImpiantoDefault)
          If (Impianto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & ImpiantoDefault)
          NumeroOperai = Impianto.NumeroOperai
        End If
        txt = New WebControls.TextBox
        txt.ID = "TextNumPersone" & Contatore
        txt.CssClass = "InputRedRight"
        txt.Width = WebControls.Unit.Percentage(80)
        txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
        If (Request("numpersone" & Contatore) & "").Trim <> "" Then
          txt.Text = Request("numpersone" & Contatore)
        Else
          txt.Text = Math.Round(NumeroOperai, 2)
        End If
        CellHeaderProgramma.Controls.Add(txt)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.Width = WebControls.Unit.Percentage(5)
        CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
        ' Only the last blank row carries the add button. Every blank row carries a remove button,
        ' which always drops the last row.
        If Contatore = NumeroImpianti Then
          Dim Bottone As New HtmlControls.HtmlInputButton
          Bottone.Attributes.Add("class", "ButtonAdd")
          If Language.ContainsKey("aggiungiimpianto") Then
            Bottone.Attributes.Add("title", Language("aggiungiimpianto"))
          Else
            Bottone.Attributes.Add("title", "aggiungiimpianto")
          End If
          Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=aggiungiimpianto','" & Contenitore & "','POST','windowrilasciaordine');")
          CellHeaderProgramma.Controls.Add(Bottone)
        End If
        Dim Bottone2 As New HtmlControls.HtmlInputButton
        Bottone2.Attributes.Add("class", "ButtonDelete")
        If Language.ContainsKey("rimuoviimpianto") Then
          Bottone2.Attributes.Add("title", Language("rimuoviimpianto"))
        Else
          Bottone2.Attributes.Add("title", "rimuoviimpianto")
        End If
        Bottone2.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=rimuoviimpianto','" & Contenitore & "','POST','windowrilasciaordine');")
        CellHeaderProgramma.Controls.Add(Bottone2)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        TableProgramma.Rows.Add(RowProgramma)
      Next
      ' Empty spacer row across the full table width.
      RowProgramma = New WebControls.TableRow
      CellHeaderProgramma = New WebControls.TableCell
      If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
        CellHeaderProgramma.ColumnSpan = 19
      Else
        CellHeaderProgramma.ColumnSpan = 17
      End If
      CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
      CellHeaderProgramma.Text &= "&nbsp;"
      RowProgramma.Cells.Add(CellHeaderProgramma)
      TableProgramma.Rows.Add(RowProgramma)
      ' The warning row appears only when the caller passes the at_caricoproduzione error.
      If (Errore & "").Trim = "at_caricoproduzione" Then
        RowProgramma = New WebControls.TableRow
        CellHeaderProgramma = New WebControls.TableCell
        CellHeaderProgramma.CssClass = ""
        If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
          CellHeaderProgramma.ColumnSpan = 13
        Else
          CellHeaderProgramma.ColumnSpan = 11
        End If
        Dim UrlCalendario As String = "app=GestioneCalendario"
        UrlCalendario &= "&page=1"
        ' Year, month and day are cut from the string form of the phase's planned start at
        ' positions 0-4, 4-6 and 6-8. This requires an eight-character yyyyMMdd form; a shorter
        ' one throws and the table is not drawn.
        UrlCalendario &= "&anno=" & FasediProduzione.DataInizioPrevista.ToString.Substring(0, 4)
        UrlCalendario &= "&mese=" & FasediProduzione.DataInizioPrevista.ToString.Substring(4, 2)
        UrlCalendario &= "&giorno=" & FasediProduzione.DataInizioPrevista.ToString.Substring(6, 2)
        UrlCalendario &= "&impianto=" & FasediProduzione.CentroDiLavoroPrevisto
        Dim Label As New WebControls.Label
        Label.CssClass = "BoldRedCell"
        If Language.ContainsKey("controllacalendarioprimadirilasciare") Then
          Label.Text = Language("controllacalendarioprimadirilasciare")
        Else
          Label.Text = "controllacalendarioprimadirilasciare"
        End If
        ' Clicking the label or the calendar button opens the calendar application in view mode,
        ' for that day and the planned plant, through CreaScriptCambioTab.
        Label.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlCalendario & "&modalitascheda=visualizza", ""))
        If Language.ContainsKey("at_caricoproduzione") Then
          Label.Text = Language("at_caricoproduzione")
        Else
          Label.Text = "at_caricoproduzione"
        End If
        CellHeaderProgramma.Controls.Add(Label)
        Dim Bottone As New HtmlControls.HtmlInputButton
        Bottone.Attributes.Add("class", "ButtonCalendar")
        Bottone.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlCalendario & "&modalitascheda=visualizza", ""))
        CellHeaderProgramma.Controls.Add(Bottone)
        RowProgramma.Cells.Add(CellHeaderProgramma)
        TableProgramma.Rows.Add(RowProgramma)
      End If
      RowProgramma = New WebControls.TableRow
      CellHeaderProgramma = New WebControls.TableCell
      If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
        CellHeaderProgramma.ColumnSpan = 19
      Else
        CellHeaderProgramma.ColumnSpan = 17
      End If
      CellHeaderProgramma.HorizontalAlign = WebControls.HorizontalAlign.Right
      Dim ButtonConferma As New HtmlControls.HtmlInputButton
      ButtonConferma.ID = "ButtonConferma"
      ButtonConferma.Attributes.Add("class", "ButtonBlue")
      ' After the warning, confirming again adds confermato2=true, so the post can be told apart
      ' from the first confirmation.
      If (Errore & "").Trim = "at_caricoproduzione" Then
        Url &= "&confermato2=true"
      End If
      ' The confirm button is built last, so its Url holds every parameter of every program row
      ' and blank row.
      ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrilasciaordine');DeActivateFunctionKeyList('toolwindowrilasciaordine');AjaxExecute('" & Url & "&confermato=true','" & Contenitore & "','POST','windowrilasciaordine');")
      If Language.ContainsKey("conferma") Then
        ButtonConferma.Value = Language("conferma")
      Else
        ButtonConferma.Value = "conferma"
      End If
      CellHeaderProgramma.Controls.Add(ButtonConferma)
      RowProgramma.Cells.Add(CellHeaderProgramma)
      TableProgramma.Rows.Add(RowProgramma)
      Cell.Controls.Add(TableProgramma)
      Row.Cells.Add(Cell)
      Table.Rows.Add(Row)
      ' The table is attached only here. An exception at any earlier point leaves the programming
      ' table out of the window.
      Window.Controls.Add(Table)
      ' Normal-path close. The Finally block closes the connection only if it is still open, which
      ' covers the exception path.
      Conn.Close()
    Catch ex As Exception
      ' Failures are logged with the current user and not rethrown. The caller receives the window
      ' with whatever was added before the failure.
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If Conn.State <> ConnectionState.Closed Then Conn.Close()
    End Try
  End Sub

#End Region


  
End Class
