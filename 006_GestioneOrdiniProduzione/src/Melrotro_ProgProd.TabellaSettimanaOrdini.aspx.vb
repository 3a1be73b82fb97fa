' Renders parts of a production-planning calendar: one day cell per production line, listing that
' day's production orders as items that can be dragged or double-clicked, plus a one-cell table
' that wraps the suspended-orders table. For each day the orders and the calendar record come from
' the ODBC connection. The day type comes from the calendar record when one exists, else from the
' holiday list. Results reach the caller through ByRef arguments that collect list ids, order keys
' per list and the items that cannot be moved. Each call also advances the date by one day, so
' repeated calls walk consecutive days.
Imports System.Data.Odbc
Imports PWKernel.FunzioniOrdiniProduzione
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione.CicloProduzioneMELROTRO
Imports PWKernel.FunzioniAnagrafiche.BancaliTipo
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.QuerySuPadri

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Fills CellPrincipale with an inner table for one line and one day. The first row shows the
    ''' day number and working hours, and the second holds a UL with one LI per order.
    ''' ListaIDGiorni, ListaIdCarico and ListaCarichiNoMove accumulate across calls and are never
    ''' cleared here.
    ''' </summary>
    Private Sub StampaTabella_Settimana_Giorno(ByRef DBData As OdbcConnection, CellPrincipale As TableCell, ByRef DataGiorno As Date, ByRef HashPosizioni As Hashtable, ListaFestivita As ArrayList, ByRef ListaIDGiorni As String, ObjImpianto As ImpiantoProduzione, ByRef ListaIdCarico As SortedList, ByRef ListaCarichiNoMove As String)
        Try

            ' Collects "Chiave-SequenzaGenerazione" pairs for this day only, stored later under
            ' the UL id.
            Dim ListaCarichiValida As String = ""

            ' The date is passed as an eight-digit yyyyMMdd integer together with the line code.
            Dim ListaCarichiGiorno As ArrayList = FunzioniOrdiniProduzione.RecuperaOrdiniProdMELROTRO_DaLineaProd(DBData, ObjImpianto.Codice, CInt(DataGiorno.ToString("yyyyMMdd")))

            Dim OreLavorative As Decimal = 0
            Dim NomeGiorno As String = ""
            Dim Tipogiorno As FunzioniCalendario.TipoGiornoCalendario = FunzioniCalendario.TipoGiornoCalendario.Lavorativo

            Dim GiornoCalendProd As FunzioniCalendario.GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBData, CInt(DataGiorno.ToString("yyyyMMdd")), ObjImpianto.Codice)

            ' A calendar record with a positive key overrides the holiday list entirely. Without
            ' one, the day stays Lavorativo unless a holiday matches.
            If GiornoCalendProd.Chiave > 0 Then
                Tipogiorno = GiornoCalendProd.TipoGiorno
            Else
                For Each Element As Object In ListaFestivita
                    Dim TmpFest As FunzioniCalendario.Festivita = CType(Element, FunzioniCalendario.Festivita)

                    ' Recurring holidays match on day and month alone, so they apply in every
                    ' year.
                    If TmpFest.Tipo = FunzioniCalendario.TipoFestivita.Ricorrente Then
                        If ((DataGiorno.Day = TmpFest.Giorno) AndAlso (DataGiorno.Month = TmpFest.Mese)) Then
                            Tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo
                            Exit For
                        End If
                    Else
                        ' Dated entries compare against the day as a yyyyMMdd number. A matching
                        ' entry whose type is neither Festivita nor Ferie does not stop the scan,
                        ' so a later entry can still match.
                        If TmpFest.Data = CDbl(DataGiorno.ToString("yyyyMMdd")) Then
                            If TmpFest.Tipo = FunzioniCalendario.TipoFestivita.Festivita Then
                                Tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo
                                Exit For
                            ElseIf TmpFest.Tipo = FunzioniCalendario.TipoFestivita.Ferie Then
                                Tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Ferie
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            ' Class precedence puts the current day before the holiday and leave types, so a
            ' holiday falling today is styled as today. Any remaining day is "attivo".
            CellPrincipale.VerticalAlign = VerticalAlign.Top
            If OreLavorative > GiornoCalendProd.OreLavorative AndAlso DataGiorno.ToString("yyyyMMdd") >= Date.Now.ToString("yyyyMMdd") Then
                CellPrincipale.CssClass = "giornoavviso"
            ElseIf DataGiorno.ToString("yyyyMMdd") = Date.Now.ToString("yyyyMMdd") Then
                CellPrincipale.CssClass = "giornocorrente"
            ElseIf Tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo Then
                CellPrincipale.CssClass = "giornofesta"
            ElseIf Tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Ferie Then
                CellPrincipale.CssClass = "giornoferie"
            Else
                CellPrincipale.CssClass = "attivo"
            End If
            Dim newTableInterno As New Table
            newTableInterno.Width = Unit.Percentage(100)
            newTableInterno.Height = Unit.Percentage(100)
            newTableInterno.CellPadding = 0
            newTableInterno.CellSpacing = 0

            Dim newTableRowTableInterno As New TableRow

            Dim newTableCellTableInterno As TableCell

            'giorno 
            newTableCellTableInterno = New TableCell
            newTableCellTableInterno.CssClass = "cellanumero"
            newTableCellTableInterno.HorizontalAlign = HorizontalAlign.Left
            newTableCellTableInterno.Height = Unit.Pixel(10)
            newTableCellTableInterno.Text = DataGiorno.Day
            newTableRowTableInterno.Cells.Add(newTableCellTableInterno)

            '"orelav"
            newTableCellTableInterno = New TableCell
            newTableCellTableInterno.CssClass = "cellaorelav"
            newTableCellTableInterno.HorizontalAlign = HorizontalAlign.Right
            ' Hours and the start-end tooltip appear only when the calendar gives positive hours,
            ' so days without a record get an empty cell.
            If GiornoCalendProd.OreLavorative > 0 Then
                newTableCellTableInterno.Text = GiornoCalendProd.OreLavorative & "h "
                newTableCellTableInterno.ToolTip = CStr(GiornoCalendProd.OreLavorative) & "h from " & GiornoCalendProd.OraInizio.ToString() & " to " & GiornoCalendProd.OraFine.ToString()
            End If
            newTableRowTableInterno.Cells.Add(newTableCellTableInterno)
            newTableInterno.Rows.Add(newTableRowTableInterno)

            '"li"
            newTableRowTableInterno = New TableRow
            newTableCellTableInterno = New TableCell
            newTableCellTableInterno.ColumnSpan = 2

            '"ol()"
            Dim newolID As New HtmlControls.HtmlGenericControl("UL")
            newolID.Attributes.Add("class", "dragprogprod")
            ' The list id joins the line code and yyyyMMdd date, so it is unique per line and day.
            ' The SortedList key added after the loop depends on that uniqueness.
            newolID.ID = ObjImpianto.Codice & "_Data" & DataGiorno.ToString("yyyyMMdd")

            newolID.Attributes.Add("style", "min-height:100px")

            ' Each id is followed by a comma, so the accumulated string always ends with one.
            ListaIDGiorni &= newolID.ID & ","

            Dim HorizontalOffset As TimeSpan = GiornoCalendProd.OraInizio
 
            Dim CaricoTooltip As String = ""

            For Each ElementCarico In ListaCarichiGiorno
                Dim ObjCaricoiTAL As OrdineProduzioneMELROTRO = CType(ElementCarico, OrdineProduzioneMELROTRO)
                CaricoTooltip = ""

                ListaCarichiValida &= ObjCaricoiTAL.Chiave & "-" & ObjCaricoiTAL.SequenzaGenerazione & ","

                Dim newliID As New HtmlControls.HtmlGenericControl("LI")
                ' The item id embeds the same key pair used in ListaCarichiValida and in the
                ' chiavecarico parameter below.
                newliID.ID = ObjImpianto.Codice & "_Carico" & ObjCaricoiTAL.Chiave & "-" & ObjCaricoiTAL.SequenzaGenerazione

                newliID.InnerHtml = " " & ObjCaricoiTAL.Prodotto & " Qta: " & Decimal.Parse(ObjCaricoiTAL.QtaOrdine).ToString("N" & NumeroDecimali)

                Dim styleColore As String = ""
                If (ObjCaricoiTAL.PresenzaInterm & "").Trim = "S" Then
                    styleColore = "eventocorposottolineato"
                Else
                    styleColore = "eventocorpo"
                End If

                ' An empty or "0" CodiceOrdine gives a "C" prefix with NumeroOrdine, otherwise "P"
                ' with CodiceOrdine. For example, CodiceOrdine "0", NumeroOrdine 15, no valid
                ' delivery date, product ABC and quantity 10 with two decimals give
                ' "C15--ABC-10.00" under a culture with a dot separator.
                If ObjCaricoiTAL.CodiceOrdine = "" OrElse ObjCaricoiTAL.CodiceOrdine = "0" Then
                    CaricoTooltip = "C" & ObjCaricoiTAL.NumeroOrdine & "-"
                Else
                    CaricoTooltip = "P" & ObjCaricoiTAL.CodiceOrdine & "-"
                End If

                ' An invalid delivery date still adds a dash, so the field positions in the
                ' description stay fixed.
                If Utility.IsDate(ObjCaricoiTAL.DataConsegnaRich) Then
                    CaricoTooltip &= Date.ParseExact(ObjCaricoiTAL.DataConsegnaRich, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString() & "-"


                Else
                    CaricoTooltip = CaricoTooltip & "-"
                End If

                CaricoTooltip &= ObjCaricoiTAL.Prodotto & "-"
                CaricoTooltip &= Decimal.Parse(ObjCaricoiTAL.QtaOrdine).ToString("N" & NumeroDecimali)

                newliID.Attributes.Add("descordine", CaricoTooltip)
                newliID.Attributes.Add("prodotto", ObjCaricoiTAL.Prodotto)
                newliID.Attributes.Add("qta", Decimal.Parse(ObjCaricoiTAL.QtaOrdine).ToString("N" & NumeroDecimali))
                newliID.Attributes.Add("impiantiaut", ObjCaricoiTAL.SchieraImpConsentiti)
                newliID.Attributes.Add("impiantiescl", ObjCaricoiTAL.SchieraImpEsclusi)

                ' The query string for the order-info window carries the ClientID-prefixed ids of
                ' this item and its list, so the response can address the rendered elements.
                Dim replaceattrpage As String = "app=" & Request("app")
                replaceattrpage &= "&page=" & Request("page")
                replaceattrpage &= "&azione=infoordine"
                replaceattrpage &= "&chiavecarico=" & ObjCaricoiTAL.Chiave & "-" & ObjCaricoiTAL.SequenzaGenerazione
                replaceattrpage &= "&idli=" & Me.ClientID & "_" & newliID.ID
                replaceattrpage &= "&idul=" & Me.ClientID & "_" & newolID.ID
                replaceattrpage &= "&provenienza=calendario"
                GeneraUrl(replaceattrpage, True, True, True)
                ' The container name is JavaScript-encoded because it sits inside a single-quoted
                ' script argument.
                newliID.Attributes.Add("ondblclick", "AjaxExecute('" & replaceattrpage & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")

                ' A non-empty ValiditaDB outranks every other colour: the item turns red and its
                ' client id joins ListaCarichiNoMove. The list is comma-terminated like
                ' ListaIDGiorni.
                If (ObjCaricoiTAL.ValiditaDB & "").Trim <> "" Then
                    ListaCarichiNoMove &= Me.ClientID & "_" & newliID.ID & ","
                    styleColore &= " eventorosso "
                Else
                    ' Error flags come next. Error values other than the three listed add no
                    ' colour class.
                    If ObjCaricoiTAL.FlagErrore <> FlagErrore.Nessuno Then

                        If ObjCaricoiTAL.FlagErrore = FlagErrore.ErroreConsegna Then
                            styleColore &= " eventorosso "
                        ElseIf ObjCaricoiTAL.FlagErrore = FlagErrore.ErroreImpianto Then
                            styleColore &= " eventoarancio "
                        ElseIf ObjCaricoiTAL.FlagErrore = FlagErrore.ErroreQtaComponenti Then
                            styleColore &= " eventogiallo "
                        End If

                    Else
                        ' Without errors, definitive confirmation gives grey, and a DataProduzione
                        ' of zero or less gives blue.
                        If ObjCaricoiTAL.ConfermaDef = "S" Then
                            styleColore &= " eventogrigio "
                        Else
                            If ObjCaricoiTAL.DataProduzione <= 0 Then
                                styleColore &= " eventoblu "
                            Else


                                ' Any delivered quantity above zero makes the item black and adds
                                ' notdragprod. Both branches give the same classes.
                                If ObjCaricoiTAL.QtaConsegnata > ObjCaricoiTAL.QtaOrdine Then
                                    styleColore &= " eventonero notdragprod "
                                ElseIf ObjCaricoiTAL.QtaConsegnata > 0 Then
                                    styleColore &= " eventonero notdragprod "
                                Else

                                    ' Undelivered, scheduled orders are pink when
                                    ' SequenzaGenerazione is positive and green otherwise.
                                    If ObjCaricoiTAL.SequenzaGenerazione > 0 Then
                                        styleColore &= " eventorosa "
                                    Else
                                        styleColore &= " eventoverde "
                                    End If


                                End If

                            End If
                        End If

                    End If

                End If

                newliID.Attributes.Add("class", styleColore)

                ' "$N" markers in the calendar tooltip become line breaks in the title attribute.
                newliID.Attributes.Add("title", ObjCaricoiTAL.TooltipCalendario.Replace("$N", Environment.NewLine))
                newolID.Controls.Add(newliID)

            Next

            ' Strips the trailing comma. A day with no orders stores an empty string.
            If ListaCarichiValida.EndsWith(",") Then
                ListaCarichiValida = ListaCarichiValida.TrimEnd(",")
            End If
            ' SortedList.Add throws if this list id was already added. That happens when the same
            ' line and day are rendered twice into one list, and then the cell is left without its
            ' inner table.
            ListaIdCarico.Add(newolID.ID, ListaCarichiValida)
            newTableCellTableInterno.Controls.Add(newolID)
            'FINE OL()

            newTableRowTableInterno.Cells.Add(newTableCellTableInterno)
            newTableInterno.Rows.Add(newTableRowTableInterno)

            ' Advancing the ByRef date here lets the caller render the next day with the same
            ' variable. After an exception this line is skipped and the date stays put.
            DataGiorno = DataGiorno.AddDays(1)

            ' The inner table is attached only at the end, so a failure anywhere above leaves the
            ' day cell empty apart from its style.
            CellPrincipale.Controls.Add(newTableInterno)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets no signal that the cell is
            ' incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Returns a full-width, one-cell table that holds the suspended-orders table for the given
    ''' department.
    ''' </summary>
    Private Function StampaTabella_Ordini(ByRef DBData As OdbcConnection, CodReparto As String) As Table

        Try

            Dim newTablePRINCIPALE As New Table
            newTablePRINCIPALE.Width = Unit.Percentage(100)
            newTablePRINCIPALE.CellPadding = 0
            newTablePRINCIPALE.CellSpacing = 0

            Dim newTableRowTablePRINCIPALE As New TableRow
            Dim newTableCellTablePRINCIPALE As New TableCell

            newTableCellTablePRINCIPALE.Controls.Add(StampaTabella_OrdiniSospesi(DBData, CodReparto))

            newTableRowTablePRINCIPALE.Cells.Add(newTableCellTablePRINCIPALE)
            newTablePRINCIPALE.Rows.Add(newTableRowTablePRINCIPALE)

            Return newTablePRINCIPALE

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing after a logged failure and must handle it.
            Return Nothing
        End Try

    End Function


End Class
