' Renders parts of the invoice-line grid as server-side HTML table rows. One routine appends an
' extra row that shows a line's sales unit, sales quantity and sales price, formatted with the
' page's decimal settings. The other builds a line's first cell. In edit mode that cell can hold
' selection checkboxes, up/down ordering arrows, or a button that opens a per-line cascade menu of
' actions. In view mode the menu offers only read-only entries. Both routines append to the table
' or row they receive and read page-level state such as Login, Language, ListaParametri,
' ListaFunzioni, Request and ModalitaScheda.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.Table
Imports System.Drawing

Imports PWKernel.FunzioniFattureVendita
Imports CommonFunction
Imports CodeLibrary
Imports Siberix.ReportWriter
Imports PWReport
Imports System.Drawing.Color
Imports System.Math
Imports System.Collections.Generic

Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.IO
Imports OfficeOpenXml.Table


#End Region

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl


#Region " Dichiarazioni "


    ' Fattura

    ' Dimensioni per la formattazione del campo numerico
    ' e per le richieste alla classe Prodotto

#End Region

    ''' <summary>
    ''' Builds the secondary row for a line sold in a different unit: ten cells, with the sales unit
    ''' in the fourth, the sales quantity in the fifth and the sales price in the seventh. The row
    ''' is added to Table only after every cell is built, so any exception, for example a value
    ''' Decimal.Parse rejects, leaves the table without this row and only logs the error.
    ''' </summary>
    Private Sub StampaTabellaRighe_RigheDati_UMVendita(ByRef DBData As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ByVal Riga As RigaFattura)
        ' *******************************************
        ' Routine:	StampaTabellaRighe_RigheDati_UMVendita
        ' Data:		23-06-2011
        ' *******************************************
        Try

            'Stampa la riga nella griglia
            Dim Row As New TableRow
            ' NoHover is the only class set on this row itself. Colour classes go on individual
            ' cells, such as the price cell below.
            Row.CssClass = "NoHover"

            Dim Cell As TableCell

            ' The "&nbsp;" cells keep empty columns as real cells, so the three values stay in
            ' their columns.
            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            ' Riga.UMVendita is written as raw cell text, centred, without HTML encoding.
            Cell = New TableCell
            Cell.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
            Cell.Text = Riga.UMVendita
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
            ' The quantity is parsed and re-formatted with the standard "N" format, so it gets
            ' group separators and a fixed number of decimals from NumeroDecimaliQuantita. For
            ' example, 1234.5 with NumeroDecimaliQuantita = 3 gives "N3" and, under an en-US
            ' culture, "1,234.500". Separators follow the current culture.
            Cell.Text = Decimal.Parse(Riga.QuantitaVendita).ToString("N" & NumeroDecimaliQuantita)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Right
            ' A negative sales price gets the RedCell class and a zero price gets GrayCell. A
            ' positive price gets no extra class.
            If Riga.PrezzoVendita < 0 Then
                Cell.CssClass = "RedCell"
            ElseIf Riga.PrezzoVendita = 0 Then
                Cell.CssClass = "GrayCell"
            End If
            ' The price uses NumeroDecimaliValori rather than the quantity setting. For example,
            ' -2.5 with two decimals shows as "-2.50" in a red cell.
            Cell.Text = Decimal.Parse(Riga.PrezzoVendita).ToString("N" & NumeroDecimaliValori)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            ' Appending the finished row last means a partly built row never reaches the table.
            Table.Rows.Add(Row)


        Catch ex As Exception

            ' The error is logged against the current user and not rethrown, so the caller keeps
            ' rendering the remaining lines.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the first cell of an invoice line and appends it to Row. The cell's content depends
    ''' on the sheet mode, the azione and modalitavisualizza request values, the line type and its
    ''' links to orders, DDTs and promotions. MaxOrdinamento is the highest Ordinamento among the
    ''' lines and decides when the down arrow is inactive. Every menu action is an AjaxExecute call
    ''' posted to the container named by the container2 request value. The arrows instead post to
    ''' this control's own _ContainerTableDati container.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Row As TableRow, RigaFattura As RigaFattura, MaxOrdinamento As Integer)
        ' *******************************************
        ' Routine:       StampaTabellaRighe_Dati_Riga_CascadeMenu	
        ' Data:          24/01/2011
        ' Descrizione:   Crea un menu a cascata con le possibili azioni 
        '                dell'oggetto in caso di over sullo stesso.
        ' *******************************************

        'Creo oggetto TableCell
        Dim Cell As New TableCell

        Try


            ' app is URL-encoded because it is placed in query strings. container2 is
            ' JavaScript-string-encoded because it is placed inside single-quoted arguments of the
            ' onclick scripts. Appending "" turns a missing request value into an empty string
            ' before encoding.
            Dim ParametroApp As String = System.Web.HttpUtility.UrlEncode(Request("app") & "")
            Dim Container2 As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            ' The cell width is fixed at 2% of the table whatever it ends up holding.
            Cell.Width = Unit.Percentage(2)

            'Praparo var x verificare se utilizzo unita di misura vendita
            Dim UtilizzaUMVendita As Boolean = False
            ' The setting counts only when present, non-blank and parsable as a Boolean. A
            ' value other than True/False throws, and the row gets an empty first cell. When
            ' it is on, a data line whose unit differs from the sales unit gets RowSpan 2, so
            ' this cell also covers the extra sales-unit row. That row must be drawn under the
            ' same condition, or every later cell shifts one column.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso
            (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim() <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                UtilizzaUMVendita = True
            End If


            'Discrimino in base alla UM
            If UtilizzaUMVendita AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita AndAlso RigaFattura.UnitaMisura <> RigaFattura.UMVendita Then
                'utilizzo UMvendita e riga differente la faccio span 2
                Cell.RowSpan = 2
            End If


            ' A single button variable is reused. In the ordering branch it is replaced before the
            ' down arrow is built, so each arrow is added to the cell before the variable is
            ' reassigned.
            Dim HtmlButonne As HtmlInputButton = Nothing
            Dim HtmlCheckBox As HtmlInputCheckBox = Nothing
            ' Edit mode builds checkboxes, arrows or an editable menu. Every other mode falls to
            ' the read-only menu at the end.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Edit Then

                'Se sto applicando le ritenute, aggiungo una checkbox
                If (Request("modalitavisualizza") & "").Trim() = "ritenute" Then
                    ' In ritenute mode the checkbox carries the line key in a righeritenuta
                    ' attribute and is grouped under righeritenuta. It starts checked when the
                    ' line already has a non-blank CodRitenuta. This check is independent of the
                    ' azione branches below, so the cell can also get the menu button.
                    HtmlCheckBox = New HtmlInputCheckBox()
                    HtmlCheckBox.ID = "Check"
                    HtmlCheckBox.Attributes.Add("righeritenuta", RigaFattura.Chiave)
                    If (RigaFattura.CodRitenuta & "").Trim() <> "" Then
                        HtmlCheckBox.Checked = True
                    End If

                    HtmlCheckBox.Attributes.Add("Group", "righeritenuta")

                    Cell.Controls.Add(HtmlCheckBox)
                End If


                ' With azione=impostaesenzconai only data lines get a checkbox, and no arrows or
                ' menu are built. Other line types keep only what the ritenute step may have
                ' added.
                If (Request("azione") & "").Trim() = "impostaesenzconai" Then

                    'aggiustiamo la tabella solo per le righe dati

                    'Verifico la tipologia di riga solo le riga dati possono uscire i bancali
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then

                        ' Both the Group attribute and the attribute holding the line key are
                        ' named after the azione value itself, so client script can collect the
                        ' keys by that name. The initial state comes from EsenteConai.
                        HtmlCheckBox = New HtmlInputCheckBox()
                        HtmlCheckBox.ID = "Check"
                        HtmlCheckBox.Attributes.Add("Group", Request("azione"))
                        HtmlCheckBox.Attributes.Add(Request("azione"), RigaFattura.Chiave)

                        HtmlCheckBox.Checked = RigaFattura.EsenteConai
                        Cell.Controls.Add(HtmlCheckBox)
                        Row.Cells.Add(Cell)


                    End If


                Else


                    ' The reorder view replaces the menu with two arrow buttons.
                    If (Request("azione") & "") = "ordinarighefattura" Then

                        ' The base link has no azione. Each enabled arrow appends its own action,
                        ' spostainalto or spostainbasso, when its onclick is built.
                        Dim linkFreccetta As String
                        linkFreccetta = "app=" & ParametroApp
                        linkFreccetta = linkFreccetta + "&page=3"
                        linkFreccetta = linkFreccetta + "&chiaveriga=" & RigaFattura.Chiave
                        linkFreccetta = linkFreccetta + "&containerdatirighe=" & ClientID & "_ContainerTableDati"
                        ' This is the only GeneraUrl call here whose third argument is False.
                        GeneraUrl(linkFreccetta, True, True, False, True)

                        HtmlButonne = New HtmlInputButton()
                        ' Button ids include the line key so that each line's arrows are distinct.
                        HtmlButonne.ID = "VersoAlto_" & RigaFattura.Chiave
                        'verso alto
                        If RigaFattura.Ordinamento = 1 Then
                            'si disabilita il button e non si permette lo ridinamento
                            HtmlButonne.Attributes.Add("class", "ButtonNotActiveUpArrow")
                        Else
                            ' Only an active arrow gets an onclick. The inactive class alone is
                            ' what shows the first line as not movable upward.
                            HtmlButonne.Attributes.Add("class", "ButtonActiveUpArrow")
                            ' The arrow's result is posted back into this control's
                            ' _ContainerTableDati container, not into container2, so the rows area
                            ' is what gets refreshed.
                            HtmlButonne.Attributes.Add("onclick", "AjaxExecute('" & linkFreccetta & "&azione=spostainalto','" & ClientID & "_ContainerTableDati','POST');")
                        End If

                        Cell.Controls.Add(HtmlButonne)


                        HtmlButonne = New HtmlInputButton()

                        'Verso basso

                        If RigaFattura.Ordinamento = MaxOrdinamento Then
                            'si disabilita il button e non si permette lo ridinamento
                            HtmlButonne.ID = "VersoBasso_" & RigaFattura.Chiave
                            HtmlButonne.Attributes.Add("class", "ButtonNotActiveDownArrow")

                        Else

                            HtmlButonne.ID = "VersoBasso_" & RigaFattura.Chiave
                            HtmlButonne.Attributes.Add("class", "ButtonActiveDownArrow")
                            HtmlButonne.Attributes.Add("onclick", "AjaxExecute('" & linkFreccetta & "&azione=spostainbasso','" & ClientID & "_ContainerTableDati','POST');")


                        End If

                        Cell.Controls.Add(HtmlButonne)

                    Else

                        ' The menu button gets the WithNote class when the line has at least one
                        ' note, so notes are visible without opening the menu.
                        HtmlButonne = New HtmlInputButton()
                        HtmlButonne.ID = "ButtonMenu_" & RigaFattura.Chiave
                        If RigaFattura.ListaNote.Count > 0 Then
                            HtmlButonne.Attributes.Add("class", "ButtonDownloadWithNote")
                        Else
                            HtmlButonne.Attributes.Add("class", "ButtonDownload")
                        End If

                        'Creo il menu a cascata associato alla riga
                        Dim CascadeMenu As ControlliGrafici.CascadeMenu

                        ' Each label falls back to its own lookup key when Language has no
                        ' translation. The same pattern is used for every menu entry below.
                        Dim label As String = ""
                        If Language.ContainsKey("azioni") Then
                            label = Language("azioni")
                        Else
                            label = "azioni"
                        End If
                        ' The menu id is "Menu_" plus the line key, so line keys must not repeat
                        ' within one sheet, or two menus would share an id.
                        CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFattura.Chiave, ClientID, True, False, label, 0)

                        'Aggiungo le azioni possibili sul record
                        Dim Link As String
                        Dim Label2 As String


                        'modifica qui per aggiungere bottone modifica riga
                        If AbilitaModifica = TelnoVan.TelnoVan.stResult.SUCCESS Then
                            ' Every edit action below is gated by AbilitaModifica returning
                            ' SUCCESS. Otherwise the menu falls back to the read-only detail
                            ' entry.
                            Link = "app=" & ParametroApp
                            Link += "&page=3"
                            Link += "&azione=modificariga"
                            Link = Link & "&tiporiga=" & RigaFattura.TipoRiga
                            Link = Link + "&chiaveriga=" & RigaFattura.Chiave
                            GeneraUrl(Link, True, True, True, True)

                            If Language.ContainsKey("modificariga") Then
                                Label2 = Language("modificariga")
                            Else
                                Label2 = "modificariga"
                            End If

                            CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonModify", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)


                            'Modifica descrizione solo se il parametro NOMODDESCPROD non la impedisce
                            If Not (ListaParametri.ContainsKey("NOMODDESCPROD") AndAlso (ListaParametri("NOMODDESCPROD") & "" <> "") AndAlso (Boolean.Parse(ListaParametri("NOMODDESCPROD")))) Then
                                ' Description editing is offered unless NOMODDESCPROD is present,
                                ' non-empty and parses as True. A value that is neither True nor
                                ' False throws, which ends the cell in the catch block.
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=modificadescrizioneriga"
                                Link = Link & "&tiporiga=" & RigaFattura.TipoRiga
                                Link = Link + "&chiaveriga=" & RigaFattura.Chiave
                                GeneraUrl(Link, True, True, True, True)


                                If Language.ContainsKey("modificadescrizione") Then
                                    Label2 = Language("modificadescrizione")
                                Else
                                    Label2 = "modificadescrizione"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonModify", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If


                            ' Price recalculation from the price list is offered only for data
                            ' lines that come from no order (ChiaveRigaOrdine = 0).
                            If RigaFattura.ChiaveRigaOrdine = 0 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=ricalcolaprezzilistinoriga"
                                Link += "&chiaveriga=" & RigaFattura.Chiave
                                GeneraUrl(Link, True, True, True, True)

                                If Language.ContainsKey("ricalcolaprezzilistino") Then
                                    Label2 = Language("ricalcolaprezzilistino")
                                Else
                                    Label2 = "ricalcolaprezzilistino"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonRefresh", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If
                        

                            ' togliere promozione 
                            ' azione="slegapromozioneriga"
                            ' chiave riga e chiave dettaglio promozione
                            If RigaFattura.Promozione <> 0 AndAlso RigaFattura.ChiaveRigaDDT = 0 Then
                                ' Unlinking from a promotion is offered only when the line has a
                                ' promotion and is not tied to a DDT line.
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=slegapromozioneriga"
                                ' The "'+ encodeURIComponent('...')+'" pieces close the
                                ' single-quoted string of the AjaxExecute call and let the browser
                                ' URI-encode the key at click time. Each key is first passed
                                ' through Utility.ValidateString with the Guid match type.
                                Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                                Link += "&chiavedettagliopromozione='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Promozione & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                                GeneraUrl(Link, True, True, True, True)
                                If Language.ContainsKey("slegapromozione") Then
                                    Label2 = Language("slegapromozione")
                                Else
                                    Label2 = "slegapromozione"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonUncheck", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If
                            


                            ' gestione colli e passo collo

                            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then
                                ' Managing references is offered for every data line, with no
                                ' check on DDT or order links.
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=gestiscireferenze"
                                Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                                GeneraUrl(Link, True, True, True, True)
                                If Language.ContainsKey("gestiscireferenze") Then
                                    Label2 = Language("gestiscireferenze")
                                Else
                                    Label2 = "gestiscireferenze"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonPackage", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            End If
                        

                            ' Editing weights and packages requires no DDT key (ChiaveDDT <= 0)
                            ' and is allowed for both data lines and rivalsa lines.
                            If RigaFattura.ChiaveDDT <= 0 AndAlso (RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_rivalsa) Then

                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=modificapesicolli"
                                Link += "&chiaveriga=" & RigaFattura.Chiave
                                GeneraUrl(Link, True, True, True, True)

                                If Language.ContainsKey("modificapesicolli") Then
                                    Label2 = Language("modificapesicolli")
                                Else
                                    Label2 = "modificapesicolli"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonTableEdit", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                            End If

                        Else

                            ' When editing is not enabled, the line offers only its detail view,
                            ' posted with its type and key.
                            Link = "app=" & ParametroApp
                            Link += "&page=3"
                            Link += "&azione=dettaglioriga"
                            Link = Link & "&tiporiga=" & RigaFattura.TipoRiga
                            Link = Link + "&chiaveriga=" & RigaFattura.Chiave
                            GeneraUrl(Link, True, True, True, True)

                            If Language.ContainsKey("dettaglioriga") Then
                                Label2 = Language("dettaglioriga")
                            Else
                                Label2 = "dettaglioriga"
                            End If

                            CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonModify", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)

                        End If

                        ' Editing accounting data is decided separately from AbilitaModifica. It
                        ' needs the header already sent to accounting, a line type other than the
                        ' discount computed on the taxable amount, and the MODIFICACOGERIGA
                        ' function present and parsing as True.
                        If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto_calcolato_su_imponibile _
                                AndAlso TestataFatturaVendita.SentContabilita Then
                            If ListaFunzioni.ContainsKey("MODIFICACOGERIGA") AndAlso Boolean.Parse(ListaFunzioni("MODIFICACOGERIGA")) Then
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=modificarigafatturadaticoge"
                                Link = Link + "&chiaveriga=" & RigaFattura.Chiave

                                GeneraUrl(Link, True, True, True, True)

                                If Language.ContainsKey("modificadaticoge") Then
                                    Label2 = Language("modificadaticoge")
                                Else
                                    Label2 = "modificadaticoge"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonModify", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            End If
                        End If

                        ' This second AbilitaModifica block adds the notes, packaging, delete and
                        ' lot-withdrawal entries after the accounting entry, which fixes their
                        ' order in the menu.
                        If AbilitaModifica = TelnoVan.TelnoVan.stResult.SUCCESS Then
                            Link = "app=" & ParametroApp
                            Link += "&page=3"
                            Link += "&azione=gestiscinoteriga"
                            Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                            GeneraUrl(Link, True, True, True, True)
                            If Language.ContainsKey("gestiscinoteriga") Then
                                Label2 = Language("gestiscinoteriga")
                            Else
                                Label2 = "gestiscinoteriga"
                            End If
                            ' The notes entry is the only one here added without a direction
                            ' argument.
                            CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonNote", Label2)

                            ' Packaging entries need the GESTISCIIMBALLI parameter to parse as
                            ' True. A missing key skips them, while a present but unparsable value
                            ' throws.
                            If ListaParametri.ContainsKey("GESTISCIIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTISCIIMBALLI")) Then
                                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then

                                    Link = "app=" & ParametroApp
                                    Link += "&page=3"

                                    ' A line linked to a DDT line only shows its packaging
                                    ' (visualizzaimballi). An unlinked line can manage it. Both
                                    ' cases use the gestisciimballi label.
                                    If RigaFattura.ChiaveRigaDDT <> 0 Then
                                        Link += "&azione=visualizzaimballi"
                                    Else
                                        Link += "&azione=gestisciimballi"
                                    End If



                                    Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                                    GeneraUrl(Link, True, True, True, True)
                                    If Language.ContainsKey("gestisciimballi") Then
                                        Label2 = Language("gestisciimballi")
                                    Else
                                        Label2 = "gestisciimballi"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonPackage", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                End If
                            End If

                            'Non posso eliminare la riga se ha una corrispondente in DDT
                            If RigaFattura.ChiaveDDT <= 0 Then
                                ' Deletion uses the eliminarigalibera action and the line key as
                                ' it is, without the client-side encoding used by the notes entry.
                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=eliminarigalibera"
                                Link += "&chiaveriga=" & RigaFattura.Chiave
                                GeneraUrl(Link, True, True, True, True)
                                If Language.ContainsKey("eliminariga") Then
                                    Label2 = Language("eliminariga")
                                Else
                                    Label2 = "eliminariga"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonDelete", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)
                            End If

                            'aggiunta qui per ingaggio 1003
                            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then

                                'ACCESSO A PROGRAMMA CONTROLLO QUALITA PER PRELIEVO LOTTI INGAGGIO PW 1003               
                                If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, RigaFattura.Prodotto).Tracciabilita Then

                                    ' Lot withdrawal opens a different application,
                                    ' GestioneControlloQualita, and only for products whose
                                    ' quality-control parameters have Tracciabilita set. This
                                    ' costs a database lookup for each data line.
                                    Link = "app=GestioneControlloQualita"
                                    Link += "&page=3"
                                    Link += "&azione=gestioneprelievo"

                                    ' A line linked to a DDT line points the withdrawal at that
                                    ' DDT line (tipodestinazione D), read-only and with
                                    ' aggiornachiusura=false. Otherwise it targets this invoice
                                    ' line (F) and stays editable.
                                    If RigaFattura.ChiaveRigaDDT <> 0 Then
                                        Link += "&tipodestinazione=D"
                                        Link += "&chiavedestinazione=" & RigaFattura.ChiaveRigaDDT
                                        Link += "&aggiornachiusura=false&opzione=sololettura"
                                    Else
                                        Link += "&tipodestinazione=F"
                                        Link += "&chiavedestinazione=" & RigaFattura.Chiave
                                    End If

                                    GeneraUrl(Link, True, True, True, True)

                                    If Language.ContainsKey("gestioneprelievolotti") Then
                                        Label2 = Language("gestioneprelievolotti")
                                    Else
                                        Label2 = "gestioneprelievolotti"
                                    End If

                                    CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonPackageDown", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                                End If

                            End If

                        Else
                            ' Without edit rights, notes can still be viewed, but the entry
                            ' appears only when the line has at least one.
                            If RigaFattura.ListaNote.Count > 0 Then

                                Link = "app=" & ParametroApp
                                Link += "&page=3"
                                Link += "&azione=visualizzanoteriga"
                                Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                                GeneraUrl(Link, True, True, True, True)
                                If Language.ContainsKey("visualizzanoteriga") Then
                                    Label2 = Language("visualizzanoteriga")
                                Else
                                    Label2 = "visualizzanoteriga"
                                End If

                                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonNote", Label2)
                            End If

                        End If

                        'Associo il menu al ButtonTable
                        CascadeMenu.LinkToControl(HtmlButonne, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)

                        'inserisco nella cella il bottone che apre il menu a cascata
                        Cell.Controls.Add(HtmlButonne)

                        'aggiunto il bottone alla pagina (serve x il menu)
                        Me.Controls.Add(CascadeMenu)
                    End If

                End If

            Else
                'Creo il menu a cascata associato alla riga
                Dim CascadeMenu As ControlliGrafici.CascadeMenu

                ' The view-mode menu repeats the edit-mode button setup, with the same ids and
                ' note-dependent class, but adds only read-only actions.
                HtmlButonne = New HtmlInputButton()
                HtmlButonne.ID = "ButtonMenu_" & RigaFattura.Chiave
                If RigaFattura.ListaNote.Count > 0 Then
                    HtmlButonne.Attributes.Add("class", "ButtonDownloadWithNote")
                Else
                    HtmlButonne.Attributes.Add("class", "ButtonDownload")
                End If


                Dim label As String = ""
                If Language.ContainsKey("azioni") Then
                    label = Language("azioni")
                Else
                    label = "azioni"
                End If

                CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFattura.Chiave, ClientID, True, False, label, 0)

                'Aggiungo le azioni possibili sul record
                Dim Link As String = "app=" & ParametroApp
                ' The detail entry is always the first menu item in view mode.
                Link += "&page=3"
                Link += "&azione=dettaglioriga"
                Link = Link & "&tiporiga=" & RigaFattura.TipoRiga
                Link = Link + "&chiaveriga=" & RigaFattura.Chiave
                GeneraUrl(Link, True, True, True, True)

                Dim Label2 As String
                If Language.ContainsKey("dettaglioriga") Then
                    Label2 = Language("dettaglioriga")
                Else
                    Label2 = "dettaglioriga"
                End If

                CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonModify", Label2, ControlliGrafici.CascadeMenu.Direzione.Destra)


                ' For data lines in view mode, the lot and packaging entries are both read-only
                ' variants.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Righe_dati_fatture_vendita Then

                    'ACCESSO A PROGRAMMA CONTROLLO QUALITA PER PRELIEVO LOTTI INGAGGIO PW 1003               
                    If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, RigaFattura.Prodotto).Tracciabilita Then

                        Link = "app=GestioneControlloQualita"
                        Link += "&page=3"
                        Link += "&azione=gestioneprelievo"

                        ' Unlike edit mode, sololettura is appended for both destinations.
                        ' aggiornachiusura=false is still added only for DDT-linked lines.
                        If RigaFattura.ChiaveRigaDDT <> 0 Then
                            Link += "&tipodestinazione=D"
                            Link += "&chiavedestinazione=" & RigaFattura.ChiaveRigaDDT
                            Link += "&aggiornachiusura=false"

                        Else

                            Link += "&tipodestinazione=F"
                            Link += "&chiavedestinazione=" & RigaFattura.Chiave

                        End If
                        ' Appending opzione after the If makes every view-mode withdrawal
                        ' read-only, whichever destination was chosen.
                        Link += "&opzione=sololettura"

                        GeneraUrl(Link, True, True, True, True)

                        If Language.ContainsKey("visualizzaprelievi") Then
                            Label2 = Language("visualizzaprelievi")

                        Else
                            Label2 = "visualizzaprelievi"

                        End If

                        CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonPackageDown", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                    End If


                    ' In view mode the packaging entry is always visualizzaimballi, whatever
                    ' ChiaveRigaDDT is, with its own label key.
                    If ListaParametri.ContainsKey("GESTISCIIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTISCIIMBALLI")) Then

                        Link = "app=" & ParametroApp
                        Link += "&page=3"
                        Link += "&azione=visualizzaimballi"

                        Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                        GeneraUrl(Link, True, True, True, True)


                        If Language.ContainsKey("visualizzaimballi") Then
                            Label2 = Language("visualizzaimballi")
                        Else
                            Label2 = "visualizzaimballi"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonPackage", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    End If

                End If

                ' The notes entry opens on the left here, while in edit mode it uses the menu's
                ' default direction.
                If RigaFattura.ListaNote.Count > 0 Then

                    Link = "app=" & ParametroApp
                    Link += "&page=3"
                    Link += "&azione=visualizzanoteriga"
                    Link += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(RigaFattura.Chiave & "", TelnoVan.TelnoVan.MatchType.Guid) & "')+'"
                    GeneraUrl(Link, True, True, True, True)

                    If Language.ContainsKey("visualizzanoteriga") Then
                        Label2 = Language("visualizzanoteriga")
                    Else
                        Label2 = "visualizzanoteriga"
                    End If

                    CascadeMenu.AddButton("AjaxExecute('" & Link & "','" & Container2 & "','POST');", "ButtonNote", Label2, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                End If

                'Associo il menu al ButtonTable
                CascadeMenu.LinkToControl(HtmlButonne, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)

                'inserisco il nella cella il bottone che apre il menu a cascata
                Cell.Controls.Add(HtmlButonne)

                'aggiunto il bottone alla pagina (serve x il menu)   
                Me.Controls.Add(CascadeMenu)

            End If

            'inserisco la cella con il bottone
            Row.Cells.Add(Cell)


        Catch ex As Exception

            ' Errors are logged and swallowed. The first cell is still added when it is not yet
            ' in the row, so the following columns keep their place.
            Utility.LogRecord(ex, Login.Utente)
            ' Cell.Parent tells whether the cell already went into a row, as the impostaesenzconai
            ' branch adds it early. The check keeps it from being added twice while still giving
            ' the row its first cell after a failure.
            If Cell.Parent Is Nothing Then
                Row.Cells.Add(Cell)
            End If
        End Try
    End Sub

End Class
