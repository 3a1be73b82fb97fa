' Builds the packaging grid body with its per-row action cells, and the attachments section of the
' production-order card. StampaTabellaImballi_Dati turns each packaging record into a row coloured
' by its shortage record. It then calls StampaTabellaImballi_Dati_CascadeMenu to append the final
' cell, passing whether the order still has no versamenti. StampaTabella_Allegati opens its own
' connection, adds the attachment toolbar and search filters, and lists the attachments that pass
' the filters as document blocks. It then binds Enter to the search button.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports ControlliGrafici.KeyboardManager
Imports UIRenderer
Imports GestioneOrdiniProduzione.FunzioniCondivise

Partial Public Class SchedaOrdine
  Inherits System.Web.UI.UserControl

#Region " Variabili "
#Region  "Parametri"
#End Region

#Region "WorkNet"
#End Region

#Region "Strutture Dati"
#End Region
#End Region

  ''' <summary>
  ''' Returns the body table, or Nothing after a logged exception. It closes DBData on success and
  ''' again in Finally, so the caller's connection is closed afterwards. GruppoChiuso is True when
  ''' the order has no versamenti; it enables the checkboxes and, through the cascade menu, the
  ''' per-row edit and delete actions. The shortage record is read before the row is built because
  ''' it drives the row colour and three of the cells.
  ''' </summary>
  Private Function StampaTabellaImballi_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal ListaImablli As ArrayList) As Table

    Try

      Dim TableImballo As New Table
      TableImballo.CssClass = "CoolGridSmall"
      TableImballo.ID = "TableImballi"
      TableImballo.Width = Unit.Percentage(100)
      TableImballo.CellPadding = 3
      TableImballo.CellSpacing = 0

      Dim GruppoChiuso As Boolean = False
      Dim VersamentiOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaVersamentiDaOrdine(DBData, Ordine.Chiave)
      If VersamentiOrdine Is Nothing Then Throw New Exception("er_RecuperaVersamentiDaOrdine_" & Ordine.Chiave)
      ' For example, an order with two versamenti gets GruppoChiuso False, so its rows show
      ' neither checkboxes nor action buttons.
      If VersamentiOrdine.Count = 0 Then GruppoChiuso = True

      Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)

      Dim RecordMancante As PWKernel.FunzioniLogistica.Mancante = Nothing

      For Each Elementi As Object In ListaImablli

        ' Each element must be an ImballoOrdine; anything else makes CType throw and the whole
        ' table is lost.
        Dim Imballo As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine = CType(Elementi, PWKernel.FunzioniOrdiniProduzione.ImballoOrdine)
        Dim Row As New TableRow

        RecordMancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TipoOrdine.OrdineProduzione, Imballo.Chiave, PWKernel.FunzioniLogistica.TipoComponenteImpegno.Imballo, 0, Imballo.ChiaveOrdine)

        ' Order-level shortage outranks weekly shortage. With 3 missing on the order and 5 in the
        ' week the row is red; with 0 and 5 it is yellow.
        If RecordMancante.QuantitaMancanteSuOrdine > 0 Then
          Row.CssClass = "RedRow"
        ElseIf RecordMancante.QuantitaMancanteSettimana > 0 Then
          Row.CssClass = "YellowRow"
        End If

        Dim InfoProdotto As New PWKernel.FunzioniProdotti.Prodotto

        ' A row either names a concrete component, shown as a 2% spacer plus a linked cell, or
        ' only a packaging group, shown as one cell spanning both columns. Both layouts take the
        ' same total width: 2+56 against 58 with the flags on, and 2+58 against 60 without.
        If Not (Imballo.CodiceComponente & "").Trim = "" Then

          InfoProdotto = FunzioniProdotti.PrelevaProdotto(DBData, Imballo.CodiceComponente, False, False)
          ' A component code that the product lookup does not resolve aborts the whole table.
          If (InfoProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

          'Componente imballo
          Dim ColComponente As New TableCell
          ColComponente.Width = Unit.Percentage(2)
          ColComponente.Text = ""
          Row.Cells.Add(ColComponente)

          ColComponente = New TableCell
          ColComponente.CssClass = "textTruncate LinkCell"
          ColComponente.Width = Unit.Percentage(If(ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")), 56, 58))
          ColComponente.Text = Imballo.CodiceComponente & " - " & InfoProdotto.Descrizione & ""
          ColComponente.ToolTip = ColComponente.Text
          ' Double-click runs the script Utility.CreaScriptCambioTab builds for the product page
          ' in view mode, keyed by the component code.
          ColComponente.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & Imballo.CodiceComponente & "&modalitascheda=visualizza", ""))
          Row.Cells.Add(ColComponente)

        Else

          ' This is set after the shortage colour, so group-only rows are orange whatever their
          ' shortage.
          Row.CssClass = "OrangeRow"

          Dim GruppoImballi As PWKernel.FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, Imballo.CodiceGruppoImballi)
          If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

          'Gruppo imballi
          Dim ColComponente As New TableCell
          ColComponente.CssClass = "textTruncate"
          ColComponente.Width = Unit.Percentage(If(ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")), 58, 60))
          ColComponente.ColumnSpan = 2
          ColComponente.Text = Imballo.CodiceGruppoImballi & " - " & GruppoImballi.Descrizione
          ColComponente.ToolTip = ColComponente.Text

          Row.Cells.Add(ColComponente)

        End If

        Dim Cell As New TableCell
        Cell.Width = Unit.Percentage(6)
        Cell.HorizontalAlign = HorizontalAlign.Right
        Cell.Text = Imballo.CapacitaImballo.ToString("N4")
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(2)
        Cell.HorizontalAlign = HorizontalAlign.Center
        ' Group rows have no product, so the unit column shows "NR" instead of a unit of measure.
        If (Imballo.CodiceComponente & "").Trim = "" Then
          Cell.Text = "NR"
        Else
          Cell.Text = (InfoProdotto.UnitaMisura & "")
        End If
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(6)
        Cell.HorizontalAlign = HorizontalAlign.Right
        ' A zero quantity leaves the cell blank instead of printing 0; NumeroDecimali sets the
        ' digits shown.
        If Imballo.QuantitaImballi > 0 Then
          Cell.Text = Decimal.Parse(Imballo.QuantitaImballi).ToString("N" & NumeroDecimali)
        End If
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(6)
        Cell.HorizontalAlign = HorizontalAlign.Right
        If CDec(Decimal.Parse(Imballo.QuantitaUtilizzata)) > 0 Then
          Cell.Text = Decimal.Parse(Imballo.QuantitaUtilizzata).ToString("N" & NumeroDecimali)
        End If
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(6)
        Cell.HorizontalAlign = HorizontalAlign.Right
        ' The shortage prints only when a shortage record exists (Chiave > 0). The tooltip appears
        ' whenever the weekly shortage is positive and reports both figures. For example, 0 on the
        ' order and 5 in the week gives an empty cell whose tooltip lists both values at two
        ' decimals.
        If RecordMancante.Chiave > 0 AndAlso RecordMancante.QuantitaMancanteSuOrdine > 0 Then
          Cell.Text = RecordMancante.QuantitaMancanteSuOrdine.ToString("N2")
        End If

        If RecordMancante.QuantitaMancanteSettimana > 0 Then
          Dim TootlTipText As String = "Mancante sull'ordine " & RecordMancante.QuantitaMancanteSuOrdine.ToString("N2")
          TootlTipText &= Environment.NewLine & "Mancante sulla settimana " & RecordMancante.QuantitaMancanteSettimana.ToString("N2")
          Cell.ToolTip = TootlTipText
        End If

        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(2)
        Cell.HorizontalAlign = HorizontalAlign.Center
        If RecordMancante.Chiave > 0 Then
          Cell.Text = RecordMancante.TipoLineaApprovvigionamento
          ' Only codes T and P get a title; any other code is shown without one.
          Select Case RecordMancante.TipoLineaApprovvigionamento
            Case "T"
              Cell.Attributes.Add("title", "Terzista")
            Case "P"
              Cell.Attributes.Add("title", "Produzione interna")
          End Select
        End If
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(8)
        If RecordMancante.Chiave > 0 Then Cell.Text = RecordMancante.LineaApprovvigionamento
        Row.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(2)
        Cell.HorizontalAlign = HorizontalAlign.Center

        If Imballo.Saldato Then
          Dim DIVsaldato As New HtmlGenericControl("DIV")
          DIVsaldato.Attributes.Add("class", "ButtonTick")
          Cell.Controls.Add(DIVsaldato)
        End If

        Row.Cells.Add(Cell)

        ' This column exists only with the flags on, matching the extra header cell. The checkbox
        ' inside it appears only in Inserimento mode, when the order has no versamenti, and on
        ' component rows, so group rows are removed only through their own row button.
        If ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")) Then
          Cell = New TableCell
          Cell.Width = Unit.Percentage(2)
          Cell.HorizontalAlign = HorizontalAlign.Center

          If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
            If GruppoChiuso Then

              If Not (Imballo.CodiceComponente & "").Trim = "" Then
                Dim Check As New HtmlInputCheckBox

                ' The key stored in the "checkimballo" attribute is what the toolbar's
                ' CheckedDataToString call reads to build the chiaviimballi list for the bulk
                ' delete.
                Check.ID = "Check_" & Imballo.Chiave
                Check.Attributes.Add("Group", "checkimballo")
                Check.Attributes.Add("checkimballo", Imballo.Chiave)
                Check.Checked = False

                Cell.Controls.Add(Check)
              End If

            End If
          End If

          Row.Cells.Add(Cell)
        End If

        ' The action cell is appended to every row, empty or not, so each row fills the column the
        ' header's last 2% cell reserves.
        StampaTabellaImballi_Dati_CascadeMenu(DBData, Row, Imballo, GruppoChiuso)

        TableImballo.Rows.Add(Row)
      Next

      DBData.Close()

      Return TableImballo
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    Finally
      ' State converts to a nonzero Boolean, so any state other than Closed triggers the close.
      If DBData.State Then DBData.Close()
    End Try

  End Function

  ''' <summary>
  ''' Appends the action cell to Row. Actions are offered only in Inserimento mode, on an order that
  ''' is not Archiviato, with the GESTIONEIMBALLI flags on and ModificaImballo True; otherwise the
  ''' cell stays empty. Component rows get a button that opens a cascade menu with edit and delete
  ''' entries for the row key. Group rows get a single delete button that carries ChiaveImballo
  ''' instead of the row key.
  ''' </summary>
  Private Sub StampaTabellaImballi_Dati_CascadeMenu(ByRef DBData As Odbc.OdbcConnection, ByRef Row As TableRow, ByRef ObjComponenteImballo As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine, ByVal ModificaImballo As Boolean)

    Try

      Dim CellCascadeMenu As New TableCell
      CellCascadeMenu.Width = Unit.Percentage(2)

      If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
        If Not Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Archiviato Then
          ' The If operator yields ModificaImballo only when both flags are on, so a disabled
          ' feature hides the actions even for orders without versamenti.
          If If(ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")), ModificaImballo, False) Then
            If Not (ObjComponenteImballo.CodiceComponente & "").Trim = "" Then
              Dim ButtonMenu As New HtmlInputButton
              ButtonMenu.ID = "ButtonMenu_" & ObjComponenteImballo.Chiave
              ButtonMenu.Attributes.Add("class", "ButtonDownload")

              Dim TooTip As String = ""
              ' The menu is added to the control itself, not to the cell. LinkToControl ties it to
              ' the row button for the left mouse button.
              Dim MenuCascata As New ControlliGrafici.CascadeMenu(Login, "Menu_" & ObjComponenteImballo.Chiave, Me.ClientID, True, False, "azione", 0)

              '****************Modifica

              Dim Url As String = "app=" & TestoScript(Request("app"))
              Url = Url & "&page=" & 2
              Url = Url & "&azione=" & "modificacomponenteimballo"
              Url = Url & "&chiavecomponente=" & ObjComponenteImballo.Chiave
              GeneraUrl(Url, True, True, True, True)

              If Language.ContainsKey("modificaimballo") Then
                TooTip = Language("modificaimballo")
              Else
                TooTip = "modificaimballo"
              End If

              MenuCascata.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonModify", TooTip, ControlliGrafici.CascadeMenu.Direzione.Destra)

              '****************Elimina
              Url = "app=" & TestoScript(Request("app"))
              Url = Url & "&page=" & 2
              Url = Url & "&azione=" & "eliminacomponenteimballo"
              Url = Url & "&chiavecomponente=" & ObjComponenteImballo.Chiave
              GeneraUrl(Url, True, True, True, False)

              If Language.ContainsKey("eliminaimballo") Then
                TooTip = Language("eliminaimballo")
              Else
                TooTip = "eliminaimballo"
              End If

              MenuCascata.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonDelete", TooTip, ControlliGrafici.CascadeMenu.Direzione.Destra)

              MenuCascata.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)

              CellCascadeMenu.Controls.Add(ButtonMenu)
              Me.Controls.Add(MenuCascata)

            Else

              Dim ButtonMenu As New HtmlInputButton

              ButtonMenu.ID = "ButtonCercaR_" & ObjComponenteImballo.Chiave
              ButtonMenu.Attributes.Add("Class", "ButtonDelete")
              Dim Url As String = "app=" & TestoScript(Request("app"))
              Url = Url & "&page=" & 2
              Url = Url & "&azione=" & "eliminagruppoimballo"
              Url = Url & "&chiaveimballo=" & ObjComponenteImballo.ChiaveImballo
              GeneraUrl(Url, True, True, True, False)

              ButtonMenu.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');")
              CellCascadeMenu.Controls.Add(ButtonMenu)

            End If
          End If
        End If
      End If
      'visualizzazione
      Row.Cells.Add(CellCascadeMenu)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub

  ''' <summary>
  ''' Escapes a value for use inside a JavaScript string literal, such as the single-quoted
  ''' arguments passed to AjaxExecute.
  ''' </summary>
  Private Shared Function TestoScript(ByVal Valore As String) As String
    Return System.Web.HttpUtility.JavaScriptStringEncode(Valore)
  End Function

