' Builds two pieces of the production order sheet's phase list: the action menu for one phase and
' the summary table for one production program inside that phase. The menu method adds entries
' according to the order state, the phase's quantities, warehouses and state, and the switches in
' ListaParametri, ListaFunzioni and ListaModuli. Each entry posts an app, page=2, azione and
' chiavefase URL through AjaxExecute into the requested container. The program method lays out
' dates, plant, quantities and hour totals in a two-row table, and hands the detections and
' defects panels to other methods of the class. Both catch every exception and log it with the
' current user; on failure the menu is not added and the table function returns Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.MySqlConnection
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports GestioneOrdiniProduzione.ReportWriter
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#Region "Variabili Private"

#End Region

#End Region

#Region "Stampe"

    ''' <summary>
    ''' Adds a menu button for FaseProd to Cell and registers its CascadeMenu on the control. The
    ''' entries depend on which guards below hold, so a phase can end up with a menu that holds only
    ''' error entries. DBData is not used in the body shown here.
    ''' </summary>
    Private Sub StampaTabellaFasiProduzione_RigheDati_Fase_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Cell As TableCell, ByVal FaseProd As FasediProduzione, ByVal PrimaFaseRil As FasediProduzione, ByVal ObjAnagFaseProd As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione)
        Try
            ' The menu exists only when ModalitaScheda is 1 and the order is not CONFERMATO.
            ' Because of this outer guard, the later CONFERMATO checks on the order state never
            ' change the result inside this block.
            If ModalitaScheda = 1 AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CONFERMATO Then
                Dim ButtonMenu As New HtmlInputButton
                ' Button and menu IDs both carry the phase key, for example ButtonMenuF_ plus the
                ' key and MenuF_ plus the key, so each phase row on the page gets its own pair of
                ' elements.
                ButtonMenu.ID = "ButtonMenuF_" & FaseProd.Chiave
                ButtonMenu.Attributes.Add("class", "ButtonDownload")

                Dim Titolo As String = ""
                If Language.ContainsKey("azioni") Then Titolo = Language("azioni") Else Titolo = "azioni"
                Dim CMB As New ControlliGrafici.CascadeMenu(Login, "MenuF_" & FaseProd.Chiave, Me.ClientID, True, False, Titolo, 0)
                Dim url As String = ""
                ' The request values are JavaScript-encoded because they are placed inside
                ' single-quoted literals in the onclick script passed to AddButton.
                Dim AppRichiesta As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                Dim ContainerRichiesta As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))
                ' Modify and delete are offered only while nothing is produced and nothing is
                ' programmed for the phase. For example, a programmed quantity of 10 hides both
                ' entries. Boolean.Parse throws on a value it cannot read; the Catch then logs the
                ' error and no menu is added.
                If FaseProd.QuantitaProdotta = 0 AndAlso FaseProd.QuantitaProgrammata = 0 Then
                    If ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(If(ListaParametri("GESTISCIORDINE"), "")) AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(If(ListaFunzioni("GESTISCIORDINE"), "")) Then
                        If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Boolean.Parse(ListaParametri("MODALITAELCO")) = False Then
                            url = "app=" & AppRichiesta
                            url &= "&page=2"
                            url &= "&azione=modificafaseproduzione"
                            url &= "&chiavefase=" & FaseProd.Chiave
                            ' The fragment closes the JavaScript string, appends the URL-encoded
                            ' value of the HiddenFasiAperte field read at click time, and reopens
                            ' the string. The list of open phases therefore travels with the
                            ' request once the URL sits inside AjaxExecute('...').
                            url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                            GeneraUrl(url, True, True, True, True)
                            If Language.ContainsKey("modificafaseproduzione") Then Titolo = Language("modificafaseproduzione") Else Titolo = "modificafaseproduzione"
                            CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonModify", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)

                            ' Delete also needs a non-blank registry code for the phase, and the
                            ' phase must not be a storage phase.
                            If If(ObjAnagFaseProd.Codice, "").Trim <> "" AndAlso Not ObjAnagFaseProd.isStoccaggio Then
                                url = "app=" & AppRichiesta
                                url &= "&page=2"
                                url &= "&azione=eliminafaseproduzione"
                                url &= "&chiavefase=" & FaseProd.Chiave
                                url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                GeneraUrl(url, True, True, True, True)
                                If Language.ContainsKey("eliminafaseproduzione") Then Titolo = Language("eliminafaseproduzione") Else Titolo = "eliminafaseproduzione"
                                CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonDelete", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If
                        End If
                    End If
                End If
                ' Phases subject to detection that are not external operations get the release and
                ' variants entries, as long as the order is neither CHIUSO nor CONFERMATO. All
                ' other phases fall to the deposit and external-operation branch below.
                If FaseProd.SoggettaRilevazione AndAlso Not FaseProd.OperazioneEsterna AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CHIUSO AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CONFERMATO Then
                    url = ""
                    ' Release is hidden only when DISABILITAPROGSECOMPLETATO is true and the phase
                    ' is fully programmed. With Quantita 500 and QuantitaProgrammata 500 it is
                    ' hidden; with QuantitaProgrammata 300 it is shown.
                    If Not ListaFunzioni.ContainsKey("DISABILITAPROGSECOMPLETATO") OrElse Not Boolean.Parse(ListaFunzioni("DISABILITAPROGSECOMPLETATO")) OrElse FaseProd.Quantita > FaseProd.QuantitaProgrammata Then
                        url = "app=" & AppRichiesta
                        url &= "&page=2"
                        url &= "&azione=rilasciaordine"
                        url &= "&chiavefase=" & FaseProd.Chiave
                        url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                        GeneraUrl(url, True, True, True, True)
                        If Language.ContainsKey("rilasciafase") Then Titolo = Language("rilasciafase") Else Titolo = "rilasciafase"
                        CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonGear", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If

                    ' The variants entry requires a non-blank GESTISCIVARIANTI module value that
                    ' parses as true. Its URL carries no fasiaperte fragment.
                    If ListaModuli.ContainsKey("GESTISCIVARIANTI") AndAlso If(ListaModuli("GESTISCIVARIANTI"), "").Trim <> "" AndAlso Boolean.Parse(ListaModuli("GESTISCIVARIANTI")) Then
                        url = "app=" & AppRichiesta
                        url &= "&page=2"
                        url &= "&azione=gestiscivariantifase"
                        url &= "&chiavefase=" & FaseProd.Chiave
                        GeneraUrl(url, True, True, True, True)
                        If Language.ContainsKey("gestiscivarianti") Then Titolo = Language("gestiscivarianti") Else Titolo = "gestiscivarianti"
                        CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonModify", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If

                Else
                    ' A deposit entry needs a deposit warehouse on a phase that is not an external
                    ' operation, in an order that is neither closed nor confirmed.
                    If If(FaseProd.MagazzinoVersamento, "").Trim <> "" AndAlso Not FaseProd.OperazioneEsterna AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CHIUSO AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CONFERMATO Then

                        ' Every phase except the first detected phase (PrimaFaseRil) also needs a
                        ' withdrawal warehouse. If one is missing, or the planned work centre is
                        ' blank, an error entry is added whose script is empty, so clicking it
                        ' runs nothing.
                        If FaseProd.Chiave <> PrimaFaseRil.Chiave AndAlso If(FaseProd.MagazzinoPrelievo, "").Trim = "" Then
                            If Language.ContainsKey("at_selezionaimagazzinioe") Then Titolo = Language("at_selezionaimagazzinioe") Else Titolo = "at_selezionaimagazzinioe"
                            CMB.AddButton("", "ButtonError", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                        Else
                            If If(FaseProd.CentroDiLavoroPrevisto, "").Trim = "" Then
                                If Language.ContainsKey("at_selezionaimpianto") Then Titolo = Language("at_selezionaimpianto") Else Titolo = "at_selezionaimpianto"
                                CMB.AddButton("", "ButtonError", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            Else
                                url = "app=" & AppRichiesta
                                url &= "&page=2"
                                url &= "&azione=movimentaquantita"
                                url &= "&chiavefase=" & FaseProd.Chiave
                                url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                GeneraUrl(url, True, True, True, True)
                                If Language.ContainsKey("versaquantita") Then Titolo = Language("versaquantita") Else Titolo = "versaquantita"
                                CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonPackageDown", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If
                        End If
                    Else
                        ' External operations need both warehouses before the entry that shows the
                        ' outside-work orders appears; otherwise they get the same warehouse error
                        ' entry.
                        If FaseProd.OperazioneEsterna AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CHIUSO Then
                            If If(FaseProd.MagazzinoPrelievo, "").Trim = "" OrElse If(FaseProd.MagazzinoVersamento, "").Trim = "" Then
                                If Language.ContainsKey("at_selezionaimagazzinioe") Then Titolo = Language("at_selezionaimagazzinioe") Else Titolo = "at_selezionaimagazzinioe"
                                CMB.AddButton("", "ButtonError", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            Else
                                url = "app=" & AppRichiesta
                                url &= "&page=2"
                                url &= "&azione=visualizzaordinicontolavoro"
                                url &= "&chiavefase=" & FaseProd.Chiave
                                GeneraUrl(url, True, True, True, True)
                                If Language.ContainsKey("visualizzaordinecontolavoro") Then Titolo = Language("visualizzaordinecontolavoro") Else Titolo = "visualizzaordinecontolavoro"
                                CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonProductDeposit", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If
                        End If
                    End If
                End If

                ' Reopen and settle depend on the same switches as modify and delete. They are not
                ' offered for PRONTO or CHIUSA_PARZIALMENTE phases.
                If (Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Boolean.Parse(ListaParametri("MODALITAELCO")) = False) Then
                    If ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(If(ListaParametri("GESTISCIORDINE"), "")) AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(If(ListaFunzioni("GESTISCIORDINE"), "")) Then
                        If FaseProd.StatoFase <> StatoOrdineProduzione.PRONTO AndAlso FaseProd.StatoFase <> StatoOrdineProduzione.CHIUSA_PARZIALMENTE Then
                            ' A CONFERMATO phase can be reopened, and any other phase can be
                            ' settled. Both require the produced quantity not to exceed the
                            ' deposited plus unrecovered quantity. With 100 produced, 80 deposited
                            ' and 20 unrecovered, 100 > 100 is false, so the entry shows; with 70
                            ' deposited, 100 > 90 hides it.
                            If FaseProd.StatoFase = StatoOrdineProduzione.CONFERMATO Then
                                If Not FaseProd.QuantitaProdotta > (FaseProd.QuantitaVersata + FaseProd.QuantitaNonRecuperata) Then
                                    url = "app=" & AppRichiesta
                                    url &= "&page=2"
                                    url &= "&azione=riaprifase"
                                    url &= "&chiavefase=" & FaseProd.Chiave
                                    url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                    GeneraUrl(url, True, True, True, True)
                                    If Language.ContainsKey("riaprifaseproduzione") Then Titolo = Language("riaprifaseproduzione") Else Titolo = "riaprifaseproduzione"
                                    CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonRestore", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                                End If
                            Else
                                If FaseProd.StatoFase <> StatoOrdineProduzione.CONFERMATO Then
                                    If Not FaseProd.QuantitaProdotta > (FaseProd.QuantitaVersata + FaseProd.QuantitaNonRecuperata) Then
                                        url = "app=" & AppRichiesta
                                        url &= "&page=2"
                                        url &= "&azione=saldafase"
                                        url &= "&chiavefase=" & FaseProd.Chiave
                                        url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                                        GeneraUrl(url, True, True, True, True)
                                        If Language.ContainsKey("saldafaseproduzione") Then Titolo = Language("saldafaseproduzione") Else Titolo = "saldafaseproduzione"
                                        CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonTick", Titolo, ControlliGrafici.CascadeMenu.Direzione.Destra)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' The specification and code-change entries are skipped for a confirmed phase.
                If FaseProd.StatoFase <> StatoOrdineProduzione.CONFERMATO Then

                    If ListaFunzioni.ContainsKey("GESTISCISPECIFICHE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCISPECIFICHE")) Then
                        url = "app=" & AppRichiesta
                        url &= "&page=2"
                        url &= "&azione=aggiungispecifica"
                        url &= "&chiavefase=" & FaseProd.Chiave
                        url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                        ' Besides the open phases, this URL also carries the value of
                        ' HiddenSpecOpen, read at click time in the same way as the fasiaperte
                        ' fragment.
                        url &= "&specopen='+encodeURIComponent($('" & Me.ClientID & "_HiddenSpecOpen').value)+'"
                        GeneraUrl(url, True, True, True, False)
                        CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonAdd", Language.Translate("aggiungispecifica", ""), ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If


                    ' CREAORDINECAMBIOCODICE is a comma-separated list of phase codes matched
                    ' exactly and without trimming. For example, with "F10,F20" a phase coded F20
                    ' gets the entry, while with "F10, F20" it would not, because the second item
                    ' is " F20".
                    If ListaParametri.ContainsKey("CREAORDINECAMBIOCODICE") AndAlso If(ListaParametri("CREAORDINECAMBIOCODICE"), "").Trim <> "" AndAlso ListaParametri("CREAORDINECAMBIOCODICE").Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList.Contains(FaseProd.CodiceFase) Then
                        url = "app=" & AppRichiesta
                        url &= "&page=2"
                        url &= "&azione=creaordinecambiocodice"
                        url &= "&chiavefase=" & FaseProd.Chiave
                        GeneraUrl(url, True, True, True, False)
                        CMB.AddButton("AjaxExecute('" & url & "','" & ContainerRichiesta & "','POST');", "ButtonAdd", Language.Translate("creaordinecambiocodice", ""), ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If
                End If

                ' The menu opens on a left click on ButtonMenu and unfolds to the left. The
                ' entries themselves were added with direction Destra.
                CMB.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)

                ' The button is placed in the phase cell, while the menu is added to the user
                ' control's own Controls collection rather than to the cell.
                Cell.Controls.Add(ButtonMenu)
                Controls.Add(CMB)
            End If
        Catch ex As Exception
            ' If an exception occurs before these Add calls, neither the button nor the menu is
            ' added, and the phase row stays without actions.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-row table for one program. The first row holds the header labels in a 96% cell
    ''' spanning three columns, plus a 4% cell for the program menu. The second row holds the
    ''' detections panel, a margin cell and the defects panel, with the last cell spanning two
    ''' columns so both rows count four columns.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma(ByRef DBData As OdbcConnection, FaseProd As FasediProduzione, Programma As ProgrammaProduzione, ListaProgramma As ArrayList) As Table
        Try
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            Dim RigaTabella As New TableRow
            Dim CellTabella As New TableCell
            CellTabella.Width = Unit.Percentage(96)
            CellTabella.ColumnSpan = 3
            Dim Lab As New Label()
            Lab.Width = Unit.Percentage(22)
            Lab.CssClass = "BlueCell"
            If Language.ContainsKey("dateprogramma") Then
                Lab.Text = Language("dateprogramma") & ": "
            Else
                Lab.Text = "dateprogramma: "
            End If
            ' When USAOREPERPROGRAMMAZIONE parses as true, the start and end show hours and
            ' minutes (yyyy-MM-dd HH:mm); otherwise only the date is shown. A value that cannot be
            ' parsed throws and makes the function return Nothing.
            If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse(If(ListaParametri("USAOREPERPROGRAMMAZIONE"), "").Trim) = True Then
                If Language.ContainsKey("inizio") Then
                    Lab.Text &= " " & Language("inizio") & " "
                Else
                    Lab.Text &= " inizio "
                End If
                ' Each date is printed only when Utility.IsDate accepts its yyyyMMdd form;
                ' otherwise only the start or end caption is shown.
                If Utility.IsDate(Programma.DataInizio.ToString("yyyyMMdd")) Then
                    Lab.Text &= "<font color=#000>" & Programma.DataInizio.ToString("yyyy-MM-dd HH:mm") & "</font>"
                End If
                If Language.ContainsKey("fine") Then
                    Lab.Text &= " " & Language("fine") & " "
                Else
                    Lab.Text &= " fine "
                End If
                If Utility.IsDate(Programma.DataFine.ToString("yyyyMMdd")) Then
                    Lab.Text &= "<font color=#000>" & Programma.DataFine.ToString("yyyy-MM-dd HH:mm") & "</font>"
                End If

            Else
                If Language.ContainsKey("inizio") Then
                    Lab.Text &= " " & Language("inizio") & " "
                Else
                    Lab.Text &= " inizio "
                End If
                If Utility.IsDate(Programma.DataInizio.ToString("yyyyMMdd")) Then
                    Lab.Text &= "<font color=#000>" & Programma.DataInizio.ToString("yyyy-MM-dd") & "</font>"
                End If
                If Language.ContainsKey("fine") Then
                    Lab.Text &= " " & Language("fine") & " "
                Else
                    Lab.Text &= " fine "
                End If
                If Utility.IsDate(Programma.DataFine.ToString("yyyyMMdd")) Then
                    Lab.Text &= "<font color=#000>" & Programma.DataFine.ToString("yyyy-MM-dd") & "</font>"
                End If

            End If
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(15)
            Lab.CssClass = "BlueCell"
            If Language.ContainsKey("impianto") Then
                Lab.Text = Language("impianto") & ": "
            Else
                Lab.Text = "impianto: "
            End If
            ' The plant code is written inside the black font tag. When it is not blank, its
            ' DESCRIZIONE is looked up in an_prz_impianti by CODICE and appended, giving text of
            ' the form code - description before the tag closes.
            Lab.Text &= "<font color=#000>" & Programma.Impianto
            If If(Programma.Impianto, "").Trim <> "" Then
                Lab.Text &= " - " & Utility.GetCodeValue(DBData,
                                                         "an_prz_impianti",
                                                         Programma.Impianto,
                                                         "CODICE",
                                                         "DESCRIZIONE",
                                                         True,
                                                         Nothing,
                                                         "",
                                                         -1) & ""
            End If
            Lab.Text &= "</font>"
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(10)
            Lab.CssClass = "BlueCell "
            ' Each figure label shows a short caption with the longer wording as its tooltip, and
            ' the value sits in a nested black label. Quantities are formatted with N0, so they
            ' show group separators and no decimals.
            Lab.ToolTip = If(Language.ContainsKey("quantitaprogrammata"), Language("quantitaprogrammata"), "quantitaprogrammata")
            Lab.Controls.Add(New Literal() With
            {
                .Text = If(Language.ContainsKey("qprogrammata"), Language("qprogrammata"), "qprogrammata") & ": "
            })
            Lab.Controls.Add(New Label() With
            {
                .Text = Programma.Quantita.ToString("N0"),
                .ForeColor = Color.Black
            })
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(10)
            Lab.CssClass = "BlueCell "
            Lab.ToolTip = If(Language.ContainsKey("quantitaprodotta"), Language("quantitaprodotta"), "quantitaprodotta")
            Lab.Controls.Add(New Literal() With
            {
                .Text = If(Language.ContainsKey("qprodotta"), Language("qprodotta"), "qprodotta") & ": "
            })
            Lab.Controls.Add(New Label() With
            {
                .Text = Programma.QuantitaProdotta.ToString("N0"),
                .ForeColor = Color.Black
            })
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(10)
            Lab.CssClass = "BlueCell "
            Lab.ToolTip = If(Language.ContainsKey("totaleorepausaordinaria"), Language("totaleorepausaordinaria"), "totaleorepausaordinaria")
            Lab.Controls.Add(New Literal() With
            {
                .Text = If(Language.ContainsKey("orepausaord"), Language("orepausaord"), "orepausaord") & ": "
            })
            ' The pause and total hour figures are passed through Utility.ConvertFromHHCCToHHMM
            ' before display, rather than printed as stored.
            Lab.Controls.Add(New Label() With
            {
                .Text = Utility.ConvertFromHHCCToHHMM(Programma.TotOrePausaOr),
                .ForeColor = Color.Black
            })
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(10)
            Lab.CssClass = "BlueCell "
            Lab.ToolTip = If(Language.ContainsKey("orepausastraordinaria"), Language("orepausastraordinaria"), "orepausastraordinaria")
            Lab.Controls.Add(New Literal() With
            {
                .Text = If(Language.ContainsKey("orepausastr"), Language("orepausastr"), "orepausastr") & ": "
            })
            Lab.Controls.Add(New Label() With
            {
                .Text = Utility.ConvertFromHHCCToHHMM(Programma.TotOrePausaSt),
                .ForeColor = Color.Black
            })
            CellTabella.Controls.Add(Lab)

            Lab = New Label
            Lab.Width = Unit.Percentage(10)
            Lab.CssClass = "BlueCell "
            ' The total-hours label uses the same key, totaleoredesc, for both its tooltip and its
            ' caption.
            Lab.ToolTip = If(Language.ContainsKey("totaleoredesc"), Language("totaleoredesc"), "totaleoredesc")
            Lab.Controls.Add(New Literal() With
            {
                .Text = If(Language.ContainsKey("totaleoredesc"), Language("totaleoredesc"), "totaleoredesc") & ": "
            })
            Lab.Controls.Add(New Label() With
            {
                .Text = Utility.ConvertFromHHCCToHHMM(Programma.TotaleOre),
                .ForeColor = Color.Black
            })
            CellTabella.Controls.Add(Lab)

            ' When the program's hours were entered manually (OreForzate), a caption and a tick
            ' icon are added to the header, taking 8% more of the label width.
            If Programma.OreForzate Then
                Lab = New Label
                Lab.Width = Unit.Percentage(5)
                Lab.CssClass = "BlueCell "
                Lab.Text = If(Language.ContainsKey("oremanuali"), Language("oremanuali"), "oremanuali") & ": "
                Lab.ToolTip = If(Language.ContainsKey("oremanualidesc"), Language("oremanualidesc"), "oremanualidesc")
                CellTabella.Controls.Add(Lab)

                Lab = New Label
                Lab.Width = Unit.Percentage(3)
                Dim Ico As HtmlControls.HtmlInputButton
                Ico = New HtmlControls.HtmlInputButton
                Ico.Attributes.Add("class", "ButtonTick")
                Lab.Controls.Add(Ico)
                CellTabella.Controls.Add(Lab)
            End If

            Lab = New Label
            Lab.Text = ""
            Lab.CssClass = ""
            CellTabella.Controls.Add(Lab)

            RigaTabella.Cells.Add(CellTabella)

            CellTabella = New TableCell
            CellTabella.Width = Unit.Percentage(4)
            CellTabella.HorizontalAlign = HorizontalAlign.Right
            ' The program's menu uses the same guard as the phase menu: edit mode and an order
            ' that is not CONFERMATO. Otherwise the 4% cell stays empty.
            If ModalitaScheda = 1 AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.CONFERMATO Then StampaTabellaFasiProduzione_RigheDati_Programma_CascadeMenu(DBData, CellTabella, Programma)
            RigaTabella.Cells.Add(CellTabella)

            Tabella.Rows.Add(RigaTabella)

            RigaTabella = New TableRow
            CellTabella = New TableCell
            CellTabella.CssClass = "BlueCell"
            CellTabella.Width = Unit.Percentage(66)
            CellTabella.VerticalAlign = VerticalAlign.Top
            ' The detections panel receives the whole ListaProgramma along with the current
            ' program, not only the program being shown.
            CellTabella.Controls.Add(StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni(DBData, FaseProd, Programma, ListaProgramma))
            RigaTabella.Cells.Add(CellTabella)

            'margine
            CellTabella = New TableCell
            CellTabella.CssClass = "BlueCell"
            CellTabella.Width = Unit.Percentage(10)
            CellTabella.Text = ""
            RigaTabella.Cells.Add(CellTabella)

            CellTabella = New TableCell
            CellTabella.Width = Unit.Percentage(34)
            CellTabella.ColumnSpan = 2
            CellTabella.VerticalAlign = VerticalAlign.Top
            ' The defects panel is chosen by the phase and program keys; the last argument is
            ' passed as 0.
            CellTabella.Controls.Add(StampaTabellaFasiProduzione_RigheDati_Programma_Difettosita(DBData, FaseProd.Chiave, Programma.Chiave, 0))
            RigaTabella.Cells.Add(CellTabella)

            Tabella.Rows.Add(RigaTabella)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing when building the table fails, after the error has been
            ' logged with the current user.
            Return Nothing
        End Try
    End Function


#End Region


End Class
