' Builds, for each programma shown in the production phases table of an order card, its action
' cell with a cascade menu and its block of rilevazioni. The action cell picks one main action
' (versa, riapri or salda, plus optional hours entry) from the programma's quantities and state.
' Each action is an AjaxExecute POST that also carries the phases currently open in the browser.
' The rilevazioni block wraps a ScrollTable whose header, body and footer are built in that order,
' with the body's totals passed on to the footer. All methods read the card's shared state
' (ModalitaScheda, Ordine, Language, ListaParametri, ListaFunzioni, Login) and log exceptions
' instead of rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Variabili"

    'Dichiarazione della Login

    'Dichiarazione della classe utility

    'Dichiarazione delle clausola per l'internazionalizzazione

    'Lista delle funzioni attivabili

    'Lista parametri da passare al control

    'Dichiarazione per la gestione ordini produzione

    'Funzioni di gestione anagrafiche

    'Modalita della scheda

    'Dichiarazione dell'ordine produzione

#End Region

#Region "Funzioni Locali"

    'Funzione per stampare la gestione dei cascade menu di un programma in fase di produzione
    Private Sub StampaTabellaFasiProduzione_RigheDati_Programma_CascadeMenu(ByRef DBData As Odbc.OdbcConnection, ByRef Cell As TableCell, ByVal ProgrammaProd As ProgrammaProduzione)
        ' Any exception is logged with the current user and the cell keeps whatever controls were
        ' added before the failure. This includes a FormatException from Boolean.Parse when
        ' MODALITAELCO or IMPOSTAOREPROGRAMMA holds a non-boolean value.
        Try
            'Default
            Dim ButtonMenu As HtmlControls.HtmlInputButton = Nothing

            'Lascio le righe su una sola linea
            Cell.Style.Add("white-space", "nowrap")

            ' Actions appear only while the card is in Inserimento mode and the order is not
            ' CHIUSO; otherwise the cell gets just the nowrap style.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CHIUSO Then

                'Controllo se è stato versato il programma
                If ProgrammaProd.QuantitaProdotta > (ProgrammaProd.QuantitaVersata + ProgrammaProd.QuantitaNonrecuperata) Then

                    ' Example: QuantitaProdotta 100, QuantitaVersata 60 and QuantitaNonrecuperata
                    ' 30 give 100 > 90, so the blinking marker is added. With 40 non recuperata
                    ' the sum reaches 100 and no marker appears.
                    ButtonMenu = New HtmlControls.HtmlInputButton
                    ButtonMenu.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                    ' When Language lacks a key, the key itself becomes the text; every label in
                    ' this file follows this fallback.
                    If Language.ContainsKey("versamentononeffettuato") Then
                        ButtonMenu.Attributes.Add("title", Language("versamentononeffettuato"))
                    Else
                        ButtonMenu.Attributes.Add("title", "versamentononeffettuato")
                    End If
                    ' The marker is added to the cell before the menu button, so it comes first in
                    ' the cell's markup.
                    Cell.Controls.Add(ButtonMenu)

                End If

                'Se nel sistema non è attiva la modalita particolare gestisco il menu contestuale
                If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Boolean.Parse(ListaParametri("MODALITAELCO")) = False Then

                    ' Both the button ID and the menu ID embed ProgrammaProd.Chiave, so several
                    ' programmi rendered in the same table get distinct controls.
                    ButtonMenu = New HtmlControls.HtmlInputButton
                    ButtonMenu.ID = "ButtonMenuP_" & ProgrammaProd.Chiave
                    ButtonMenu.Attributes.Add("class", "ButtonDownload")
                    Dim Titolo As String = ""
                    If Language.ContainsKey("azioni") Then
                        Titolo = Language("azioni")
                    Else
                        Titolo = "azioni"
                    End If

                    Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "MenuP_" & ProgrammaProd.Chiave, Me.ClientID, True, False, Titolo)

                    Dim pagina As String
                    ' Only one main action is offered. Versa wins whenever quantity is still
                    ' pending, even for a CHIUSO programma. Riapri applies only to a CHIUSO
                    ' programma with nothing pending. Salda applies to any other state except
                    ' ANNULLATO and APERTO. An APERTO or ANNULLATO programma with nothing pending
                    ' gets no button, yet the empty menu is still linked and added below.
                    If ProgrammaProd.QuantitaProdotta > (ProgrammaProd.QuantitaVersata + ProgrammaProd.QuantitaNonrecuperata) Then

                        pagina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                        pagina += "&page=2"
                        pagina += "&azione=versaquantitaprogramma"
                        pagina += "&chiaveprogramma=" & ProgrammaProd.Chiave
                        ' The fragment closes the single-quoted JavaScript literal that pagina is
                        ' later placed inside. At click time the browser therefore appends the
                        ' URL-encoded value of this control's HiddenFasiAperte field.
                        pagina += "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"

                        ' pagina goes through GeneraUrl before being embedded in the onclick
                        ' script; each action repeats this sequence.
                        GeneraUrl(pagina, True, True, True, True)

                        If Language.ContainsKey("versaquantita") Then
                            Titolo = Language("versaquantita")
                        Else
                            Titolo = "versaquantita"
                        End If

                        ' container2 from the request is JavaScript-string-encoded because it is
                        ' inlined as a single-quoted second argument to AjaxExecute.
                        CascadeMenu.AddButton("AjaxExecute('" & pagina & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonPackageDown", Titolo)
                    ElseIf ProgrammaProd.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.CHIUSO Then

                        'Riapertura del programma
                        pagina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                        pagina += "&page=2"
                        ' The riapri and salda branches differ from versa only in the azione value
                        ' and the button's icon class.
                        pagina += "&azione=riapriprogramma"
                        pagina += "&chiaveprogramma=" & ProgrammaProd.Chiave
                        pagina += "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"

                        GeneraUrl(pagina, True, True, True, True)

                        If Language.ContainsKey("riapriprogramma") Then
                            Titolo = Language("riapriprogramma")
                        Else
                            Titolo = "riapriprogramma"
                        End If

                        CascadeMenu.AddButton("AjaxExecute('" & pagina & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRestore", Titolo)

                    ElseIf ProgrammaProd.StatoProgramma <> StatoOrdineProduzione.ANNULLATO AndAlso ProgrammaProd.StatoProgramma <> StatoOrdineProduzione.APERTO AndAlso ProgrammaProd.StatoProgramma <> StatoOrdineProduzione.CHIUSO Then

                        'Chiusura del programma
                        pagina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                        pagina += "&page=2"
                        pagina += "&azione=saldaprogramma"
                        pagina += "&chiaveprogramma=" & ProgrammaProd.Chiave
                        pagina += "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"

                        GeneraUrl(pagina, True, True, True, True)

                        If Language.ContainsKey("saldaprogramma") Then
                            Titolo = Language("saldaprogramma")
                        Else
                            Titolo = "saldaprogramma"
                        End If

                        CascadeMenu.AddButton("AjaxExecute('" & pagina & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonTick", Titolo)

                        'Controllo se è attiva la gestione della assegnazione manuale delle ore
                        If ListaFunzioni.ContainsKey("IMPOSTAOREPROGRAMMA") AndAlso Trim(ListaFunzioni("IMPOSTAOREPROGRAMMA")) <> "" Then
                            ' Hours entry is offered only together with salda, and only when
                            ' IMPOSTAOREPROGRAMMA is present, not blank and parses to True.
                            Dim EnableSettingTime As Boolean = Boolean.Parse(ListaFunzioni("IMPOSTAOREPROGRAMMA"))

                            If EnableSettingTime Then

                                'Apro la pagina di gestione
                                pagina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                                pagina += "&page=2"
                                pagina += "&azione=impostaorelavorazione"
                                ' Unlike the other actions, this URL carries no fasiaperte
                                ' parameter.
                                pagina += "&chiaveprogramma=" & ProgrammaProd.Chiave


                                GeneraUrl(pagina, True, True, True, True)

                                If Language.ContainsKey("impostaore") Then
                                    Titolo = Language("impostaore")
                                Else
                                    Titolo = "impostaore"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & pagina & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonTime", Titolo)

                            End If
                        End If

                    End If

                    'Associo il menu al pulsante
                    CascadeMenu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                    ' The button goes into the table cell, while the menu itself is added to this
                    ' user control's own Controls collection.
                    Cell.Controls.Add(ButtonMenu)
                    Me.Controls.Add(CascadeMenu)

                End If

            End If

        Catch ex As Exception
            ' The exception is logged, not rethrown, so the caller continues with a partially
            ' filled cell.
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'Funzione per stampare le rilevazioni di un programma in fase di produzione
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni(ByRef DBData As Odbc.OdbcConnection, ByVal FaseProd As FasediProduzione, ByVal ProgrammaProd As ProgrammaProduzione, ByVal ListaProgramma As ArrayList)
        ' Produces a one-column table with three rows: a title, the scrolling rilevazioni grid,
        ' and a blank trailing row. On any exception it logs and returns Nothing.
        Try

            Dim ImpiantoProd As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            ImpiantoProd = Nothing

            ' When the programma has no Impianto, the plant stays Nothing and is passed that way
            ' to the header, body and footer builders.
            If Trim(ProgrammaProd.Impianto) <> "" Then
                'lettura dell'impianto dove viene pianificato il programma
                ImpiantoProd = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, ProgrammaProd.Impianto)
                ' A lookup that returns a blank Codice is turned into an exception whose message
                ' embeds the plant code. The Catch logs it and the method returns Nothing.
                If Trim(ImpiantoProd.Codice) = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & Trim(ProgrammaProd.Impianto))
            End If


            Dim TableRilevazioni As New Table
            TableRilevazioni.Width = Unit.Percentage(100)

            Dim RowRilevazioni As TableRow
            Dim CellRilevazioni As TableCell
            Dim HeaderRilevazioni As TableHeaderCell

            RowRilevazioni = New TableRow
            CellRilevazioni = New TableCell
            CellRilevazioni.CssClass = "BlueCell"
            If Language.ContainsKey("elencorilevazioni") Then
                CellRilevazioni.Text = Language("elencorilevazioni")
            Else
                CellRilevazioni.Text = "elencorilevazioni"
            End If

            RowRilevazioni.Cells.Add(CellRilevazioni)
            TableRilevazioni.Rows.Add(RowRilevazioni)



            'Visualizzo l'elenco delle rilevazioni eseguite
            RowRilevazioni = New TableRow
            CellRilevazioni = New TableCell


            ' TotaleDifettosita and ListaSpazio start at zero and are given to the body builder
            ' before the footer builder. The footer therefore sees whatever the body leaves in
            ' them, and swapping the two assignments would change what it receives.
            Dim TotaleDifettosita As Decimal
            TotaleDifettosita = 0

            Dim ListaSpazio As Integer
            ListaSpazio = 0

            ' The container ID includes the programma key, so each programma's scroll area is
            ' distinct on the page.
            Dim ScrollTableRilevazioni As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerrilev_" & ProgrammaProd.Chiave, 115, True)

            ScrollTableRilevazioni.Header = StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Header(FaseProd, ProgrammaProd, ImpiantoProd)
            ScrollTableRilevazioni.Body = StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Dati(DBData, FaseProd, ProgrammaProd, ImpiantoProd, TotaleDifettosita, ListaSpazio, ListaProgramma)
            ' The footer is assigned last because it depends on the totals gathered while building
            ' the body.
            ScrollTableRilevazioni.Footer = StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Totale(FaseProd, ProgrammaProd, TotaleDifettosita, ListaSpazio)

            CellRilevazioni.Controls.Add(ScrollTableRilevazioni)

            RowRilevazioni.Cells.Add(CellRilevazioni)
            TableRilevazioni.Rows.Add(RowRilevazioni)

            'PEZZA
            RowRilevazioni = New TableRow
            CellRilevazioni = New TableCell
            ' The non-breaking space gives the trailing row content, so it keeps its height and
            ' leaves a gap after the grid.
            CellRilevazioni.Text = "&nbsp;"
            RowRilevazioni.Cells.Add(CellRilevazioni)
            TableRilevazioni.Rows.Add(RowRilevazioni)

            Return TableRilevazioni
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Funzione per stampare le rilevazioni di un programma in fase di produzione
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Header(ByVal FaseProd As FasediProduzione, ByVal ProgrammaProd As ProgrammaProduzione, ByVal Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione) As Table
        ' Builds the grid's single header row. Column widths depend on the plant's Controllo flag
        ' and on the card mode, and each combination is sized to fill 100 percent.
        Try
            Dim TableRilevazioni As New Table
            TableRilevazioni.CssClass = "HeaderTable"
            TableRilevazioni.Width = Unit.Percentage(100)
            TableRilevazioni.CellPadding = 0
            TableRilevazioni.CellSpacing = 0

            Dim RowRilevazioni As TableRow
            Dim HeaderRilevazioni As TableHeaderCell


            RowRilevazioni = New TableRow
            RowRilevazioni.CssClass = "HeaderRow"
            HeaderRilevazioni = New TableHeaderCell
            ' Worked widths: Controllo in Inserimento gives 20+20+8+12+8+8+8+12+4, and without
            ' Controllo 24+24+8+12+8+8+12+4. Outside Inserimento the 4 percent add column is
            ' dropped and each date column grows by 2, to 22 or 26. Every case totals 100.
            If Impianto.Controllo = True Then
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                    HeaderRilevazioni.Width = Unit.Percentage(20)
                Else
                    HeaderRilevazioni.Width = Unit.Percentage(22)
                End If
            Else
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                    HeaderRilevazioni.Width = Unit.Percentage(24)
                Else
                    HeaderRilevazioni.Width = Unit.Percentage(26)
                End If

            End If
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("inizio") Then
                HeaderRilevazioni.Text = Language("inizio")
            Else
                HeaderRilevazioni.Text = "inizio"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            HeaderRilevazioni = New TableHeaderCell
            ' The fine column repeats the inizio width logic so the two date columns stay equal.
            If Impianto.Controllo = True Then
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                    HeaderRilevazioni.Width = Unit.Percentage(20)
                Else
                    HeaderRilevazioni.Width = Unit.Percentage(22)
                End If
            Else
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                    HeaderRilevazioni.Width = Unit.Percentage(24)
                Else
                    HeaderRilevazioni.Width = Unit.Percentage(26)
                End If

            End If

            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("fine") Then
                HeaderRilevazioni.Text = Language("fine")
            Else
                HeaderRilevazioni.Text = "fine"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            HeaderRilevazioni = New TableHeaderCell
            HeaderRilevazioni.Width = Unit.Percentage(8)
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("ore") Then
                HeaderRilevazioni.Text = Language("ore")
            Else
                HeaderRilevazioni.Text = "ore"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            HeaderRilevazioni = New TableHeaderCell
            HeaderRilevazioni.Width = Unit.Percentage(12)
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("pausa") Then
                HeaderRilevazioni.Text = Language("pausa")
            Else
                HeaderRilevazioni.Text = "pausa"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            HeaderRilevazioni = New TableHeaderCell
            HeaderRilevazioni.Width = Unit.Percentage(8)
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            ' Short labels go in the cell text and the fuller wording in the ToolTip, as with qta,
            ' qtycontr and dif below.
            If Language.ContainsKey("numdip") Then
                HeaderRilevazioni.Text = Language("numdip")
            Else
                HeaderRilevazioni.Text = "numdip"
            End If
            If Language.ContainsKey("numdipendenti") Then
                HeaderRilevazioni.ToolTip = Language("numdipendenti")
            Else
                HeaderRilevazioni.ToolTip = "numdipendenti"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            HeaderRilevazioni = New TableHeaderCell
            HeaderRilevazioni.Width = Unit.Percentage(8)
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("qta") Then
                HeaderRilevazioni.Text = Language("qta")
            Else
                HeaderRilevazioni.Text = "qta"
            End If
            If Language.ContainsKey("quantita") Then
                HeaderRilevazioni.ToolTip = Language("quantita")
            Else
                HeaderRilevazioni.ToolTip = "quantita"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            ' The controlled-quantity column is the only column whose presence depends on the
            ' plant's Controllo flag.
            If Impianto.Controllo = True Then
                HeaderRilevazioni = New TableHeaderCell
                HeaderRilevazioni.Width = Unit.Percentage(8)
                HeaderRilevazioni.CssClass = "BoldBlueCell"
                If Language.ContainsKey("qtycontr") Then
                    HeaderRilevazioni.Text = Language("qtycontr")
                Else
                    HeaderRilevazioni.Text = "qtycontr"
                End If
                If Language.ContainsKey("quantitacontrollata") Then
                    HeaderRilevazioni.ToolTip = Language("quantitacontrollata")
                Else
                    HeaderRilevazioni.ToolTip = "quantitacontrollata"
                End If
                RowRilevazioni.Cells.Add(HeaderRilevazioni)
            End If

            HeaderRilevazioni = New TableHeaderCell
            HeaderRilevazioni.Width = Unit.Percentage(12)
            HeaderRilevazioni.CssClass = "BoldBlueCell"
            If Language.ContainsKey("dif") Then
                HeaderRilevazioni.Text = Language("dif")
            Else
                HeaderRilevazioni.Text = "dif"
            End If
            If Language.ContainsKey("difettosita") Then
                HeaderRilevazioni.ToolTip = Language("difettosita")
            Else
                HeaderRilevazioni.ToolTip = "difettosita"
            End If
            RowRilevazioni.Cells.Add(HeaderRilevazioni)

            ' In Inserimento mode the narrow last column is always added, keeping the total at
            ' 100. It holds the add button only while the phase is not CHIUSO, or when
            ' ABILITACORREZIONI parses to True.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                'Inseriamo la possibilità di inserire più rilevazioni
                HeaderRilevazioni = New TableHeaderCell
                HeaderRilevazioni.Width = Unit.Percentage(4)
                HeaderRilevazioni.CssClass = "BoldBlueCell"
                ' A non-boolean ABILITACORREZIONI makes Boolean.Parse throw, sending control to
                ' the Catch so that the header comes back as Nothing.
                If FaseProd.StatoFase <> StatoOrdineProduzione.CHIUSO OrElse (ListaFunzioni.ContainsKey("ABILITACORREZIONI") AndAlso Boolean.Parse(ListaFunzioni("ABILITACORREZIONI"))) Then
                    Dim Buttonadd As New HtmlControls.HtmlInputButton
                    Buttonadd.Attributes.Add("class", "ButtonAdd")
                    Dim pagina As String
                    pagina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    pagina += "&page=2"
                    pagina += "&azione=inseriscirilevazione"
                    pagina += "&chiaveprogramma=" & ProgrammaProd.Chiave
                    ' The same literal-closing fragment used for the menu actions adds the open
                    ' phases at click time.
                    pagina += "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"

                    GeneraUrl(pagina, True, True, True, True)

                    ' Clicking posts the inseriscirilevazione action for this programma through
                    ' AjaxExecute, targeting the same container2 as the menu actions.
                    Buttonadd.Attributes.Add("onclick", "AjaxExecute('" & pagina & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                    HeaderRilevazioni.Controls.Add(Buttonadd)
                End If
                RowRilevazioni.Cells.Add(HeaderRilevazioni)
            End If

            TableRilevazioni.Rows.Add(RowRilevazioni)

            Return TableRilevazioni
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' On failure the ScrollTable receives Nothing as its Header.
            Return Nothing
        End Try
    End Function

#End Region

End Class
