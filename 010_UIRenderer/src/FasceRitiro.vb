' Renders and checks the time bands of each day as rows of hour and minute text boxes. The
' constructor sets NumMaxFasce, the number of rows per day. ImpostaRigheInserimento fills a table
' with one row per saved band, then adds spare rows up to that number. It also wires client-side
' add and delete buttons that show or hide nearby rows, and extends a JavaScript URL fragment with
' every field. ControllaDatiFasciaOraria reads back the same request keys (lowercased day, field
' name, row number) and returns the first error code it finds, or an empty string. Rows are
' rendered and checked only up to NumMaxFasce.
Imports PWKernel.Utility
Imports System.Web

Public Class FasceRitiro
    Inherits UIElement
    ''' <summary>
    ''' Lookup for localized labels; the keys 'dalle' and 'alle' are read, and a missing key falls
    ''' back to the key text itself.
    ''' </summary>
    Private Property Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Parameters of the CICLOATTIVO group; within this class only NFASCERITIRO is read from them.
    ''' </summary>
    Private ListaParametriPegasoWeb As Dictionary(Of String, String)
    ''' <summary>
    ''' Highest row number per day; it bounds both the spare rows built and the rows checked, and
    ''' defaults to 5.
    ''' </summary>
    Private NumMaxFasce As Integer

    Public Sub New(ByVal _Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal _ContainerID As String, ByVal LanguageValue As Dictionary(Of String, String))
        MyBase.New(_Login, _ContainerID)
        Language = LanguageValue

        ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)
        NumMaxFasce = 5
        ' Appending "" turns a Nothing value into an empty string, so Trim cannot fail. A missing
        ' or blank NFASCERITIRO keeps 5. A non-numeric value makes Integer.Parse throw, and the
        ' constructor has no handler, so the exception reaches the code creating the object.
        If ListaParametriPegasoWeb.ContainsKey("NFASCERITIRO") AndAlso (ListaParametriPegasoWeb.Item("NFASCERITIRO") & "").Trim <> "" Then
            NumMaxFasce = Integer.Parse(ListaParametriPegasoWeb.Item("NFASCERITIRO"))
        End If
    End Sub

    ''' <summary>
    ''' Adds to table one row for each band in ListaOre for the day Giorno, then spare rows up to
    ''' NumMaxFasce, and adds four query parameters to Url for each row. Entries are read by fixed
    ''' offsets: '0830-1200' yields 08, 30, 12 and 00 from offsets 0, 2, 5 and 7. An entry shorter
    ''' than nine characters throws in Substring; the Catch logs it, leaving table and Url only
    ''' partly built.
    ''' </summary>
    Public Sub ImpostaRigheInserimento(ByVal ClientID As String, ByVal DBData As System.Data.Odbc.OdbcConnection, ByVal Giorno As String, ByRef Url As String, ByRef table As Web.UI.WebControls.Table, ByVal ListaOre As String, ByVal Request As HttpRequest)
        Try
            ' contatore numbers rows from 1 and carries into the spare loop, so IDs never repeat.
            ' contDati ends equal to the count of saved bands.
            Dim contatore As Integer = 0
            Dim TableRow As Web.UI.WebControls.TableRow = Nothing
            Dim cella As Web.UI.WebControls.TableCell = Nothing
            Dim Txt As Web.UI.WebControls.TextBox = Nothing
            Dim BtnP As Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim abilitaimg As Boolean = True
            Dim funzione As String = ""
            ' False only while the first saved row is built; set True after each row, it singles
            ' out the first row for button visibility.
            Dim bloccaplus As Boolean = False
            Dim contDati As Integer = 0

            ' With a blank ListaOre, contatore stays 0 and the spare loop builds all NumMaxFasce
            ' rows.
            If (ListaOre & "").Trim <> "" Then
                ' Split keeps empty entries, so a trailing semicolon yields an empty entry that
                ' fails in Substring.
                For Each orario As String In (ListaOre & "").Trim.Split(";"c)
                    contatore += 1
                    contDati = contDati + 1

                    'aggiunta dei parametri di querystring relativi all'orario
                    Url = Url & "&" & Giorno.ToLower & "orada" & contatore & "='+ $('" & ClientID & "_" & Giorno & "ORADA" & contatore & "').value +'"
                    ' Each fragment closes a single-quoted JavaScript string, concatenates the
                    ' current value of the element with id ClientID, underscore and text box ID,
                    ' and reopens the string. For Giorno 'LUN', row 1 and ClientID C it gives
                    ' &lunorada1='+ $('C_LUNORADA1').value +'. The key is lowercased; the id keeps
                    ' Giorno's case.
                    Url = Url & "&" & Giorno.ToLower & "minda" & contatore & "='+ $('" & ClientID & "_" & Giorno & "MINDA" & contatore & "').value +'"
                    Url = Url & "&" & Giorno.ToLower & "oraa" & contatore & "='+ $('" & ClientID & "_" & Giorno & "ORAA" & contatore & "').value +'"
                    Url = Url & "&" & Giorno.ToLower & "mina" & contatore & "='+ $('" & ClientID & "_" & Giorno & "MINA" & contatore & "').value +'"

                    'creo la riga di html per l'intervallo precaricato
                    TableRow = New Web.UI.WebControls.TableRow
                    ' The client scripts show and hide rows through this ID, prefixed by ClientID
                    ' and an underscore.
                    TableRow.ID = "Row_" & Giorno & contatore
                    'cella (1)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(20)
                    cella.CssClass = "BlueCell"
                    cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                    If Language.ContainsKey("dalle") Then
                        cella.Text = Language.Item("dalle")
                    Else
                        cella.Text = "dalle"
                    End If
                    TableRow.Cells.Add(cella)
                    'cella (2)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                    Txt = New Web.UI.WebControls.TextBox
                    Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                    ' The uppercase ID matches the Url fragments and the SvuotaTextBox calls,
                    ' while the request key uses the lowercased day.
                    Txt.ID = Giorno & "ORADA" & contatore
                    ' A non-blank posted value takes precedence over the saved band, so after a
                    ' repost the user's input is shown instead of the stored time.
                    If (Request.Item(Giorno.ToLower & "orada" & contatore) & "").Trim <> "" Then
                        Txt.Text = Request.Item(Giorno.ToLower & "orada" & contatore)
                    Else
                        ' Falls back to the saved entry, offsets 0 and 1; the characters are shown
                        ' as they are, without a digit check.
                        Txt.Text = (orario & "").Trim.ToString.Substring(0, 2)
                    End If

                    ' Calls the client script CheckTextBoxValue with 'hour' on each key release;
                    ' the minute boxes pass 'minute'.
                    Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                    Txt.CssClass = "InputWhiteRight"
                    cella.Controls.Add(Txt)
                    TableRow.Cells.Add(cella)
                    'cella (3)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(2)
                    cella.CssClass = "BlueCell"
                    cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                    cella.Text = ":"
                    TableRow.Cells.Add(cella)
                    'cella (4)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                    Txt = New Web.UI.WebControls.TextBox
                    Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                    Txt.ID = Giorno & "MINDA" & contatore
                    If (Request.Item(Giorno.ToLower & "minda" & contatore) & "").Trim <> "" Then
                        Txt.Text = Request.Item(Giorno.ToLower & "minda" & contatore)
                    Else
                        Txt.Text = (orario & "").Trim.ToString.Substring(2, 2)
                    End If

                    Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                    Txt.CssClass = "InputWhiteRight"
                    cella.Controls.Add(Txt)
                    TableRow.Cells.Add(cella)
                    'cella (5)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(10)
                    cella.CssClass = "BlueCell"
                    cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                    If Language.ContainsKey("alle") Then
                        cella.Text = Language.Item("alle")
                    Else
                        cella.Text = "alle"
                    End If
                    TableRow.Cells.Add(cella)
                    'cella (6)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                    Txt = New Web.UI.WebControls.TextBox
                    Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                    Txt.ID = Giorno & "ORAA" & contatore
                    If (Request.Item(Giorno.ToLower & "oraa" & contatore) & "").Trim <> "" Then
                        Txt.Text = Request.Item(Giorno.ToLower & "oraa" & contatore)
                    Else
                        Txt.Text = (orario & "").Trim.ToString.Substring(5, 2)
                    End If

                    Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                    Txt.CssClass = "InputWhiteRight"
                    cella.Controls.Add(Txt)
                    TableRow.Cells.Add(cella)
                    'cella (7)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(2)
                    cella.CssClass = "BlueCell"
                    cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                    cella.Text = ":"
                    TableRow.Cells.Add(cella)
                    'cella (8)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                    Txt = New Web.UI.WebControls.TextBox
                    Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                    Txt.ID = Giorno & "MINA" & contatore
                    If (Request.Item(Giorno.ToLower & "mina" & contatore) & "").Trim <> "" Then
                        Txt.Text = Request.Item(Giorno.ToLower & "mina" & contatore)
                    Else
                        Txt.Text = (orario & "").Trim.ToString.Substring(7, 2)
                    End If

                    Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                    Txt.CssClass = "InputWhiteRight"
                    cella.Controls.Add(Txt)
                    TableRow.Cells.Add(cella)
                    'cella (9)
                    cella = New Web.UI.WebControls.TableCell
                    cella.Width = Web.UI.WebControls.Unit.Percentage(10)
                    BtnP = New Web.UI.HtmlControls.HtmlInputButton
                    BtnP.ID = "BtnP_" & Giorno & contatore
                    BtnP.Attributes.Add("class", "ButtonAdd")
                    ' With several saved entries, the first row hides its add button. Every later
                    ' saved row, or a lone entry, shows it while its number is below NumMaxFasce.
                    If (ListaOre & "").Trim.Contains(";") AndAlso bloccaplus = False Then
                        BtnP.Attributes.Add("style", "display:none;")
                    Else
                        ' With a lone saved entry, contatore is 1, so setting NumMaxFasce to 1
                        ' hides the button because there is no spare row to reveal.
                        If contatore < NumMaxFasce Then
                            BtnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            BtnP.Attributes.Add("style", "display:none;")
                        End If
                    End If

                    ' The add button shows the next numbered row (the next saved row or the first
                    ' spare row) and hides its own add and delete buttons. Each hide is guarded by
                    ' an undefined check, so a missing element is skipped.
                    funzione = "$('" & ClientID & "_Row_" & Giorno & (contatore + 1) & "').show();"
                    funzione = funzione & "if($('" & ClientID & "_BtnP_" & Giorno & contatore & "') != undefined) {$('" & ClientID & "_BtnP_" & Giorno & contatore & "').hide();}"
                    funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore & "')!= undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore & "').hide();}"
                    BtnP.Attributes.Add("onclick", funzione)
                    cella.Controls.Add(BtnP)

                    BtnP = New Web.UI.HtmlControls.HtmlInputButton
                    BtnP.ID = "BtnM_" & Giorno & contatore
                    BtnP.Attributes.Add("class", "ButtonDelete")
                    ' Deleting hides this row and shows the previous row's add button. It shows
                    ' the previous delete button only when that row is not row 1, whose delete
                    ' button always stays hidden. For row 1 the previous number is 0, which no
                    ' control has, so the guard skips it.
                    funzione = "$('" & ClientID & "_Row_" & Giorno & contatore & "').hide();"
                    funzione = funzione & "if($('" & ClientID & "_BtnP_" & Giorno & (contatore - 1) & "') != undefined){$('" & ClientID & "_BtnP_" & Giorno & (contatore - 1) & "').show();}"
                    If contatore <> 2 Then
                        funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & (contatore - 1) & "') != undefined){$('" & ClientID & "_BtnM_" & Giorno & (contatore - 1) & "').show();}"
                    End If
                    ' Emptying the four boxes makes the hidden row post blank, which
                    ' ControllaRigaFasciaOraria accepts as an unused band.
                    funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "ORADA" & contatore & "');"
                    funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "MINDA" & contatore & "');"
                    funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "ORAA" & contatore & "');"
                    funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "MINA" & contatore & "');"
                    BtnP.Attributes.Add("onclick", funzione)
                    ' Only the first saved row keeps its delete button hidden.
                    If bloccaplus = True Then
                        BtnP.Attributes.Add("style", "display:block;float:left;")
                    Else
                        BtnP.Attributes.Add("style", "display:none;")
                    End If
                    cella.Controls.Add(BtnP)

                    TableRow.Cells.Add(cella)
                    'aggiungo la nuova riga a quella di input
                    table.Rows.Add(TableRow)
                    bloccaplus = True
                Next
            End If

            'aggiungiamo le righe vuote al numero massimo disponibile
            For c As Integer = 1 To NumMaxFasce - contatore
                ' c runs from 1 to NumMaxFasce - contatore, so saved bands already at or above
                ' NumMaxFasce leave no spare rows. With NumMaxFasce 5 and two saved bands it
                ' builds rows 3, 4 and 5. Because + binds tighter than &, contatore + c is summed
                ' before concatenation: 2 and 1 give 3 in keys and IDs.
                Url = Url & "&" & Giorno.ToLower & "orada" & contatore + c & "='+ $('" & ClientID & "_" & Giorno & "ORADA" & contatore + c & "').value +'"
                Url = Url & "&" & Giorno.ToLower & "minda" & contatore + c & "='+ $('" & ClientID & "_" & Giorno & "MINDA" & contatore + c & "').value +'"
                Url = Url & "&" & Giorno.ToLower & "oraa" & contatore + c & "='+ $('" & ClientID & "_" & Giorno & "ORAA" & contatore + c & "').value +'"
                Url = Url & "&" & Giorno.ToLower & "mina" & contatore + c & "='+ $('" & ClientID & "_" & Giorno & "MINA" & contatore + c & "').value +'"

                TableRow = New Web.UI.WebControls.TableRow
                ' When bands are saved, every spare row starts hidden until the last saved row's
                ' add button reveals one. With none saved, only spare row 1 is visible, since
                ' bloccaplus is still False at c = 1.
                If (ListaOre & "").Trim <> "" Then
                    TableRow.Attributes.Add("style", "display:none")
                Else
                    If bloccaplus = True AndAlso c > 1 Then
                        TableRow.Attributes.Add("style", "display:none")
                    End If
                End If
                TableRow.ID = "Row_" & Giorno & contatore + c
                'cella (1)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(20)
                cella.CssClass = "BlueCell"
                cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                If Language.ContainsKey("dalle") Then
                    cella.Text = Language.Item("dalle")
                Else
                    cella.Text = "dalle"
                End If
                TableRow.Cells.Add(cella)
                'cella (2)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                Txt = New Web.UI.WebControls.TextBox
                Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                Txt.ID = Giorno & "ORADA" & contatore + c
                ' Spare rows are prefilled only from the request, so a reposted value comes back
                ' even in a row rendered hidden.
                If (Request.Item(Giorno.ToLower & "orada" & contatore + c) & "").Trim <> "" Then
                    Txt.Text = Request.Item(Giorno.ToLower & "orada" & contatore + c)
                End If
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                Txt.CssClass = "InputWhiteRight"
                cella.Controls.Add(Txt)
                TableRow.Cells.Add(cella)
                'cella (3)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(2)
                cella.CssClass = "BlueCell"
                cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                cella.Text = ":"
                TableRow.Cells.Add(cella)
                'cella (4)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                Txt = New Web.UI.WebControls.TextBox
                Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                Txt.ID = Giorno & "MINDA" & contatore + c
                If (Request.Item(Giorno.ToLower & "minda" & contatore + c) & "").Trim <> "" Then
                    Txt.Text = Request.Item(Giorno.ToLower & "minda" & contatore + c)
                End If
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                Txt.CssClass = "InputWhiteRight"
                cella.Controls.Add(Txt)
                TableRow.Cells.Add(cella)
                'cella (5)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(10)
                cella.CssClass = "BlueCell"
                cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                If Language.ContainsKey("alle") Then
                    cella.Text = Language.Item("alle")
                Else
                    cella.Text = "alle"
                End If
                TableRow.Cells.Add(cella)
                'cella (6)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                Txt = New Web.UI.WebControls.TextBox
                Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                Txt.ID = Giorno & "ORAA" & contatore + c
                If (Request.Item(Giorno.ToLower & "oraa" & contatore + c) & "").Trim <> "" Then
                    Txt.Text = Request.Item(Giorno.ToLower & "oraa" & contatore + c)
                End If
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                Txt.CssClass = "InputWhiteRight"
                cella.Controls.Add(Txt)
                TableRow.Cells.Add(cella)
                'cella (7)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(2)
                cella.CssClass = "BlueCell"
                cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                cella.Text = ":"
                TableRow.Cells.Add(cella)
                'cella (8)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(5)
                Txt = New Web.UI.WebControls.TextBox
                Txt.Width = Web.UI.WebControls.Unit.Percentage(80)
                Txt.ID = Giorno & "MINA" & contatore + c
                If (Request.Item(Giorno.ToLower & "mina" & contatore + c) & "").Trim <> "" Then
                    Txt.Text = Request.Item(Giorno.ToLower & "mina" & contatore + c)
                End If
                Txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                Txt.CssClass = "InputWhiteRight"
                cella.Controls.Add(Txt)
                TableRow.Cells.Add(cella)
                'cella (9)
                cella = New Web.UI.WebControls.TableCell
                cella.Width = Web.UI.WebControls.Unit.Percentage(10)
                BtnP = New Web.UI.HtmlControls.HtmlInputButton
                BtnP.ID = "BtnP_" & Giorno & contatore + c
                BtnP.Attributes.Add("class", "ButtonAdd")
                ' Reveals the following row and hides this row's own buttons, the same wiring as
                ' the saved rows use.
                funzione = "$('" & ClientID & "_Row_" & Giorno & (contatore + c + 1) & "').show();"
                funzione = funzione & "if($('" & ClientID & "_BtnP_" & Giorno & contatore + c & "') != undefined) {$('" & ClientID & "_BtnP_" & Giorno & contatore + c & "').hide();}"
                ' Every spare row except the one numbered NumMaxFasce shows its add button,
                ' because that row has no next row. Both contDati branches show it, since c is at
                ' least 1.
                If c <> NumMaxFasce - contatore Then
                    If contDati = 0 Then
                        If (c >= 1) Then
                            BtnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            BtnP.Attributes.Add("style", "display:none;")
                        End If
                    Else
                        BtnP.Attributes.Add("style", "display:block;float:left;")
                    End If
                Else
                    BtnP.Attributes.Add("style", "display:none;")
                End If
                funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore + c & "')!= undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore + c & "').hide();}"
                BtnP.Attributes.Add("onclick", funzione)
                cella.Controls.Add(BtnP)

                BtnP = New Web.UI.HtmlControls.HtmlInputButton
                BtnP.ID = "BtnM_" & Giorno & contatore + c
                BtnP.Attributes.Add("class", "ButtonDelete")
                ' Hides this row and shows the previous row's add button, whether that previous
                ' row is saved or spare.
                funzione = "$('" & ClientID & "_Row_" & Giorno & contatore + c & "').hide();"
                funzione = funzione & "if($('" & ClientID & "_BtnP_" & Giorno & contatore + c - 1 & "') != undefined){$('" & ClientID & "_BtnP_" & Giorno & contatore + c - 1 & "').show();}"
                ' c equals NumMaxFasce only when no bands are saved and this is the last spare
                ' row; otherwise the first branch runs.
                If c <> NumMaxFasce Then
                    ' Without saved bands, row 1's delete button stays hidden. The previous delete
                    ' button is shown again only when that previous row is row 2 or higher,
                    ' keeping row 1 without one.
                    If contDati = 0 Then
                        If c > 1 Then
                            BtnP.Attributes.Add("style", "display:block;float:left;")
                        Else
                            BtnP.Attributes.Add("style", "display:none;")
                        End If
                        If c - 1 > 1 Then
                            funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "').show();}"
                        End If
                    Else
                        BtnP.Attributes.Add("style", "display:block;float:left;")
                        ' With saved bands contatore equals contDati, so this is false only for c
                        ' = 1, whose previous row is the last saved one. Its delete button is
                        ' shown again unless it is row 1. With one saved band, deleting spare row
                        ' 2 shows only row 1's add button.
                        If contatore + c - 1 <> contDati Then
                            funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "').show();}"
                        Else
                            If contDati <> 1 Then
                                funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "').show();}"
                            End If
                        End If
                    End If
                Else
                    ' Last row with no saved bands: the delete button is visible, and deleting
                    ' shows the previous row's delete button again.
                    BtnP.Attributes.Add("style", "display:block;float:left;")
                    funzione = funzione & "if($('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "') != undefined){$('" & ClientID & "_BtnM_" & Giorno & contatore + c - 1 & "').show();}"
                End If
                ' Clearing the boxes makes a deleted spare row post blank and pass validation.
                funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "ORADA" & contatore + c & "');"
                funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "MINDA" & contatore + c & "');"
                funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "ORAA" & contatore + c & "');"
                funzione = funzione & "SvuotaTextBox('" & ClientID & "_" & Giorno & "MINA" & contatore + c & "');"
                BtnP.Attributes.Add("onclick", funzione)
                cella.Controls.Add(BtnP)

                TableRow.Cells.Add(cella)
                'aggiungo la nuova riga a quella di input
                table.Rows.Add(TableRow)
                bloccaplus = True
            Next

        Catch ex As Exception
            ' Errors are logged and swallowed; the caller keeps whatever rows and Url text were
            ' built before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks every posted band for the seven day prefixes lun to dom and returns the first error
    ''' code, or an empty string. Rows are scanned in number order, and each row runs through all
    ''' seven days before the next row. So an error in dom row 1 is reported before one in lun row
    ''' 2.
    ''' </summary>
    Public Function ControllaDatiFasciaOraria(ByVal Request As HttpRequest) As String
        Try
            Dim OraInizio As Integer = -1
            Dim OraFine As Integer = -1
            Dim MinutiInizio As Integer = -1
            Dim MinutiFine As Integer = -1
            Dim errore As String = ""

            ' The bound is inclusive, so rows 0 to NumMaxFasce are checked. Rendering starts at 1;
            ' absent row-0 keys read as blank and pass. Saved rows numbered above NumMaxFasce are
            ' not checked.
            For contatore As Integer = 0 To NumMaxFasce
                'inizio controllo (se necessario) dei dati di orario programmati
                errore = ""

                'controllo orari lunedi
                errore = ControllaRigaFasciaOraria("lun", contatore, Request)
                ' Appending "" lets a Nothing result compare as empty; any non-blank code stops
                ' the scan immediately.
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari martedi
                errore = ControllaRigaFasciaOraria("mar", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari mercoledi
                errore = ControllaRigaFasciaOraria("mer", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari giovedi
                errore = ControllaRigaFasciaOraria("gio", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari venerdi
                errore = ControllaRigaFasciaOraria("ven", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari sabato
                errore = ControllaRigaFasciaOraria("sab", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
                'controllo orari domenica
                errore = ControllaRigaFasciaOraria("dom", contatore, Request)
                If (errore & "").Trim <> "" Then
                    Return errore
                End If
            Next

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any unexpected exception is logged and reported as this code, so the caller still
            ' sees a non-empty result.
            Return "er_controlladatifasciaoraria"
        End Try
    End Function

    ''' <summary>
    ''' Checks one day's row, reading keys such as lunorada1, lunoraa1, lunminda1 and lunmina1
    ''' through Request.Item, which searches query string, form, cookies and server variables.
    ''' Returns an empty string for a fully blank or valid row, otherwise the code of the first
    ''' failed check.
    ''' </summary>
    Private Function ControllaRigaFasciaOraria(ByVal Giorno As String, ByVal Numero As Integer, ByVal Request As HttpRequest) As String
        Try
            Dim OraInizio As Integer = -1
            Dim OraFine As Integer = -1
            Dim MinutiInizio As Integer = -1
            Dim MinutiFine As Integer = -1
            ' A row with all four fields blank is an unused band and is accepted: the empty Then
            ' branch falls through to the final Return.
            If (Request.Item(Giorno & "orada" & Numero) & "").Trim = "" AndAlso _
                (Request.Item(Giorno & "oraa" & Numero) & "").Trim = "" AndAlso _
                (Request.Item(Giorno & "minda" & Numero) & "").Trim = "" AndAlso _
                (Request.Item(Giorno & "mina" & Numero) & "").Trim = "" Then
            Else
                ' Once any field is filled, all four must parse, so a half-filled row fails on its
                ' first blank field. The order is start hour, end hour, start minutes, end
                ' minutes. TryParse accepts surrounding spaces and a sign, so ' 8' becomes 8, and
                ' '-1' parses but fails the range check.
                If Integer.TryParse(Request.Item(Giorno & "orada" & Numero), OraInizio) = False Then
                    Return "at_orainizio_nonvalida"
                End If

                If Integer.TryParse(Request.Item(Giorno & "oraa" & Numero), OraFine) = False Then
                    Return "at_orafine_nonvalida"
                End If

                If Integer.TryParse(Request.Item(Giorno & "minda" & Numero), MinutiInizio) = False Then
                    Return "at_minutiinizio_nonvalida"
                End If

                If Integer.TryParse(Request.Item(Giorno & "mina" & Numero), MinutiFine) = False Then
                    Return "at_minutifine_nonvalida"
                End If

                ' Negative values and hours above 23 or minutes above 59 parse successfully, so
                ' they are rejected here.
                If OraInizio < 0 OrElse OraFine < 0 OrElse MinutiInizio < 0 OrElse MinutiFine < 0 OrElse _
                    OraInizio > 23 OrElse OraFine > 23 OrElse MinutiInizio > 59 OrElse MinutiFine > 59 Then
                    Return "at_errorevalori"
                End If

                ' Start must be strictly earlier than end. 10:30-10:30 and 11:00-10:59 fail,
                ' 10:30-10:31 passes, and a band across midnight such as 22:00-02:00 fails. The
                ' day goes into the code, as in at_lun_iniziosuccessivofine.
                If OraInizio > OraFine OrElse (OraInizio = OraFine AndAlso MinutiInizio >= MinutiFine) Then
                    Return "at_" & Giorno & "_iniziosuccessivofine"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any unexpected exception is logged and turned into this non-empty code, which the
            ' calling loop returns at once.
            Return "er_ControllaRigaFasciaOraria"
        End Try
    End Function
End Class
