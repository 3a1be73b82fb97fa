' Builds the header table of a production-order window out of ASP.NET web controls. Each field is
' either an input or read-only text, depending on the "azione" request value. For inserisciordine,
' copiaordine and creaordinecambiocodice it creates text boxes, date pickers and search popups.
' These are prefilled first from posted request values, then from the loaded order, then from
' defaults. In the other actions it shows the stored order's values, but only when the order's
' Chiave is positive. The Language, ListaFunzioni, ListaParametri, Login, Utility and
' FunzioniOrdiniProduzione fields must be set before the function runs, and any exception is
' logged and turns the result into Nothing.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWKernel

Partial Public Class OperazioniOrdine
  Inherits System.Web.UI.UserControl

#Region "Variabili"
  ''' <summary>
  ''' Gives the user passed to error logging, plus the company connection string and the company
  ''' parameters (such as MAGAZZINOPRINCIPALE) used for the search popups and the warehouse default.
  ''' </summary>
  Private Login As StrutturaLogin
  ''' <summary>
  ''' Helper used here for date checks, for code-to-description lookups shown in read-only cells,
  ''' and for logging exceptions.
  ''' </summary>
  Private Utility As TelnoVan.TelnoVan
  ''' <summary>
  ''' Translated label text keyed by lowercase identifiers; when a key is absent the label shows the
  ''' key itself, so a missing translation shows up as raw text and never throws.
  ''' </summary>
  Private Language As Dictionary(Of String, String)
  ''' <summary>
  ''' ListaFunzioni holds the production-line authorizations, either as "True"/"False" flags or as
  ''' comma-separated line codes. ListaParametri holds the *_DEFAULT copy flags. Both kinds of flag
  ''' are read with Boolean.Parse, so any value other than a boolean string throws and ends in the
  ''' catch.
  ''' </summary>
  Private ListaFunzioni, ListaParametri As Dictionary(Of String, String)
  ''' <summary>
  ''' Used only to draw the next order number for a new order.
  ''' </summary>
  Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione

#End Region

  ''' <summary>
  ''' Returns a four-column table built from label/value pairs: a title, then number and date,
  ''' product, warehouse and quantity, line and requested delivery date, and an optional job row.
  ''' For copiaordine it also adds a block of copy checkboxes. DBData is used only for read-only
  ''' description lookups. Url is used only in the product popup's change script. On any error it
  ''' returns Nothing, so callers must test the result.
  ''' </summary>
  Private Function GeneraWindowDatiTestataOrdine_Tabella_Body(ByRef DBData As OdbcConnection, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByRef Url As String) As Table
    Try
      Dim TestataTabella As New Table
      TestataTabella.CellSpacing = 0
      TestataTabella.CellPadding = 3
      TestataTabella.CssClass = "WhiteTable"

      '' Prima riga
      Dim TestataRiga As New TableRow
      TestataRiga.CssClass = "HeaderRow"

      Dim TestataCella As New TableHeaderCell
      ' Spans the four columns that the data rows fill with pairs of label cells (20%) and value
      ' cells (30%).
      TestataCella.ColumnSpan = 4
      TestataCella.Width = Unit.Percentage(100)
      ' Every label follows this pattern: translated text when the key exists, otherwise the key
      ' itself.
      If Language.ContainsKey("datitestataordineproduzione") = True Then
        TestataCella.Text = Language.Item("datitestataordineproduzione")
      Else
        TestataCella.Text = "datitestataordineproduzione"
      End If
      TestataRiga.Cells.Add(TestataCella)

      TestataTabella.Rows.Add(TestataRiga)

      '' Seconda riga
      TestataRiga = New TableRow

      Dim Cella As New TableCell
      Cella.Width = Unit.Percentage(20)
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("numeroordine") = True Then
        Cella.Text = Language.Item("numeroordine")
      Else
        Cella.Text = "numeroordine"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.Width = Unit.Percentage(30)
      ' Appending "" turns a missing request value into an empty string, so Trim never sees
      ' Nothing. Only the three creating actions make the number editable. Other actions show it
      ' as text, and the cell stays empty when Chiave is not positive.
      If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" Then
        Dim Input As New TextBox
        Input.ID = "TextNumeroOrdine"
        Input.CssClass = "InputRed"
        Input.Width = Unit.Percentage(90)
        ' A posted number wins, so a rebuilt window keeps what the user typed. Otherwise a fresh
        ' number is drawn from the counter for the current year.
        If (Request.Item("numeroordine") & "").Trim = "" Then
          Dim Numero As String = FunzioniOrdiniProduzione.RecuperaProssimoContatoreNumeroOrdineProduzione(Date.Now.Year)
          If (Numero & "").Trim = "" Then
            ' An empty counter result is treated as an error: the throw reaches the catch, which
            ' logs it and makes the whole table Nothing.
            Throw New Exception("er_RecuperaProssimoContatoreNumeroOrdineProduzione")
          Else
            Input.Text = Numero
          End If
        ElseIf (Request.Item("numeroordine") & "").Trim <> "" Then
          Input.Text = Request.Item("numeroordine") & ""
        End If
        Cella.Controls.Add(Input)
      ElseIf OrdineProduzione.Chiave > 0 Then
        Cella.Text = OrdineProduzione.NumeroOrdine
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.Width = Unit.Percentage(20)
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("dataordine") = True Then
        Cella.Text = Language.Item("dataordine")
      Else
        Cella.Text = "dataordine"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.Width = Unit.Percentage(30)
      If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" Then
        Dim Input As New SelezionaData.SelezionaData(Me.Login, "SelDataOrdine", Me.ClientID & "_Container5", False)
        Input.HighLight = True
        Input.Width = Unit.Percentage(90)
        ' Uses the posted date if Utility.IsDate accepts it. Otherwise it uses today, formatted as
        ' eight digits (year, month, day), the same form the stored DataOrdine is read in below.
        If Utility.IsDate(Request.Item("dataordine")) = True Then
          Input.Parse(Request.Item("dataordine"))
        Else
          Input.Parse(Date.Now.ToString("yyyyMMdd"))
        End If
        Cella.Controls.Add(Input)
      ElseIf OrdineProduzione.Chiave > 0 Then
        ' The stored date must be exactly yyyyMMdd; it is shown as dd/MM/yyyy. A value in any
        ' other form throws, and the whole table becomes Nothing.
        Cella.Text = Date.ParseExact(OrdineProduzione.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
      End If
      TestataRiga.Cells.Add(Cella)

      TestataTabella.Rows.Add(TestataRiga)

      '' Terza riga
      TestataRiga = New TableRow

      Cella = New TableCell
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("prodotto") = True Then
        Cella.Text = Language.Item("prodotto")
      Else
        Cella.Text = "prodotto"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.ColumnSpan = 3
      If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" Then
        Dim Input As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
        Input.HighLight = True
        Input.Width = Unit.Percentage(90)
        ' The posted product comes first. Otherwise the stored product is used, except for a
        ' code-change order, and only when the request has no "prodotto" key at all: a posted
        ' empty value leaves the field blank.
        If (Request.Item("prodotto") & "").Trim <> "" Then
          Input.Value = Request.Item("prodotto")
        ElseIf (Request.Item("azione") & "").Trim <> "creaordinecambiocodice" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.CodiceProdotto <> "" AndAlso Request.Item("prodotto") Is Nothing Then
          Input.Value = OrdineProduzione.CodiceProdotto
        End If
        Cella.Controls.Add(Input)

        ' When copying, a product change posts the window back to Url into container2 so the
        ' copy options below are rebuilt. Url goes as it is into its single-quoted literal, where
        ' its fragments run; the container is JS-encoded.
        If (Request.Item("azione") & "").Trim = "copiaordine" Then
          '' Operazione specifica anzichè cancellare il documento
          Input.OnChangeValue = "DeActivateActionKeyList('windowdatitestataordine');" +
                                "DeActivateFunctionKeyList('toolwindowdatitestataordine');" +
                                "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "") & "','POST','windowdatitestataordine');"
        End If
      ElseIf OrdineProduzione.Chiave > 0 Then
        ' Read-only form shows the code and the description already loaded on the order, with no
        ' database lookup.
        Cella.Text = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd
      End If
      TestataRiga.Cells.Add(Cella)

      TestataTabella.Rows.Add(TestataRiga)

      '' Quarta riga
      TestataRiga = New TableRow

      Cella = New TableCell
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("magazzino") = True Then
        Cella.Text = Language.Item("magazzino")
      Else
        Cella.Text = "magazzino"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      ' Besides the creating actions, the warehouse stays editable whenever the order's
      ' QuantitaVersata is 0.
      If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse OrdineProduzione.QuantitaVersata = 0 OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" Then
        Dim Input As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaMagazzino", "an_magazzini", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
        Input.HighLight = True
        Input.Width = Unit.Percentage(90)
        ' Prefill order: the posted value, then the stored warehouse, then the MAGAZZINOPRINCIPALE
        ' company parameter if it is present and not blank; otherwise the popup starts empty.
        If (Request.Item("magazzino") & "").Trim <> "" Then
          Input.Value = Request.Item("magazzino")
        ElseIf (OrdineProduzione.Magazzino & "").Trim <> "" Then
          Input.Value = OrdineProduzione.Magazzino
        ElseIf Me.Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso ((Me.Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").trim <> "") Then
          Input.Value = CStr(Me.Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE"))
        End If
        Cella.Controls.Add(Input)
      ElseIf OrdineProduzione.Chiave > 0 Then
        ' Read-only form shows "code - description", with the description looked up in
        ' an_magazzini by matching CODICE and returning DESCRIZIONE.
        Cella.Text = OrdineProduzione.Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", OrdineProduzione.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("quantita") = True Then
        Cella.Text = Language.Item("quantita")
      Else
        Cella.Text = "quantita"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      ' The quantity box is built in every action, so quantity is always editable; the onkeyup
      ' script checks the typed text as a decimal.
      Dim Input2 As New TextBox
      Input2.ID = "TextQuantita"
      Input2.CssClass = "InputRedRight"
      Input2.Width = Unit.Pixel(100)
      Input2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
      ' A posted quantity is shown as typed. With no posted value, a code-change order starts
      ' empty and an existing order shows its stored quantity.
      If (Request.Item("quantita") & "").Trim <> "" Then
        Input2.Text = Request.Item("quantita")
      ElseIf (Request.Item("azione") & "").Trim <> "creaordinecambiocodice" AndAlso OrdineProduzione.Chiave > 0 Then
        ' The stored quantity is shown as it is, fractional part included: 12.4 shows as 12.4,
        ' 100 as 100. A copy, whose checks take whole numbers only, still shows it rounded.
        Input2.Text = If((Request.Item("azione") & "").Trim = "copiaordine", CStr(Math.Round(OrdineProduzione.Quantita, 0)), OrdineProduzione.Quantita.ToString("0.######"))
      End If
      Cella.Controls.Add(Input2)
      TestataRiga.Cells.Add(Cella)

      TestataTabella.Rows.Add(TestataRiga)

      '' Quinta riga
      TestataRiga = New TableRow

      Cella = New TableCell
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("lineaproduzione") = True Then
        Cella.Text = Language.Item("lineaproduzione")
      Else
        Cella.Text = "lineaproduzione"
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      ' Besides the creating actions, the line stays editable in modificaordine for an existing
      ' order whose QuantitaProdotta is still 0. Once anything has been produced, the line is
      ' read-only.
      If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" OrElse ((Request.Item("azione") & "").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0) Then
        Dim Input As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaLineaProduzione", "an_prz_linee", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
        Input.HighLight = True
        Input.Width = Unit.Percentage(90)
        ''imposto la  condizione di ricerca
        If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") = True AndAlso Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATETUTTE")) = True Then
          Input.Filter &= "TIPOLINEA='P' "
        ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") = True AndAlso Boolean.Parse(ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZATUTTE")) = True Then
          Input.Filter &= "TIPOLINEA='P' "
        ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") = True Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") = True Then
          ' Joins the two authorized lists. For example, LINEEAUTORIZZATE "L1,L2" with
          ' LINEEAUTORIZZATEVISUALIZZA "L3" gives "L1,L2,L3", and the filter becomes CODICE
          ' IN('L1','L2','L3'). If both keys are present but empty, the filter becomes CODICE
          ' IN('').
          Dim Filtro As String = ""
          If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") = True AndAlso ListaFunzioni.Item("LINEEAUTORIZZATE") <> "" Then
            Filtro &= ListaFunzioni.Item("LINEEAUTORIZZATE")
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") = True AndAlso ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
              Filtro &= "," & ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA")
            End If
          ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") = True AndAlso ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
            Filtro &= ListaFunzioni.Item("LINEEAUTORIZZATEVISUALIZZA")
          End If
          Input.Filter = "CODICE IN('" & Filtro.Replace(",", "','") & "')"
        Else
          ' With no authorization key at all, the filter only matches production lines whose
          ' CODICE is empty.
          Input.Filter = "CODICE=''"
          Input.Filter &= " AND TIPOLINEA='P' "
        End If
        ' The posted line comes first. Otherwise copies, code-change orders and editable existing
        ' orders take the stored line; a new order starts empty.
        If (Request.Item("lineaproduzione") & "").Trim <> "" Then
          Input.Value = Request.Item("lineaproduzione")
        ElseIf (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" OrElse ((Request.Item("azione") & "").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0) Then
          Input.Value = OrdineProduzione.LineaProduzione
        End If
        Cella.Controls.Add(Input)
      ElseIf OrdineProduzione.Chiave > 0 Then
        Cella.Text = OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
      End If
      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      Cella.CssClass = "BlueCell"
      If Language.ContainsKey("dtconsegnarichiesta") = True Then
        Cella.Text = Language.Item("dtconsegnarichiesta")
      Else
        Cella.Text = "dtconsegnarichiesta"
      End If
      ' The cell shows a short label and carries the full wording as its tooltip.
      If Language.ContainsKey("dataconsegnarichiesta") = True Then
        Cella.ToolTip = Language.Item("dataconsegnarichiesta")
      Else
        Cella.ToolTip = "dataconsegnarichiesta"
      End If

      TestataRiga.Cells.Add(Cella)

      Cella = New TableCell
      ' The requested delivery date picker is built in every action, so this date is always
      ' editable.
      Dim Input0 As New SelezionaData.SelezionaData(Me.Login, "SelDataConsegnaRichiesta", Me.ClientID & "_Container5", False)
      Input0.HighLight = True
      Input0.Width = Unit.Percentage(90)
      ' CStr of a missing value plus "" gives an empty string, which IsDate rejects. In that case
      ' the stored date is considered next.
      If Utility.IsDate(CStr(Request.Item("dataconsegnarichiesta")) & "") = True Then
        Input0.Parse(Request.Item("dataconsegnarichiesta"))
      ElseIf Utility.IsDate(OrdineProduzione.DataConsegnaRichiesta) = True AndAlso (Request.Item("azione") & "").Trim <> "copiaordine" AndAlso (Request.Item("azione") & "").Trim <> "creaordinecambiocodice" Then
        Input0.Parse(OrdineProduzione.DataConsegnaRichiesta)
      End If
      Cella.Controls.Add(Input0)
      TestataRiga.Cells.Add(Cella)

      TestataTabella.Rows.Add(TestataRiga)

      '' Sesta riga COMMESSA
      If MOSTRA_COMMESSA = True Then
        TestataRiga = New TableRow

        Cella = New TableCell
        Cella.CssClass = "BlueCell"
        If Language.ContainsKey("commessa") = True Then
          Cella.Text = Language.Item("commessa")
        Else
          Cella.Text = "commessa"
        End If
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        ' Same editability rule as the production line. The popup is switched off when the request
        ' carries a chiavecomponente value.
        If (Request.Item("azione") & "").Trim = "inserisciordine" OrElse (Request.Item("azione") & "").Trim = "copiaordine" OrElse (Request.Item("azione") & "").Trim = "creaordinecambiocodice" OrElse ((Request.Item("azione") & "").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0) Then
          Dim Input As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCommessa", "dt_commes", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
          Input.Width = Unit.Percentage(90)
          If (Request.Item("chiavecomponente") & "").Trim <> "" Then
            Input.Enable = False
          End If
          If (Request.Item("commessa") & "").Trim <> "" Then
            Input.Value = Request.Item("commessa")
          ElseIf (Request.Item("azione") & "").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0 OrElse (Request.Item("azione") & "").Trim = "copiaordine" Then
            Input.Value = OrdineProduzione.CodiceCommessa
          End If
          Cella.Controls.Add(Input)
        ElseIf OrdineProduzione.Chiave > 0 Then
          ' In read-only form an order without a job leaves the cell empty and skips the
          ' description lookup.
          If (OrdineProduzione.CodiceCommessa & "").Trim <> "" Then
            Cella.Text = OrdineProduzione.CodiceCommessa & " - " & Utility.GetCodeValue(DBData, "dt_commes", OrdineProduzione.CodiceCommessa, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
          End If
        End If
        TestataRiga.Cells.Add(Cella)

        ' The two blank cells keep this row at four columns like the others.
        Cella = New TableCell
        Cella.CssClass = "BlueCell"
        Cella.Text = "&nbsp;"
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Text = "&nbsp;"
        TestataRiga.Cells.Add(Cella)

        TestataTabella.Rows.Add(TestataRiga)
      End If


      '' Settima riga BLANK FILLER
      If (Request.Item("azione") & "").Trim = "copiaordine" Then
        TestataRiga = New TableRow

        Cella = New TableCell
        Cella.ColumnSpan = 4
        Cella.Text = "&nbsp;"
        TestataRiga.Cells.Add(Cella)

        TestataTabella.Rows.Add(TestataRiga)

        '' Ottava riga

        TestataRiga = New TableRow
        TestataRiga.CssClass = "HeaderRow"

        TestataCella = New TableHeaderCell
        TestataCella.ColumnSpan = 4
        TestataCella.Width = Unit.Percentage(100)
        If Language.ContainsKey("testofiltricopia") = True Then
          TestataCella.Text = Language.Item("testofiltricopia")
        Else
          TestataCella.Text = "testofiltricopia"
        End If
        TestataRiga.Cells.Add(TestataCella)

        TestataTabella.Rows.Add(TestataRiga)

        '' Nona riga
        TestataRiga = New TableRow

        Cella = New TableCell
        Dim Check As New CheckBox
        Check.ID = "CheckCopiaImb"
        ' Each copy checkbox uses the posted value first, parsed with Boolean.Parse, so only
        ' "True"/"False" in any letter case is accepted and anything else ends in the catch.
        ' Otherwise it uses its *_DEFAULT parameter. With neither, it stays unchecked.
        If (Request.Item("copiaimballi") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copiaimballi"))
        ElseIf ListaParametri.ContainsKey("COPIAIMBALLI_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIAIMBALLI_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        ' The label beside each checkbox repeats its text as a tooltip.
        Dim imp As New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copiaimballi") = True, Language.Item("copiaimballi"), "copiaimballi")
        imp.ToolTip = If(Language.ContainsKey("copiaimballi") = True, Language.Item("copiaimballi"), "copiaimballi")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Check = New CheckBox
        Check.ID = "CheckCopiaNote"
        If (Request.Item("copianote") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copianote"))
        ElseIf ListaParametri.ContainsKey("COPIANOTE_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIANOTE_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        imp = New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copianote") = True, Language.Item("copianote"), "copianote")
        imp.ToolTip = If(Language.ContainsKey("copianote") = True, Language.Item("copianote"), "copianote")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Check = New CheckBox
        Check.ID = "CheckCopiaAllegati"
        If (Request.Item("copiaallegati") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copiaallegati"))
        ElseIf ListaParametri.ContainsKey("COPIAALLEGATI_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIAALLEGATI_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        imp = New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copiaallegati") = True, Language.Item("copiaallegati"), "copiaallegati")
        imp.ToolTip = If(Language.ContainsKey("copiaallegati") = True, Language.Item("copiaallegati"), "copiaallegati")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Check = New CheckBox
        Check.ID = "CheckCopiaRef"
        ' When a posted product differs from the stored one, this checkbox is disabled and left
        ' unchecked, because the posted flag and default are never read. For example, stored
        ' "A100" with posted "B200" disables it, while posted "A100" or no "prodotto" key follows
        ' the normal rules. Only the posted side is trimmed before comparing.
        If OrdineProduzione.CodiceProdotto <> (Request.Item("prodotto") & "").Trim AndAlso Request.Item("prodotto") IsNot Nothing Then
          '' Se modificato il prodotto
          Check.Enabled = False
        ElseIf (Request.Item("copiareferenza") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copiareferenza"))
        ElseIf ListaParametri.ContainsKey("COPIAREFERENZA_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIAREFERENZA_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        imp = New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copiareferenza") = True, Language.Item("copiareferenza"), "copiareferenza")
        imp.ToolTip = If(Language.ContainsKey("copiareferenza") = True, Language.Item("copiareferenza"), "copiareferenza")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)

        TestataTabella.Rows.Add(TestataRiga)

        '' Decima riga
        TestataRiga = New TableRow

        Cella = New TableCell
        Check = New CheckBox
        Check.ID = "CheckCopiaDistinta"
        ' Same product-change rule as the reference checkbox.
        If OrdineProduzione.CodiceProdotto <> (Request.Item("prodotto") & "").Trim AndAlso Request.Item("prodotto") IsNot Nothing Then
          '' Se modificato il prodotto
          Check.Enabled = False
        ElseIf (Request.Item("copiadistinta") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copiadistinta"))
        ElseIf ListaParametri.ContainsKey("COPIADISTINTA_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIADISTINTA_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        imp = New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copiadistinta") = True, Language.Item("copiadistinta"), "copiadistinta")
        imp.ToolTip = If(Language.ContainsKey("copiadistinta") = True, Language.Item("copiadistinta"), "copiadistinta")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Check = New CheckBox
        Check.ID = "CheckCopiaFasi"
        ' Same product-change rule as the reference checkbox.
        If OrdineProduzione.CodiceProdotto <> (Request.Item("prodotto") & "").Trim AndAlso Request.Item("prodotto") IsNot Nothing Then
          '' Se modificato il prodotto
          Check.Enabled = False
        ElseIf (Request.Item("copiafasi") & "").Trim <> "" Then
          Check.Checked = Boolean.Parse(Request.Item("copiafasi"))
        ElseIf ListaParametri.ContainsKey("COPIAFASI_DEFAULT") = True AndAlso Boolean.Parse(ListaParametri.Item("COPIAFASI_DEFAULT")) = True Then
          Check.Checked = True
        End If
        Cella.Controls.Add(Check)
        imp = New Label
        imp.CssClass = "BlueCell"
        imp.Text = If(Language.ContainsKey("copiafasi") = True, Language.Item("copiafasi"), "copiafasi")
        imp.ToolTip = If(Language.ContainsKey("copiafasi") = True, Language.Item("copiafasi"), "copiafasi")
        Cella.Controls.Add(imp)
        TestataRiga.Cells.Add(Cella)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Text = "&nbsp;"
        TestataRiga.Cells.Add(Cella)
        TestataRiga.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Text = "&nbsp;"
        TestataRiga.Cells.Add(Cella)

        TestataTabella.Rows.Add(TestataRiga)
      End If

      Return TestataTabella
    Catch ex As Exception
      ' The error is logged with the current user, and Nothing tells the caller that no table was
      ' built.
      Me.Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

End Class
