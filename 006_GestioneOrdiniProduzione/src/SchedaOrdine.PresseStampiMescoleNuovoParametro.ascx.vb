' Builds and handles the form that attaches a parameter to a Presse Stampi Mescole combination on
' an order, as part of the SchedaOrdine user control.
' StampaTabellaPresseStampiMescole_RigheDati_NuovoParametro renders a table whose input controls
' depend on the type of the chosen specifica tecnica, prefilled from the request or, when azione2
' is modificaparametro, from the stored record whose key is in chiave. Choosing a parameter and
' pressing the confirm button both call AjaxExecute to reload the control's ContainerTableDati
' element, carrying the form values as request fields. On that next request
' AzioniPresseStampiMescole reads azione2 and validates and inserts or updates, or deletes, then
' emits a script that reloads the table. TestoJs escapes the request values written into the
' generated JavaScript strings.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class SchedaOrdine : Inherits System.Web.UI.UserControl

#Region "Presse Stampi Mescole"

    ''' <summary>
    ''' Returns a table with a title row, a row holding the parameter picker and, once a parameter
    ''' is known, its value inputs plus a confirm row; the value cells are 10%, 40% and 15% wide,
    ''' which together with the 10% label and 25% picker make 100%. Returns Nothing on any
    ''' exception, so the caller has to handle that case.
    ''' </summary>
    Private Function StampaTabellaPresseStampiMescole_RigheDati_NuovoParametro(ByRef DBData As OdbcConnection, ByVal ChiaveCombinazione As String) As Web.UI.WebControls.Table
        Try

            ' A blank instance is kept for the insert case; its fields are only read in branches
            ' that also check azione2 = modificaparametro, where it has been replaced by the
            ' stored record.
            Dim ParametroCorrente As New FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro
            ' Request(...) returns Nothing when the field is absent, so each lookup is coalesced
            ' to an empty string before comparing.
            If If(Request("azione2"), "") = "modificaparametro" Then
                ParametroCorrente = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuordine_Parametro(DBData, Request("chiave"))
            End If

            Dim t As New Web.UI.WebControls.Table
            With t
                .CellSpacing = 0
                .CellPadding = 2
                .CssClass = "WhiteTable"
                Dim r As Web.UI.WebControls.TableRow
                Dim c As Web.UI.WebControls.TableCell

                r = New Web.UI.WebControls.TableRow
                c = New Web.UI.WebControls.TableCell
                c.ColumnSpan = 5
                c.CssClass = "BoldBlueCell"
                c.Text = "&nbsp;&nbsp;"
                ' A label key missing from Language falls back to the key text itself, so the cell
                ' is never left without a caption; the same pattern repeats for the other labels.
                If Language.ContainsKey("abbinamentoparametri") Then
                    c.Text &= Language("abbinamentoparametri")
                Else
                    c.Text &= "abbinamentoparametri"
                End If
                c.Text &= "<br><br>"
                r.Cells.Add(c)
                .Rows.Add(r)

                r = New Web.UI.WebControls.TableRow

                c = New Web.UI.WebControls.TableCell
                c.Width = Web.UI.WebControls.Unit.Percentage(10)
                c.CssClass = "BlueCell"
                c.Text = "&nbsp;&nbsp;"
                If Language.ContainsKey("parametro") Then
                    c.Text &= Language("parametro")
                Else
                    c.Text &= "parametro"
                End If
                r.Cells.Add(c)

                c = New Web.UI.WebControls.TableCell
                c.Width = Web.UI.WebControls.Unit.Percentage(25)
                ' The picker searches the an_spetec table on the company database; container2 and
                ' container3 are handed on from the current request.
                Dim contr As New PopUpRicerca.PopupRicerca(Login, "RicercaParametro", "an_spetec", Request("container2"), _
                                                           Login.DBAziendaString, Application, Request("container3"), _
                                                           False, Nothing)
                ' The filter text is built from the three type constants, so those kinds of
                ' specifica tecnica never appear among the choices and none of the Select Case
                ' branches below has to handle them.
                contr.Filter = " TIPO NOT IN ('" & FunzioniAnagrafiche.TipoSpecificaTecnica.CicloLavorativo & "','" & FunzioniAnagrafiche.TipoSpecificaTecnica.MacchinaAusiliaria & "','" & FunzioniAnagrafiche.TipoSpecificaTecnica.TestoValoriPredefiniti & "')"
                contr.Width = Web.UI.WebControls.Unit.Pixel(180)
                ' When editing, the parameter comes from the stored record and the picker is
                ' disabled, so only the value can change; a parametro sent in the request is
                ' ignored in that mode.
                If If(Request("azione2"), "") = "modificaparametro" Then
                    contr.Value = ParametroCorrente.Parametro
                    contr.Enable = False
                ElseIf If(Request("parametro"), "") <> "" Then
                    contr.Value = Request("parametro")
                End If
                c.Controls.Add(contr)

                Dim aag As String = "app=" & TestoJs(Request("app"))
                aag &= "&page=" & TestoJs(Request("page"))
                aag &= "&azione=" & TestoJs(Request("azione"))
                aag &= "&chiavecombinazione=" & TestoJs(ChiaveCombinazione)
                aag &= "&parametro='+ $('" & Me.ClientID & "_RicercaParametro_Hidden').value +'"
                GeneraUrl(aag, True, True, True, True)
                ' Picking a parameter reloads the container with parametro set, which makes the
                ' condition below true on the next render and shows the inputs for that
                ' parameter's type.
                contr.OnChangeValue = "AjaxExecute('" & aag & "','" & Me.ClientID & "_ContainerTableDati','POST');"

                c.Controls.Add(contr)
                r.Cells.Add(c)

                ' Value inputs are shown only once a parameter is known: either chosen through the
                ' picker or, when editing, taken from the record named by chiave.
                If If(Request("parametro"), "") <> "" OrElse (If(Request("azione2"), "") = "modificaparametro" AndAlso Request("chiave") <> "") Then

                    Dim st As New FunzioniAnagrafiche.SpecificaTecnica
                    If If(Request("azione2"), "") = "modificaparametro" Then
                        ' The specifica tecnica is read again from the database on every render,
                        ' because its Tipo decides which inputs to build and its TipoConfronto,
                        ' ValoriPredefiniti and Decimali shape them.
                        st = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, ParametroCorrente.Parametro)
                    Else
                        st = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, Request("parametro"))
                    End If

                    ' Each branch adds exactly three cells; a Tipo that matches no branch adds
                    ' none, leaving the row with only the label and picker cells.
                    Select Case st.Tipo

                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.TestoLibero

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(10)
                            c.CssClass = "BlueCell"
                            c.Text = "&nbsp;&nbsp;"
                            If Language.ContainsKey("inseriscidescrizione") Then
                                c.Text &= Language("inseriscidescrizione")
                            Else
                                c.Text &= "inseriscidescrizione"
                            End If
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(40)
                            ' The fixed ID TextDescrizione becomes the client id
                            ' ClientID_TextDescrizione that the confirm handler reads below.
                            Dim txt As New Web.UI.WebControls.TextBox
                            txt.Width = Web.UI.WebControls.Unit.Percentage(90)
                            txt.CssClass = "InputWhite"
                            txt.ID = "TextDescrizione"
                            ' Prefill order: a value already in the request wins, otherwise the
                            ' stored value when editing, otherwise the box stays blank. The same
                            ' order is used for every input below, so values typed before a reload
                            ' are kept.
                            If If(Request("valoretestuale"), "") <> "" Then
                                txt.Text = Request("valoretestuale")
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                txt.Text = ParametroCorrente.ValoreTestuale
                            End If
                            c.Controls.Add(txt)
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(15)
                            r.Cells.Add(c)

                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.SiNo

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(10)
                            c.CssClass = "BlueCell"
                            c.Text = "&nbsp;&nbsp;"
                            If Language.ContainsKey("sceglivalore") Then
                                c.Text &= Language("sceglivalore")
                            Else
                                c.Text &= "sceglivalore"
                            End If
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(40)

                            Dim Dropdown As New Web.UI.WebControls.DropDownList
                            Dropdown.CssClass = "InputWhite"
                            Dropdown.Width = Web.UI.WebControls.Unit.Percentage(90)
                            Dropdown.ID = "DropBoolean"
                            ' Item values are lowercase true and false, matching what is posted
                            ' back through valoretestuale.
                            Dropdown.Items.Add(New Web.UI.WebControls.ListItem(Language.Translate("si", ""), "true"))
                            Dropdown.Items.Add(New Web.UI.WebControls.ListItem(Language.Translate("no", ""), "false"))
                            If If(Request("valoretestuale"), "") <> "" Then
                                ' Boolean.Parse accepts true or false in any case and the result
                                ' is lowered to match the item values; any other text throws,
                                ' which ends in the Catch below and a Nothing result.
                                Dropdown.SelectedValue = Boolean.Parse(Request("valoretestuale")).ToString().ToLower()
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                Dropdown.SelectedValue = ParametroCorrente.ValoreTestuale
                            End If
                            c.Controls.Add(Dropdown)
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(15)
                            r.Cells.Add(c)

                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValoriPredefiniti

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(10)
                            c.Text = "&nbsp;&nbsp;"
                            If Language.ContainsKey("sceglivalore") Then
                                c.Text &= Language("sceglivalore")
                            Else
                                c.Text &= "sceglivalore"
                            End If
                            c.CssClass = "BlueCell"
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(40)
                            Dim droplista As New Web.UI.WebControls.DropDownList
                            droplista.Width = Web.UI.WebControls.Unit.Percentage(90)
                            droplista.ID = "DropValori"
                            ' A blank first item lets the list start with no choice made.
                            Dim item2 As New Web.UI.WebControls.ListItem("", "")
                            droplista.Items.Add(item2)
                            ' ValoriPredefiniti is a comma-separated list and empty entries are
                            ' skipped: A,,B, yields the items blank, A and B.
                            For Each Valore As String In st.ValoriPredefiniti.Split(","c)
                                If Valore <> "" Then
                                    item2 = New Web.UI.WebControls.ListItem(Valore, Valore)
                                    droplista.Items.Add(item2)
                                End If
                            Next
                            If If(Request("valoretestuale"), "") <> "" Then
                                droplista.SelectedValue = Request("valoretestuale")
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                droplista.SelectedValue = ParametroCorrente.ValoreTestuale
                            End If
                            c.Controls.Add(droplista)
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(15)
                            r.Cells.Add(c)

                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValoreNumerico

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(10)
                            c.CssClass = "BlueCell"
                            ' The comparison type decides the label of the value cell; CompresoTra
                            ' also gets a second value box further down.
                            Select Case st.TipoConfronto
                                Case FunzioniAnagrafiche.TipoConfronto.Minore
                                    c.Text = Language.Translate("minore", "")
                                Case FunzioniAnagrafiche.TipoConfronto.Maggiore
                                    c.Text &= Language.Translate("maggiore", "")
                                Case FunzioniAnagrafiche.TipoConfronto.Uguale
                                    c.Text &= Language.Translate("uguale", "")
                                Case FunzioniAnagrafiche.TipoConfronto.CompresoTra
                                    c.Text &= Language.Translate("compresotra", "")
                            End Select

                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(40)

                            Dim Valore1 As New Web.UI.WebControls.TextBox
                            Valore1.CssClass = "InputWhiteRight"
                            Valore1.ID = "TextValore1"
                            ' CheckTextBoxValue with 'decimal' runs on each key release in the
                            ' browser; the same check is set on the second value and tolerance
                            ' boxes.
                            Valore1.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            If st.TipoConfronto = FunzioniAnagrafiche.TipoConfronto.CompresoTra Then
                                Valore1.Width = Web.UI.WebControls.Unit.Pixel(100)
                            Else
                                Valore1.Width = Web.UI.WebControls.Unit.Pixel(100)
                            End If
                            If If(Request("valorenumerico1"), "") <> "" Then
                                Valore1.Text = CType(Request("valorenumerico1"), String)
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                ' Stored numbers are rounded to NumeroDecimali places with
                                ' Math.Round's default to-even rule, so 12.3456 with 2 places
                                ' shows 12.35 and 2.5 with 0 places shows 2.
                                Valore1.Text = CStr(Math.Round(ParametroCorrente.ValoreNumerico1, NumeroDecimali))
                            End If
                            c.Controls.Add(Valore1)

                            ' Only a CompresoTra comparison has a range, so only then is the
                            ' second bound entered, after the label e.
                            If st.TipoConfronto = FunzioniAnagrafiche.TipoConfronto.CompresoTra Then
                                Dim Lab As New Web.UI.WebControls.Label
                                Lab.Style.Add("padding", "5px")
                                Lab.Text = Language.Translate("e", "")
                                c.Controls.Add(Lab)

                                Dim Valore2 As New Web.UI.WebControls.TextBox
                                Valore2.CssClass = "InputWhiteRight"
                                Valore2.Width = Web.UI.WebControls.Unit.Pixel(100)
                                Valore2.ID = "TextValore2"
                                Valore2.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                                If If(Request("valorenumerico2"), "") <> "" Then
                                    Valore2.Text = CType(Request("valorenumerico2"), String)
                                ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                    Valore2.Text = CStr(Math.Round(ParametroCorrente.ValoreNumerico2, NumeroDecimali))
                                End If
                                c.Controls.Add(Valore2)
                            End If

                            Dim Lab2 As New Web.UI.WebControls.Label
                            Lab2.Style.Add("padding", "5px")
                            Lab2.Text = Language.Translate("tolleranza", "")
                            c.Controls.Add(Lab2)

                            Dim DropTipoTolleranza As New Web.UI.WebControls.DropDownList
                            DropTipoTolleranza.ID = "DropTipoTolleranza"
                            DropTipoTolleranza.Width = Web.UI.WebControls.Unit.Pixel(40)
                            DropTipoTolleranza.CssClass = "InputWhiteRight"
                            ' Item values are the integer values of TipoTolleranza as text, so the
                            ' posted tipotolleranza can be matched back to the enum.
                            Dim myitem As New Web.UI.WebControls.ListItem("±", CStr(FunzioniOrdiniProduzione.TipoTolleranza.UgualePiuMeno))
                            DropTipoTolleranza.Items.Add(myitem)
                            myitem = New Web.UI.WebControls.ListItem("+", CStr(FunzioniOrdiniProduzione.TipoTolleranza.Positiva))
                            DropTipoTolleranza.Items.Add(myitem)
                            myitem = New Web.UI.WebControls.ListItem("-", CStr(FunzioniOrdiniProduzione.TipoTolleranza.Negativa))
                            DropTipoTolleranza.Items.Add(myitem)
                            If If(Request("tipotolleranza"), "") <> "" Then
                                DropTipoTolleranza.SelectedValue = Request("tipotolleranza")
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                ' The stored enum is turned into its integer text so it matches
                                ' the item values set above.
                                DropTipoTolleranza.SelectedValue = CStr(CType(ParametroCorrente.TipoTolleranza, Integer))
                            End If
                            c.Controls.Add(DropTipoTolleranza)

                            Dim ValTolleranza As New Web.UI.WebControls.TextBox
                            ValTolleranza.CssClass = "InputWhite"
                            ValTolleranza.Width = Web.UI.WebControls.Unit.Pixel(100)
                            ValTolleranza.ID = "TextTolleranza"
                            ValTolleranza.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            If If(Request("tolleranza"), "") <> "" Then
                                ValTolleranza.Text = CType(Request("tolleranza"), String)
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                ValTolleranza.Text = CStr(Math.Round(ParametroCorrente.Tolleranza, NumeroDecimali))
                            End If
                            c.Controls.Add(ValTolleranza)

                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(15)
                            If Language.ContainsKey("decimaliconsiderati") Then
                                c.Text = Language("decimaliconsiderati")
                            Else
                                c.Text = "decimaliconsiderati"
                            End If
                            ' The number of decimals defined on the specifica tecnica is shown as
                            ' plain text next to the inputs.
                            c.Text &= " : " & st.Decimali
                            r.Cells.Add(c)

                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.[Select]

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(10)

                            c.Text &= Language.Translate("sceglivalore", "")
                            c.CssClass = "BlueCell"
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(40)

                            ' DataBase selects which login connection string the value picker
                            ' searches: PWGLOBAL uses the global one, PWAZIENDA the company one.
                            Dim DB As String = ""
                            If st.DataBase = "PWGLOBAL" Then
                                DB = Login.DBGlobalString
                            ElseIf st.DataBase = "PWAZIENDA" Then
                                DB = Login.DBAziendaString
                            End If

                            ' The value picker searches the table named by the specifica tecnica
                            ' itself, and its hidden field id ClientID_RicercaValori_Hidden is
                            ' read by the confirm handler.
                            Dim contrvalore As New PopUpRicerca.PopupRicerca(Login, "RicercaValori", st.Tabella, Request("container2"), _
                                                                             DB, Application, Request("container3"), _
                                                                             False, Nothing)
                            contrvalore.Width = Web.UI.WebControls.Unit.Percentage(90)
                            If If(Request("valoretestuale"), "") <> "" Then
                                contrvalore.Value = Request("valoretestuale")
                            ElseIf If(Request("azione2"), "") = "modificaparametro" Then
                                contrvalore.Value = ParametroCorrente.ValoreTestuale
                            End If
                            c.Controls.Add(contrvalore)
                            r.Cells.Add(c)

                            c = New Web.UI.WebControls.TableCell
                            c.Width = Web.UI.WebControls.Unit.Percentage(15)
                            r.Cells.Add(c)

                    End Select
                    .Rows.Add(r)

                    r = New Web.UI.WebControls.TableRow
                    c = New Web.UI.WebControls.TableCell
                    c.ColumnSpan = 5
                    c.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right

                    ' The confirm URL carries azione2 and, when editing, confermato2=true and the
                    ' record key; these are the fields AzioniPresseStampiMescole dispatches on.
                    Dim ahref As String = "app=" & TestoJs(Request("app"))
                    ahref &= "&page=" & TestoJs(Request("page"))
                    ahref &= "&azione=" & TestoJs(Request("azione"))
                    If If(Request("azione2"), "") = "modificaparametro" Then
                        ahref &= "&azione2=modificaparametro"
                        ahref &= "&confermato2=true"
                        ahref &= "&chiave=" & TestoJs(CStr(ParametroCorrente.Chiave))
                    Else
                        ahref &= "&azione2=inserisciparametro"
                    End If
                    ahref &= "&chiavecombinazione=" & TestoJs(ChiaveCombinazione)
                    ahref &= "&parametro='+ $('" & Me.ClientID & "_RicercaParametro_Hidden').value +'"
                    ' Each type sends its own input through encodeURIComponent at click time and
                    ' fixed zeros for the fields it has no input for, so valoretestuale,
                    ' valorenumerico1, valorenumerico2 and tolleranza are always present. Only
                    ' ValoreNumerico sends tipotolleranza.
                    Select Case st.Tipo
                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.TestoLibero
                            ahref &= "&valoretestuale='+ encodeURIComponent($('" & Me.ClientID & "_TextDescrizione').value) + '"
                            ahref &= "&valorenumerico1=" & 0
                            ahref &= "&valorenumerico2=" & 0
                            ahref &= "&tolleranza=" & 0
                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.SiNo
                            ahref &= "&valoretestuale='+ encodeURIComponent($('" & Me.ClientID & "_DropBoolean').value) + '"
                            ahref &= "&valorenumerico1=" & 0
                            ahref &= "&valorenumerico2=" & 0
                            ahref &= "&tolleranza=" & 0
                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValoriPredefiniti
                            ahref &= "&valoretestuale='+ encodeURIComponent($('" & Me.ClientID & "_DropValori').value) + '"
                            ahref &= "&valorenumerico1=" & 0
                            ahref &= "&valorenumerico2=" & 0
                            ahref &= "&tolleranza=" & 0
                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.ValoreNumerico
                            ' A numeric parameter posts an empty textual value.
                            ahref &= "&valoretestuale="
                            ahref &= "&valorenumerico1='+ encodeURIComponent($('" & Me.ClientID & "_TextValore1').value) + '"
                            ' Without a range the second bound is sent as 0, since no TextValore2
                            ' box exists in that case.
                            If st.TipoConfronto = FunzioniAnagrafiche.TipoConfronto.CompresoTra Then
                                ahref &= "&valorenumerico2='+ encodeURIComponent($('" & Me.ClientID & "_TextValore2').value) + '"
                            Else
                                ahref &= "&valorenumerico2=" & 0
                            End If
                            ahref &= "&tipotolleranza='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoTolleranza').value) + '"
                            ahref &= "&tolleranza='+ encodeURIComponent($('" & Me.ClientID & "_TextTolleranza').value) + '"
                        Case FunzioniAnagrafiche.TipoSpecificaTecnica.[Select]
                            ahref &= "&valoretestuale='+ encodeURIComponent($('" & Me.ClientID & "_RicercaValori_Hidden').value) + '"
                            ahref &= "&valorenumerico1=" & 0
                            ahref &= "&valorenumerico2=" & 0
                            ahref &= "&tolleranza=" & 0
                    End Select

                    GeneraUrl(ahref, True, True, True, True)
                    ' A plain HTML button is used so the click runs only the AjaxExecute call and
                    ' reloads the container in place.
                    Dim InCal As New System.Web.UI.HtmlControls.HtmlInputButton
                    InCal.ID = "ButtonConferma"
                    InCal.Attributes.Add("class", "ButtonBlue")
                    InCal.Value = Language.Translate("conferma", "")
                    InCal.Attributes.Add("onclick", "AjaxExecute('" & ahref & "','" & Me.ClientID & "_ContainerTableDati','POST');")
                    c.Controls.Add(InCal)

                    r.Cells.Add(c)

                    .Rows.Add(r)
                Else

                    ' With no parameter chosen yet, two empty cells fill the row and no confirm
                    ' row is added.
                    c = New Web.UI.WebControls.TableCell
                    c.Text = "&nbsp;"
                    r.Cells.Add(c)
                    c = New Web.UI.WebControls.TableCell
                    c.Text = "&nbsp;"
                    r.Cells.Add(c)
                    .Rows.Add(r)

                End If

            End With

            Return t

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the action in azione2 posted by the form and returns True only after a successful
    ''' insert or update. Missing azione2 falls to Case Else; any exception is logged and gives
    ''' False.
    ''' </summary>
    Private Function AzioniPresseStampiMescole() As Boolean
        Try
            Select Case If(Request("azione2"), "")
                Case "inserisciparametro"
                    ' Validation returns a message; empty or whitespace-only text means the data
                    ' is accepted.
                    Dim MessaggioErrore As String = ControllaDatiParametriPresseStampiMescole()
                    If Trim(MessaggioErrore) = "" Then
                        InserisciParametroPresseStampiMescole()
                        ' The reload URL omits azione2, so the reloaded table only renders and
                        ' does not repeat the insert.
                        Dim url As String = "app=" & TestoJs(Request("app"))
                        url &= "&page=" & TestoJs(Request("page"))
                        url &= "&azione=" & TestoJs(Request("azione"))
                        url &= "&chiavecombinazione=" & TestoJs(Request("chiavecombinazione"))
                        GeneraUrl(url, True, True, True, True)
                        Dim onload As String = "AjaxExecute('" & url & "','" & Me.ClientID & "_ContainerTableDati','POST');"
                        ' The reload call is emitted as an inline script element added to this
                        ' control, so it runs when the response is placed in the page.
                        Dim mygenerictest As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                        mygenerictest.InnerHtml = onload
                        Me.Controls.Add(mygenerictest)
                        Return True
                    Else
                        Dim mygenerictest As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                        ' On a validation failure the message is passed as informazioni with
                        ' azione=informazioni and page=2, and shown in the container named by
                        ' container2; nothing is saved.
                        mygenerictest.InnerHtml = "AjaxExecute('app=" & TestoJs(Request("app")) & "&page=2&azione=informazioni&informazioni=" & TestoJs(MessaggioErrore) & "','" & TestoJs(Request("container2")) & "','POST')"
                        Me.Controls.Add(mygenerictest)
                        Return False
                    End If
                Case "modificaparametro"
                    ' Without confermato2=true the request only opens the edit form, which the
                    ' table builder prefills from the stored record, so nothing is saved here.
                    If If(Request("confermato2"), "") = "true" Then
                        Dim MessaggioErrore As String = ControllaDatiParametriPresseStampiMescole()
                        If Trim(MessaggioErrore) = "" Then
                            ModificaParametroPresseStampiMescole()
                            Dim url As String = "app=" & TestoJs(Request("app"))
                            url &= "&page=" & TestoJs(Request("page"))
                            url &= "&azione=" & TestoJs(Request("azione"))
                            url &= "&chiavecombinazione=" & TestoJs(Request("chiavecombinazione"))
                            GeneraUrl(url, True, True, True, True)
                            Dim onload As String = "AjaxExecute('" & url & "','" & Me.ClientID & "_ContainerTableDati','POST');"
                            Dim mygenerictest As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                            mygenerictest.InnerHtml = onload
                            Me.Controls.Add(mygenerictest)
                            Return True
                        Else
                            Dim mygenerictest As New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                            mygenerictest.InnerHtml = "AjaxExecute('app=" & TestoJs(Request("app")) & "&page=2&azione=informazioni&informazioni=" & TestoJs(MessaggioErrore) & "','" & TestoJs(Request("container2")) & "','POST')"
                            Me.Controls.Add(mygenerictest)
                            Return False
                        End If
                    End If
                    ' Reached when the edit form is only being opened.
                    Return False
                Case "eliminaparametro"
                    ' Deletes by chiave and emits no reload script.
                    FunzioniOrdiniProduzione.EliminaCombinazionePresseStampiMescoleSuOrdine_Parametri(If(Request("chiave"), ""))
                    Return False
                Case "eliminacombinazione"
                    ' Deletes the combination named by chiavecombinazione and likewise emits no
                    ' reload script.
                    FunzioniOrdiniProduzione.EliminaCombinazionePresseStampiMescoleSuOrdine(If(Request("chiavecombinazione"), ""))
                    Return False
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters for use inside a JavaScript string
    ''' literal, and turns Nothing into an empty string; O'Neil becomes O\'Neil.
    ''' </summary>
    Private Shared Function TestoJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Valore, ""))
    End Function

#End Region

End Class
