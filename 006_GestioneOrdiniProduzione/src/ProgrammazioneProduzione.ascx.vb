' Builds server-side pieces of a production scheduling page. One part renders the suspended
' production orders of one department as a draggable list; another reorders one day's production
' loads; a third shows a window that confirms a scheduling simulation. StampaTabella_OrdiniSospesi
' reads PDPRO00F over ODBC and turns each row into an LI inside one UL. Unless the page is
' read-only, it also adds to this control a hidden field holding the load keys and a jQuery
' sortable script that calls client functions. Element IDs are built from the "repartoprod"
' request value and, in scripts, prefixed with the control's ClientID. All methods read the
' Request, Language and Login members, and each logs any exception through Utility.LogRecord.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region "Metodi di business"

  ''' <summary>
  ''' Returns a two-row outer table: a caption row, then a row holding a four-column header table
  ''' whose second row is one spanning cell with the UL of orders. On any exception it logs and
  ''' returns Nothing, so callers must handle Nothing.
  ''' </summary>
  Private Function StampaTabella_OrdiniSospesi(ByRef DBData As Odbc.OdbcConnection, CodReparto As String) As Table
    Try
      Dim TabellaSuddivisione As New Table
      TabellaSuddivisione.Width = Unit.Percentage(100)
      TabellaSuddivisione.CellPadding = 0
      TabellaSuddivisione.CellSpacing = 0
      Dim RowSuddivisione As New TableRow
      Dim CellSuddivisione As New TableCell
      ' Every label takes its Language entry when the key exists and otherwise falls back to the
      ' literal text; the header cells below repeat this pattern.
      If Language.ContainsKey("ordinisospesi") = True Then
        CellSuddivisione.Text = Language.Item("ordinisospesi")
      Else
        CellSuddivisione.Text = "Ordini sospesi"
      End If
      RowSuddivisione.Cells.Add(CellSuddivisione)
      TabellaSuddivisione.Rows.Add(RowSuddivisione)

      RowSuddivisione = New TableRow
      RowSuddivisione.ID = "RowScad"
      CellSuddivisione = New TableCell
      Dim TableCalendario As New Table
      TableCalendario.Width = Unit.Percentage(100)
      TableCalendario.CssClass = "calendario"
      Dim RowCalendario As New TableRow
      Dim CellCalendario As TableCell = Nothing
      RowCalendario.CssClass = "HeaderRow"
      Dim TH As TableHeaderCell
      TH = New TableHeaderCell
      TH.Width = Unit.Percentage(15)
      If Language.ContainsKey("ordine") Then
        TH.Text = Language.Item("ordine")
      Else
        TH.Text = "ordine"
      End If
      RowCalendario.Cells.Add(TH)
      TH = New TableHeaderCell
      TH.Width = Unit.Percentage(20)
      If Language.ContainsKey("datacons") Then
        TH.Text = Language.Item("datacons")
      Else
        TH.Text = "datacons"
      End If
      If Language.ContainsKey("dataconsegna") Then
        TH.ToolTip = Language.Item("dataconsegna")
      Else
        TH.ToolTip = "dataconsegna"
      End If
      RowCalendario.Cells.Add(TH)
      TH = New TableHeaderCell
      TH.Width = Unit.Percentage(45)
      If Language.ContainsKey("prodotto") Then
        TH.Text = Language.Item("prodotto")
      Else
        TH.Text = "prodotto"
      End If
      RowCalendario.Cells.Add(TH)
      TH = New TableHeaderCell
      TH.Width = Unit.Percentage(20)
      If Language.ContainsKey("qta") Then
        TH.Text = Language.Item("qta")
      Else
        TH.Text = "qta"
      End If
      RowCalendario.Cells.Add(TH)
      TableCalendario.Rows.Add(RowCalendario)
      RowCalendario = New TableRow
      CellCalendario = New TableCell
      ' Spanning all four columns puts the order list under the whole header; each LI carries its
      ' own inner table with the same widths.
      CellCalendario.ColumnSpan = 4
      Dim ListaId As String = ""
      ' ListaChiaviCarico gathers a "PDPRG-PDSQF" key for every order and ends up in the hidden
      ' field. ListaChiaviLi gathers full client IDs only of items whose PDVDB is not blank.
      Dim ListaChiaviCarico As String = ""
      Dim ListaChiaviLi As String = ""
      Dim LI As HtmlControls.HtmlGenericControl = Nothing
      Dim UL As New HtmlControls.HtmlGenericControl("UL")
      UL.Attributes.Add("class", "dragprogprod")
      ' The UL ID comes from the "repartoprod" request value, not from CodReparto; the
      ' CambiaDescUL call in the script rebuilds the same ID.
      UL.ID = Trim(Request.Item("repartoprod")) & "_Sospesi"
      ListaId &= UL.ID & ","
      Dim Tabella As Table = Nothing
      Dim Riga As TableRow = Nothing
      Dim Cella As TableCell = Nothing
      ' A blank or NULL DITTA matches any company. Only rows with a blank or NULL STATO, PDDTP=0,
      ' PDSQF other than 9999 and the requested PDFAM are kept, sorted by PDCOC and then PDORP.
      Dim SQL As String = "SELECT PDPRG,PDNOC,PDORP,PDCOC,PDPAR,PDDEP,PDTOL1,PDORD,PDIMI,PDIME,PDVDB,PDINTM,PDSQF FROM PDPRO00F " & _
                          " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                          " (STATO='' OR STATO IS NULL)"
      SQL &= " AND PDDTP=0 AND PDSQF<>9999"
      SQL &= " AND PDFAM=?"
      SQL &= " ORDER BY PDCOC,PDORP"
      Dim Conta As Integer = 0

      ' ODBC placeholders are positional, so the parameters must be added in the order the "?"
      ' marks appear: DITTA first, then PDFAM.
      Dim Da As New Odbc.OdbcDataAdapter(SQL, DBData)
      Da.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
      Da.SelectCommand.Parameters.AddWithValue("PDFAM", Trim(CodReparto))
      Dim Dt As New DataTable
      Da.Fill(Dt)
      Dim RC As IEnumerator
      RC = Dt.Rows.GetEnumerator()
      Dim DescCarico As String = ""
      While RC.MoveNext
        DescCarico = ""
        LI = New HtmlControls.HtmlGenericControl("LI")
        LI.Attributes.Add("Style", "font-size:10px;text-align:left")
        ' A blank or "0" PDORP means there is no production order, so the label uses "C" plus
        ' PDNOC. For example PDORP "0" and PDNOC 123 give "C123-", while PDORP "45" gives "P45-".
        If (RC.Current("PDORP") & "").trim = "" OrElse (RC.Current("PDORP") & "").trim = "0" Then
          DescCarico = "C" & RC.Current("PDNOC") & "-"
        Else
          DescCarico = "P" & (RC.Current("PDORP") & "").trim & "-"
        End If
        ' PDCOC holds a yyyyMMdd date shown in the server's short date format; if it is not a
        ' valid date, only the separator is kept.
        If Utility.IsDate(RC.Current("PDCOC")) Then
          DescCarico &= System.DateTime.ParseExact(RC.Current("PDCOC"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString() & "-"
        Else
          DescCarico &= "-"
        End If
        DescCarico &= RC.Current("PDPAR") & "-"
        ' The quantity is parsed with the current culture and printed with NumeroDecimali
        ' decimals. For example, with NumeroDecimali 2, 10 becomes "10.00" in an English culture.
        DescCarico &= Decimal.Parse(RC.Current("PDORD")).ToString("N" & NumeroDecimali)
        LI.Attributes.Add("descordine", DescCarico)
        LI.Attributes.Add("prodotto", RC.Current("PDPAR"))
        LI.Attributes.Add("qta", Decimal.Parse(RC.Current("PDORD")).ToString("N" & NumeroDecimali))
        LI.Attributes.Add("impiantiaut", (RC.Current("PDIMI") & "").trim())
        LI.Attributes.Add("impiantiescl", (RC.Current("PDIME") & "").trim())
        ' The "$N" markers in PDTOL1 become line breaks in the tooltip.
        LI.Attributes.Add("title", (RC.Current("PDTOL1") & "").Replace("$N", Environment.NewLine))
        ' The LI ID joins the department, PDPRG and PDSQF; the same "PDPRG-PDSQF" key goes into
        ' ListaChiaviCarico and the chiavecarico parameter, so these three must stay in step.
        LI.ID = Trim(Request.Item("repartoprod")) & "_Carico" & RC.Current("PDPRG") & "-" & RC.Current("PDSQF")
        ListaChiaviCarico &= RC.Current("PDPRG") & "-" & RC.Current("PDSQF") & ","
        Dim ClassEvento As String = ""
        ' PDINTM "S" gives the underlined base class. Colour then follows the first matching case:
        ' PDVDB not blank is red and the item is listed in ListaChiaviLi; PDSQF above zero is
        ' pink; no production order is light blue; everything else is blue.
        If (RC.Current("PDINTM") & "").Trim = "S" Then
          ClassEvento = "eventocorposottolineato"
        Else
          ClassEvento = "eventocorpo"
        End If
        If (RC.Current("PDVDB") & "").trim <> "" Then
          ListaChiaviLi &= Me.ClientID & "_" & LI.ID & ","
          ClassEvento &= " eventorosso "
        Else
          ' The trimmed PDSQF string is compared numerically through Visual Basic's implicit
          ' conversion.
          If (RC.Current("PDSQF") & "").trim > 0 Then
            ClassEvento &= " eventorosa "
          ElseIf (RC.Current("PDORP") & "").trim = "" OrElse (RC.Current("PDORP") & "").trim = "0" Then
            DescCarico = "C" & RC.Current("PDNOC") & "-"
            ClassEvento &= " eventoazzurro "
          Else
            ClassEvento &= " eventoblu "
          End If
        End If

        LI.Attributes.Add("class", ClassEvento)
        ' The double-click request asks for the infoordine action and passes the load key plus the
        ' client IDs of the item and its list, so the response can address them.
        Dim Parametri As String = "app=" & Request.Item("app")
        Parametri &= "&page=" & Request.Item("page")
        Parametri &= "&azione=infoordine"
        Parametri &= "&chiavecarico=" & RC.Current("PDPRG") & "-" & RC.Current("PDSQF")
        Parametri &= "&idli=" & Me.ClientID & "_" & LI.ID
        Parametri &= "&idul=" & Me.ClientID & "_" & UL.ID
        Parametri &= "&provenienza=sospesi"
        GeneraUrl(Parametri, True, True, True)
        LI.Attributes.Add("ondblclick", "AjaxExecute('" & Parametri & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');")

        ' The inner table repeats the 15/20/45/20 percent widths of the header so each order lines
        ' up under its column.
        Tabella = New Table
        Tabella.Width = Unit.Percentage(100)
        Riga = New TableRow
        Cella = New TableCell
        Cella.Attributes.Add("style", "background-color:transparent !important")
        Cella.Width = Unit.Percentage(15)
        If (RC.Current("PDORP") & "").trim = "" OrElse (RC.Current("PDORP") & "").trim = "0" Then
          Cella.Text = "C" & RC.Current("PDNOC")
        Else
          Cella.Text = "P" & (RC.Current("PDORP") & "").trim
        End If
        Riga.Cells.Add(Cella)
        Cella = New TableCell
        Cella.Attributes.Add("style", "background-color:transparent !important")
        Cella.Width = Unit.Percentage(20)

        If Utility.IsDate(RC.Current("PDCOC")) Then
          Cella.Text = System.DateTime.ParseExact(RC.Current("PDCOC"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString() & "        "
        Else
          ' A non-breaking space keeps an empty cell from collapsing.
          Cella.Text = "&nbsp"
        End If
        Cella.HorizontalAlign = HorizontalAlign.Center
        Riga.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Attributes.Add("style", "background-color:transparent !important;padding-left:10px")
        Cella.Width = Unit.Percentage(45)
        Cella.Text = RC.Current("PDPAR")
        Riga.Cells.Add(Cella)
        Cella = New TableCell
        Cella.Attributes.Add("style", "background-color:transparent !important")
        Cella.Width = Unit.Percentage(20)
        ' A zero or negative quantity shows as an empty cell.
        If Decimal.Parse(RC.Current("PDORD")) > 0 Then
          Cella.Text = Decimal.Parse(RC.Current("PDORD")).ToString("N" & NumeroDecimali)
        Else
          Cella.Text = "&nbsp"
        End If
        Cella.HorizontalAlign = HorizontalAlign.Right
        Riga.Cells.Add(Cella)
        Tabella.Rows.Add(Riga)
        LI.Controls.Add(Tabella)
        UL.Controls.Add(LI)
      End While
      CellCalendario.Controls.Add(UL)
      RowCalendario.Cells.Add(CellCalendario)
      TableCalendario.Rows.Add(RowCalendario)
      CellSuddivisione.Controls.Add(TableCalendario)
      RowSuddivisione.Cells.Add(CellSuddivisione)

      TabellaSuddivisione.Rows.Add(RowSuddivisione)
      ' The trailing separator is removed before the key lists go into the hidden field and the
      ' script.
      If ListaChiaviCarico.EndsWith(",") = True Then
        ListaChiaviCarico = ListaChiaviCarico.TrimEnd(New Char() {","c})
      End If
      If ListaChiaviLi.EndsWith(",") = True Then
        ListaChiaviLi = ListaChiaviLi.TrimEnd(New Char() {","c})
      End If
      ' In read mode no hidden field and no drag-and-drop script are emitted, so the list cannot
      ' be reordered.
      If ModalitaScheda <> TelnoVan.TelnoVan.ModalitaScheda.Lettura Then
        'Aggiungo drag&drop alle tabella
        Dim Script As New HtmlControls.HtmlGenericControl("script")
        'SCRIPT DRAG & DROP
        Script.InnerHtml = "" &
          "j(function() {" &
          "j('"
        Dim ListaId2 As String = ""
        Dim ListaHDId As String = ""
        ' The selector starts as "#<ClientID>_<UL ID>," and the trailing comma is stripped below,
        ' before ".sortable" is appended.
        Script.InnerHtml &= "#" & HttpUtility.JavaScriptStringEncode(Me.ClientID & "_" & UL.ID) & ","
        ListaId2 &= Me.ClientID & "_" & UL.ID & ","
        'Gestisco le registrazioni dei codcario precedenti
        Dim HD As New HtmlControls.HtmlInputHidden
        ' The hidden field is named after the UL and holds its comma-separated load keys; its
        ' client ID is passed to SpostaProgrammazioneOrdine together with the list ID.
        HD.ID = "HD_" & UL.ID
        ListaHDId &= Me.ClientID & "_" & HD.ID & ","
        HD.Value = ListaChiaviCarico
        Me.Controls.Add(HD)

        ' This request, for the impiantononvalido action, runs only when the beforeStop check
        ' rejects a drop.
        Dim ScriptControlloImpiantoValido As String = "AjaxExecute('" &
          "app=" & HttpUtility.JavaScriptStringEncode(Request.Item("app"))
        ScriptControlloImpiantoValido &= "&page=" & HttpUtility.JavaScriptStringEncode(Request.Item("page"))
        ScriptControlloImpiantoValido &= "&azione=impiantononvalido"
        ScriptControlloImpiantoValido &= "&informazioni=at_impiantononvalido"
        GeneraUrl(ScriptControlloImpiantoValido, True, True, False)
        ScriptControlloImpiantoValido &= "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
        If Script.InnerHtml.EndsWith(",") Then
          Script.InnerHtml = Script.InnerHtml.Remove(Script.InnerHtml.Length - 1, 1)
        End If
        ' The list is connected to every list with class "dragprogprod". "receive" runs when an
        ' item arrives from another list, "beforeStop" cancels the move when
        ' ControllaValiditaSpostamento returns false, and "stop" runs after every drag.
        Script.InnerHtml &= "" &
          "').sortable({connectWith: '.dragprogprod'," &
          "receive: function (event, ui) {" &
          "SpostaProgrammazioneOrdine(this.id,ui.item.context.id,'" & HttpUtility.JavaScriptStringEncode(ListaId2.TrimEnd(New Char() {","c})) & "','" & HttpUtility.JavaScriptStringEncode(ListaHDId.TrimEnd(New Char() {","c})) & "');" &
          "CambiaDescUL('sospesi',ui.item.context.id,'" & HttpUtility.JavaScriptStringEncode(Me.ClientID & "_" & Trim(Request.Item("repartoprod")) & "_Sospesi") & "','');" &
          "}, beforeStop: function (event, ui) { if(ControllaValiditaSpostamento(j(ui.helper).parent().attr('id'),ui.item.context.id,'" & HttpUtility.JavaScriptStringEncode(ListaChiaviLi) & "')==false){" &
          "j(this).sortable('cancel');" & ScriptControlloImpiantoValido & "}" &
          "}, stop: function (event, ui) {" &
          "SpostaProgrammazioneOrdine(this.id,ui.item.context.id,'" & HttpUtility.JavaScriptStringEncode(ListaId2.TrimEnd(New Char() {","c})) & "','" & HttpUtility.JavaScriptStringEncode(ListaHDId.TrimEnd(New Char() {","c})) & "');" &
          "}" &
          "     })});"
        ' The script and the hidden field are added to this control itself, not to the returned
        ' table.
        Me.Controls.Add(Script)
      End If
      Return TabellaSuddivisione
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Orders loads in three passes that each keep the source order. The first pass takes loads that
  ''' started before the day: it compares the program dates when ChiaveProgramma is above zero and
  ''' the phase dates otherwise. The second takes the remaining loads that end on or before the day,
  ''' and the third takes the rest. For example, [X runs past the day, Y ends that day, Z started
  ''' earlier] becomes [Z, Y, X]. It returns Nothing on error.
  ''' </summary>
  Private Function RiordinaCarichiProdGiorno(ListaCaricoProdOri As ArrayList) As ArrayList
    Try
      Dim ListaCaricoProdRiordinati As New ArrayList
      Dim CI As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione
      For Each I In ListaCaricoProdOri
        CI = I
        If CI.ChiaveProgramma > 0 Then
          If CI.DataInizioProgr < CI.Data Then
            ListaCaricoProdRiordinati.Add(CI)
          End If
        Else
          If CI.DataInizioFase < CI.Data Then
            ListaCaricoProdRiordinati.Add(CI)
          End If
        End If
      Next
      For Each I In ListaCaricoProdOri
        CI = I
        ' Loads already placed by an earlier pass are skipped, so each one is added only once
        ' after the first pass.
        If ListaCaricoProdRiordinati.Contains(CI) = False Then
          If CI.ChiaveProgramma > 0 Then
            If CI.DataFineProgr <= CI.Data Then
              ListaCaricoProdRiordinati.Add(CI)
            End If
          Else
            If CI.DataFineFase <= CI.Data Then
              ListaCaricoProdRiordinati.Add(CI)
            End If
          End If
        End If
      Next
      For Each I In ListaCaricoProdOri
        CI = I
        If ListaCaricoProdRiordinati.Contains(CI) = False Then
          ListaCaricoProdRiordinati.Add(CI)
        End If
      Next
      Return ListaCaricoProdRiordinati
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Adds a question window. Yes posts the current action again with confermato=true plus, for each
  ''' listed plant, the values of seven hidden day fields starting at primogiorno; No and close do
  ''' nothing.
  ''' </summary>
  Private Sub GeneraWindowConfermaSimulazioneProgProd()
    Try
      Dim WQ As New WebWindow.QuestionWindow(Login, "windowconfermasimulazioneprogprod")
      WQ.Width = 300
      WQ.Height = 100
      If Language.ContainsKey("confermasimulazioneprogprod") Then
        WQ.Title = Language("confermasimulazioneprogprod")
      Else
        WQ.Title = "confermasimulazioneprogprod"
      End If
      If Language.ContainsKey("domandaconfermasimulazioneprogprod") Then
        WQ.Message &= Language.Item("domandaconfermasimulazioneprogprod")
      Else
        WQ.Message &= "domandaconfermasimulazioneprogprod"
      End If

      Dim Parametri As String = "app=" & HttpUtility.JavaScriptStringEncode(Request.Item("app"))
      Parametri &= "&page=" & HttpUtility.JavaScriptStringEncode(Request.Item("page"))
      Parametri &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request.Item("azione"))
      Parametri &= "&primogiorno=" & HttpUtility.JavaScriptStringEncode(Trim(Request.Item("primogiorno")))
      Parametri &= "&sospesi=" & HttpUtility.JavaScriptStringEncode(Request.Item("sospesi"))
      ' primogiorno must be in yyyyMMdd form; otherwise ParseExact throws, the error is logged and
      ' no window is added.
      Dim PrimoGiorno As Date = System.DateTime.ParseExact(Trim(Request.Item("primogiorno")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

      ' "listaimpianti" is comma-separated, and empty entries are skipped.
      Dim ListaImpUtilizzati() As String = Trim(Request.Item("listaimpianti")).Split(","c)
      For Each I As String In ListaImpUtilizzati
        If (I & "").Trim() = "" Then Continue For
        ' G from 0 to 6 covers seven consecutive days. For plant IMP1 this yields parameters
        ' IMP1_Data<day> for the first day through the sixth day after it.
        For G As Integer = 0 To 6
          Dim IdCampoData As String = HttpUtility.JavaScriptStringEncode(I & "_Data" & PrimoGiorno.AddDays(G).ToString("yyyyMMdd"))
          ' Each value is a JavaScript concatenation that closes and reopens the quoted string, so
          ' the hidden field "<ClientID>_HD_<ClientID>_<field>" is read in the browser only when
          ' Yes is clicked.
          Parametri &= "&" & IdCampoData & "='+ encodeURIComponent($('" & HttpUtility.JavaScriptStringEncode(Me.ClientID & "_HD_" & Me.ClientID & "_") & IdCampoData & "').value) + '"
        Next
      Next
      GeneraUrl(Parametri, True, True, True)

      WQ.ActionOnYes = "AjaxExecute('" & Parametri & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
      WQ.ActionOnNo = ""
      WQ.OnCloseWindow = ""
      Me.Controls.Add(WQ)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

End Class
