' Builds and handles the window for attaching machine parameters to a combination identified by a
' combination key, all driven by request values. The window builder picks new-entry or edit mode
' from the request. It fills one input row whose fields depend on the technical specification's
' type. It emits client scripts that call AjaxExecute with query keys such as parametro,
' valoretestuale, valorenumerico1/2, tipotolleranza and tolleranza. The validation, insert and
' print routines read those same keys back, so the link builders and the handlers must stay in
' step when a key is renamed or added.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl



#Region "Gestione della combinazione"
    ''' <summary>
    ''' genero la finestra che permetterà di visualizzare i parametri della combinazione, inserire nuovi parametri e modificare gli esistenti
    ''' </summary>
    ''' <param name="DBData">parametro di connessione al database</param>
    ''' <param name="Window">finestra da riempire</param>
    Private Sub GeneraWindowAbbinamento_Parametri_Tabella_NuovoParametro(ByRef DBData As OdbcConnection, ByVal ChiaveCombinazione As String, ByRef Window As WebWindow.WebWindow)
        ' Any exception is logged and swallowed, so a failure part-way leaves the window without
        ' the table rather than raising to the page.
        Try
            'sono in modifica del parametro esistente
            Dim ParametroTrovato As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro
            ' In edit mode the stored record is loaded once by its chiave. Every field below then
            ' falls back to this record when the request does not carry a newer value.
            If (Request("azione") IsNot Nothing AndAlso Request("azione").Trim = "modificaparametro") Then
                ParametroTrovato = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole_Parametro(DBData, Request("chiave"))
            End If


            ' The table is laid out on five columns: the header and the confirm row span all five,
            ' and the input row is made of five cells.
            Dim Tabella As New System.Web.UI.WebControls.Table
            'testata della tabella
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 2
            Tabella.CssClass = "WhiteTable"

            Dim rigaTabella As New System.Web.UI.WebControls.TableRow
            Dim cella As New System.Web.UI.WebControls.TableCell

            ' Spanning all five columns keeps the title above both the search cells and the value
            ' cells.
            cella.ColumnSpan = 5
            cella.CssClass = "BoldBlueCell"
            cella.Text = Language.Translate("abbinamentoparametri", "") & "<BR><BR>"
            rigaTabella.Cells.Add(cella)

            Tabella.Rows.Add(rigaTabella)

            '---------------------------------------------------------------------
            'RIGA PER ESEGUIRE LA RICERCA DEL PARAMETRO DI MACCHINA

            rigaTabella = New System.Web.UI.WebControls.TableRow

            ' This row starts with the parameter label and search cells. The value cells for the
            ' chosen specification are appended to this same row later, so parameter and value sit
            ' on one line.
            cella = New TableCell
            cella.Width = Unit.Percentage(10)
            cella.CssClass = "BlueCell"
            cella.Text = Language.Translate("parametro", "")
            rigaTabella.Cells.Add(cella)

            cella = New System.Web.UI.WebControls.TableCell
            cella.Width = Unit.Percentage(25)
            ' The popup searches the an_spetec table in the company database. The links below read
            ' the chosen code from the element ClientID_RicercaParametro_Hidden, so this popup's
            ' name must stay "RicercaParametro".
            Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaParametro", "an_spetec", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' The filter is an SQL fragment built from the enum values. It removes three
            ' specification types from the choices offered.
            Ricerca.Filter = " TIPO NOT IN ('" & TipoSpecificaTecnica.IntervalloOrdinato & "','" & TipoSpecificaTecnica.ListaValori & "','" & TipoSpecificaTecnica.Documento & "')"
            Ricerca.Width = Unit.Pixel(180)
            ' When editing, the parameter is fixed and the popup disabled, so only values can
            ' change. Otherwise a parameter already picked and echoed back in the request is
            ' restored.
            If (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                Ricerca.Value = ParametroTrovato.Parametro
                Ricerca.Enable = False
            ElseIf (Request("parametro") IsNot Nothing AndAlso Request("parametro") <> "") Then
                Ricerca.Value = Request("parametro")
            End If
            cella.Controls.Add(Ricerca)


            ' The link is assembled as text that ends up inside a single-quoted JavaScript
            ' literal, which is why request values go through JavaScriptStringEncode.
            Dim link As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            link &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            link &= "&azione=gestioneabbinamento_parametri"
            link &= "&chiavecombinazione=" & System.Web.HttpUtility.JavaScriptStringEncode(ChiaveCombinazione)
            ' This piece closes the literal, appends the hidden field's current value at click
            ' time in the browser, and reopens the literal.
            link &= "&parametro='+ $('" & ClientID & "_RicercaParametro_Hidden').value +'"
            GeneraUrl(link, True, True, True, True)
            ' Picking a parameter reposts into container2 with
            ' azione=gestioneabbinamento_parametri and the new parametro. That second request
            ' passes the test below and draws the value fields, with tolerance defaults taken from
            ' the specification.
            Ricerca.OnChangeValue = "AjaxExecute('" & link & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowabbinamentoparametri');"
            cella.Controls.Add(Ricerca)
            rigaTabella.Cells.Add(cella)

            '---------------------------------------------------------------------
            'RIGA PER gestire IL VALORE teorico (medio) DEL PARAMETRO, LA TOLLERANZA, E IL TIPO DI TOLLERANZA RICHIESTA

            If ((Request("parametro") IsNot Nothing AndAlso Request("parametro") <> "") OrElse (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro" AndAlso Request("chiave") <> "")) Then
                'a seconda del tipo di specifica che vado a recuperare visualizzo campi diversi
                Dim Specifica As SpecificaTecnica

                ' In edit mode the specification comes from the stored record's parameter,
                ' otherwise from the parametro in the request.
                If (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                    Specifica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, ParametroTrovato.Parametro)
                Else
                    Specifica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, Request("parametro"))
                End If


                ' Each handled type appends three cells: a label at 10%, the input at 40% and a
                ' trailing cell at 15%. These complete the five-cell row started by the search
                ' cells.
                Select Case Specifica.Tipo
                    Case TipoSpecificaTecnica.TestualeLibero
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(10)
                        cella.CssClass = "BlueCell"
                        cella.Text = Language.Translate("inseriscidescrizione", "")
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(40)
                        Dim CasellaTesto As New System.Web.UI.WebControls.TextBox
                        CasellaTesto.Width = Unit.Percentage(90)
                        CasellaTesto.CssClass = "InputWhite"
                        ' This ID must match the ClientID-prefixed name the confirm link reads
                        ' (ClientID_TextDescrizione).
                        CasellaTesto.ID = "TextDescrizione"

                        ' A value in the request wins over the stored one, so text typed before a
                        ' reload survives. The stored value is used only in edit mode.
                        If (Request("valoretestuale") IsNot Nothing AndAlso Request("valoretestuale") <> "") Then
                            CasellaTesto.Text = Request("valoretestuale")
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            CasellaTesto.Text = ParametroTrovato.ValoreTestuale
                        End If
                        cella.Controls.Add(CasellaTesto)
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        rigaTabella.Cells.Add(cella)

                    Case TipoSpecificaTecnica.Booleano
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(10)
                        cella.CssClass = "BlueCell"
                        cella.Text = Language.Translate("sceglivalore", "")
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(40)

                        Dim DropBooleano As New DropDownList
                        DropBooleano.CssClass = "InputWhite"
                        DropBooleano.Width = Unit.Percentage(90)
                        DropBooleano.ID = "DropBoolean"
                        ' Item values are lowercase "true" and "false", and the preselection code
                        ' must produce exactly these strings.
                        DropBooleano.Items.Add(New ListItem(Language.Translate("si", ""), "true"))
                        DropBooleano.Items.Add(New ListItem(Language.Translate("no", ""), "false"))
                        If (Not (Request("valoretestuale") Is Nothing) AndAlso Request("valoretestuale") <> "") Then
                            ' Boolean.Parse accepts any casing, and the result is lowered to match
                            ' the item values: "True" becomes "true". Text that is not a boolean
                            ' throws, and the outer Catch logs it.
                            DropBooleano.SelectedValue = Boolean.Parse(Request("valoretestuale")).ToString().ToLowerInvariant()
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            ' The stored text is assigned as is, so it selects an item only when
                            ' it is already "true" or "false".
                            DropBooleano.SelectedValue = ParametroTrovato.ValoreTestuale
                        End If
                        cella.Controls.Add(DropBooleano)
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        rigaTabella.Cells.Add(cella)
                    Case TipoSpecificaTecnica.ListaPredefinita
                        'vado a creare le voci della lista della combo
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(10)
                        cella.Text = Language.Translate("sceglivalore", "")
                        cella.CssClass = "BlueCell"
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(40)

                        Dim DropListe As New DropDownList
                        DropListe.Width = Unit.Percentage(90)
                        DropListe.ID = "DropValori"
                        ' The empty first item means nothing is preselected. If it is confirmed
                        ' unchanged, valoretestuale arrives empty and validation answers
                        ' at_valorevuoto.
                        Dim ValoreDefault As New ListItem("", "")
                        DropListe.Items.Add(ValoreDefault)
                        ' The predefined values are a comma-separated list and pieces are not
                        ' trimmed. For example, "A,,B" gives items "", "A", "B" (the empty piece
                        ' is skipped), while "A, B" gives "A" and " B".
                        Dim valori() As String = Specifica.ValoriPredefiniti.Split(","c)

                        For Each valore As String In valori
                            If (valore.IsEmpty) Then Continue For
                            DropListe.Items.Add(New ListItem(valore, valore))
                        Next

                        If (Request("valoretestuale") IsNot Nothing AndAlso Request("valoretestuale") <> "") Then
                            ' Setting SelectedValue to text not among the items raises an
                            ' exception in ASP.NET, which the outer Catch logs.
                            DropListe.SelectedValue = Request("valoretestuale")
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            DropListe.SelectedValue = ParametroTrovato.ValoreTestuale
                        End If
                        cella.Controls.Add(DropListe)
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        rigaTabella.Cells.Add(cella)
                    Case TipoSpecificaTecnica.ValoreUnico
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(10)
                        cella.CssClass = "BlueCell"
                        ' The label states the comparison kind. For any other TipoConfronto the
                        ' cell stays empty.
                        Select Case Specifica.TipoConfronto
                            Case TipoConfronto.minore
                                cella.Text = Language.Translate("minore", "")
                            Case TipoConfronto.maggiore
                                cella.Text = Language.Translate("maggiore", "")
                            Case TipoConfronto.uguale
                                cella.Text = Language.Translate("uguale", "")
                            Case TipoConfronto.compresotra
                                cella.Text = Language.Translate("compresotra", "")
                        End Select

                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(40)

                        Dim CasellaTesto As New System.Web.UI.WebControls.TextBox
                        CasellaTesto.CssClass = "InputWhiteRight"
                        CasellaTesto.ID = "TextValore1"
                        ' Each keystroke calls the client-side CheckTextBoxValue with the
                        ' 'decimal' mode.
                        CasellaTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        CasellaTesto.Width = Unit.Pixel(100)

                        If (Request("valorenumerico1") IsNot Nothing AndAlso Request("valorenumerico1") <> "") Then
                            CasellaTesto.Text = Request("valorenumerico1")
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            ' Stored numbers are shown rounded to the parameter's own Decimali, as
                            ' the tolerance below. For example, 12.3456 with 2 decimals shows as 12.35.
                            CasellaTesto.Text = Math.Round(ParametroTrovato.ValoreNumerico1, ParametroTrovato.Decimali)
                        End If

                        cella.Controls.Add(CasellaTesto)

                        ' Only the compresotra comparison takes a second bound, shown after a
                        ' translated separator label. The confirm link sends this field only in
                        ' the same case.
                        If (Specifica.TipoConfronto = TipoConfronto.compresotra) Then
                            Dim Separatore As New Label
                            Separatore.Style.Add("padding", "5px")
                            Separatore.Text = Language.Translate("e", "")
                            cella.Controls.Add(Separatore)

                            Dim CasellaTesto2 As New TextBox
                            CasellaTesto2.CssClass = "InputWhiteRight"
                            CasellaTesto2.Width = Unit.Pixel(100)
                            CasellaTesto2.ID = "TextValore2"
                            CasellaTesto2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            If (Request("valorenumerico2") IsNot Nothing AndAlso Request("valorenumerico2") <> "") Then
                                CasellaTesto2.Text = Request("valorenumerico2")
                            ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                                CasellaTesto2.Text = Math.Round(ParametroTrovato.ValoreNumerico2, ParametroTrovato.Decimali)
                            End If

                            cella.Controls.Add(CasellaTesto2)
                        End If

                        Dim LabelTolleranza As New Label
                        LabelTolleranza.Style.Add("padding", "5px")
                        LabelTolleranza.Text = Language.Translate("tolleranza", "")
                        cella.Controls.Add(LabelTolleranza)

                        Dim DropTipoTolleranza As New DropDownList
                        DropTipoTolleranza.ID = "DropTipoTolleranza"
                        DropTipoTolleranza.Width = Unit.Pixel(40)
                        DropTipoTolleranza.CssClass = "InputWhite"
                        ' The item values are the enum values as text.
                        ' InserisciParametroCombinazione turns them back with CInt.
                        Dim itemtolleranza As New ListItem("±", FunzioniOrdiniProduzione.TipoTolleranza.EntroPiuMeno)
                        DropTipoTolleranza.Items.Add(itemtolleranza)
                        itemtolleranza = New ListItem("+", FunzioniOrdiniProduzione.TipoTolleranza.SoloPiu)
                        DropTipoTolleranza.Items.Add(itemtolleranza)
                        itemtolleranza = New ListItem("-", FunzioniOrdiniProduzione.TipoTolleranza.SoloMeno)
                        DropTipoTolleranza.Items.Add(itemtolleranza)
                        ' The preselection order is: request value, then the stored record when
                        ' editing, then the specification's default right after a parameter is
                        ' chosen.
                        If (Request("tipotolleranza") IsNot Nothing AndAlso Request("tipotolleranza") <> "") Then
                            DropTipoTolleranza.SelectedValue = Request("tipotolleranza")
                        ElseIf (Not Request("azione") Is Nothing AndAlso Request("azione").Trim = "modificaparametro") Then
                            ' The stored type is turned into its integer so it matches the item
                            ' values set above.
                            DropTipoTolleranza.SelectedValue = CInt(ParametroTrovato.TipoTolleranza)
                        ElseIf (Not Request("azione") Is Nothing AndAlso Request("azione").Trim = "gestioneabbinamento_parametri") Then
                            DropTipoTolleranza.SelectedValue = CInt(Specifica.TipoTolleranza)
                        End If
                        cella.Controls.Add(DropTipoTolleranza)

                        Dim CasellaTesto1 As New TextBox
                        CasellaTesto1.CssClass = "InputWhiteRight"
                        CasellaTesto1.Width = Unit.Pixel(100)
                        CasellaTesto1.ID = "TextTolleranza"
                        CasellaTesto1.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        If (Request("tolleranza") IsNot Nothing AndAlso Request("tolleranza") <> "") Then
                            CasellaTesto1.Text = Request("tolleranza")
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            ' Math.Round defaults to rounding half to even. For example, a stored
                            ' tolerance of 0.125 with 2 decimals shows as 0.12, not 0.13.
                            CasellaTesto1.Text = Math.Round(ParametroTrovato.Tolleranza, ParametroTrovato.Decimali)
                        ElseIf (Not Request("azione") Is Nothing AndAlso Request("azione").Trim = "gestioneabbinamento_parametri") Then
                            ' For a new entry, the specification's default tolerance is rounded
                            ' with the specification's own Decimali rather than a record's.
                            CasellaTesto1.Text = Math.Round(Specifica.Tolleranza, Specifica.Decimali)
                        End If
                        cella.Controls.Add(CasellaTesto1)
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        ' The trailing cell shows how many decimals the specification uses.
                        cella.Text = Language.Translate("decimaliconsiderati", "") & ": " & Specifica.Decimali
                        rigaTabella.Cells.Add(cella)

                    Case TipoSpecificaTecnica.TabellaTecnica
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(10)
                        cella.Text = Language.Translate("sceglivalore", "")
                        cella.CssClass = "BlueCell"
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(40)
                        'nuova tabella tecnica
                        Dim db As String = ""
                        ' PWGLOBAL names the global database, PWAZIENDA the company one. Any other
                        ' value leaves db empty.
                        If (Specifica.DataBase = "PWGLOBAL") Then
                            db = Login.DBGlobalString
                        ElseIf (Specifica.DataBase = "PWAZIENDA") Then
                            db = Login.DBAziendaString
                        End If

                        ' The popup searches the specification's own table in the database chosen
                        ' above. The confirm link reads the pick from
                        ' ClientID_RicercaValori_Hidden, which ties it to the name
                        ' "RicercaValori".
                        Dim Ricerca2 As New PopUpRicerca.PopupRicerca(Login, "RicercaValori", Specifica.Tabella, Me.ClientID & "_Container4", db, Application, Me.ClientID & "_Container5", False, Nothing)
                        Ricerca2.Width = Unit.Percentage(90)
                        If (Request("valoretestuale") IsNot Nothing AndAlso Request("valoretestuale") <> "") Then
                            Ricerca2.Value = Request("valoretestuale")
                        ElseIf (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                            Ricerca2.Value = ParametroTrovato.ValoreTestuale
                        End If
                        cella.Controls.Add(Ricerca2)
                        rigaTabella.Cells.Add(cella)

                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        rigaTabella.Cells.Add(cella)
                End Select
                ' The row is added whatever the type. For a type matched by no Case, it holds only
                ' the parameter search cells.
                Tabella.Rows.Add(rigaTabella)

                '---------------------------------------------------
                'riga con il tasto conferma

                rigaTabella = New System.Web.UI.WebControls.TableRow
                cella = New System.Web.UI.WebControls.TableCell
                cella.ColumnSpan = 5
                cella.HorizontalAlign = HorizontalAlign.Right
                ' The same link variable is rebuilt from scratch for the confirm button.
                link = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                link &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
                ' Edit posts back with confermato=true and the record key. A new entry posts
                ' azione=inserisciparametro instead.
                If (Request("azione") IsNot Nothing AndAlso Request("azione") = "modificaparametro") Then
                    link &= "&azione=modificaparametro"
                    link &= "&confermato=true"
                    link &= "&chiave=" & ParametroTrovato.Chiave
                Else
                    link &= "&azione=inserisciparametro"
                End If

                link &= "&chiavecombinazione=" & System.Web.HttpUtility.JavaScriptStringEncode(ChiaveCombinazione)
                ' The parameter code is read from the hidden field even in edit mode, where the
                ' popup is disabled and keeps the stored code.
                link &= "&parametro='+ $('" & ClientID & "_RicercaParametro_Hidden').value +'"

                ' Fields a type does not use are sent as 0, so the Decimal.Parse calls in
                ' InserisciParametroCombinazione get a number. tipotolleranza is sent only for
                ' ValoreUnico, so other types fall back to EntroPiuMeno when inserted.
                Select Case Specifica.Tipo
                    Case TipoSpecificaTecnica.TestualeLibero
                        ' encodeURIComponent runs in the browser on the typed text, so characters
                        ' such as & or = cannot break the query string.
                        link &= "&valoretestuale='+ encodeURIComponent($('" & ClientID & "_TextDescrizione').value) + '"
                        link &= "&valorenumerico1=0"
                        link &= "&valorenumerico2=0"
                        link &= "&tolleranza=0"
                    Case TipoSpecificaTecnica.Booleano
                        link &= "&valoretestuale='+ encodeURIComponent($('" & ClientID & "_DropBoolean').value) + '"
                        link &= "&valorenumerico1=0"
                        link &= "&valorenumerico2=0"
                        link &= "&tolleranza=0"
                    Case TipoSpecificaTecnica.ListaPredefinita
                        link &= "&valoretestuale='+ encodeURIComponent($('" & ClientID & "_DropValori').value) + '"
                        link &= "&valorenumerico1=0"
                        link &= "&valorenumerico2=0"
                        link &= "&tolleranza=0"
                    Case TipoSpecificaTecnica.ValoreUnico
                        link &= "&valoretestuale="
                        link &= "&valorenumerico1='+ encodeURIComponent($('" & ClientID & "_TextValore1').value) + '"
                        If (Specifica.TipoConfronto = TipoConfronto.compresotra) Then
                            link &= "&valorenumerico2='+ encodeURIComponent($('" & ClientID & "_TextValore2').value) + '"
                        Else
                            link &= "&valorenumerico2=0"
                        End If
                        link &= "&tipotolleranza='+ encodeURIComponent($('" & ClientID & "_DropTipoTolleranza').value) + '"
                        link &= "&tolleranza='+ encodeURIComponent($('" & ClientID & "_TextTolleranza').value) + '"
                    Case TipoSpecificaTecnica.TabellaTecnica
                        link &= "&valoretestuale='+ encodeURIComponent($('" & ClientID & "_RicercaValori_Hidden').value) + '"
                        link &= "&valorenumerico1=0"
                        link &= "&valorenumerico2=0"
                        link &= "&tolleranza=0"
                End Select

                GeneraUrl(link, True, True, True, True)
                Dim ButtonConferma As New HtmlControls.HtmlInputButton
                ButtonConferma.ID = "ButtonConferma"
                ButtonConferma.Attributes.Add("class", "ButtonBlue")
                ButtonConferma.Value = Language.Translate("conferma", "")
                ' The click first deactivates the key lists of the window and its tool window,
                ' then posts into container2 like the parameter change does.
                ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowabbinamentoparametri');DeActivateFunctionKeyList('toolwindowabbinamentoparametri');AjaxExecute('" & link & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowabbinamentoparametri');")
                cella.Controls.Add(ButtonConferma)
                rigaTabella.Cells.Add(cella)
                Tabella.Rows.Add(rigaTabella)
            Else
                ' With no parameter chosen yet, two blank cells finish the first row, and a blank
                ' five-column row takes the place of the confirm row.
                cella = New TableCell
                cella.Text = "&nbsp;"
                rigaTabella.Cells.Add(cella)

                cella = New TableCell
                cella.Text = "&nbsp;"
                rigaTabella.Cells.Add(cella)

                Tabella.Rows.Add(rigaTabella)

                rigaTabella = New System.Web.UI.WebControls.TableRow
                cella = New TableCell
                cella.ColumnSpan = 5
                cella.Text = "&nbsp;"
                rigaTabella.Cells.Add(cella)
                Tabella.Rows.Add(rigaTabella)

            End If

            'alla fine della definizione della tabella inserisco la tabella nella window
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' The exception is recorded with the current user.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Controllo che tutti i dati siano stati inseriti 
    ''' </summary>
    Private Function ControllaDatiParametriInseriti() As String
        ' The function returns a message key for a problem: "er_" for errors and "at_" for missing
        ' input. An empty string means everything needed is present.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'verifico che l'utente abbia selezionato il parametro 
            If (Request("parametro") Is Nothing OrElse Request("parametro") = "") Then
                ' Returning here still runs the Finally block, which closes the connection.
                Return "er_parametrovuoto"
            End If

            ' The specification is looked up again on the server from the submitted code, so the
            ' required fields follow its stored type and comparison.
            Dim Specifica As SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, Request("parametro"))
            Select Case Specifica.Tipo
                ' These four kinds store their value as text, so only valoretestuale is required
                ' for them.
                Case TipoSpecificaTecnica.TestualeLibero, TipoSpecificaTecnica.Booleano, TipoSpecificaTecnica.ListaPredefinita, TipoSpecificaTecnica.TabellaTecnica
                    If (Request("valoretestuale").IsEmpty) Then
                        Return "at_valorevuoto"
                    End If

                Case TipoSpecificaTecnica.ValoreUnico
                    ' A range needs both bounds. Separate keys tell the user which bound is
                    ' missing: at_valorevuoto1 for the first, at_valorevuoto2 for the second.
                    If (Specifica.TipoConfronto = TipoConfronto.compresotra) Then
                        'verifico che sia stato inserito il valore minimo
                        If (Request("valorenumerico1").IsEmpty) Then
                            Return "at_valorevuoto1"
                        End If

                        If (Request("valorenumerico2").IsEmpty) Then
                            Return "at_valorevuoto2"
                        End If
                    Else
                        If (Request("valorenumerico1").IsEmpty) Then
                            Return "at_valorevuoto"
                        End If
                    End If
                    ' Only numeric specifications require a tolerance. Textual kinds skip this
                    ' check because they never reach it.
                    If (Request("tolleranza").IsEmpty) Then
                        Return "at_tolleranzavuota"
                    End If

            End Select

            DBData.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including a failed connection open, is reported with the generic key
            ' after being logged.
            Return "er_generico"
        Finally
            ' The connection is closed here when an early return or an exception skipped the
            ' explicit Close.
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' procedura che si occupa di inserire un nuovo parametro in abbinamento alla combinazione 
    ''' </summary>
    Private Sub InserisciParametroCombinazione()
        ' Failures are only logged; the caller gets no result telling it whether the row was
        ' stored.
        Try
            Dim FunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)

            ' Appending "" turns a missing value into an empty string, and commas become dots, so
            ' "3,5" parses as 3.5 with FormatoDecimali. An empty value would throw, which is why
            ' the confirm link always sends 0 for unused numbers.
            Dim valorenumerico1 As Decimal = Decimal.Parse((Request("valorenumerico1") & "").Replace(",", "."), FormatoDecimali)
            Dim valorenumerico2 As Decimal = Decimal.Parse((Request("valorenumerico2") & "").Replace(",", "."), FormatoDecimali)

            Dim tolleranza As Decimal = 0
            ' Unlike the values above, a blank tolerance is accepted here and stored as 0.
            If ((Request("tolleranza") & "").Trim() <> "") Then
                tolleranza = Decimal.Parse((Request("tolleranza") & "").Replace(",", "."), FormatoDecimali)
            End If
            Dim TipoTolleranzaValore As FunzioniOrdiniProduzione.TipoTolleranza = FunzioniOrdiniProduzione.TipoTolleranza.EntroPiuMeno

            If ((Request("tipotolleranza") & "").Trim <> "") Then
                ' The dropdown sends the enum's integer as text; CInt converts it back to the
                ' tolerance type.
                TipoTolleranzaValore = CInt((Request("tipotolleranza") & "").Trim)
            End If

            ' The combination key must be numeric for CInt. Any other text throws and is logged by
            ' the Catch below.
            Dim result As Boolean = FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescole_Parametri(CInt(Request("chiavecombinazione")), Request("parametro"), Request("valoretestuale") & "", valorenumerico1, valorenumerico2, TipoTolleranzaValore, tolleranza)
            ' A false result becomes an exception carrying a message key, so it reaches the same
            ' log as other failures.
            If (result = False) Then Throw New Exception("er_InserisciCombinazionePresseStampiMescole")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Routine che permette di stampare i parametri che sono stati inseriti nella combinazione
    ''' </summary>
    Private Sub GeneraStampaParametriCombinazione()
        Try
            ' The print class builds the document for the combination key from the request and
            ' returns the produced file name.
            Dim combinazione As New GALDANEX_ParametriCombinazione(Login)
            Dim nomefile As String = combinazione.GeneraStampa(Request("chiavecombinazione"))
            ' A blank file name is treated as a failed print.
            If (nomefile.Trim = "") Then Throw New Exception("er_GeneraStampa")
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The script is added as a child of this control, so the browser opens the file viewer
            ' with the file name and the pdf type once the output is rendered.
            Script.InnerHtml = "window.open('fileviewer.aspx?file=" & nomefile & "&mime=pdf');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


End Class
