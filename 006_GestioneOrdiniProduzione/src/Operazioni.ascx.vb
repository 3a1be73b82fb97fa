' Builds the defects table shown in the window for editing a detection record. It adds one row for
' each stored defect, then one row for each newly added input slot, then blank rows that pad the
' grid. Posted request fields take precedence over stored values, so re-rendering after an Ajax
' post keeps what the user typed. Delete buttons post back through AjaxExecute to the given Url
' with a confermato action and target the container named in the request's container2 field. Any
' exception is logged against the logged-in user and makes the function return Nothing.
Imports PopUpRicerca
Imports TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports FileUpload
Imports WebWindow
Imports UIRenderer
Imports ExcelMaker
Imports PWKernel
Imports OnBarcode.Barcode.BarcodeScanner
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Private Function GeneraWindowModificaRilevazione_Tabella_Difettosita_Dati(ByRef DBData As Odbc.OdbcConnection,
                                                                              ByVal ChiaveRilevazione As Integer,
                                                                              ByVal ListaDifettosita As ArrayList,
                                                                              ByVal NumNuoveDifettosita As Integer,
                                                                              ByVal Url As String) As Table
        Try
            Dim Difettosita As PWKernel.FunzioniOrdiniProduzione.Difettosita
            Dim TextNumDif As TextBox = Nothing
            Dim CellaTabella As TableCell = Nothing
            Dim RicercaDifettosita As PopUpRicerca.PopupRicerca = Nothing
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CssClass = "CoolGrid"
            Tabella.Style.Add("empty-cells", "show")
            Dim Riga As TableRow
            Dim NumRighe As Integer = 0

            ' The typed loop variable casts each ArrayList item to Difettosita. An item of another
            ' type throws here, which leads to the Catch block and a Nothing result.
            For Each Difettosita In ListaDifettosita
                Riga = New TableRow
                Riga.Style.Add("height", "25px")
                Riga.CssClass = "WhiteRow"

                'Descrizione difetto 
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(75)
                CellaTabella.CssClass = "CellaBordataInferiore"
                ' Looks up the defect code in an_prz_difetti by CODICE and returns its
                ' DESCRIZIONE. Appending "" turns a Nothing lookup result into an empty cell text.
                CellaTabella.Text = Utility.GetCodeValue(DBData, "an_prz_difetti", Difettosita.CodiceDifettosita, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Riga.Cells.Add(CellaTabella)

                'Numero difetto
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(15)
                CellaTabella.CssClass = "CellaBordataInferiore"
                ' Adding the defect key to the ID keeps every count box distinct inside the table,
                ' for example TextNumDif12 for key 12.
                TextNumDif = New TextBox With {
                    .ID = "TextNumDif" & Difettosita.Chiave,
                    .CssClass = "InputRedRight",
                    .Width = Unit.Percentage(90)
                }
                TextNumDif.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")

                ' A posted value under numdif plus the key, such as numdif12, wins over the stored
                ' count. Otherwise the stored count is shown only when it is positive, so a zero
                ' count leaves the box empty.
                If Request("numdif" & Difettosita.Chiave).IsNotEmpty Then
                    TextNumDif.Text = Request("numdif" & Difettosita.Chiave)
                Else
                    If Difettosita.NumeroDifettosita > 0 Then
                        TextNumDif.Text = Difettosita.NumeroDifettosita
                    End If
                End If
                CellaTabella.Controls.Add(TextNumDif)
                Riga.Cells.Add(CellaTabella)

                'Colonna di cancellazione
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(10)
                CellaTabella.CssClass = "CellaBordataInferiore"
                CellaTabella.HorizontalAlign = HorizontalAlign.Center
                ' A stored defect can only be deleted when both its recovered quantity and its
                ' non-recovered count are zero. Otherwise the cell stays empty.
                If Difettosita.QtaRecuperata = 0 AndAlso Difettosita.NumeroNonRecuperate = 0 Then
                    Dim ButtonElimina As New HtmlControls.HtmlInputButton()
                    ButtonElimina.Attributes.Add("class", "ButtonDelete")
                    ButtonElimina.Attributes.Add("title", Language.Translate("eliminadifettosita", ""))
                    ' The click disables the window's action keys and its toolbar's function keys,
                    ' then posts the defect key with confermato=eliminadifettosita. The parameters
                    ' are joined with "&", so Url must already carry a query string.
                    ButtonElimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=eliminadifettosita&chiavedifettosita=" & Difettosita.Chiave & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
                    CellaTabella.Controls.Add(ButtonElimina)
                End If
                Riga.Cells.Add(CellaTabella)

                Tabella.Rows.Add(Riga)
                NumRighe += 1
            Next

            'Righe aggiunte
            For NumInput As Integer = 1 To NumNuoveDifettosita
                Riga = New TableRow
                Riga.Style.Add("height", "25px")
                Riga.CssClass = "WhiteRow"

                'Descrizione difetto
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(75)
                CellaTabella.CssClass = "CellaBordataInferiore"
                ' The slot index makes each search popup's name unique, for example
                ' RicercaDifettositaNuo2 for the second slot.
                RicercaDifettosita = New PopUpRicerca.PopupRicerca(Login, "RicercaDifettositaNuo" & NumInput, "an_prz_difetti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                RicercaDifettosita.Width = Unit.Percentage(90)
                ' Restores the defect code already chosen for this slot from the posted
                ' difettositanuo field with the same index.
                If Request("difettositanuo" & NumInput).IsNotEmpty Then
                    RicercaDifettosita.Value = Request("difettositanuo" & NumInput)
                End If
                CellaTabella.Controls.Add(RicercaDifettosita)
                Riga.Cells.Add(CellaTabella)

                'Numero difetto
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(15)
                CellaTabella.CssClass = "CellaBordataInferiore"
                TextNumDif = New TextBox With {
                    .ID = "TextNumDifNuo" & NumInput,
                    .CssClass = "InputRedRight",
                    .Width = Unit.Percentage(90)
                }
                TextNumDif.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                ' Restores the count typed for this new slot from the posted numdifnuo field with
                ' the same index.
                If Request("numdifnuo" & NumInput).IsNotEmpty Then
                    TextNumDif.Text = Request("numdifnuo" & NumInput)
                End If
                CellaTabella.Controls.Add(TextNumDif)
                Riga.Cells.Add(CellaTabella)

                'Colonna di cancellazione
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(10)
                CellaTabella.CssClass = "CellaBordataInferiore"
                CellaTabella.HorizontalAlign = HorizontalAlign.Center

                ' Only the last new slot gets a delete button. Its request carries no slot index,
                ' only the eliminadifettositanuo action.
                If NumInput = NumNuoveDifettosita Then
                    Dim ButtonElimina As New HtmlControls.HtmlInputButton()
                    ButtonElimina.Attributes.Add("class", "ButtonDelete")
                    ButtonElimina.Attributes.Add("title", Language.Translate("eliminadifettosita", ""))
                    ButtonElimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=eliminadifettositanuo','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
                    CellaTabella.Controls.Add(ButtonElimina)
                End If
                Riga.Cells.Add(CellaTabella)

                Tabella.Rows.Add(Riga)
                NumRighe += 1
            Next

            'Completo le righe vuote
            For NumRigheVuote As Integer = NumRighe To 5
                Riga = New TableRow
                Riga.Style.Add("height", "25px")
                Riga.CssClass = "WhiteRow"

                'Descrizione difetto
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(75)
                CellaTabella.CssClass = "CellaBordataInferiore"
                Riga.Cells.Add(CellaTabella)

                'Numero difetto
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(15)
                CellaTabella.CssClass = "CellaBordataInferiore"
                Riga.Cells.Add(CellaTabella)

                'Colonna di cancellazione
                CellaTabella = New TableCell
                CellaTabella.Width = Unit.Percentage(10)
                CellaTabella.CssClass = "CellaBordataInferiore"
                Riga.Cells.Add(CellaTabella)

                Tabella.Rows.Add(Riga)
            Next


            Return Tabella
        Catch ex As Exception
            ' The error is logged with the current user and Nothing is returned, so the caller
            ' must handle a missing table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
