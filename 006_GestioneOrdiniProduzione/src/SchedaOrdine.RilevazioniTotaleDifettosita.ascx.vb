' Builds parts of an order sheet's production-phase grid: an actions menu for each time detection,
' a totals row with hours and defect count, and a defect-list panel read through an ODBC
' connection. Each menu entry is a query string that is passed to GeneraUrl and then embedded in
' an AjaxExecute call, which posts to the container named by the request's container2 value. The
' defect panel is built as header, body and footer. The body adds the defect counts into a ByRef
' total that the footer then receives, so the body must be built first. Each builder catches
' exceptions and logs them with the current user; the functions then return Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniComuniClienti
Imports System.Web.UI.DataVisualization.Charting
Imports TelnoVan.Extensions

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Reads the named request item and escapes it for use as a query-string value. Appending ""
    ''' turns a missing item into an empty string. EscapeDataString percent-encodes reserved
    ''' characters, so a value such as "a&amp;b" becomes "a%26b" and cannot add extra parameters to
    ''' the string built by the callers.
    ''' </summary>
    Private Function ParametroUrl(Nome As String) As String
        Return System.Uri.EscapeDataString(Request.Item(Nome) & "")
    End Function

    ''' <summary>
    ''' Supplies the target container for AjaxExecute. The container2 value is
    ''' JavaScript-string-encoded because it is placed inside a single-quoted literal in the
    ''' generated onclick code. A missing value yields an empty string.
    ''' </summary>
    Private Function ContenitoreRichiesta() As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "")
    End Function

    ''' <summary>
    ''' Appends one centered cell, 4% wide, to Row. The cell holds an actions button that opens a
    ''' cascade menu of the operations allowed for this detection. The button and the menu are
    ''' attached only if at least one entry was added. Otherwise the cell stays empty, which keeps
    ''' the row's column count the same. An exception anywhere in the method skips the final
    ''' Row.Cells.Add, so that row ends up one cell short.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Dati_CascadeMenu(ByRef Row As TableRow, FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ProgrammaProd As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione, Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre, Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione, ListaProgramma As System.Collections.ArrayList)
        Try
            Dim Cell As New TableCell
            Cell.Width = Unit.Percentage(4)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Dim LabelPulsanti As String = ""
            ' Label lookup with the key itself as fallback. Every menu entry below repeats this
            ' pattern, so a missing translation shows the raw key.
            If Language.ContainsKey("azioni") Then
                LabelPulsanti = Language.Item("azioni")
            Else
                LabelPulsanti = "azioni"
            End If
            Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "MenuR_" & Rilevazione.Chiave, Me.ClientID, True, False, LabelPulsanti, 0)

            Dim ButtonMenu As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonMenu.ID = "ButtonMenuR_" & Rilevazione.Chiave
            ButtonMenu.Attributes.Add("class", "ButtonDownload")
            Dim PulsanteAggiunto As Boolean = False

            ' The reservations entry does not depend on the sheet mode or on the order state. It
            ' is added whenever the plant deposits by reservations. It calls GeneraUrl with a
            ' different flag set from the editing entries and does not send the open-phases value.
            If Impianto.ModalitaVersamento = PWKernel.FunzioniAnagrafiche.ModalitaVersamento.Prenotazioni Then
                Dim FlussoOperativo As String = "app=" & ParametroUrl("app")
                FlussoOperativo &= "&page=2"
                FlussoOperativo &= "&azione=visualizzaprenotazioni"
                FlussoOperativo &= "&kril=" & Rilevazione.Chiave
                GeneraUrl(FlussoOperativo, True, False, False, False)
                ' Uses Language.Translate rather than the ContainsKey fallback used for every
                ' other label in this method.
                Dim LabelVisualizzaPrenotazioni As String = Language.Translate("prenotazioniproduzione")
                CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonPackageUp", LabelVisualizzaPrenotazioni)
                PulsanteAggiunto = True
            End If

            ' Every entry from here on requires GestioneMD mode.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.GestioneMD Then
                ' Neither the order nor this phase may be cancelled. The phase state is compared
                ' against the order-state enumeration.
                If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Cancellato AndAlso FaseProd.StatoFase <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Cancellato Then
                    ' A DateTime that was never set has year 1, so Year > 1 means the detection
                    ' has an end time. The ABILITACORREZIONI function flag bypasses this check.
                    ' Boolean.Parse throws on any text other than True or False; the outer handler
                    ' catches that, and the row loses its actions cell.
                    If Rilevazione.DataOraFine.Year > 1 OrElse (ListaFunzioni.ContainsKey("ABILITACORREZIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("ABILITACORREZIONI"))) Then
                        ' Continues when the detection is not fully accounted for, or when
                        ' corrections are enabled. Example: Quantita 100, QuantitaVersata 60 and
                        ' TotaleNonRecuperati 10 give 70, which differs from 100, so the edit
                        ' entry and the checks below follow.
                        If (Rilevazione.QuantitaVersata + Rilevazione.TotaleNonRecuperati) <> Rilevazione.Quantita OrElse (ListaFunzioni.ContainsKey("ABILITACORREZIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("ABILITACORREZIONI"))) Then
                            Dim FlussoOperativo As String = "app=" & ParametroUrl("app")
                            FlussoOperativo &= "&page=2"
                            FlussoOperativo &= "&azione=modificarilevazione"
                            FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                            ' The first apostrophe closes the JavaScript literal that AjaxExecute
                            ' receives. The browser then appends the encoded value of the hidden
                            ' open-phases field at click time and reopens the literal. This string
                            ' is therefore valid only inside the single-quoted first argument of
                            ' AjaxExecute.
                            FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                            GeneraUrl(FlussoOperativo, True, True, True, True)
                            Dim ActTitle As String = ""
                            If Language.ContainsKey("modificarilevazione") Then
                                ActTitle = Language.Item("modificarilevazione")
                            Else
                                ActTitle = "modificarilevazione"
                            End If
                            CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonModify", ActTitle)
                            PulsanteAggiunto = True


                            ' Deposit options appear only while some quantity is still left. With
                            ' the figures above, 100 > 70 leaves 30 to deposit.
                            If Rilevazione.Quantita > (Rilevazione.QuantitaVersata + Rilevazione.TotaleNonRecuperati) Then

                                Dim AggiungiVersamento As Boolean = False
                                Dim AbilitaVersamenti As Boolean = True

                                ' Outside VELVORO mode and automatic withdrawals,
                                ' AggiungiVersamento stays False and AbilitaVersamenti stays
                                ' True. Only the plain deposit button can then appear.
                                If (ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO"))) OrElse (ObjLinea.PrelieviAutomaticiProduzione) Then



                                    ' Chooses the waste measure used in the surplus checks. True
                                    ' uses QuantitaScarti; False uses QuantitaNonRecuperata and,
                                    ' at program level, gross production.
                                    Dim TipoModalitaVersamento As Boolean = False

                                    ' Line membership is a substring test: the line code may
                                    ' appear anywhere inside the parameter text. Only this first
                                    ' check rejects a blank line. In the next two checks,
                                    ' IndexOf("") returns 0, so a blank line matches whenever
                                    ' their key exists.
                                    If (Ordine.LineaProduzione & "").Trim <> "" AndAlso ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTACONDOC") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTACONDOC").Trim.IndexOf(Ordine.LineaProduzione & "") <> -1 Then
                                        TipoModalitaVersamento = True
                                    ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTA") AndAlso ListaParametri("ELCOLINEAVERSAMENTOTERZISTA").Trim.IndexOf(Ordine.LineaProduzione) <> -1 Then
                                        TipoModalitaVersamento = True
                                    ElseIf ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOCONTASCARTI") AndAlso ListaParametri("ELCOLINEAVERSAMENTOCONTASCARTI").Trim.IndexOf(Ordine.LineaProduzione) <> -1 Then
                                        TipoModalitaVersamento = True
                                    Else
                                        ' With none of the listed lines matching, automatic
                                        ' withdrawals on the line are enough to select the
                                        ' scrap-based measure.
                                        If ObjLinea.PrelieviAutomaticiProduzione Then
                                            TipoModalitaVersamento = True
                                        End If
                                    End If

                                    If TipoModalitaVersamento Then
                                        ' Order-level surplus net of scrap. Example: Quantita 100,
                                        ' QuantitaProdotta 115, QuantitaScarti 5 gives 110 > 100,
                                        ' so the distribute entry is offered.
                                        If (Ordine.QuantitaProdotta - Ordine.QuantitaScarti) > Ordine.Quantita Then
                                            AggiungiVersamento = True
                                            ' The percentage uses gross production. In the example
                                            ' it is (115-100)/100*100 = 15, so a tolerance of 10
                                            ' hides the deposit entry. A zero order quantity
                                            ' cannot give a finite Decimal here, and the resulting
                                            ' exception drops the whole actions cell.
                                            Dim DeltaScarti As Decimal = (Ordine.QuantitaProdotta - Ordine.Quantita) / Ordine.Quantita * 100
                                            If DeltaScarti > Impianto.TolleranzaQuantitaVersamento Then
                                                AbilitaVersamenti = False
                                            End If
                                        End If
                                        'Adesso controlliamo che le prpduzioni su quella linea sono > della quantità ordinata
                                        If AggiungiVersamento = False Then
                                            ' Runs only when the order-level check found no
                                            ' surplus. It sums the shortfall of the other program
                                            ' entries in ListaProgramma. Example: this entry has
                                            ' 50 ordered and 60 net produced, and another has 40
                                            ' ordered and 30 net produced, giving 10. Any positive
                                            ' sum offers distribution and hides the deposit entry.
                                            If (ProgrammaProd.QuantitaProdotta - ProgrammaProd.QuantitaScarti) > ProgrammaProd.Quantita Then
                                                Dim TotEccesso As Decimal = 0
                                                For Each ElementoProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgramma
                                                    ' The current program entry is skipped by key, so
                                                    ' its own surplus never offsets the sum.
                                                    If ElementoProgramma.Chiave <> ProgrammaProd.Chiave Then
                                                        If ElementoProgramma.Quantita > (ElementoProgramma.QuantitaProdotta - ElementoProgramma.QuantitaScarti) Then
                                                            TotEccesso += ElementoProgramma.Quantita - (ElementoProgramma.QuantitaProdotta - ElementoProgramma.QuantitaScarti)
                                                        End If
                                                    End If
                                                Next
                                                If TotEccesso > 0 Then
                                                    AggiungiVersamento = True
                                                    AbilitaVersamenti = False
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Same order-level test, but it subtracts the
                                        ' non-recovered quantity instead of scrap. The tolerance
                                        ' percentage is computed the same way as in the scrap
                                        ' branch.
                                        If (Ordine.QuantitaProdotta - Ordine.QuantitaNonRecuperata) > Ordine.Quantita Then
                                            AggiungiVersamento = True
                                            Dim DeltaScarti As Decimal = (Ordine.QuantitaProdotta - Ordine.Quantita) / Ordine.Quantita * 100
                                            If DeltaScarti > Impianto.TolleranzaQuantitaVersamento Then
                                                AbilitaVersamenti = False
                                            End If
                                        End If
                                        If AggiungiVersamento = False Then
                                            ' At program level this branch compares gross
                                            ' production with no scrap deduction, both for this
                                            ' entry and for the others it sums.
                                            If ProgrammaProd.QuantitaProdotta > ProgrammaProd.Quantita Then
                                                Dim TotEccesso As Decimal = 0
                                                For Each ElementoProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgramma
                                                    If ElementoProgramma.Chiave <> ProgrammaProd.Chiave Then
                                                        If ElementoProgramma.Quantita > ElementoProgramma.QuantitaProdotta Then
                                                            TotEccesso += ElementoProgramma.Quantita - ElementoProgramma.QuantitaProdotta
                                                        End If
                                                    End If
                                                Next
                                                If TotEccesso > 0 Then
                                                    AggiungiVersamento = True
                                                    AbilitaVersamenti = False
                                                End If
                                            End If
                                        End If
                                    End If

                                End If

                                ' The distribute entry can appear alongside a deposit entry only
                                ' from the order-level path within tolerance. The program-level
                                ' path always clears AbilitaVersamenti.
                                If AggiungiVersamento Then
                                    FlussoOperativo = "app=" & ParametroUrl("app")
                                    FlussoOperativo &= "&page=2"
                                    FlussoOperativo &= "&azione=distribuisciqprod"
                                    FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                    FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                    GeneraUrl(FlussoOperativo, True, True, True, True)
                                    ActTitle = ""
                                    If Language.ContainsKey("distribuisciqprod") Then
                                        ActTitle = Language.Item("distribuisciqprod")
                                    Else
                                        ActTitle = "distribuisciqprod"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonDeposit", ActTitle)
                                    PulsanteAggiunto = True
                                End If
                                ' In VELVORO mode, the deposit button additionally requires a
                                ' non-blank order line that does not appear in
                                ' ELCOLINEAVERSAMENTOTERZISTACONDOC.
                                If (ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO"))) AndAlso AbilitaVersamenti Then
                                    ' A missing ELCOLINEAVERSAMENTOTERZISTACONDOC key counts as
                                    ' the line not being listed. The same substring test as above
                                    ' applies.
                                    If (Ordine.LineaProduzione & "").Trim <> "" AndAlso (Not ListaParametri.ContainsKey("ELCOLINEAVERSAMENTOTERZISTACONDOC") OrElse ListaParametri("ELCOLINEAVERSAMENTOTERZISTACONDOC").Trim.IndexOf(Ordine.LineaProduzione & "") = -1) Then

                                        FlussoOperativo = "app=" & ParametroUrl("app")
                                        FlussoOperativo &= "&page=2"
                                        FlussoOperativo &= "&azione=versaquantita"
                                        FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                        FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                        GeneraUrl(FlussoOperativo, True, True, True, True)
                                        ActTitle = ""
                                        If Language.ContainsKey("versaquantita") Then
                                            ActTitle = Language.Item("versaquantita")
                                        Else
                                            ActTitle = "versaquantita"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonPackageDown", ActTitle)
                                        PulsanteAggiunto = True
                                    End If
                                ElseIf AbilitaVersamenti Then

                                    FlussoOperativo = "app=" & ParametroUrl("app")
                                    FlussoOperativo &= "&page=2"
                                    FlussoOperativo &= "&azione=versaquantita"
                                    FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                    FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                    GeneraUrl(FlussoOperativo, True, True, True, True)
                                    ActTitle = ""
                                    If Language.ContainsKey("versaquantita") Then
                                        ActTitle = Language.Item("versaquantita")
                                    Else
                                        ActTitle = "versaquantita"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonPackageDown", ActTitle)
                                    PulsanteAggiunto = True
                                End If


                            ElseIf Rilevazione.QuantitaVersata > 0 Then
                                ' Reached when nothing is left to deposit and some quantity has
                                ' already been deposited. For example, Quantita 100 with
                                ' QuantitaVersata 90 and TotaleNonRecuperati 10 leaves 0. Editing
                                ' deposits then also requires the ABILITACORREZIONI flag.
                                If (ListaFunzioni.ContainsKey("ABILITACORREZIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("ABILITACORREZIONI"))) Then
                                    FlussoOperativo = "app=" & ParametroUrl("app")
                                    FlussoOperativo &= "&page=2"
                                    FlussoOperativo &= "&azione=modificaversamenti"
                                    FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                    FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                    GeneraUrl(FlussoOperativo, True, True, True, True)
                                    ActTitle = ""
                                    If Language.ContainsKey("modificaversamenti") Then
                                        ActTitle = Language.Item("modificaversamenti")
                                    Else
                                        ActTitle = "modificaversamenti"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonPackageDown", ActTitle)
                                    PulsanteAggiunto = True
                                End If
                            End If
                            ' Independent of the quantity branch above. A detection with no
                            ' deposited quantity can be deleted; once anything is deposited, only
                            ' variant management may be offered.
                            If Rilevazione.QuantitaVersata = 0 Then
                                FlussoOperativo = "app=" & ParametroUrl("app")
                                FlussoOperativo &= "&page=2"
                                FlussoOperativo &= "&azione=eliminarilevazione"
                                FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                FlussoOperativo &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                GeneraUrl(FlussoOperativo, True, True, True, True)
                                ActTitle = ""
                                If Language.ContainsKey("eliminarilevazione") Then
                                    ActTitle = Language.Item("eliminarilevazione")
                                Else
                                    ActTitle = "eliminarilevazione"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonDelete", ActTitle)
                                PulsanteAggiunto = True
                            Else
                                Dim GestioneVarianti As Boolean
                                ' A missing or blank GESTISCIVARIANTI module value means off. Any
                                ' other non-boolean text makes Boolean.Parse throw into the outer
                                ' handler.
                                If ListaModuli.ContainsKey("GESTISCIVARIANTI") AndAlso (ListaModuli.Item("GESTISCIVARIANTI") & "").Trim <> "" Then
                                    GestioneVarianti = Boolean.Parse(ListaModuli.Item("GESTISCIVARIANTI"))
                                Else
                                    GestioneVarianti = False
                                End If

                                If GestioneVarianti Then
                                    ' Unlike the other editing entries, this request carries no
                                    ' open-phases value.
                                    FlussoOperativo = "app=" & ParametroUrl("app")
                                    FlussoOperativo &= "&page=2"
                                    FlussoOperativo &= "&azione=gestiscivariantivers"
                                    FlussoOperativo &= "&chiaverilevazione=" & Rilevazione.Chiave
                                    GeneraUrl(FlussoOperativo, True, True, True, True)
                                    ActTitle = ""
                                    If Language.ContainsKey("gestiscivarianti") Then
                                        ActTitle = Language.Item("gestiscivarianti")
                                    Else
                                        ActTitle = "gestiscivarianti"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & FlussoOperativo & "','" & ContenitoreRichiesta() & "','POST');", "ButtonModify", ActTitle)
                                    PulsanteAggiunto = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The menu is added to this control's own Controls, not to the cell, and only the
            ' button sits in the cell. Rows with no entries therefore render an empty cell and no
            ' menu.
            If PulsanteAggiunto Then
                CascadeMenu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                Cell.Controls.Add(ButtonMenu)
                Me.Controls.Add(CascadeMenu)
            End If

            ' The cell is appended even when empty, so every detection row keeps the same number
            ' of columns.
            Row.Cells.Add(Cell)
        Catch ex As Exception
            ' Logging here swallows the error. The row is returned without this cell.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row total table. In GestioneMD mode the column widths are 48+8+8+4+8+8+8+4 plus
    ''' an extra 4, which totals 100. Otherwise they are 52+8+8+4+8+8+8+4 = 100. This keeps the
    ''' columns aligned with the detection rows, which carry the 4% actions column only in that
    ''' mode.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Totale(FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ProgrammaProd As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione, TotaleOre As Decimal, TotaleDifettosita As Integer) As Table
        Try
            Dim MainTable As New Table
            MainTable.Width = Unit.Percentage(100)
            MainTable.CellPadding = 0
            MainTable.CellSpacing = 0

            Dim Row As New TableRow
            Dim Cell As New TableCell
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.GestioneMD Then
                Cell.Width = Unit.Percentage(48)
            Else
                Cell.Width = Unit.Percentage(52)
            End If
            Cell.CssClass = "BoldBlueCell"
            If Language.ContainsKey("totale") Then
                Cell.Text = Language.Item("totale")
            Else
                Cell.Text = "totale"
            End If
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' The total hours are shown through Utility.ConvertFromHHCCToHHMM, not as the raw
            ' decimal.
            Cell.Text = Utility.ConvertFromHHCCToHHMM(TotaleOre)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.Text = ""
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(4)
            Cell.Text = ""
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' The Integer defect total is converted implicitly to text. It lines up with the 8%
            ' column at the same position in the detection rows.
            Cell.Text = TotaleDifettosita
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Width = Unit.Percentage(4)
            Cell.CssClass = "BoldCell"

            Dim ButtonVisDifettosita As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonVisDifettosita.Attributes.Add("class", "ButtonInfo")
            ' The button reloads the defect list on demand. Unlike the menu entries, it keeps the
            ' current page value and identifies the phase rather than a detection.
            Dim FlussoOperativo As String = "app=" & ParametroUrl("app")
            FlussoOperativo &= "&page=" & ParametroUrl("page")
            FlussoOperativo &= "&azione=visualizzadifettosita"
            FlussoOperativo &= "&chiavefase=" & FaseProd.Chiave
            GeneraUrl(FlussoOperativo, True, True, False, True)
            ' The target id is this control's ClientID plus _ContainerDifettosita_ and the program
            ' key. That is the same suffix the panel DIV uses as its ID, so the response replaces
            ' the panel for this program entry.
            ButtonVisDifettosita.Attributes.Add("onclick", "AjaxExecute('" & FlussoOperativo & "','" & Me.ClientID & "_ContainerDifettosita_" & ProgrammaProd.Chiave & "','POST');")
            If Language.ContainsKey("infodifettosita") Then
                ButtonVisDifettosita.Attributes.Add("title", Language.Item("infodifettosita"))
            Else
                ButtonVisDifettosita.Attributes.Add("title", "infodifettosita")
            End If
            Cell.Controls.Add(ButtonVisDifettosita)
            Row.Cells.Add(Cell)

            ' The trailing 4% cell matches the actions column that only GestioneMD rows contain.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.GestioneMD Then
                Cell = New TableCell
                Cell.Width = Unit.Percentage(4)
                Row.Cells.Add(Cell)
            End If

            MainTable.Rows.Add(Row)

            Return MainTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing on failure and must check for it before adding the result to
            ' a row.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the defect table in a DIV whose ID carries the program key, so the info button's AJAX
    ''' call can replace this panel's content. The function has no declared return type and returns
    ''' the DIV as Object.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita(ByRef DBData As System.Data.Odbc.OdbcConnection, ChiaveFase As Integer, ChiaveProgramma As Integer, ChiaveRilevazione As Integer)
        Try
            Dim ContainerDifettosita As New HtmlControls.HtmlGenericControl("DIV")
            ContainerDifettosita.ID = "ContainerDifettosita_" & ChiaveProgramma
            ContainerDifettosita.Controls.Add(CreaTabellaDifettosita(DBData, ChiaveFase, ChiaveProgramma, ChiaveRilevazione))
            Return ContainerDifettosita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds three rows: a title, the scrolling defect grid, and a non-breaking-space spacer. The
    ''' defect total starts at 0 and is filled by the body builder through ByRef.
    ''' </summary>
    Private Function CreaTabellaDifettosita(ByRef DBData As System.Data.Odbc.OdbcConnection, ChiaveFase As Integer, ChiaveProgramma As Integer, ChiaveRilevazione As Integer) As Table
        Try

            Dim MainTable As New Table
            MainTable.Width = Unit.Percentage(100)
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("elencodifettosita") Then
                Cell.Text = Language("elencodifettosita")
            Else
                Cell.Text = "elencodifettosita"
            End If
            Row.Cells.Add(Cell)
            MainTable.Rows.Add(Row)

            Row = New TableRow

            Cell = New TableCell
            Dim TotaleDifettosita As Integer = 0
            ' The scroll table's ID includes the program key, so several panels can coexist within
            ' this control.
            Dim ScrollTDife As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrolldifettosita_" & ChiaveProgramma, 115, True, 0, True, True)
            ScrollTDife.Header = StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Header()
            ScrollTDife.Body = StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Dati(DBData, ChiaveFase, ChiaveProgramma, ChiaveRilevazione, TotaleDifettosita)
            ' The footer must be built after the body, because the body fills TotaleDifettosita.
            ' Swapping these two lines would always show a total of 0.
            ScrollTDife.Footer = StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Totale(TotaleDifettosita)

            Cell.Controls.Add(ScrollTDife)
            Row.Cells.Add(Cell)
            MainTable.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            MainTable.Rows.Add(Row)
            Return MainTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The two header columns, 80% and 20%, match the widths used for each body row, so the header
    ''' and the data stay aligned in the scroll table.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Header() As Table
        Try
            Dim MainTable As New System.Web.UI.WebControls.Table
            MainTable.CssClass = "HeaderTable"
            MainTable.Width = Unit.Percentage(100)
            MainTable.CellPadding = 0
            MainTable.CellSpacing = 0
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"
            Dim HeaderCell As New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(80)
            If Language.ContainsKey("difettosita") Then
                HeaderCell.Text = Language.Item("difettosita")
            Else
                HeaderCell.Text = "difettosita"
            End If
            Row.Cells.Add(HeaderCell)

            HeaderCell = New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(20)
            If Language.ContainsKey("numero") Then
                HeaderCell.Text = Language.Item("numero")
            Else
                HeaderCell.Text = "numero"
            End If
            Row.Cells.Add(HeaderCell)

            MainTable.Rows.Add(Row)
            Return MainTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the defect source by the most specific positive key: detection, then program, then
    ''' phase. For example, ChiaveRilevazione 0 and ChiaveProgramma 7 load the program's defects.
    ''' Each row's count is added to the caller's TotaleDifettosita.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ChiaveFase As Integer, ChiaveProgramma As Integer, ChiaveRilevazione As Integer, ByRef TotaleDifettosita As Integer) As Table
        Try
            Dim MainTable As New Table
            MainTable.CssClass = "CoolGrid"
            MainTable.Width = Unit.Percentage(100)
            MainTable.CellPadding = 0
            MainTable.CellSpacing = 0
            ' Cont is the next row number starting from 1. The padding loop below uses it to fill
            ' the grid to six rows.
            Dim Cont As Integer = 1
            ' This empty list is replaced by whichever retrieval runs below.
            Dim ListaDifettosita As New System.Collections.ArrayList
            If ChiaveRilevazione > 0 Then
                ListaDifettosita = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(DBData, ChiaveRilevazione)
            ElseIf ChiaveProgramma > 0 Then
                ListaDifettosita = FunzioniOrdiniProduzione.RecuperaDifettositaProgramma(DBData, ChiaveProgramma)
            Else
                ListaDifettosita = FunzioniOrdiniProduzione.RecuperaDifettositaFase(DBData, ChiaveFase)
            End If
            For Each Difettosita As PWKernel.FunzioniOrdiniProduzione.Difettosita In ListaDifettosita
                Dim Row As New TableRow
                Row.CssClass = "WhiteRow"
                Dim Cell As New TableCell
                Cell.Width = Unit.Percentage(80)
                ' The description comes from the an_prz_difetti code table through
                ' Utility.GetCodeValue. Appending "" turns a missing description into empty text,
                ' so the cell shows "code - ".
                Cell.Text = Difettosita.CodiceDifettosita & " - " & Utility.GetCodeValue(DBData, "an_prz_difetti", Difettosita.CodiceDifettosita) & ""
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Cell.Text = Difettosita.NumeroDifettosita
                ' Adds to the value the caller passed in, so the footer sum covers exactly the
                ' rows listed here.
                TotaleDifettosita += Difettosita.NumeroDifettosita
                Row.Cells.Add(Cell)

                MainTable.Rows.Add(Row)
                Cont += 1
            Next

            ' Pads the grid with blank rows up to six. Example: two defects leave Cont at 3, so
            ' rows 3 to 6 add four blanks. With six or more defects, Cont starts above 6 and the
            ' loop does not run.
            For i As Integer = Cont To 6
                Dim Row As New TableRow
                Row.CssClass = "WhiteRow"

                Dim Cell As New TableCell
                Cell.Width = Unit.Percentage(80)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                MainTable.Rows.Add(Row)
            Next

            Return MainTable
        Catch ex As Exception
            ' On failure the caller gets Nothing, and TotaleDifettosita keeps whatever partial sum
            ' was reached before the exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
