' Builds the popup form for adding or editing one packaging component of an invoice line, and
' turns the values posted from that form into insert, edit or delete calls on
' FunzioniFattureVendita. It also checks that an invoice line's packaging quantities add up to the
' line quantity, and builds the window listing an invoice's payment due dates. The request field
' "azione" selects insert or edit mode, and the same mode decides which fields the confirm button
' sends back. Insert, edit and delete reload the line's packaging window through
' RicaricaWindowImballiRiga whether or not the save succeeded. Methods that read the database open
' their own ODBC connection and close it in Finally.
Imports System.Data.Odbc
Imports TelnoVan
Imports WebWindow
Imports PopUpRicerca
Imports PWKernel
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniAnagrafiche
Imports PWReport
Imports Siberix.ReportWriter
Imports ControlliGrafici
Imports SelezionaData
Imports System.Web

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' In edit mode the stored component is loaded first, so the controls can be pre-filled. In
    ''' insert mode the fields start empty or at their defaults. Any exception is logged and not
    ''' rethrown. The table is attached to the window only at the end, so a failure part-way through
    ''' leaves the window with just the heading.
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DbAziendale As New System.Data.Odbc.OdbcConnection

        Try
            DbAziendale.ConnectionString = Login.DBAziendaString
            DbAziendale.Open()

            '***************************************************** LEGGO LA STRUTTURA DEL GRUPPO DI IMBALLI

            Dim StrutturaComponenteImballoRiga As New ImballoRigaFattura
            ' Request("azione") can be Nothing, so If(..., "") keeps Trim from failing. A key of
            ' zero or less means the record was not found. CInt also throws when
            ' chiavecomponenteimballo is missing or not numeric, and both cases end in the Catch
            ' below.
            If If(Request("azione"), "").Trim = "modificacomponenteimballo" Then
                StrutturaComponenteImballoRiga = FunzioniFattureVendita.RecuperaComponenteImballoRigaFattura(DbAziendale, CInt(Request("chiavecomponenteimballo")))
                If StrutturaComponenteImballoRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
            End If

            '***************************************************** GENERO L'INTESTAZIONE DELLA TABELLA

            GeneraWindowComponenteImballo_Tabella_Intestazione(Window)

            '***************************************************** GENERO LA TABELLA

            Dim Tabella As New Table
            ' The layout has six columns, used as three label and input pairs per row. That is why
            ' the spacer rows and the button row span all 6 cells.
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim r As TableRow
            Dim cella As TableCell

            '************************************************* Dividi
            r = New TableRow
            cella = New TableCell

            cella.ColumnSpan = 6
            cella.Text = "&nbsp;"
            r.Cells.Add(cella)
            Tabella.Rows.Add(r)

            '************************************************* COMPONENTE IMBALLO

            ' CERCA COMPONENTE
            r = New TableRow
            cella = New TableCell
            If Language.ContainsKey("componente") Then
                cella.Text = Language("componente")
            Else
                cella.Text = "componente"
            End If
            r.Cells.Add(cella)
            cella = New TableCell
            cella.ColumnSpan = 5
            ' In edit mode the component is shown as read-only text in the form "code -
            ' description", with the description looked up in an_prod by CODICE. The component
            ' can't be changed here, which is why the confirm URL sends componenteimballo only on
            ' insert.
            If If(Request("azione"), "").Trim = "modificacomponenteimballo" Then
                cella.Text = StrutturaComponenteImballoRiga.CodiceComponente & " - " & Utility.GetCodeValue(DbAziendale, "an_prod", StrutturaComponenteImballoRiga.CodiceComponente, "CODICE", "DESCRIZIONE", True) & ""
            Else
                ' In insert mode a search popup takes the place of the text. The confirm script
                ' reads its hidden field, ClientID & "_RicercaComponenteImballo_Hidden", to get
                ' the chosen code.
                Dim PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaComponenteImballo", "an_prod", Me.ClientID & "_Container6", Login.DBAziendaString, Application)
                PopUp.Width = Unit.Percentage(90)
                cella.Controls.Add(PopUp)
            End If
            r.Cells.Add(cella)
            Tabella.Rows.Add(r)

            ' QUANTITA' IMBALLI
            r = New TableRow
            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            If Language.ContainsKey("qtaimballi") Then
                cella.Text = Language("qtaimballi")
            Else
                cella.Text = "qtaimballi"
            End If
            r.Cells.Add(cella)
            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            Dim Text1 As New TextBox
            ' The confirm script reads this box as ClientID & "_TextQuantitaImballi", so changing
            ' the ID would stop the quantity from being posted.
            Text1.ID = "TextQuantitaImballi"
            Text1.CssClass = "InputWhiteRight"
            If If(Request("azione"), "") = "modificacomponenteimballo" Then
                ' The quantity is shown in full, in the same decimal format used to read it back.
                Text1.Text = StrutturaComponenteImballoRiga.QuantitaImballi.ToString(FormatoDecimali)
            End If
            cella.Controls.Add(Text1)
            r.Cells.Add(cella)

            ' SCARICO (LISTA A TENDINA)
            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("scarico") Then
                cella.Text = Language("scarico")
            Else
                cella.Text = "scarico"
            End If
            If Language.ContainsKey("descscaricocomponente") Then
                cella.ToolTip = Language("descscaricocomponente")
            Else
                cella.ToolTip = "descscaricocomponente"
            End If
            r.Cells.Add(cella)
            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            Dim Drop As New DropDownList
            ' The confirm script reads this list as ClientID & "_DropScarico". Its values N, S and
            ' V must stay the same as the letters that InserisciComponenteImballo and
            ' ModificaComponenteImballo map back to ModalitaScaricoComponenteGruppoImballi.
            Drop.ID = "DropScarico"
            Drop.CssClass = "InputWhite"
            Drop.Width = Unit.Percentage(90)
            Dim Item As ListItem

            Item = New ListItem
            Item.Value = "N"
            If Language.ContainsKey("nongestito") Then
                Item.Text = Language("nongestito")
            Else
                Item.Text = "nongestito"
            End If
            Drop.Items.Add(Item)

            Item = New ListItem
            Item.Value = "S"
            If Language.ContainsKey("spedizione") Then
                Item.Text = Language("spedizione")
            Else
                Item.Text = "spedizione"
            End If
            If Language.ContainsKey("descscaricospedizione") Then
                ' The title attribute gives each option its own tooltip. The text comes from
                ' Language and falls back to the key itself.
                Item.Attributes.Add("title", Language("descscaricospedizione"))
            Else
                Item.Attributes.Add("title", "descscaricospedizione")
            End If
            Drop.Items.Add(Item)

            Item = New ListItem
            Item.Value = "V"
            If Language.ContainsKey("versamento") Then
                Item.Text = Language("versamento")
            Else
                Item.Text = "versamento"
            End If
            If Language.ContainsKey("descscaricoversamento") Then
                Item.Attributes.Add("title", Language("descscaricoversamento"))
            Else
                Item.Attributes.Add("title", "descscaricoversamento")
            End If
            Drop.Items.Add(Item)

            ' A stored mode outside the three cases sets no value, so the list shows its first
            ' item, N.
            If If(Request("azione"), "") = "modificacomponenteimballo" Then
                Select Case StrutturaComponenteImballoRiga.ScaricoComponente
                    Case ModalitaScaricoComponenteGruppoImballi.NonGestito
                        Drop.SelectedValue = "N"
                    Case ModalitaScaricoComponenteGruppoImballi.Spedizione
                        Drop.SelectedValue = "S"
                    Case ModalitaScaricoComponenteGruppoImballi.Versamento
                        Drop.SelectedValue = "V"
                End Select
            Else
                'di default metto la spunta (lavori normali) su spedizione
                Drop.SelectedValue = "S"
            End If

            cella.Controls.Add(Drop)
            r.Cells.Add(cella)

            '' TIPO COMPONENTE

            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("tipocomp") Then
                cella.Text = Language("tipocomp")
            Else
                cella.Text = "tipocomp"
            End If
            If Language.ContainsKey("tipocomponente") Then
                cella.ToolTip = Language("tipocomponente")
            Else
                cella.ToolTip = "tipocomponente"
            End If
            r.Cells.Add(cella)
            cella = New TableCell
            cella.Width = Unit.Pixel(120)
            Drop = New DropDownList
            Drop.ID = "DropTipoComponente"
            Drop.CssClass = "InputWhite"
            Drop.Width = Unit.Percentage(90)

            Item = New ListItem
            Item.Value = "N"
            If Language.ContainsKey("nongestito") Then
                Item.Text = Language("nongestito")
            Else
                Item.Text = "nongestito"
            End If
            Drop.Items.Add(Item)

            Item = New ListItem
            Item.Value = "E"
            If Language.ContainsKey("esterno") Then
                Item.Text = Language("esterno")
            Else
                Item.Text = "esterno"
            End If
            If Language.ContainsKey("desccomponenteesterno") Then
                Item.Attributes.Add("title", Language("desccomponenteesterno"))
            Else
                Item.Attributes.Add("title", "desccomponenteesterno")
            End If

            Drop.Items.Add(Item)

            Item = New ListItem
            Item.Value = "I"
            If Language.ContainsKey("interno") Then
                Item.Text = Language("interno")
            Else
                Item.Text = "interno"
            End If
            If Language.ContainsKey("desccomponenteinterno") Then
                Item.Attributes.Add("title", Language("desccomponenteinterno"))
            Else
                Item.Attributes.Add("title", "desccomponenteinterno")
            End If
            Drop.Items.Add(Item)

            ' In edit mode the stored type is selected. In insert mode N is the default, while the
            ' unload default above is S.
            If If(Request("azione"), "") = "modificacomponenteimballo" Then
                Select Case StrutturaComponenteImballoRiga.TipoComponente
                    Case TipoComponenteGruppoImballi.NonGestito
                        Drop.SelectedValue = "N"
                    Case TipoComponenteGruppoImballi.Esterno
                        Drop.SelectedValue = "E"
                    Case TipoComponenteGruppoImballi.Interno
                        Drop.SelectedValue = "I"
                End Select
            Else
                'di default metto la spunta (lavori normali) su non gestito
                Drop.SelectedValue = "N"
            End If

            cella.Controls.Add(Drop)
            r.Cells.Add(cella)
            Tabella.Rows.Add(r)

            ''Aggiungi una linea per dividere tra gruppo imballi generale e componenti
            r = New TableRow
            cella = New TableCell
            cella.ColumnSpan = 6
            cella.Text = "&nbsp;"
            r.Cells.Add(cella)
            Tabella.Rows.Add(r)


            '************************************************* BOTTONE DI CONFERMA

            r = New TableRow
            cella = New TableCell
            cella.ColumnSpan = 6
            cella.HorizontalAlign = HorizontalAlign.Right
            ' This is a plain HTML button, not a server control. Saving happens only through the
            ' AJAX request that its onclick fires.
            Dim Button = New HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            ' Values known on the server are URL-escaped here. The fields the user types are added
            ' as JavaScript fragments: each '+encodeURIComponent(...)+' closes and reopens the
            ' quoted string in AjaxExecute('...'), so the browser joins them in when the button is
            ' clicked. For example, a quantity of 2 becomes quantitacomponente=2.
            Dim url As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
            url &= "&page=" & Uri.EscapeDataString(If(Request("page"), ""))
            url &= "&azione=" & Uri.EscapeDataString(If(Request("azione"), ""))
            url &= "&confermato=true"
            url &= "&chiaveriga=" & Uri.EscapeDataString(If(Request("chiaveriga"), ""))
            url &= "&chiavecomponenteimballo=" & Uri.EscapeDataString(If(Request("chiavecomponenteimballo"), ""))
            url &= "&chiavegruppoimballi=" & Uri.EscapeDataString(If(Request("chiavegruppoimballi"), ""))


            ' Only insert mode sends the component code. This matches
            ' ControllaDatiComponenteImballo, which requires that code only when azione is
            ' inseriscicomponenteimballo.
            If If(Request("azione"), "").Trim = "inseriscicomponenteimballo" Then
                url &= "&componenteimballo='+encodeURIComponent($('" & Me.ClientID & "_RicercaComponenteImballo_Hidden').value)+'"
            End If

            url &= "&quantitacomponente='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaImballi').value)+'"
            url &= "&scarico='+ encodeURIComponent($('" & Me.ClientID & "_DropScarico').value) +'"
            url &= "&tipocomponente='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoComponente').value) +'"

            GeneraUrl(url, False, False, True)
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If
            ' The click first turns off this window's action and function key lists. It then posts
            ' the URL, and the response is written into ClientID & "_Container4".
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcomponenteimballo');DeActivateFunctionKeyList('toolwindowcomponenteimballo');" & "AjaxExecute('" & url & "','" & Me.ClientID & "_Container4','POST','windowcomponenteimballo');")
            cella.Controls.Add(Button)
            r.Cells.Add(cella)
            Tabella.Rows.Add(r)

            ' This line is reached only if every row above was built without an exception.
            Window.Controls.Add(Tabella)

            DbAziendale.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The Finally block closes the connection when the Try ended early. The explicit Close
            ' above covers the normal path.
            If DbAziendale.State <> ConnectionState.Closed Then DbAziendale.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the heading table, with the icon and the explanation text. Errors are logged and
    ''' swallowed, so the caller goes on to build the form.
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim r As TableRow
            Dim cella As TableCell

            '************************************************* CELLA CON L'ICONA

            r = New TableRow
            cella = New TableCell
            cella.Width = Unit.Pixel(80)
            Dim DivIcona As New HtmlGenericControl("DIV")
            ' The two CSS classes together pick the icon shown in the cell.
            DivIcona.Attributes.Add("Class", "IconDiv Scatolone")
            cella.Controls.Add(DivIcona)
            r.Cells.Add(cella)

            '************************************************* CELLA CON LA SPIEGAZIONE

            cella = New TableCell
            cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegruppoimballi") Then
                cella.Text = Language("spiegazionegruppoimballi")
            Else
                cella.Text = "spiegazionegruppoimballi"

            End If
            r.Cells.Add(cella)

            Tabella.Rows.Add(r)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key, where an empty string means the data is valid. Keys starting with
    ''' "at_" report a missing field. The quantity is only checked for being non-blank; whether it
    ''' is a valid number is found out later, when it is parsed. An unexpected exception returns an
    ''' "er_" key.
    ''' </summary>
    Private Function ControllaDatiComponenteImballo() As String
        Try
            If If(Request("azione"), "").Trim = "inseriscicomponenteimballo" Then
                If If(Request("componenteimballo"), "").Trim = "" Then
                    Return "at_componenteimballo"
                End If
            End If

            If If(Request("quantitacomponente"), "").Trim = "" Then
                Return "at_quantitacomponente"
            End If


            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiGruppoImballi"
        End Try

    End Function

    ''' <summary>
    ''' Saves a new component under chiavegruppoimballi using the posted fields. It reloads the
    ''' packaging window in both the success path and the failure path.
    ''' </summary>
    Private Sub InserisciComponenteImballo()
        Try

            Dim Quantita As Decimal = 0
            If If(Request("quantitacomponente"), "").Trim <> "" Then
                ' Commas are replaced with dots before parsing with FormatoDecimali, so "1,5" and
                ' "1.5" reach Decimal.Parse as the same text. A blank field leaves Quantita at 0.
                ' Text that can't be parsed throws, so nothing is saved.
                Quantita = Decimal.Parse(Request("quantitacomponente").Replace(",", "."), FormatoDecimali)
            End If

            ' Any letter other than N, S or V leaves the unload mode at NonGestito.
            Dim Scarico As ModalitaScaricoComponenteGruppoImballi = ModalitaScaricoComponenteGruppoImballi.NonGestito

            Select Case If(Request("scarico"), "")
                Case "N"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case "S"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "V"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.Versamento
            End Select

            ' The letters here must match the DropTipoComponente values N, E and I.
            Dim TipoComponente As TipoComponenteGruppoImballi
            Select Case If(Request("tipocomponente"), "")
                Case "N"
                    TipoComponente = TipoComponenteGruppoImballi.NonGestito
                Case "E"
                    TipoComponente = TipoComponenteGruppoImballi.Esterno

                Case "I"
                    TipoComponente = TipoComponenteGruppoImballi.Interno
            End Select


            ' A False return is turned into an exception so that it is logged. The Catch still
            ' reloads the window, so the user sees the list as it really is.
            If Not FunzioniFattureVendita.InserisciComponenteImballoRigaFattura(CInt(Request("chiavegruppoimballi")), If(Request("componenteimballo"), ""), Quantita, Scarico, TipoComponente) Then Throw New Exception("er_InserisciComponenteImballoRigaFattura")

            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowImballiRiga()
        End Try

    End Sub

    ''' <summary>
    ''' Updates the quantity, unload mode and type of an existing component found by
    ''' chiavecomponenteimballo. The component code is not sent and is not changed. Parsing and
    ''' letter mapping follow the same rules as InserisciComponenteImballo.
    ''' </summary>
    Private Sub ModificaComponenteImballo()
        Try

            Dim Quantita As Decimal = 0
            If If(Request("quantitacomponente"), "").Trim <> "" Then
                Quantita = Decimal.Parse(Request("quantitacomponente").Replace(",", "."), FormatoDecimali)
            End If
            Dim Scarico As ModalitaScaricoComponenteGruppoImballi = ModalitaScaricoComponenteGruppoImballi.NonGestito

            Select Case If(Request("scarico"), "")
                Case "N"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.NonGestito
                Case "S"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.Spedizione
                Case "V"
                    Scarico = ModalitaScaricoComponenteGruppoImballi.Versamento
            End Select
            Dim TipoComponente As TipoComponenteGruppoImballi
            Select Case If(Request("tipocomponente"), "")
                Case "N"
                    TipoComponente = TipoComponenteGruppoImballi.NonGestito
                Case "E"
                    TipoComponente = TipoComponenteGruppoImballi.Esterno

                Case "I"

                    TipoComponente = TipoComponenteGruppoImballi.Interno
            End Select


            ' As with insert, a failed update is logged through an exception, and the window is
            ' reloaded either way.
            If FunzioniFattureVendita.ModificaComponenteImballoRigaFattura(CInt(Request("chiavecomponenteimballo")), Quantita, Scarico, TipoComponente) = False Then Throw New Exception("er_ModificaComponenteImballoRigaFattura")

            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            RicaricaWindowImballiRiga()
        End Try


    End Sub

    ''' <summary>
    ''' Deletes the component found by chiavecomponenteimballo and reloads the window. A missing key
    ''' or a False result is logged in the same way.
    ''' </summary>
    Private Sub EliminaComponenteImballo()
        Try

            If FunzioniFattureVendita.EliminaComponenteImballoRigaFattura(CInt(Request("chiavecomponenteimballo"))) = False Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")

            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            RicaricaWindowImballiRiga()
        End Try
    End Sub

    ''' <summary>
    ''' Adds up QuantitaAssegnata for the line's packaging entries that have no component code, and
    ''' shows a warning window when that total differs from the line quantity. For example, a line
    ''' of 10 with entries of 4 and 5 gives 9, so the warning is shown. A line with no packaging
    ''' entries is not checked.
    ''' </summary>
    Private Sub ControllaImballiRiga()
        Dim DbAziendale As New OdbcConnection

        Try
            DbAziendale.ConnectionString = Login.DBAziendaString
            DbAziendale.Open()

            Dim Riga As RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DbAziendale, Request("chiaveriga"))
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")

            Dim listacomponenti As ArrayList = FunzioniFattureVendita.RecuperaImballiRigaFattura(DbAziendale, Riga.Chiave)
            If listacomponenti.Count > 0 Then
                Dim Qta As Decimal = 0
                Dim Imballo As ImballoRigaFattura
                ' Each ArrayList element is cast to ImballoRigaFattura. An element of another type
                ' would throw, and the exception would be logged by the Catch.
                For Each Imballo In listacomponenti
                    If If(Imballo.CodiceComponente, "").Trim = "" Then
                        Qta += Imballo.QuantitaAssegnata
                    End If
                Next
                If Qta <> Riga.Quantita Then
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_quantitaassociataimballi", Request))
                End If
            End If

            DbAziendale.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbAziendale.State <> ConnectionState.Closed Then
                DbAziendale.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Adds up the invoice's due-date amounts, reverses the sign for credit notes, and builds the
    ''' due-dates window. The window can be closed only when that sum equals the expected invoice
    ''' total. Only in that case does closing it reload the calling table.
    ''' </summary>
    Private Sub GeneraWindowScadenzeFat()

        Dim DbAziendale As New OdbcConnection

        Try
            DbAziendale.ConnectionString = Login.DBAziendaString
            DbAziendale.Open()

            Dim Fattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DbAziendale, Request("chiavefattura"))
            If Fattura.Chiave <= 0 Then Throw New Exception("er_TestataFattura_" & Request("chiavefattura"))


            Dim ImportoFatt As Decimal = 0

            Dim ListaScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DbAziendale, Request("chiavefattura"))
            For Each Scadenza As ScadenzaFatturaVendita In ListaScadenze
                ImportoFatt += Scadenza.Importo
            Next

            '' Inverto l'importo

            Dim c As CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DbAziendale, Fattura.Causale)
            ' A blank reason code means the sales reason could not be read. In that case the
            ' window is not built.
            If If(c.Codice, "").Trim = "" Then Throw New Exception("er_Causale_" & Fattura.Causale)

            ' For a credit note the summed amount is negated, so the due dates match the totals
            ' only when the two have opposite signs.
            If c.TipoCausale = TipoCausaleVendita.NotaDiCredito Then
                ImportoFatt = -ImportoFatt
            End If
            '' GENERO LA FINESTRA CON LE SCADENZE DELLA FATTURA

            Dim Window As New WebWindow.WebWindow(Login, "windowscadenzefat", True, Request("container2"))
            If Language.ContainsKey("scadenzefat") Then
                Window.Title = Language("scadenzefat")
            Else
                Window.Title = "scadenzefat"
            End If
            Window.Width = 900
            Window.Height = 450

            ' The open connection, the loaded due dates and the computed sum are passed to the
            ' table builder, so it must run before the connection is closed.
            GeneraWindowScadenzeFat_Tabella(Window, DbAziendale, Fattura, ListaScadenze, ImportoFatt)

            ' The expected total is Totale + TotaleImposte - TotaleImpSplit - vaScontoPag -
            ' TotRitenuta. For example, 100 + 22 - 0 - 2 - 0 = 120. Due dates of 60 and 60 match
            ' it, but 60 and 50 leave the window unclosable.
            If ImportoFatt <> (Fattura.Totale + Fattura.TotaleImposte - Fattura.TotaleImpSplit - Fattura.vaScontoPag - Fattura.TotRitenuta) Then
                Window.Chiudibile = False
            Else

                ' When closing is allowed, closing reloads page 6 with caricatabella into
                ' container1. The container name is JavaScript-string-encoded because it is placed
                ' inside a quoted JavaScript literal.
                Dim url As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))

                '' Modifica la pagina della window se viene da operazioni fatture vendita.
                url &= "&page=6"
                url &= "&azione=caricatabella"
                GeneraUrl(url, False, False, True)

                '' Modifica il container su cui deve essere rimessa la finestra (in modo da ricaricare lo strumento che apre la window e assegnare l'evento di click corretto).
                Window.OnCloseWindow = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            End If

            Me.Controls.Add(Window)

            ' The keyboard manager is tied to the window by its id, windowscadenzefat.
            Dim keymanager As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windowscadenzefat")
            Me.Controls.Add(keymanager)

            ' Empty Container4 and Container5 divs are added after the window as targets for later
            ' AJAX responses. The component form's confirm call, for example, writes to an element
            ' whose ID ends in Container4.
            Dim Div4 As New HtmlGenericControl("DIV")
            Div4.ID = "Container4"
            Me.Controls.Add(Div4)

            Dim Div5 As New HtmlGenericControl("DIV")
            Div5.ID = "Container5"
            Me.Controls.Add(Div5)

            DbAziendale.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbAziendale.State <> ConnectionState.Closed Then
                DbAziendale.Close()
            End If
        End Try
    End Sub

End Class
