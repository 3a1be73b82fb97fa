' Builds the ASP.NET Table controls that show the secondary sections of a sales invoice sheet:
' advance payments, exemption and stamp data, payment instalments, customs tariffs, and
' accruals/deferrals. Each function reads the invoice already loaded in TestataFatturaVendita, or
' a list passed in, and returns a new table with CssClass "InTable", full width and no padding or
' spacing. Labels come from the Language dictionary and fall back to a fixed text, usually the key
' itself, when a key is missing. Dates are stored as yyyyMMdd text and shown as dd/MM/yyyy. On any
' exception each function logs the error with the current user and returns Nothing, so the caller
' must handle a missing table.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniContabilita
Imports TelnoVan.TelnoVan

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl



#Region "Variabili"


#End Region

#Region "Stampa tabellone"

    ''' <summary>
    ''' Lists the advances recorded in dt_fatven_acco for the current invoice, one row per record
    ''' with four cells: a 40% description, a 10% amount, a 2% spacer and an empty 48% filler that
    ''' pads the row to full width.
    ''' </summary>
    Private Function StampaTabella_Acconti(ByRef DBData As OdbcConnection) As Table
        Try

            Dim Sql As String = "SELECT * " _
                               & "FROM dt_fatven_acco " _
                               & "WHERE CHIAVEFATTURA=?"

            Dim DbAdapter As New OdbcDataAdapter(Sql, DBData)
            ' ODBC binds parameters to '?' placeholders by position, so the name given here is
            ' only a label; the invoice key is passed as a string.
            DbAdapter.SelectCommand.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFatturaVendita.Chiave))
            Dim DbTable As New DataTable

            DbAdapter.Fill(DbTable)

            Dim NuovaTabella As New Table
            NuovaTabella.CssClass = "InTable"
            NuovaTabella.Width = Unit.Percentage(100)
            NuovaTabella.CellPadding = 0
            NuovaTabella.CellSpacing = 0

            Dim NumCol As Integer = 2

            Dim Riga As TableRow
            Dim Colonna As TableCell

            For Each Rigatab In DbTable.Rows

                Riga = New TableRow

                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(40)

                ' A nonzero CHIAVEFATTURAACCONTO means the advance is itself an invoice, so that
                ' invoice's header is loaded to show its number and date; otherwise the row is
                ' described by its own payment code and date.
                If Rigatab("CHIAVEFATTURAACCONTO") <> 0 Then

                    Dim FatturaAnticipo As PWKernel.FunzioniFattureVendita.TestataFatturaVendita =
                        FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, Rigatab("CHIAVEFATTURAACCONTO"))

                    If Language.ContainsKey("fatturaacconto") Then
                        Colonna.Text = Language("fatturaacconto")
                    Else
                        Colonna.Text = "fatturaacconto"
                    End If

                    ' Appending "" turns a Nothing value into an empty string before HtmlEncode,
                    ' so a missing number prints as blank.
                    Colonna.Text &= " n° " & Server.HtmlEncode(FatturaAnticipo.NumeroFattura & "")
                    ' DataFattura must be exact eight-digit yyyyMMdd text; any other shape makes
                    ' ParseExact throw, and the catch then drops the whole table.
                    Colonna.Text &= " dt. " & Date.ParseExact(FatturaAnticipo.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                Else
                    ' With a payment code the cell shows the code, its description from
                    ' an_modpag_tipo and the date when valid; without a code it shows only a valid
                    ' date; with neither the description cell stays empty.
                    If Rigatab("PAGAMENTO") <> "" Then
                        Colonna.Text &= Server.HtmlEncode(Rigatab("PAGAMENTO") & "") & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_modpag_tipo", Rigatab("PAGAMENTO"), "CODICE", "DESCRIZIONE", True) & "")
                        If Utility.IsDate(Rigatab("DATA")) Then
                            Colonna.Text &= " dt. " & Date.ParseExact(Rigatab("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                        End If
                    ElseIf Utility.IsDate(Rigatab("DATA")) Then
                        Colonna.Text = Date.ParseExact(Rigatab("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                End If

                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.HorizontalAlign = HorizontalAlign.Right
                Colonna.Width = Unit.Percentage(10)
                ' VALORE is parsed as Decimal and formatted with NumeroDecimaliTotali decimals;
                ' for example, with 2 decimals 1234.5 prints as 1,234.50 in a culture that uses a
                ' comma as the thousands separator.
                Colonna.Text = Decimal.Parse(Rigatab("VALORE")).ToString("N" & NumeroDecimaliTotali)
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(2)
                Colonna.Text = "&nbsp;"
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(48)
                Riga.Cells.Add(Colonna)

                NuovaTabella.Rows.Add(Riga)

            Next

            Return NuovaTabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds up to three rows: the current exemption, or a "no exemption" row; a virtual stamp row
    ''' that is always added; and a total exemption row only when the header total is nonzero.
    ''' ObjCausale is used only for the sign of that total.
    ''' </summary>
    Private Function StampaTabella_Esenzioni(ByRef DBData As OdbcConnection,
                                             ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita) As Table
        Try

            Dim NuovaTabella As New Table
            NuovaTabella.CssClass = "InTable"
            NuovaTabella.Width = Unit.Percentage(100)
            NuovaTabella.CellPadding = 0
            NuovaTabella.CellSpacing = 0

            Dim Riga As TableRow = Nothing
            Dim Colonna As TableCell = Nothing


            ' A code of zero or less is treated as no exemption in progress. The else branch
            ' relies on EsenzioneInCorso already holding valid dates and amounts.
            If EsenzioneInCorso.Codice <= 0 Then
                Riga = New TableRow
                Colonna = New TableCell
                If Language.ContainsKey("nessunaesenzione") Then
                    Colonna.Text = Language("nessunaesenzione")
                Else
                    Colonna.Text = "Nessuna Esenzione"
                End If
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
            Else
                Riga = New TableRow
                Colonna = New TableCell
                Dim Testo As String = ""
                ' The description is assembled as raw HTML. Values that come from data are
                ' HtmlEncoded, while Language strings are inserted unchanged.
                If Language.ContainsKey("esenzionenumero") Then
                    Testo &= Language("esenzionenumero")
                Else
                    Testo &= "esenzionenumero"
                End If
                Testo &= " " & Server.HtmlEncode(EsenzioneInCorso.NumeroEsenzione & "") & " "
                If Language.ContainsKey("validadal") Then
                    Testo &= Language("validadal")
                Else
                    Testo &= "validadal"
                End If
                ' Both DataInizio and DataFine must parse as yyyyMMdd; if either fails, the catch
                ' block returns Nothing for the whole section.
                Testo &= " " & Date.ParseExact(EsenzioneInCorso.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " "
                If Language.ContainsKey("al") Then
                    Testo &= Language("al")
                Else
                    Testo &= "al"
                End If
                Testo &= " " & Date.ParseExact(EsenzioneInCorso.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & " - "

                If Language.ContainsKey("valplafond") Then
                    Testo &= Language("valplafond")
                Else
                    Testo &= "valplafond"
                End If
                Testo &= " " & EsenzioneInCorso.ValorePlafond.ToString("N2") & " "

                If Language.ContainsKey("residuo") Then
                    Testo &= Language("residuo")
                Else
                    Testo &= "residuo"
                End If
                ' Residual equals plafond minus used. For example, a plafond of 10,000.00 with
                ' 7,500.00 used shows 2,500.00. This value always has two decimals, unlike amounts
                ' formatted with the configured decimal counts.
                Testo &= " " & (EsenzioneInCorso.ValorePlafond - EsenzioneInCorso.ValoreUtilizzato).ToString("N2") & " "
                Testo &= "<BR>" & Server.HtmlEncode(EsenzioneInCorso.Nota & "")
                Testo &= "<BR>" & Server.HtmlEncode(EsenzioneInCorso.AssoggettamentoFiscale & "") & "-" & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_assogiva", EsenzioneInCorso.AssoggettamentoFiscale, "CODICE", "DESCRIZIONE", True) & "")

                Colonna.Text = Testo
                ' The cell turns red only when the amount used exceeds the plafond, which is when
                ' the residual shown above is negative.
                If EsenzioneInCorso.ValoreUtilizzato > EsenzioneInCorso.ValorePlafond Then
                    Colonna.CssClass = "RedCell"
                End If
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
            End If


            ' BOLLO VIRTUALE
            Riga = New TableRow
            ' The stamp row is built from controls added to the cell, not from cell text, so a
            ' button and an optional amount label can follow the caption.
            Colonna = New TableCell
            Dim LabelEtichetta = New Label
            If Language.ContainsKey("bollovirtuale") Then
                LabelEtichetta.Text = Language("bollovirtuale")
            Else
                LabelEtichetta.Text = "bollovirtuale"
            End If
            LabelEtichetta.Text &= "     "
            Colonna.Controls.Add(LabelEtichetta)

            ' The button only shows a tick or a close icon through its CSS class to reflect
            ' BolloVirtuale; no click handling is attached here.
            Dim btnCheck As New HtmlInputButton
            btnCheck.Attributes.Add("class", "TextBottomAlign " & If(TestataFatturaVendita.BolloVirtuale, "ButtonTick", "ButtonClose"))
            Colonna.Controls.Add(btnCheck)
            If TestataFatturaVendita.BolloVirtuale Then
                LabelEtichetta = New Label
                ' The fixed ID lets other code find this label by name, and it is created only
                ' when the stamp flag is set.
                LabelEtichetta.ID = "LabelImportoBollo"
                Dim ImportoBollo As Decimal = 0

                If Language.ContainsKey("importobollo") Then
                    LabelEtichetta.Text = "&nbsp;&nbsp;&nbsp;&nbsp;" & Language("importobollo")
                Else
                    LabelEtichetta.Text = "&nbsp;&nbsp;&nbsp;&nbsp;importobollo"
                End If
                ' The stamp amount comes from the IMPORTOBOLLODEF parameter and stays 0 when that
                ' key is missing or empty; the text is converted implicitly to Decimal, so a
                ' non-numeric value throws and ends in the catch.
                If ListaParametri.ContainsKey("IMPORTOBOLLODEF") AndAlso ListaParametri("IMPORTOBOLLODEF") <> "" Then
                    ImportoBollo = ListaParametri("IMPORTOBOLLODEF")
                End If
                LabelEtichetta.Text &= "    " & ImportoBollo.ToString("N" & NumeroDecimaliValori)
                Colonna.Controls.Add(LabelEtichetta)
            End If

            Riga.Cells.Add(Colonna)
            NuovaTabella.Rows.Add(Riga)


            If TestataFatturaVendita.TotEsenzione <> 0 Then
                Riga = New TableRow
                Colonna = New TableCell
                LabelEtichetta = New Label
                If Language.ContainsKey("totesenzione") Then
                    LabelEtichetta.Text = Language("totesenzione")
                Else
                    LabelEtichetta.Text = "totesenzione"
                End If
                LabelEtichetta.Text &= "     "
                Colonna.Controls.Add(LabelEtichetta)
                LabelEtichetta = New Label

                Dim ValoreEsenzione As Decimal = TestataFatturaVendita.TotEsenzione
                ' TipoCausale 1 reverses the sign of the displayed amount; for example, a
                ' TotEsenzione of 150 shows as -150.00 with 2 decimals. The instalment check below
                ' applies the same rule.
                If ObjCausale.TipoCausale = 1 Then
                    ValoreEsenzione = ValoreEsenzione * -1
                End If
                LabelEtichetta.Text &= "    " & ValoreEsenzione.ToString("N" & NumeroDecimaliTotali)


                Colonna.Controls.Add(LabelEtichetta)
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
            End If
            Return NuovaTabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every instalment from RecuperaListaScadenzeFattura, showing date, invoice currency and
    ''' amount, payment code with its description, and instalment type. It then adds a red warning
    ''' row when the instalments do not add up to the amount still payable on the invoice.
    ''' </summary>
    Private Function StampaTabella_Scadenze(ByRef DBData As OdbcConnection) As Table
        Try

            Dim ListaScadenze As ArrayList

            ListaScadenze = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFatturaVendita.Chiave)

            Dim NuovaTabella As New Table
            NuovaTabella.CssClass = "InTable"
            NuovaTabella.Width = Unit.Percentage(100)
            NuovaTabella.CellPadding = 0
            NuovaTabella.CellSpacing = 0

            Dim ImportoTotaleScadenze As Decimal = 0

            Dim Riga As TableRow
            Dim Colonna As TableCell
            For Each RigaScadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita In ListaScadenze
                Riga = New TableRow
                Colonna = New TableCell
                ' An invalid or empty due date leaves the text blank, so the row starts with the
                ' currency.
                If Utility.IsDate(RigaScadenza.DataScadenza) Then
                    Colonna.Text = Date.ParseExact(RigaScadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                Colonna.Text &= " " & Server.HtmlEncode(TestataFatturaVendita.Valuta & "") & " " & RigaScadenza.Importo.ToString("N2")
                Colonna.Text &= " " & Server.HtmlEncode(RigaScadenza.Tipopagamento & "") & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_modpag_tipo", RigaScadenza.Tipopagamento & "", "CODICE", "DESCRIZIONE", True) & "") & " " & Server.HtmlEncode(RigaScadenza.TipoRata & "")
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
                ' Raw amounts are summed before any sign change, so the reversal for TipoCausale 1
                ' is applied once to the total.
                ImportoTotaleScadenze = ImportoTotaleScadenze + RigaScadenza.Importo
            Next

            ' The sign rule reads the Causale member rather than a parameter, so Causale must
            ' match the loaded invoice before this runs.
            If Causale.TipoCausale = 1 Then
                ImportoTotaleScadenze = -ImportoTotaleScadenze
            End If

            ' Expected amount is Totale + TotaleImposte − TotaleImpSplit − vaScontoPag −
            ' TotRitenuta, and both sides are rounded to 2 decimals, half away from zero. For
            ' example, 1000 + 220 − 0 − 0 − 200 = 1020: instalments totalling 1020.004 round to
            ' 1020.00 and match, while 1019.99 adds the warning.
            If Math.Round(ImportoTotaleScadenze, 2, MidpointRounding.AwayFromZero) <> Math.Round(((TestataFatturaVendita.Totale + TestataFatturaVendita.TotaleImposte) - TestataFatturaVendita.TotaleImpSplit - TestataFatturaVendita.vaScontoPag - TestataFatturaVendita.TotRitenuta), 2, MidpointRounding.AwayFromZero) Then
                Riga = New TableRow
                Colonna = New TableCell
                Colonna.CssClass = "RedCell"
                If Language.ContainsKey("at_importoscadenzefat") Then
                    Colonna.Text = Language("at_importoscadenzefat")
                Else
                    Colonna.Text = "at_importoscadenzefat"
                End If
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
            End If


            Return NuovaTabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Shows one row per customs tariff: the code, plus the origin when present, in a 10% cell;
    ''' merchandise, allocated charges, total and quantity in a 90% cell; and an empty third cell.
    ''' It shows a single placeholder row when there are no tariffs.
    ''' </summary>
    Private Function StampaTabella_TariffeDoganali(ByRef DBData As OdbcConnection) As Table
        Try
            Dim ListaTariffeDoganali As ArrayList

            ListaTariffeDoganali = FunzioniFattureVendita.RecuperaRigheTariffaDaKFattura(DBData, TestataFatturaVendita.Chiave)

            Dim NuovaTabella As New Table
            NuovaTabella.CssClass = "InTable"
            NuovaTabella.Width = Unit.Percentage(100)
            NuovaTabella.CellPadding = 0
            NuovaTabella.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Colonna As New TableCell

            ' The company currency symbol is looked up once in an_nazioni and reused for every
            ' row; appending "" keeps HtmlEncode from receiving Nothing.
            Dim SimbolovalutaAzienda As String = Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA", False) & "")
            Dim stringaTariffaDoganale As String = ""
            ' A Nothing list and an empty list both lead to the placeholder row instead of an
            ' exception.
            If ListaTariffeDoganali IsNot Nothing AndAlso ListaTariffeDoganali IsNot System.DBNull.Value AndAlso ListaTariffeDoganali.Count > 0 Then
                For Each RecordTariffa As PWKernel.FunzioniFattureVendita.TariffaDoganaleFtve In ListaTariffeDoganali

                    stringaTariffaDoganale = ""
                    Riga = New TableRow
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(10)
                    Colonna.Text = Server.HtmlEncode(RecordTariffa.CodiceTariffa & "")
                    If (RecordTariffa.MadeIn & "").Trim <> "" Then
                        Colonna.Text &= " - " & Server.HtmlEncode(RecordTariffa.MadeIn & "")
                    End If

                    Riga.Cells.Add(Colonna)

                    Colonna = New TableCell
                    Colonna.HorizontalAlign = HorizontalAlign.Left
                    Colonna.Width = Unit.Percentage(90)

                    If Language.ContainsKey("valoremerce") Then
                        stringaTariffaDoganale = Language("valoremerce") & ": "
                    Else
                        stringaTariffaDoganale = "valoremerce: "
                    End If
                    ' Values are rounded to 2 decimals before formatting, so a higher
                    ' NumeroDecimaliTotali only pads zeros; for example, 12.3456 becomes 12.35
                    ' and, with 3 decimals, prints as 12.350.
                    stringaTariffaDoganale &= Decimal.Parse(Math.Round(RecordTariffa.ValoreMercVA, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali)

                    ' The &nbsp sequences are literal HTML spacing between the parts, because the
                    ' cell text is rendered as markup.
                    stringaTariffaDoganale &= " " & SimbolovalutaAzienda & "&nbsp&nbsp&nbsp"


                    If Language.ContainsKey("suddivisionespese") Then
                        stringaTariffaDoganale &= Language("suddivisionespese") & ": "
                    Else
                        stringaTariffaDoganale &= "suddivisionespese:"
                    End If
                    stringaTariffaDoganale &= Decimal.Parse(Math.Round(RecordTariffa.ValoreAggVa, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali) & "&nbsp&nbsp&nbsp"
                    stringaTariffaDoganale &= " " & SimbolovalutaAzienda & "&nbsp&nbsp&nbsp"

                    If Language.ContainsKey("valoretotale") Then
                        stringaTariffaDoganale &= Language("valoretotale") & ": "
                    Else
                        stringaTariffaDoganale &= "valoretotale:"
                    End If
                    stringaTariffaDoganale &= Decimal.Parse(Math.Round(RecordTariffa.VaTotVA, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali) & "&nbsp&nbsp&nbsp"
                    stringaTariffaDoganale &= " " & SimbolovalutaAzienda & "&nbsp&nbsp&nbsp"

                    If Language.ContainsKey("qta") Then
                        stringaTariffaDoganale &= Language("qta") & ": "
                    Else
                        stringaTariffaDoganale &= "qta:"
                    End If
                    ' Quantity is not pre-rounded and uses its own decimal count,
                    ' NumeroDecimaliQuantita.
                    stringaTariffaDoganale &= Decimal.Parse(RecordTariffa.Qta).ToString("N" & NumeroDecimaliQuantita) & "&nbsp&nbsp&nbsp"

                    Colonna.Text = stringaTariffaDoganale

                    Riga.Cells.Add(Colonna)
                    ' The trailing cell has no width or text and only completes the row.
                    Colonna = New TableCell
                    Riga.Cells.Add(Colonna)
                    NuovaTabella.Rows.Add(Riga)

                Next
            Else
                Riga = New TableRow
                Colonna = New TableCell
                If Language.ContainsKey("nessunatariffadoganale") Then
                    Colonna.Text = Language("nessunatariffadoganale")
                Else
                    Colonna.Text = "nessunatariffadoganale"
                End If
                Riga.Cells.Add(Colonna)

                NuovaTabella.Rows.Add(Riga)
            End If
            Return NuovaTabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Shows each accrual or deferral in the list passed in as six truncating cells: type,
    ''' competence period, account code with description, amount in invoice currency, amount in
    ''' company currency, and description. An empty list yields a table with no rows.
    ''' </summary>
    Private Function StampaTabella_RateiRisconti(ByRef DBdata As OdbcConnection, ByVal ListaRateiRisconti As ArrayList) As Table
        Try
            Dim NuovaTabella As New Table
            NuovaTabella.CssClass = "InTable"
            NuovaTabella.Width = Unit.Percentage(100)
            NuovaTabella.CellPadding = 0
            NuovaTabella.CellSpacing = 0

            Dim Riga As TableRow = Nothing
            Dim Colonna As TableCell = Nothing


            For Each RigaLista As PWKernel.FunzioniFattureVendita.RateoRiscontoFatVen In ListaRateiRisconti

                Riga = New TableRow
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(10)
                Colonna.CssClass = "textTruncate"
                ' A type that is neither Rateo nor Risconto leaves the first cell empty but still
                ' adds it, so the columns stay aligned.
                If RigaLista.Tipo = PWKernel.FunzioniContabilita.TipoRateoRisconto.Rateo Then
                    If Language.ContainsKey("rateo") Then
                        Colonna.Text = Language("rateo")
                    Else
                        Colonna.Text = "rateo"
                    End If
                ElseIf RigaLista.Tipo = PWKernel.FunzioniContabilita.TipoRateoRisconto.Risconto Then
                    If Language.ContainsKey("risconto") Then
                        Colonna.Text = Language("risconto")
                    Else
                        Colonna.Text = "risconto"
                    End If
                End If
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(15)
                ' A missing or invalid start or end date is replaced by a space, so the " - "
                ' separator is always present; for example, a period with only an end date renders
                ' as a space, the separator, and that date.
                If Utility.IsDate(RigaLista.DataIniComp) Then
                    Colonna.Text = Date.ParseExact(RigaLista.DataIniComp, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Colonna.Text = " "
                End If
                Colonna.Text &= " - "
                If Utility.IsDate(RigaLista.DataFineComp) Then
                    Colonna.Text &= Date.ParseExact(RigaLista.DataFineComp, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Colonna.Text &= " "
                End If
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(15)
                ' The account code is trimmed for the an_contige lookup but shown untrimmed.
                Colonna.Text = Server.HtmlEncode(RigaLista.Conto & "") & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBdata, "an_contige", (RigaLista.Conto & "").Trim, "CODICE", "DESCRIZIONE", True) & "")
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(15)
                Colonna.Text = Server.HtmlEncode(TestataFatturaVendita.Valuta & "") & " " & RigaLista.Importo.ToString("N2")
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(15)
                ' The company amount is labelled with the ValutaAzienda code itself, while the
                ' customs section shows that currency's symbol.
                Colonna.Text = Server.HtmlEncode(Login.ValutaAzienda & "") & " " & RigaLista.ImportoVA.ToString("N2")
                Riga.Cells.Add(Colonna)

                Colonna = New TableCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(40)
                Colonna.Text = Server.HtmlEncode(RigaLista.Descrizione & "")
                Riga.Cells.Add(Colonna)
                NuovaTabella.Rows.Add(Riga)
            Next

            Return NuovaTabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
