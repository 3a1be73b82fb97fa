' Builds the header of the invoice-rows grid as a web-forms Table with two rows: one row of column
' captions and one search row with filter textboxes and two buttons. Column widths are percentages
' that change with two boolean entries in ListaParametri, and the search row repeats the header's
' cell sequence so the columns line up. Captions come from the Language dictionary, falling back
' to the key itself when a translation is absent. Both buttons call AjaxExecute with query strings
' built from request values and passed through GeneraUrl. Any exception is logged and Nothing is
' returned, so callers must handle a missing table.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Siberix.ReportWriter

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

    Private Function StampaTabellaRighe_Header() As Table
        Try
            'INTESTAZIONE DELLA TABELLA RIGHE
            Dim tabellaRighe As New Table
            tabellaRighe.Width = Unit.Percentage(100)
            tabellaRighe.CellPadding = 0
            tabellaRighe.CellSpacing = 0
            tabellaRighe.CssClass = "TableGenerica"

            Dim myriga As New TableRow
            myriga.CssClass = "HeaderRow"

            ' Unlabelled 2% leading column; the search row opens with a matching empty 2% cell.
            Dim mycella As New TableHeaderCell
            mycella.Width = Unit.Percentage(2)
            myriga.Cells.Add(mycella)

            ' Boolean.Parse throws on any value other than a true or false literal, so a malformed
            ' parameter ends in the Catch block and the whole table is lost.
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                mycella = New TableHeaderCell
                mycella.Width = Unit.Percentage(6)
                myriga.Cells.Add(mycella)
            End If

            mycella = New TableHeaderCell
            ' The article column absorbs the optional columns so the row still totals 100%: base
            ' 2+29+10+14+6+6+8+2+6+6+6+3+2 = 100; with the photo on, a 6% cell is added and the
            ' article drops to 23; with the warehouse on, a 10% cell is added and the article
            ' drops to 19; with both on, it is 13.
            Dim largCella As Integer = 29
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                largCella -= 6
            End If
            If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
                largCella -= 10
            End If
            mycella.Width = Unit.Percentage(largCella)
            ' Missing translations fall back to the lookup key, so the caption shows the raw key
            ' text.
            If Language.ContainsKey("articolo") Then
                mycella.Text = Language("articolo")
            Else
                mycella.Text = "articolo"
            End If
            ' A non-breaking space is appended to the article caption.
            mycella.Text &= "&nbsp;"
            myriga.Cells.Add(mycella)

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(10)
            If Language.ContainsKey("numeroddt") Then
                mycella.Text = Language("numeroddt")
            Else
                mycella.Text = "numeroddt"
            End If
            myriga.Cells.Add(mycella)

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(14)
            If Language.ContainsKey("ordine") Then
                mycella.Text = Language("ordine")
            Else
                mycella.Text = "ordine"
            End If
            myriga.Cells.Add(mycella)

            ' Inserted after the order column, so the warehouse column's position depends on this
            ' flag; the search row repeats the same test at the same point.
            If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
                mycella = New TableHeaderCell
                mycella.Width = Unit.Percentage(10)
                If Language.ContainsKey("magazzino") Then
                    mycella.Text = Language("magazzino")
                Else
                    mycella.Text = "magazzino"
                End If
                myriga.Cells.Add(mycella)
            End If

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(6)
            ' The caption is a fixed abbreviation; the translated delivery-date label appears only
            ' as the tooltip.
            mycella.Text = "Dt.Con"
            If Language.ContainsKey("dataconsegna") Then
                mycella.ToolTip = Language("dataconsegna")
            Else
                mycella.ToolTip = "dataconsegna"
            End If
            myriga.Cells.Add(mycella)

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(6)
            If Language.ContainsKey("peso") Then
                mycella.Text = Language("peso")
            Else
                mycella.Text = "peso"
            End If
            myriga.Cells.Add(mycella)

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(8)
            If Language.ContainsKey("quantita") Then
                mycella.Text = Language("quantita")
            Else
                mycella.Text = "quantita"
            End If
            myriga.Cells.Add(mycella)

            ' Unlabelled spacer between quantity and price, matched by a 2% empty cell in the
            ' search row.
            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(2)
            myriga.Cells.Add(mycella)

            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(6)
            If Language.ContainsKey("prezzo") Then
                mycella.Text = Language("prezzo")
            Else
                mycella.Text = "prezzo"
            End If
            myriga.Cells.Add(mycella)
            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(6)
            If Language.ContainsKey("sconti") Then
                mycella.Text = Language("sconti")
            Else
                mycella.Text = "sconti"
            End If
            myriga.Cells.Add(mycella)
            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(6)
            If Language.ContainsKey("totale") Then
                mycella.Text = Language("totale")
            Else
                mycella.Text = "totale"
            End If
            myriga.Cells.Add(mycella)
            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(3)
            If Language.ContainsKey("iva") Then
                mycella.Text = Language("iva")
            Else
                mycella.Text = "iva"
            End If
            myriga.Cells.Add(mycella)
            ' Last 2% column; in the search row this slot holds the search button.
            mycella = New TableHeaderCell
            mycella.Width = Unit.Percentage(2)
            myriga.Cells.Add(mycella)

            tabellaRighe.Rows.Add(myriga)

            'RIGA PER LA RICERCA
            myriga = New TableRow
            myriga.CssClass = "TrSearch"

            ' Each cell here must keep the header's order and width, so adding or removing a
            ' header column requires the same change in this row.
            Dim myCellavuota As New TableCell
            myCellavuota.Width = Unit.Percentage(2)
            myriga.Cells.Add(myCellavuota)

            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                myCellavuota = New TableCell
                myCellavuota.Width = Unit.Percentage(6)
                myriga.Cells.Add(myCellavuota)
            End If

            myCellavuota = New TableCell
            ' Reuses the article width computed for the header so the filter box sits under its
            ' caption.
            myCellavuota.Width = Unit.Percentage(largCella)
            Dim myctrlaux As TextBox
            myctrlaux = New TextBox
            myctrlaux.CssClass = "InputWhite"
            myctrlaux.Width = Unit.Percentage(90)
            myctrlaux.ID = "RicercaSchedaProduct"
            ' Concatenating with an empty string turns a missing request value into an empty
            ' string, so Trim cannot fail; the box is pre-filled only when a non-blank value was
            ' posted.
            If (Request("cercaschedaproduct") & "").Trim <> "" Then myctrlaux.Text = Request("cercaschedaproduct")
            myCellavuota.Controls.Add(myctrlaux)
            Dim btn As New System.Web.UI.HtmlControls.HtmlInputButton()
            btn.Attributes.Add("class", "ButtonDetailedSearch")
            ' Request values are JavaScript-encoded because the URL is placed inside a
            ' single-quoted string in the onclick handler.
            Dim sUrl As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            ' The detailed search always targets page 3, while the row-search button below
            ' forwards the current page value.
            sUrl &= "&page=" & 3
            sUrl &= "&azione=detailedsearch"
            ' The flag set here differs from the one used for the row-search button, so the two
            ' URLs receive different extra parameters from GeneraUrl.
            GeneraUrl(sUrl, True, False, False, False)

            ' The id parameter joins this control's ClientID and the article textbox ID with an
            ' underscore.
            sUrl &= "&id=" & Me.ClientID & "_" & "RicercaSchedaProduct"
            ' The AJAX response is directed to the container named by the incoming container2
            ' request value.
            Dim aClick As String = "AjaxExecute('" & sUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            btn.Attributes.Add("onclick", aClick)

            myCellavuota.Controls.Add(btn)
            myriga.Cells.Add(myCellavuota)
            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(10)
            myctrlaux = New TextBox
            myctrlaux.ID = "TextCercaNumeroDDT"
            myctrlaux.Width = Unit.Percentage(85)
            myctrlaux.CssClass = "FieldSearch"
            ' The DDT and order filters are pre-filled from findnumeroddt and findnumeroordine,
            ' using the same blank test as the article box.
            If (Request("findnumeroddt") & "").Trim <> "" Then myctrlaux.Text = Request("findnumeroddt")
            myCellavuota.Controls.Add(myctrlaux)
            myriga.Cells.Add(myCellavuota)


            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(14)
            myctrlaux = New TextBox
            myctrlaux.ID = "TextCercaNumeroOrdine"
            myctrlaux.Width = Unit.Percentage(85)
            myctrlaux.CssClass = "FieldSearch"
            If (Request("findnumeroordine") & "").Trim <> "" Then myctrlaux.Text = Request("findnumeroordine")
            myCellavuota.Controls.Add(myctrlaux)
            myriga.Cells.Add(myCellavuota)

            ' The warehouse column has no filter, only an empty cell that keeps alignment when the
            ' column is shown.
            If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then
                myCellavuota = New TableCell
                myCellavuota.Width = Unit.Percentage(10)
                myriga.Cells.Add(myCellavuota)
            End If

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(6)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(6)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(8)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(2)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(6)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(6)
            myriga.Cells.Add(myCellavuota)

            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(6)
            myriga.Cells.Add(myCellavuota)
            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(3)
            myriga.Cells.Add(myCellavuota)
            ' This cell is added to the row only after the search button has been placed in it.
            myCellavuota = New TableCell
            myCellavuota.Width = Unit.Percentage(2)

            Dim imb As New System.Web.UI.HtmlControls.HtmlInputButton

            imb.ID = "ButtonCercaR"
            imb.Attributes.Add("Class", "ButtonSearch")
            If Language.ContainsKey("search") Then
                imb.Attributes.Add("Title", Language.Item("search"))
            Else
                imb.Attributes.Add("Title", "search")
            End If

            ' sUrl is rebuilt from scratch for the row search, carrying the current app, page, tab
            ' and display mode so the reloaded rows keep the same view.
            sUrl = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            sUrl &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            sUrl &= "&azione=caricatabellarighe"
            sUrl &= "&tab=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("tab") & "")
            sUrl &= "&modalitavisualizza=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("modalitavisualizza") & "")
            ' The fragment closes the JavaScript string literal and concatenates
            ' encodeURIComponent of the value, so encoding happens in the browser at click time.
            ' For example, with findtiporiga = A the onclick text contains
            ' '...&findtiporiga='+encodeURIComponent('A')+'...'. The value is first passed through
            ' ValidateString with the NotSqlInjection match type.
            sUrl &= "&findtiporiga='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Utility.ValidateString(Request("findtiporiga") & "", TelnoVan.TelnoVan.MatchType.NotSqlInjection) & "") & "')+'"
            sUrl &= "&tipovisual='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Utility.ValidateString(Request("tipovisual") & "", TelnoVan.TelnoVan.MatchType.NotSqlInjection) & "") & "')+'"
            ' All three middle flags are true here, unlike the detailed-search call above.
            GeneraUrl(sUrl, True, True, True, False)
            ' Results are loaded into this control's ContainerTableDati element, whose id is built
            ' from ClientID plus a suffix.
            imb.Attributes.Add("OnClick", "AjaxExecute('" & sUrl & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            myCellavuota.Controls.Add(imb)
            myriga.Cells.Add(myCellavuota)

            tabellaRighe.Rows.Add(myriga)

            Return tabellaRighe
        Catch ex As Exception
            ' The error is logged together with the current user before Nothing is returned.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