#Region "Allegati"
  ''' <summary>
  ''' Renders the attachments section in order: toolbar, search filters, one cell holding a document
  ''' block per attachment that passes the request filters, then the keyboard manager. Management
  ''' requires GESTISCIALLEGATI to be present and True as a parameter, and non-empty and True as a
  ''' function. Otherwise GestioneAllegati stays False, which hides the add button and is passed on
  ''' to BloccoDocumento.
  ''' </summary>
  Private Sub StampaTabella_Allegati()
    Dim DBData As New Odbc.OdbcConnection

    Try

      DBData.ConnectionString = Login.DBAziendaString
      DBData.Open()

      Dim GestioneAllegati As Boolean = False
      If ListaParametri.ContainsKey("GESTISCIALLEGATI") AndAlso Boolean.Parse(If(ListaParametri("GESTISCIALLEGATI"), "")) AndAlso If(ListaFunzioni("GESTISCIALLEGATI"), "") <> "" Then GestioneAllegati = Boolean.Parse(If(ListaFunzioni("GESTISCIALLEGATI"), ""))

      If GestioneAllegati Then
        GestioneAllegati = True
      End If

      StampaTabella_Allegati_ToolBar(GestioneAllegati)

      StampaTabella_Allegati_Filtri()

      Dim TableDati As New Table
      TableDati.Width = Unit.Percentage(100)
      TableDati.CssClass = "PadTable"
      Dim RowDatiCommessa As New TableRow

      Dim Cell As New TableCell
      Cell.CssClass = "PadCell"

      Dim LibreriaDocumenti As New UIRenderer.BloccoDocumento(Login, Me.ClientID, ModalitaScheda, Language, GestioneAllegati, False, False)

      ' Document properties are loaded before filtering because FiltraDocumento receives the
      ' document together with the three filter values from the request.
      For Each Elementi As Object In FunzioniOrdiniProduzione.RecuperaAllegati(DBData, Ordine.Chiave, Nothing)
        Dim ObjAllegato As PWKernel.FunzioniOrdiniProduzione.AllegatoOrdine = CType(Elementi, PWKernel.FunzioniOrdiniProduzione.AllegatoOrdine)
        Dim ObjDocumento As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBData, ObjAllegato.CodiceDocumento)

        If LibreriaDocumenti.FiltraDocumento(ObjDocumento, (Request("findnumerodoc") & "").Trim, (Request("finddescrizionedoc") & "").Trim, (Request("findtipodoc") & "").Trim) Then

          ' Three scripts are built per document. Edit also carries the document's date, number,
          ' description and type. Delete is keyed by attachment and document code, and view by
          ' attachment only.
          Dim Url As String = "app=" & TestoScript(Request("app"))
          Url = Url & "&page=" & 2
          Url = Url & "&azione=" & "modificaallegato"
          Url = Url & "&chiaveallegato=" & ObjAllegato.Chiave
          Url = Url & "&chiavedocumento=" & ObjDocumento.Codice
          Url = Url & "&datadocumento=" & ObjDocumento.Data
          Url = Url & "&numero=" & ObjDocumento.Numero
          Url = Url & "&descrizione=" & ObjDocumento.Descrizione
          Url = Url & "&tipodocumento=" & ObjDocumento.TipoDocumento
          GeneraUrl(Url, True, True, True, True)
          Dim ScriptUrlEdit As String = "AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');"

          Dim Url1 As String = "app=" & TestoScript(Request("app"))
          Url1 = Url1 & "&page=" & 2
          Url1 = Url1 & "&azione=" & "eliminaallegato"
          Url1 = Url1 & "&chiave=" & ObjAllegato.Chiave
          Url1 = Url1 & "&codicedocumento=" & ObjDocumento.Codice
          GeneraUrl(Url1, True, True, True, True)
          Dim ScriptUrlDelete As String = "AjaxExecute('" & Url1 & "','" & TestoScript(Request("container2")) & "','POST');"

          Dim Url2 As String = "app=" & TestoScript(Request("app"))
          Url2 = Url2 & "&page=" & 2
          Url2 = Url2 & "&azione=" & "visualizzaallegato"
          Url2 = Url2 & "&chiaveallegato=" & ObjAllegato.Chiave
          GeneraUrl(Url2, True, True, True, True)
          Dim ScriptUrlView As String = "AjaxExecute('" & Url2 & "','" & TestoScript(Request("container2")) & "','POST');"

          Dim Blocco = LibreriaDocumenti.GeneraBlocco(DBData, ObjDocumento, ScriptUrlEdit, ScriptUrlDelete, ScriptUrlView, "", False, False, Nothing, Nothing, Nothing)
          ' A document whose block comes back as Nothing is skipped.
          If Blocco IsNot Nothing Then Cell.Controls.Add(Blocco)

        End If
      Next

      RowDatiCommessa.Cells.Add(Cell)
      TableDati.Rows.Add(RowDatiCommessa)
      Me.Controls.Add(TableDati)

      DBData.Close()

      ' The name built here must match the "ButtonCerca" ID given to the search button in
      ' StampaTabella_Allegati_Filtri.
      Dim Key As KeyboardButtonsListAction
      With Key
        .EnterKey = Me.ClientID & "_ButtonCerca"
      End With

      Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, Key, "allegati")

      Me.Controls.Add(KeyboardManager)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If DBData.State Then
        DBData.Close()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Adds the filter row: number and description text boxes, a document-type lookup and a search
  ''' button. The search re-requests the current app, page and action with the three filter values
  ''' and loads the result into ClientID_ContainerTableDati. Each control is refilled from the
  ''' request, so the filters survive the round trip.
  ''' </summary>
  Private Sub StampaTabella_Allegati_Filtri()

    Try

      Dim Url As String = "app=" & TestoScript(Request("app"))
      Url = Url & "&page=" & TestoScript(Request("page"))
      Url = Url & "&azione=" & TestoScript(Request("azione"))
      ' Each fragment closes the script literal, inserts the field's value as read in the browser
      ' at click time, and reopens the literal, so the search sends what is typed now rather than
      ' what was rendered.
      Url = Url & "&findnumerodoc='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroDoc').value)+'"
      Url = Url & "&finddescrizionedoc='+encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneDoc').value)+'"
      Url = Url & "&findtipodoc='+ encodeURIComponent($('" & Me.ClientID & "_FindTipoDoc_Hidden').value)+'"
      GeneraUrl(Url, True, True, True, True)

      Dim TableRicerca As New Table
      TableRicerca.Width = Unit.Percentage(100)
      TableRicerca.CssClass = "PadTable"
      Dim RowRicerca1 As New TableRow
      RowRicerca1.VerticalAlign = VerticalAlign.Top

      Dim Cell As New TableCell
      Cell.Width = Unit.Pixel(100)
      Cell.CssClass = "BlueCell PadCell"
      If Language.ContainsKey("numero") Then
        Cell.Text = Language("numero")
      Else
        Cell.Text = "numero"
      End If
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.Width = Unit.Pixel(200)
      Cell.CssClass = "PadCell"
      Dim TextRicerca As New TextBox
      TextRicerca.Width = Unit.Percentage(95)
      TextRicerca.ID = "TextNumeroDoc"
      If (Request("findnumerodoc") & "").Trim <> "" Then TextRicerca.Text = Request("findnumerodoc")
      Cell.Controls.Add(TextRicerca)
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.Width = Unit.Pixel(100)
      Cell.CssClass = "BlueCell PadCell"
      If Language.ContainsKey("descrizione") Then
        Cell.Text = Language("descrizione")
      Else
        Cell.Text = "descrizione"
      End If
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.Width = Unit.Pixel(200)
      Cell.CssClass = "PadCell"
      TextRicerca = New TextBox
      TextRicerca.Width = Unit.Percentage(95)
      TextRicerca.ID = "TextDescrizioneDoc"
      If (Request("finddescrizionedoc") & "").Trim <> "" Then TextRicerca.Text = Request("finddescrizionedoc")
      Cell.Controls.Add(TextRicerca)
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.Width = Unit.Pixel(100)
      Cell.CssClass = "BlueCell PadCell"
      If Language.ContainsKey("tipodoc") Then
        Cell.Text = Language("tipodoc")
      Else
        Cell.Text = "tipodoc"
      End If
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.Width = Unit.Pixel(200)
      Cell.CssClass = "PadCell"
      ' The lookup uses the source "an_tipidoc" with CODICE as code and DESCRIZIONE as
      ' description, filtered by company. The search URL above reads the chosen code from the
      ' element ending in _FindTipoDoc_Hidden.
      Dim FindTipoDoc As New PopUpRicerca.PopupRicerca(Login, "FindTipoDoc", "an_tipidoc", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
      FindTipoDoc.CodeField = "CODICE"
      FindTipoDoc.DescriptionField = "DESCRIZIONE"
      FindTipoDoc.FiltraDitta = True
      FindTipoDoc.Width = Unit.Percentage(95)
      If (Request("findtipodoc") & "") <> "" Then FindTipoDoc.Value = Request("findtipodoc")
      Cell.Controls.Add(FindTipoDoc)
      RowRicerca1.Cells.Add(Cell)

      Cell = New TableCell
      Cell.HorizontalAlign = HorizontalAlign.Left
      Cell.CssClass = "PadCell"
      Dim ButtonRicerca As New HtmlInputButton
      ButtonRicerca.ID = "ButtonCerca"
      ButtonRicerca.Attributes.Add("class", "ButtonSearch")
      ButtonRicerca.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');")
      Cell.Controls.Add(ButtonRicerca)
      RowRicerca1.Cells.Add(Cell)

      TableRicerca.Rows.Add(RowRicerca1)

      Me.Controls.Add(TableRicerca)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try

  End Sub

  ''' <summary>
  ''' The toolbar is added in every case, but its only button, insert attachment bound to F5,
  ''' appears only in Inserimento mode with attachment management enabled.
  ''' </summary>
  Private Sub StampaTabella_Allegati_ToolBar(ByVal GestisciAllegati As Boolean)
    Try
      Dim ToolRicerca As New ControlliGrafici.ToolBar(Login, "ToolAllegati", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

      Dim Url As String = ""
      If (ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento AndAlso GestisciAllegati) Then


        Url = "app=" & TestoScript(Request("app"))
        Url = Url & "&page=" & 2
        Url = Url & "&azione=" & "inserisciallegato"
        GeneraUrl(Url, True, True, True, True)

        Dim ToolTip As String = ""
        If Language.ContainsKey("inserisciallegato") Then
          ToolTip = Language("inserisciallegato")
        Else
          ToolTip = "inserisciallegato"
        End If

        ToolRicerca.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonAdd", ToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)
      End If

      Me.Controls.Add(ToolRicerca)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub
#End Region

End Class
