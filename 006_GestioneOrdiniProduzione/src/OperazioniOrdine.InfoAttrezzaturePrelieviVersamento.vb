' Partial-class code for a production order operations user control, covering three tasks. The
' first builds an HTML table of the equipment linked to a plant, with an availability label and a
' row colour for each item. The second checks, before a deposit, that the quantities picked in the
' posted form fit the production phase, and returns an empty string or a message key. The third
' creates the deposits window and wires its keyboard managers and its close script so the page 6
' table of the same order reloads into container1.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports PWKernel
Imports ControlliGrafici
Imports TelnoVan

Imports PopUpRicerca
Imports PWReport
Imports WebWindow
Imports TelnoVan.Extensions
Imports Newtonsoft.Json
Imports Siberix.ReportWriter

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Reads each equipment row from an_prod_attr whose product code is listed in dt_attr_impianti
    ''' for the given plant, filtered by the DITTA company/state condition. It builds one table row
    ''' per item with three cells: code and description (50%), translated status (35%) and usage
    ''' state (15%). Double-clicking a row opens the equipment page in a new tab.
    ''' </summary>
    Private Function GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Impianto As String, ByVal LanguageAttr As Dictionary(Of String, String)) As Table
        Try
            Dim Tabella As New Table

            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Contatore As Boolean = False

            ' Single quotes in Impianto are doubled so the value can sit inside the quoted SQL
            ' literal.
            Dim SQL As String = "SELECT * FROM an_prod_attr WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") & " AND CODICEPRODOTTO IN (SELECT ATTREZZO FROM dt_attr_impianti WHERE IMPIANTO = '" & Replace(Impianto, "'", "''") & "')"
            Dim ListaAttr As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, SQL)
            While ListaAttr.MoveNext
                Dim RowBody As New TableRow
                ' The link targets page 3 of GestioneAttrezzature for this product code and is
                ' passed through GeneraUrl before being placed in the double-click script.
                Dim Url As Object = "app=GestioneAttrezzature&page=3&codiceprodotto=" & ListaAttr.Current("CODICEPRODOTTO")
                GeneraUrl(Url, False, False, False)
                RowBody.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Url))
                Dim Cella As New TableCell
                Cella.Width = Unit.Percentage(50)
                Cella.CssClass = "LinkCell"
                Cella.Text = ListaAttr.Current("CODICEPRODOTTO") & " - " & ListaAttr.Current("DESCRIZIONE")
                RowBody.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(35)

                'Stabilisco lo stato dell'attrezzatura
                Select Case (ListaAttr.Current("STATOATTREZZATURA") & "").trim
                    Case FunzioniAttrezzature.StatoAttrezzatura.Libero
                        Cella.Text = LanguageAttr.Translate("disponibile")
                    Case FunzioniAttrezzature.StatoAttrezzatura.nondisponibile
                        Cella.Text = LanguageAttr.Translate("nondisponibile")
                    Case FunzioniAttrezzature.StatoAttrezzatura.ControlloInternoOrdinario
                        Cella.Text = LanguageAttr.Translate("necessitacontrollointernoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.ControlloInternoStraordinario
                        Cella.Text = LanguageAttr.Translate("necessitacontrollointernostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.ControlloEsternoOrdinario
                        Cella.Text = LanguageAttr.Translate("necessitacontrolloesternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.ControlloEsternoStraordinario
                        Cella.Text = LanguageAttr.Translate("necessitacontrolloesternostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inControlloInternoOrdinario
                        Cella.Text = LanguageAttr.Translate("incontrollointernoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inControlloInternoStraordinario
                        Cella.Text = LanguageAttr.Translate("incontrollointernostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inControlloEsternoOrdinario
                        Cella.Text = LanguageAttr.Translate("incontrolloesternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inControlloEsternoStraordinario
                        Cella.Text = LanguageAttr.Translate("incontrolloesternostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneInternoOrdinario
                        Cella.Text = LanguageAttr.Translate("necessitamanutenzioneinternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneInternoStraordinario
                        Cella.Text = LanguageAttr.Translate("necessitamanutenzioneinternostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneEsternoOrdinario
                        Cella.Text = LanguageAttr.Translate("necessitamanutenzioneesternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneEsternoStraordinario
                        Cella.Text = LanguageAttr.Translate("necessitamanutenzioneesternostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneInternoOrdinario
                        Cella.Text = LanguageAttr.Translate("inmanutenzioneinternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneInternoStraordinario
                        Cella.Text = LanguageAttr.Translate("inmanutenzioneinternostraordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneEsternoOrdinario
                        Cella.Text = LanguageAttr.Translate("inmanutenzioneesternoordinario")
                    Case FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneEsternoStraordinario
                        Cella.Text = LanguageAttr.Translate("inmanutenzioneesternostraordinario")

                    ' Any state that matches no case, including an empty one, is shown as
                    ' available. The text is looked up directly in LanguageAttr, and the raw key
                    ' is used when no translation exists.
                    Case Else
                        If LanguageAttr.ContainsKey("disponibile") Then
                            Cella.Text = LanguageAttr.Item("disponibile")
                        Else
                            Cella.Text = "disponibile"
                        End If

                End Select

                RowBody.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(15)
                Cella.CssClass = "LinkCell"
                Cella.HorizontalAlign = HorizontalAlign.Center

                'Stabilisco lo stato di utilizzo
                If (ListaAttr.Current("UTILIZZOBLOCCATO") & "").trim <> "" AndAlso Boolean.Parse(ListaAttr.Current("UTILIZZOBLOCCATO")) Then
                    If LanguageAttr.ContainsKey("bloccato") Then
                        Cella.Text = LanguageAttr.Item("bloccato")
                    Else
                        Cella.Text = "bloccato"
                    End If
                    RowBody.CssClass = "RedRow"
                Else
                    ' When usage is not blocked, the row colour comes from the untrimmed state.
                    ' States that need a control or maintenance give dark orange. States under
                    ' control or maintenance, and the not-available state, give red.
                    Select Case ListaAttr.Current("STATOATTREZZATURA")
                        ' A free item leaves the row with no CSS class, so it keeps the table's
                        ' default style.
                        Case FunzioniAttrezzature.StatoAttrezzatura.Libero
                        Case FunzioniAttrezzature.StatoAttrezzatura.ControlloInternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.ControlloEsternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneInternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneEsternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.ControlloInternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.ControlloEsternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneInternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.NecessitaManutenzioneEsternoStraordinario
                            RowBody.CssClass = "DarkOrangeRow"
                        Case FunzioniAttrezzature.StatoAttrezzatura.inControlloInternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.inControlloEsternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneInternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneEsternoOrdinario, FunzioniAttrezzature.StatoAttrezzatura.inControlloInternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.inControlloEsternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneInternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.inManutenzioneEsternoStraordinario, FunzioniAttrezzature.StatoAttrezzatura.nondisponibile
                            RowBody.CssClass = "RedRow"
                    End Select
                End If

                RowBody.Cells.Add(Cella)

                Tabella.Rows.Add(RowBody)
            End While

            Return Tabella


        Catch ex As Exception
            ' On any error the exception is logged and Nothing is returned, so the caller receives
            ' no table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the deposit may proceed, "at_listeprelaperte" when open movement lists exist
    ''' and the program quantity is already covered, or the message from
    ''' FunzioniOrdiniProduzione.ControllaPrelieviPerVersamento. Any exception is logged and turned
    ''' into "er_ControllaPrelieviPerVersamento". The phase is taken from the request in priority
    ''' order: chiaverilevazione, then chiaveprogramma, then chiavefase.
    ''' </summary>
    Private Function ControllaPrelieviPerVersamento() As String
        Dim DBAzienda As New OdbcConnection()
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim Ritorno As String = ""

            'controllo i prelievi 
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ProgrammaProduzione As New FunzioniOrdiniProduzione.ProgrammaProduzione

            Dim ChiaveFase As Integer = 0

            If ("" & Request("chiaverilevazione")).trim <> "" Then
                ' A time entry that cannot be found (key <= 0) stops the check through the
                ' exception path.
                Dim Rilevazione As FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBAzienda, Request("chiaverilevazione"))
                If Rilevazione.Chiave <= 0 Then Throw New Exception("er_ RecuperaRilevazioneOre")
                ChiaveFase = Rilevazione.ChiaveFase
                ' This runs only when CONTROLLALISTEMOVAPERTE is present, non-empty and True, and
                ' the order has at least one open movement list.
                If ListaParametri.ContainsKey("CONTROLLALISTEMOVAPERTE") AndAlso ("" & ListaParametri.Item("CONTROLLALISTEMOVAPERTE") & "").Trim <> "" AndAlso Boolean.Parse(ListaParametri.Item("CONTROLLALISTEMOVAPERTE")) AndAlso FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(DBAzienda, Rilevazione.ChiaveOrdine, True, True).Count > 0 Then

                    ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBAzienda, Rilevazione.ChiaveProgramma)
                    If ProgrammaProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & Rilevazione.ChiaveProgramma)
                    ' The entry's undeposited quantity is added to what the program already
                    ' deposited. For example, program 100 with 60 deposited, and an entry of 50
                    ' with 10 deposited, gives 60 + 40 = 100. Since 100 <= 100, the open-lists
                    ' message is returned.
                    If ProgrammaProduzione.Quantita <= ProgrammaProduzione.QuantitaVersata + Rilevazione.Quantita - Rilevazione.QuantitaVersata Then Return "at_listeprelaperte"

                End If
            ElseIf ("" & Request("chiaveprogramma")).trim <> "" Then

                ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBAzienda, Request("chiaveprogramma"))
                If ProgrammaProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")
                ChiaveFase = ProgrammaProduzione.ChiaveFase

                ' The same open-lists condition as for a single entry applies, but it sums the
                ' undeposited quantity of every time entry in the program.
                If ListaParametri.ContainsKey("CONTROLLALISTEMOVAPERTE") AndAlso ("" & ListaParametri.Item("CONTROLLALISTEMOVAPERTE") & "").Trim <> "" AndAlso Boolean.Parse(ListaParametri.Item("CONTROLLALISTEMOVAPERTE")) AndAlso FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(DBAzienda, ProgrammaProduzione.ChiaveOrdine, True, True).Count > 0 Then

                    Dim QuantitaRilevazioniNonVersate As Decimal = 0
                    Dim Rilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBAzienda, Request("chiaveprogramma"))
                    For Each ElementoRilevazione As FunzioniOrdiniProduzione.RilevazioneOre In Rilevazioni
                        QuantitaRilevazioniNonVersate += ElementoRilevazione.Quantita - ElementoRilevazione.QuantitaVersata
                    Next

                    ' For example, program 100 with 50 deposited, and entries (30 produced, 10
                    ' deposited) and (20, 0), gives 50 + 40 = 90. Since 100 <= 90 is false, the
                    ' check goes on to the pickings.
                    If ProgrammaProduzione.Quantita <= ProgrammaProduzione.QuantitaVersata + QuantitaRilevazioniNonVersate Then Return "at_listeprelaperte"
                End If


            ElseIf ("" & Request("chiavefase")).Trim <> "" Then
                ' A raw phase key from the request is used as it is. A value of 0 or less skips
                ' every further check, and "" is returned.
                ChiaveFase = Request("chiavefase")
            End If

            If ChiaveFase > 0 Then
                Dim FaseScelta As FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBAzienda, ChiaveFase)
                If FaseScelta.Chiave = 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)

                Dim CodiceFase As String = FaseScelta.CodiceFase
                Dim AnagraficaFasediProduzione As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBAzienda, CodiceFase)

                ' The phase code must exist in the phase master data, otherwise the exception path
                ' returns the error key.
                If ("" & AnagraficaFasediProduzione.Codice).Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & CodiceFase)

                ' Phases flagged NoMovMaga do not move stock, so no picking check is made and the
                ' result stays "".
                If Not AnagraficaFasediProduzione.NoMovMaga Then
                    Dim ScandaglioTolleranza As Decimal = 0
                    If ListaParametri.ContainsKey("TOLLERANZAPRELIEVOPERPRODUZIONE") AndAlso ("" & ListaParametri.Item("TOLLERANZAPRELIEVOPERPRODUZIONE") & "").Trim <> "" Then
                        ' Commas become dots before parsing with FormatoDecimali, so a tolerance
                        ' written as 0,5 is read as 0.5. A missing or blank parameter leaves the
                        ' tolerance at 0.
                        ScandaglioTolleranza = Decimal.Parse(ListaParametri.Item("TOLLERANZAPRELIEVOPERPRODUZIONE").Replace(",", "."), FormatoDecimali)

                    End If

                    ' The picking comparison runs only when negatives on pickings are not allowed,
                    ' that is, when the parameter is absent or parses to False.
                    If Not ListaParametri.ContainsKey("PERMETTINEGATIVISUPRELIEVIMAGAZZINO") OrElse Not Boolean.Parse(ListaParametri.Item("PERMETTINEGATIVISUPRELIEVIMAGAZZINO")) Then
                        ' The quantity still to cover is produced minus deposited minus not
                        ' recovered. For example, 120 - 80 - 5 = 35.
                        Dim QuantitaDaProdurre As Decimal = FaseScelta.QuantitaProdotta - FaseScelta.QuantitaVersata - FaseScelta.QuantitaNonRecuperata

                        'recupero le distinte dell'ordine
                        Dim ListaAddebitiOrdine As New Dictionary(Of Integer, Decimal)
                        ' A Nothing result is treated as a failure, while an empty list leaves the
                        ' totals dictionary empty.
                        Dim DistintaOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBAzienda, FaseScelta.ChiaveOrdine)
                        If DistintaOrdine Is Nothing Then Throw New Exception("er_RecuperaDistinteOrdine_" & FaseScelta.ChiaveOrdine)
                        For Each ElementoDistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In DistintaOrdine
                            'stabilisco la quantità da prelevare per la riga
                            For Each Chiave As String In Request.Form.AllKeys
                                If ("" & Chiave).Contains("qtlt_" & ElementoDistintaOrdine.CodiceProdotto & "_") Then
                                    Dim QuantitaPrelievo As Decimal = 0

                                    If Decimal.TryParse(Request(Chiave).Split(";")(1), QuantitaPrelievo) Then
                                        If ListaAddebitiOrdine.ContainsKey(ElementoDistintaOrdine.Chiave) Then
                                            ListaAddebitiOrdine(ElementoDistintaOrdine.Chiave) += QuantitaPrelievo
                                        Else
                                            ListaAddebitiOrdine.Add(ElementoDistintaOrdine.Chiave, QuantitaPrelievo)
                                        End If
                                    End If

                                End If
                            Next
                        Next

                        ' The shared routine compares the collected picking totals per
                        ' bill-of-materials row with the phase, the tolerance and the quantity to
                        ' produce. Its string becomes the result.
                        Ritorno = FunzioniOrdiniProduzione.ControllaPrelieviPerVersamento(DBAzienda, ChiaveFase, ScandaglioTolleranza, QuantitaDaProdurre, ListaAddebitiOrdine)
                    End If


                End If

            End If

            ' The connection is closed on the normal path, and the Finally block closes it again
            ' only if it is still open, such as after an early Return or an exception.
            DBAzienda.Close()


            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPrelieviPerVersamento"
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the deposits window in the container named by the container2 request value. Its body
    ''' comes from GeneraWindowVersamenti_Tabella. Two keyboard managers and two empty DIV
    ''' containers are added to the control as well. Errors are only logged, so a failure may leave
    ''' a partly built window.
    ''' </summary>
    Private Sub GeneraWindowVersamenti()
        Try

            Dim WindowCreaVersamento As New WebWindow.WebWindow(Login, "windowversameti", True, Request("container2"))
            If Language.ContainsKey("versamentiproduzione") Then
                WindowCreaVersamento.Title = Language.Item("versamentiproduzione")
            Else
                ' With no translation, the raw key is used as the title.
                WindowCreaVersamento.Title = "versamentiproduzione"
            End If
            WindowCreaVersamento.Width = 940
            WindowCreaVersamento.Height = 300

            GeneraWindowVersamenti_Tabella(WindowCreaVersamento)

            ' The ids "windowversameti" and "toolwindowversameti" must match the ids given to the
            ' two KeyboardManager instances below, so closing the window switches off their key
            ' lists.
            WindowCreaVersamento.OnCloseWindow = "DeActivateActionKeyList('windowversameti');DeActivateFunctionKeyList('toolwindowversameti');"

            ' The app value and order key are URL-escaped so they fit as query parameters of the
            ' reload request. The request targets page 6 with azione=caricatabella.
            Dim Url As String = "app=" & Uri.EscapeDataString("" & Request("app"))

            Url += "&page=6"
            Url += "&azione=caricatabella&chiaveordine=" & Uri.EscapeDataString("" & Request("chiaveordine"))

            GeneraUrl(Url, True, True, False)

            ' On close the page 6 table of the same order is reloaded into container1. The query goes
            ' as it is into the quoted literal, where its GeneraUrl fragments run; the container is encoded.
            WindowCreaVersamento.OnCloseWindow += "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Me.Controls.Add(WindowCreaVersamento)

            Dim KeyboardWindowFornitore As New KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the confirm button, whose client id is this control's ClientID
            ' followed by "_ButtonConferma".
            KeyboardWindowFornitore.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim ManagerConferma As New KeyboardManager(Login, KeyboardWindowFornitore, "windowversameti")

            Me.Controls.Add(ManagerConferma)

            Dim ManagerKeyboard As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowversameti")
            Me.Controls.Add(ManagerKeyboard)

            ' Container4 and Container5 are added empty, as targets that other requests can fill.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
