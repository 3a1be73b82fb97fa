' Builds the header table for a production order's item reference, and the production-phases panel
' with its toolbar, as part of the SchedaOrdine user control. The reference table prefers the
' reference saved on the production order and otherwise falls back to the one on the linked sales
' order line, marking that case with a red banner. StampaTabellaFasiProduzione opens its own ODBC
' connection and adds the toolbar first, then a scroll table with one row per phase, then hidden
' fields that echo request state. The toolbar's bulk-release URL reads one of those hidden fields
' in the browser, so the field ID and the URL fragment must stay in step. Errors are logged
' through Utility.LogRecord and never rethrown.
Option Strict Off
Option Explicit On

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports ControlliGrafici.KeyboardManager
Imports ControlliGrafici.WebWindow

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Testata"

    ''' <summary>
    ''' Returns a label/value table for the reference of the current order, using the already open
    ''' connection passed in. It reads the production reference first and the sales reference only
    ''' when none is found. On any exception it logs and returns Nothing, so callers must handle a
    ''' Nothing result.
    ''' </summary>
    Private Function StampaTabellaTestata_Referenza(ByRef DBData As System.Data.Odbc.OdbcConnection) As Table
        Try
            Dim sCodiceReferenza As String = ""
            Dim sDescrizioneReferenza As String = ""
            Dim sEtichette As String = ""
            Dim sDescrizioneAggiuntiva As String = ""
            Dim bEreditataRefDaVendita As Boolean = False

            Dim RigaOrdineVendita As New PWKernel.FunzioniOrdiniVendita.RigaOrdine
            Dim Referenza As New PWKernel.FunzioniOrdiniVendita.ReferenzaRiga

            Dim ReferenzaProd As New PWKernel.FunzioniOrdiniProduzione.ReferenzaRiga

            ' A Chiave greater than 0 means a production-side reference was found; its four fields
            ' are used as they are.
            ReferenzaProd = FunzioniOrdiniProduzione.RecuperaReferenzaRiga(DBData, Ordine.Chiave)
            If ReferenzaProd.Chiave > 0 Then
                sCodiceReferenza = ReferenzaProd.CodiceReferenza
                sDescrizioneReferenza = ReferenzaProd.DescrizioneReferenza
                sEtichette = ReferenzaProd.Etichette
                sDescrizioneAggiuntiva = ReferenzaProd.DescrizioneAggiuntiva
            Else
                ' Fallback path: find the sales order line tied to this production order, then
                ' read that line's reference; each step continues only when its key is greater
                ' than 0.
                RigaOrdineVendita = FunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(DBData, Ordine.Chiave, False)
                If RigaOrdineVendita.Chiave > 0 Then
                    Referenza = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaOrdineVendita.Chiave)
                    If Referenza.Chiave > 0 Then
                        sCodiceReferenza = Referenza.CodiceReferenza
                        sDescrizioneReferenza = Referenza.DescrizioneReferenza
                        sEtichette = Referenza.Etichette
                        sDescrizioneAggiuntiva = Referenza.DescrizioneAggiuntiva
                        ' Set only when the data came from the sales order, so that the red banner
                        ' row is added further down.
                        bEreditataRefDaVendita = True
                    End If
                End If
            End If


            Dim TabellaOrdine As New Table
            TabellaOrdine.CssClass = "InTable"
            TabellaOrdine.Width = Unit.Percentage(100)
            TabellaOrdine.CellPadding = 0
            TabellaOrdine.CellSpacing = 0

            Dim RigaOrdine As TableRow = Nothing

            Dim CellaOrdine As TableCell = Nothing


            ' AndAlso stops at the first test when a production reference exists. Otherwise
            ' Referenza is either the sales reference or the instance created above when no sales
            ' line was found, and a zero key on it produces the single "no reference" row.
            If ReferenzaProd.Chiave = 0 AndAlso Referenza.Chiave = 0 Then
                RigaOrdine = New TableRow
                CellaOrdine = New TableCell
                ' Every caption follows the same rule: use the translated text when Language has
                ' the key, otherwise show the key itself.
                If Language.ContainsKey("nessunareferenza") Then
                    CellaOrdine.Text = Language("nessunareferenza")
                Else
                    CellaOrdine.Text = "nessunareferenza"
                End If
                RigaOrdine.Cells.Add(CellaOrdine)
                TabellaOrdine.Rows.Add(RigaOrdine)
            Else
                'visualizza label se referenza ereditata da vendita
                If bEreditataRefDaVendita Then
                    RigaOrdine = New TableRow
                    CellaOrdine = New TableCell

                    ' Spans both the label and value columns so the banner covers the full width
                    ' above the data rows.
                    CellaOrdine.ColumnSpan = 2
                    CellaOrdine.CssClass = "RedCell"
                    If Language.ContainsKey("referenzaereditatadaordinevendita") Then
                        CellaOrdine.Text = Language("referenzaereditatadaordinevendita")
                    Else
                        CellaOrdine.Text = "referenzaereditatadaordinevendita"
                    End If

                    RigaOrdine.Cells.Add(CellaOrdine)
                    TabellaOrdine.Rows.Add(RigaOrdine)
                End If

                RigaOrdine = New TableRow
                CellaOrdine = New TableCell

                ' The percentage is given as a string and converted to a number at run time, which
                ' Option Strict Off allows. The first row fixes the 15/85 split between label and
                ' value columns.
                CellaOrdine.Width = Unit.Percentage("15")
                If Language.ContainsKey("codicereferenza") Then
                    CellaOrdine.Text = Language("codicereferenza")
                Else
                    CellaOrdine.Text = "codicereferenza"
                End If
                RigaOrdine.Cells.Add(CellaOrdine)

                CellaOrdine = New TableCell
                CellaOrdine.Width = Unit.Percentage("85")
                CellaOrdine.Text = sCodiceReferenza
                RigaOrdine.Cells.Add(CellaOrdine)

                TabellaOrdine.Rows.Add(RigaOrdine)

                RigaOrdine = New TableRow
                CellaOrdine = New TableCell
                If Language.ContainsKey("descrizione") Then
                    CellaOrdine.Text = Language("descrizione")
                Else
                    CellaOrdine.Text = "descrizione"
                End If
                RigaOrdine.Cells.Add(CellaOrdine)

                CellaOrdine = New TableCell
                CellaOrdine.Text = sDescrizioneReferenza
                RigaOrdine.Cells.Add(CellaOrdine)

                TabellaOrdine.Rows.Add(RigaOrdine)

                RigaOrdine = New TableRow
                CellaOrdine = New TableCell
                If Language.ContainsKey("descrizioneaggiuntiva") Then
                    CellaOrdine.Text = Language("descrizioneaggiuntiva")
                Else
                    CellaOrdine.Text = "descrizioneaggiuntiva"
                End If
                RigaOrdine.Cells.Add(CellaOrdine)

                CellaOrdine = New TableCell
                CellaOrdine.Text = sDescrizioneAggiuntiva
                RigaOrdine.Cells.Add(CellaOrdine)

                TabellaOrdine.Rows.Add(RigaOrdine)

                RigaOrdine = New TableRow
                CellaOrdine = New TableCell
                If Language.ContainsKey("etichette") Then
                    CellaOrdine.Text = Language("etichette")
                Else
                    CellaOrdine.Text = "etichette"
                End If
                RigaOrdine.Cells.Add(CellaOrdine)

                CellaOrdine = New TableCell
                ' The value cell is left empty; each label is written on its own row below,
                ' indented under this caption.
                CellaOrdine.Text = ""
                RigaOrdine.Cells.Add(CellaOrdine)

                TabellaOrdine.Rows.Add(RigaOrdine)

                ' Appending "" turns Nothing into an empty string before Trim. Items are split on
                ' commas and not trimmed, so "A4,A3" gives two rows, "A4" and "A3", while "A4, A3"
                ' passes " A3" (with its space) to the lookup. An empty item, as in "A4,,A3",
                ' still produces a row.
                If (sEtichette & "").Trim <> "" Then
                    Dim aTmp() As String = sEtichette.Split(",")

                    For Each sEtichetta As String In aTmp

                        RigaOrdine = New TableRow
                        CellaOrdine = New TableCell
                        CellaOrdine.Text = ""
                        RigaOrdine.Cells.Add(CellaOrdine)

                        CellaOrdine = New TableCell
                        ' Each label shows its code, a dash, and the text that
                        ' Utility.GetCodeValue returns for that code from an_formatifoglio,
                        ' matched on CODICE and read from DESCRIZIONE. Appending "" guards against
                        ' a Nothing result before Trim.
                        CellaOrdine.Text = sEtichetta & " - " & (Utility.GetCodeValue(DBData, "an_formatifoglio", sEtichetta, "CODICE", "DESCRIZIONE") & "").trim()
                        RigaOrdine.Cells.Add(CellaOrdine)

                        TabellaOrdine.Rows.Add(RigaOrdine)
                    Next
                End If
            End If

            Return TabellaOrdine
        Catch Err As Exception
            ' The error is logged against the current user, and Nothing is returned instead of a
            ' partial table.
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "FasiProduzione"

    ''' <summary>
    ''' Owns its connection: it opens it here, passes it to the toolbar and row builders, and the
    ''' Finally block always closes it. Exceptions are logged and swallowed, so a failure leaves
    ''' whatever controls had already been added.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione()
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The toolbar is added to Controls before the scroll table, and that order is the
            ' order in which they render.
            StampaTabellaFasiProduzione_ToolBar(DBData)

            Dim TabellaConScroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrolltablefasiprod", 90, False, 0, True, True)
            Me.Controls.Add(TabellaConScroll)

            Dim TabellaFasi As New Table
            TabellaFasi.CssClass = "InTable"
            TabellaFasi.Width = Unit.Percentage(100)
            TabellaFasi.CellPadding = 0
            TabellaFasi.CellSpacing = 0

            ' Read once and passed unchanged to every row builder call, so each row can compare
            ' itself against the same first phase.
            Dim PrimaFaseDaGestire As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(DBData, Ordine.Chiave)

            Dim ListaFasi As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, Ordine.Chiave)
            Dim AnagraficaFaseProduzione As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
            For Each FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In ListaFasi
                If (FaseProduzione.CodiceFase & "").Trim <> "" Then
                    ' The phase code is trimmed before lookup. If no master record with a
                    ' non-blank Codice exists, the exception ends the loop; the Catch then logs
                    ' it, the scroll table is left without a body, and the hidden fields are not
                    ' added.
                    AnagraficaFaseProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBData, (FaseProduzione.CodiceFase & "").Trim)
                    If (AnagraficaFaseProduzione.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & (FaseProduzione.CodiceFase & "").Trim)
                    End If
                Else
                    ' A phase with a blank code gets an empty master record, so the row builder
                    ' always receives an object.
                    AnagraficaFaseProduzione = New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
                End If

                Dim RigaFasi As New TableRow
                Dim CellaFasi As New TableCell
                CellaFasi.Width = Unit.Percentage(100)
                CellaFasi.CssClass = "CellaBordataInferiore"

                ' Each phase is rendered by StampaTabellaFasiProduzione_RigheDati into one
                ' full-width cell with a bottom border. The total phase count and the first phase
                ' are passed along with it.
                CellaFasi.Controls.Add(StampaTabellaFasiProduzione_RigheDati(DBData, FaseProduzione, ListaFasi.Count, PrimaFaseDaGestire, AnagraficaFaseProduzione))
                RigaFasi.Cells.Add(CellaFasi)
                TabellaFasi.Rows.Add(RigaFasi)
            Next

            TabellaConScroll.Body = TabellaFasi

            ' Request values are echoed into hidden fields so that open phases and open
            ' specifications survive the next refresh. HiddenFasiAperte is the field the
            ' bulk-release button reads through its ClientID-prefixed ID.
            Dim Hidden As New System.Web.UI.HtmlControls.HtmlInputHidden
            Hidden.ID = "HiddenFasiAperte"
            Hidden.Value = Request("fasiaperte") & ""
            Me.Controls.Add(Hidden)
            Me.Controls.Add(New System.Web.UI.HtmlControls.HtmlInputHidden With {.ID = "HiddenSpecOpen", .Value = Request("specopen") & ""})

            ' Closed here on success; the Finally check closes it again only if its state is not
            ' ConnectionState.Closed (0), which covers the failure path.
            DBData.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the phase toolbar using the caller's open connection. The edit buttons depend on order
    ''' state, form mode and configuration flags, while the specification show/hide buttons depend
    ''' only on data. Any exception, including a failed Boolean.Parse of a setting, is logged and
    ''' the toolbar is not added.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione_ToolBar(ByRef DBData As System.Data.Odbc.OdbcConnection)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedaordine_fasiprod", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim sTitolo As String = ""
            Dim strUrl As String = ""

            ' Edit actions appear only when the order is not closed and the form is in
            ' InterrogazioneGestionale mode.
            If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso AndAlso ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.InterrogazioneGestionale Then
                ' Boolean.Parse accepts only True/False text; any other setting value throws and
                ' lands in the Catch below.
                If ListaFunzioni.ContainsKey("ABILITACORREZIONI") AndAlso Boolean.Parse(ListaFunzioni("ABILITACORREZIONI")) = True Then
                    'aggiungifaseproduzione
                    If Not (ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO"))) Then
                        strUrl = "app=" & Uri.EscapeDataString(Request("app") & "")
                        strUrl = strUrl & "&page=2"
                        strUrl = strUrl & "&azione=aggiungifaseproduzione"
                        GeneraUrl(strUrl, True, True, True, True)

                        If Language.ContainsKey("aggiungifase") Then
                            sTitolo = Language("aggiungifase")
                        Else
                            sTitolo = "aggiungifase"
                        End If

                        ' strUrl holds whatever value it has after GeneraUrl and is embedded in a
                        ' single-quoted script literal. The target container is JavaScript-encoded
                        ' so that quotes in it cannot break that literal.
                        ToolBar.AddButton("AjaxExecute('" & strUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonAdd", sTitolo, KeyboardButtonsFunction.None, Nothing)
                    End If

                    ' A missing or blank ABILITARILASCIOMASSIVO value means False, and only a
                    ' non-blank value is parsed.
                    Dim AbilitaRilasciaMassivo As Boolean = If(ListaParametri.ContainsKey("ABILITARILASCIOMASSIVO") AndAlso (ListaParametri("ABILITARILASCIOMASSIVO") & "").Trim <> "", Boolean.Parse(ListaParametri("ABILITARILASCIOMASSIVO")), False)
                    If AbilitaRilasciaMassivo Then
                        Dim FasePerProgSence As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(DBData, Ordine.Chiave)

                        ' Shown unless DISABILITAPROGSECOMPLETATO is true; in that case it is
                        ' shown only while quantity exceeds programmed quantity. For example, 100
                        ' against 60 shows the button, and 100 against 100 hides it.
                        If Not (ListaFunzioni.ContainsKey("DISABILITAPROGSECOMPLETATO") AndAlso Boolean.Parse(ListaFunzioni("DISABILITAPROGSECOMPLETATO"))) OrElse FasePerProgSence.Quantita > FasePerProgSence.QuantitaProgrammata Then
                            'rilasciaordinemassivo
                            strUrl = "app=" & Uri.EscapeDataString(Request("app") & "")
                            strUrl = strUrl & "&page=2"
                            strUrl = strUrl & "&azione=rilasciaordinemassivo"
                            strUrl &= "&chiavefase=" & FasePerProgSence.Chiave
                            ' This fragment closes the script string literal, inserts
                            ' encodeURIComponent of the hidden field's value at click time, and
                            ' reopens the literal. The ID here must match the control's ClientID
                            ' plus "_HiddenFasiAperte" as created in StampaTabellaFasiProduzione.
                            strUrl &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"

                            GeneraUrl(strUrl, True, True, True, True)

                            If Language.ContainsKey("rilasciafasemassivo") Then
                                sTitolo = Language("rilasciafasemassivo")
                            Else
                                sTitolo = "rilasciafasemassivo"
                            End If

                            ToolBar.AddButton("AjaxExecute('" & strUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonGear", sTitolo, KeyboardButtonsFunction.None, Nothing)
                        End If
                    End If

                    ' Same rule as above: a missing or blank module value means False.
                    Dim GestisciVarianti As Boolean = If(ListaModuli.ContainsKey("GESTISCIVARIANTI") AndAlso (ListaModuli("GESTISCIVARIANTI") & "").Trim <> "", Boolean.Parse(ListaModuli("GESTISCIVARIANTI")), False)
                    If GestisciVarianti Then
                        strUrl = "app=" & Uri.EscapeDataString(Request("app") & "")
                        strUrl = strUrl & "&page=2"
                        strUrl = strUrl & "&azione=gestiscivariantifase"
                        GeneraUrl(strUrl, True, True, True, True)

                        If Language.ContainsKey("gestiscivarianti") Then
                            sTitolo = Language("gestiscivarianti")
                        Else
                            sTitolo = "gestiscivarianti"
                        End If

                        ToolBar.AddButton("AjaxExecute('" & strUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonModify", sTitolo, KeyboardButtonsFunction.None, Nothing)
                    End If
                End If

                ' This check sits outside the ABILITACORREZIONI block, so the settle-phases button
                ' depends only on these two parameter flags and on the order state and mode test
                ' above.
                If Not ListaParametri.GetFlag("MODALITAELCO") AndAlso ListaParametri.GetFlag("GESTISCIORDINE") Then
                    strUrl = "app=" & Uri.EscapeDataString(Request("app") & "")
                    strUrl = strUrl & "&page=2"
                    strUrl = strUrl & "&azione=saldafasimassivo"
                    GeneraUrl(strUrl, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & strUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonTick", Language.Translate("saldafasi"), KeyboardButtonsFunction.None, Nothing)
                End If
            End If
            ' Checked outside the state and mode test, so these buttons appear for closed orders
            ' too whenever specifications exist. Each script calls onclick on every matching show
            ' or hide button that has a key attribute.
            If FunzioniOrdiniProduzione.ControllaPresenzaSpecifiche(DBData, Ordine.Chiave) Then
                Dim script As String = "javascript:document.querySelectorAll('input.BtnShowSpec.ButtonPlus[key]').forEach((btn) => { btn.onclick(); });"
                Dim scriptHide As String = "javascript:document.querySelectorAll('input.BtnShowSpec.ButtonMinus[key]').forEach((btn) => { btn.onclick(); });"
                ToolBar.AddButton(script, "ButtonMathAdd", Language.Translate("mostratuttispec"), KeyboardButtonsFunction.None, Nothing)
                ToolBar.AddButton(scriptHide, "ButtonMathSubtraction", Language.Translate("nascondituttispec"), KeyboardButtonsFunction.None, Nothing)
            End If

            ' Added last, so an exception anywhere above means no toolbar is shown.
            Me.Controls.Add(ToolBar)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

#End Region

End Class
