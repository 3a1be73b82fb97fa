' Builds the two server-side tables of a window that lists pending quantity records from the
' temporary import table tm_import_vers, each linked to a production order. One table holds
' localized column captions. The other holds one row per pending record, with read-only order
' data, editable quantities and two checkboxes. The two tables are built separately, so their
' twelve columns must stay in the same order and count. While building rows, the data builder also
' appends query-string fragments to the caller's Url, and the caller must use that Url after the
' call. Both builders log any exception and return Nothing.
Imports System.Data.Odbc
Imports PWKernel.PWStrutture
Imports System.Data.OleDb
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports System.Drawing
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniLogistica
Imports OnBarcode.Barcode.WinForms
Imports PWKernel.PWStruttureLogistica
Imports System.Web.UI.WebControls


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Property"
#End Region

#Region "Inserisci Ordine da Temporanea"
    ''' <summary>
    ''' Returns a single header row whose twelve cells line up one by one with the cells that
    ''' GeneraWindowVersTemp_Dati adds for each record, so adding or moving a column means changing
    ''' both methods.
    ''' </summary>
    Private Function GeneraWindowVersTemp_Header() As System.Web.UI.WebControls.Table
        Try
            Dim oTable As New System.Web.UI.WebControls.Table
            ' Full-width table with zero cell spacing, so the fixed pixel widths below line up
            ' with the data table's cells.
            oTable.CssClass = "HeaderTable"
            oTable.Width = Unit.Percentage(100)
            oTable.CellSpacing = 0

            Dim oHeaderRow As New TableRow
            oHeaderRow.CssClass = "HeaderRow"
            Dim oHeaderCell As TableHeaderCell

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            ' Each caption is looked up in the Language dictionary, and when the key is missing
            ' the raw key itself is shown, so the header never fails on an incomplete translation
            ' set.
            If Language.ContainsKey("numeroordine") Then
                oHeaderCell.Text = Language.Item("numeroordine")
            Else
                oHeaderCell.Text = "numeroordine"
            End If
            If Language.ContainsKey("numeroordine") Then
                oHeaderCell.ToolTip = Language.Item("numeroordine")
            Else
                oHeaderCell.ToolTip = "numeroordine"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("prodotto") Then
                oHeaderCell.Text = Language.Item("prodotto")
            Else
                oHeaderCell.Text = "prodotto"
            End If
            If Language.ContainsKey("prodotto") Then
                oHeaderCell.ToolTip = Language.Item("prodotto")
            Else
                oHeaderCell.ToolTip = "prodotto"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("lineaproduzione") Then
                oHeaderCell.Text = Language.Item("lineaproduzione")
            Else
                oHeaderCell.Text = "lineaproduzione"
            End If
            If Language.ContainsKey("lineaproduzione") Then
                oHeaderCell.ToolTip = Language.Item("lineaproduzione")
            Else
                oHeaderCell.ToolTip = "lineaproduzione"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            ' The date and order-quantity captions set only Text, with no ToolTip, unlike the
            ' other captions.
            If Language.ContainsKey("datainizio") Then
                oHeaderCell.Text = Language.Item("datainizio")
            Else
                oHeaderCell.Text = "datainizio"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("datafine") Then
                oHeaderCell.Text = Language.Item("datafine")
            Else
                oHeaderCell.Text = "datafine"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("qtaordine") Then
                oHeaderCell.Text = Language.Item("qtaordine")
            Else
                oHeaderCell.Text = "qtaordine"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            ' This caption and the next label the read-only record quantities QUANTITA and
            ' QUANTITANONRECUPERATA in the data rows.
            If Language.ContainsKey("qtaconforme") Then
                oHeaderCell.Text = Language.Item("qtaconforme")
            Else
                oHeaderCell.Text = "qtaconforme"
            End If
            If Language.ContainsKey("qtaconforme") Then
                oHeaderCell.ToolTip = Language.Item("qtaconforme")
            Else
                oHeaderCell.ToolTip = "qtaconforme"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("qtascartata") Then
                oHeaderCell.Text = Language.Item("qtascartata")
            Else
                oHeaderCell.Text = "qtascartata"
            End If
            If Language.ContainsKey("qtascartata") Then
                oHeaderCell.ToolTip = Language.Item("qtascartata")
            Else
                oHeaderCell.ToolTip = "qtascartata"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            ' The same two captions are reused for the editable quantity columns that follow,
            ' which hold the textboxes TextQtaVers_ and TextQtaSca_.
            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("qtaconforme") Then
                oHeaderCell.Text = Language.Item("qtaconforme")
            Else
                oHeaderCell.Text = "qtaconforme"
            End If
            If Language.ContainsKey("qtaconforme") Then
                oHeaderCell.ToolTip = Language.Item("qtaconforme")
            Else
                oHeaderCell.ToolTip = "qtaconforme"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            oHeaderCell.Width = Unit.Pixel(80)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("qtascartata") Then
                oHeaderCell.Text = Language.Item("qtascartata")
            Else
                oHeaderCell.Text = "qtascartata"
            End If
            If Language.ContainsKey("qtascartata") Then
                oHeaderCell.ToolTip = Language.Item("qtascartata")
            Else
                oHeaderCell.ToolTip = "qtascartata"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            ' The narrower 60-pixel width matches the cell holding the per-row "salda" checkbox.
            oHeaderCell.Width = Unit.Pixel(60)
            oHeaderCell.CssClass = "textTruncate"
            If Language.ContainsKey("salda") Then
                oHeaderCell.Text = Language.Item("salda")
            Else
                oHeaderCell.Text = "salda"
            End If
            If Language.ContainsKey("salda") Then
                oHeaderCell.ToolTip = Language.Item("salda")
            Else
                oHeaderCell.ToolTip = "salda"
            End If
            oHeaderRow.Cells.Add(oHeaderCell)

            oHeaderCell = New TableHeaderCell
            ' A blank 10-pixel spacer caption sits above the KeyTemp_ checkbox column of the data
            ' rows.
            oHeaderCell.Width = Unit.Pixel(10)
            oHeaderCell.CssClass = "textTruncate"
            oHeaderCell.Text = "&nbsp;&nbsp;"
            oHeaderRow.Cells.Add(oHeaderCell)

            oTable.Rows.Add(oHeaderRow)

            Return oTable

        Catch ex As Exception
            ' Any failure is logged with the current user and Nothing is returned, so the caller
            ' must check for Nothing before adding the table to a page.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBData is the caller's open connection and is used for all record and order queries without
    ''' being closed here. A second connection, DBDataTM, is opened only for the job-state check and
    ''' closed in Finally. Url is passed ByRef and grows by several "&amp;name&lt;CHIAVE&gt;=value"
    ''' fragments per row.
    ''' </summary>
    Private Function GeneraWindowVersTemp_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Url As String) As System.Web.UI.WebControls.Table
        Dim DBDataTM As New OdbcConnection
        Try

            ' Opened from Login.DBString independently of DBData, so the job lookup does not share
            ' the caller's connection.
            DBDataTM.ConnectionString = Login.DBString
            DBDataTM.Open()

            Dim OrdineProduzione As OrdineProduzione = Nothing
            Dim Qta As Decimal = 0
            Dim oTextBox As System.Web.UI.WebControls.TextBox = Nothing

            Dim oTable As New System.Web.UI.WebControls.Table
            ' A fixed ID gives the whole grid a known server ID.
            oTable.ID = "TableRigheSosp"
            oTable.CssClass = "CoolGridSmall"
            oTable.Width = Unit.Percentage(100)
            oTable.CellSpacing = 0
            oTable.CellPadding = 0

            Dim oDataRow As System.Web.UI.WebControls.TableRow = Nothing
            Dim oCell As System.Web.UI.WebControls.TableCell = Nothing

            ' The last run of the "Lomb_ImportVers" job decides whether the pending records can be
            ' listed now.
            Dim JobStateCartella As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegasoWeb.RecuperaLastjob(DBDataTM, "Lomb_ImportVers", "")
            ' In either of these two job states no records are read, and the table holds only one
            ' full-width message row, so it has no columns matching the header.
            If JobStateCartella.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.startStopLettura OrElse JobStateCartella.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.FineLavoro Then

                oDataRow = New TableRow
                oCell = New TableCell
                oCell.Width = Unit.Percentage(100)
                oCell.CssClass = "textTruncate"
                If Language.ContainsKey("letturacartellaincorso") Then
                    oCell.Text &= Language.Item("letturacartellaincorso")
                Else
                    oCell.Text &= "letturacartellaincorso"
                End If
                oDataRow.Cells.Add(oCell)
                oTable.Rows.Add(oDataRow)

            Else

                ' Picks records not yet processed (STATO null or empty) that either belong to no
                ' company or to the logged-in company, oldest DATAINIZIO first.
                Dim StrSQL As String = "SELECT * FROM tm_import_vers WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) ORDER BY  DATAINIZIO"
                Dim oData As New Odbc.OdbcDataAdapter(StrSQL, DBData)
                ' ODBC binds "?" markers by position, so the parameter name is ignored and order
                ' is what matters. Appending "" turns a Nothing company into an empty string.
                oData.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                Dim DataRow As New DataTable
                oData.Fill(DataRow)
                ' Rows are walked through an untyped enumerator, so each Current("...") column
                ' access is late-bound.
                Dim oDataEnum As System.Collections.IEnumerator = DataRow.Rows.GetEnumerator
                Dim oFunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)

                Do While oDataEnum.MoveNext

                    Dim StringaQtaSospesa As String = ""

                    ' Loads the production order named by CHIAVEORDINE. CInt throws if that column
                    ' is not numeric.
                    OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt(oDataEnum.Current("CHIAVEORDINE")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaOriginale)
                    ' A missing order throws, which ends the whole loop through the Catch, so a
                    ' single bad record makes the method return Nothing instead of a partial
                    ' table.
                    If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & oDataEnum.Current("CHIAVEORDINE"))

                    oDataRow = New TableRow
                    oCell = New TableCell

                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.Text = OrdineProduzione.NumeroOrdine
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.Text = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd
                    oCell.ToolTip = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    ' Shows the line code joined to its description from an_prz_linee. The lookup
                    ' runs twice, once for Text and once for ToolTip.
                    oCell.Text = OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE") & ""
                    oCell.ToolTip = OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE") & ""
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.HorizontalAlign = HorizontalAlign.Center
                    ' Dates are stored as eight-digit yyyyMMdd text and shown as dd/MM/yyyy. An
                    ' empty or unparsable value leaves the cell blank.
                    If (oDataEnum.Current("DATAINIZIO") & "").Trim <> "" AndAlso Utility.IsDate(oDataEnum.Current("DATAINIZIO")) Then oCell.Text = Date.ParseExact(oDataEnum.Current("DATAINIZIO"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    ' The raw DATAINIZIO goes into the Url even when it is empty or was not
                    ' displayed. For CHIAVE 42 the fragment is "&dataini42=" followed by the
                    ' stored text.
                    Url &= "&dataini" & oDataEnum.Current("CHIAVE") & "=" & oDataEnum.Current("DATAINIZIO")
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.HorizontalAlign = HorizontalAlign.Center
                    If (oDataEnum.Current("DATAFINE") & "").Trim <> "" AndAlso Utility.IsDate(oDataEnum.Current("DATAFINE")) Then oCell.Text = Date.ParseExact(oDataEnum.Current("DATAFINE"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Url &= "&datafine" & oDataEnum.Current("CHIAVE") & "=" & oDataEnum.Current("DATAFINE")
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.HorizontalAlign = HorizontalAlign.Right
                    ' The order quantity is formatted with NumeroDecimali decimals and group
                    ' separators from the current culture. For example, 1234.5 with two decimals
                    ' becomes 1,234.50 under an English culture. Decimal.Parse throws on
                    ' non-numeric text, which aborts the table.
                    oCell.Text = Decimal.Parse(OrdineProduzione.Quantita).ToString("N" & NumeroDecimali)
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.HorizontalAlign = HorizontalAlign.Right
                    ' Qta only receives the TryParse output, and the value is parsed again for
                    ' formatting. A value that cannot be parsed leaves StringaQtaSospesa empty for
                    ' this cell.
                    If Decimal.TryParse(oDataEnum.Current("QUANTITA"), Qta) Then StringaQtaSospesa = Decimal.Parse(oDataEnum.Current("QUANTITA")).ToString("N" & NumeroDecimali)
                    oCell.Text = StringaQtaSospesa
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oCell.CssClass = "textTruncate"
                    oCell.HorizontalAlign = HorizontalAlign.Right
                    ' StringaQtaSospesa is not reset between these two cells. When
                    ' QUANTITANONRECUPERATA does not parse, this cell repeats the formatted
                    ' QUANTITA text.
                    If Decimal.TryParse(oDataEnum.Current("QUANTITANONRECUPERATA"), Qta) Then StringaQtaSospesa = Decimal.Parse(oDataEnum.Current("QUANTITANONRECUPERATA")).ToString("N" & NumeroDecimali)
                    oCell.Text = StringaQtaSospesa
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oTextBox = New System.Web.UI.WebControls.TextBox
                    ' The textbox ID carries the record key, and the Url fragment below rebuilds
                    ' the client ID from it. Renaming this ID requires the same change there.
                    oTextBox.ID = "TextQtaVers_" & oDataEnum.Current("CHIAVE")
                    ' The client-side CheckTextBoxValue runs on each keystroke with the 'decimal'
                    ' mode.
                    oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    ' Prefilled with QUANTITA rounded to NumeroDecimali, so the user starts from
                    ' the suspended quantity.
                    oTextBox.Text = Math.Round(oDataEnum.Current("QUANTITA"), NumeroDecimali)
                    oTextBox.Width = Unit.Percentage(90)
                    oTextBox.CssClass = "InputWhiteRight"
                    oCell.Controls.Add(oTextBox)
                    ' This fragment closes a single-quoted JavaScript string and concatenates the
                    ' URL-encoded current textbox value, so the caller must embed Url inside a
                    ' quoted script string. The element is addressed as ClientID + "_TextQtaVers_"
                    ' + CHIAVE, which assumes underscore-joined client IDs.
                    Url &= "&qtavers" & oDataEnum.Current("CHIAVE") & "='+encodeURIComponent($('" & Me.ClientID & "_TextQtaVers_" & oDataEnum.Current("CHIAVE") & "').value)+'"
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(80)
                    oTextBox = New System.Web.UI.WebControls.TextBox
                    oTextBox.ID = "TextQtaSca_" & oDataEnum.Current("CHIAVE")
                    oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    ' Prefilled with QUANTITANONRECUPERATA, following the same rounding as the
                    ' textbox above.
                    oTextBox.Text = Math.Round(oDataEnum.Current("QUANTITANONRECUPERATA"), NumeroDecimali)
                    oTextBox.Width = Unit.Percentage(90)
                    oTextBox.CssClass = "InputWhiteRight"
                    oCell.Controls.Add(oTextBox)
                    ' Built in the same way as the qtavers fragment. Here the parameter name is
                    ' "qtsca" followed by the key.
                    Url &= "&qtsca" & oDataEnum.Current("CHIAVE") & "='+encodeURIComponent($('" & Me.ClientID & "_TextQtaSca_" & oDataEnum.Current("CHIAVE") & "').value)+'"
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(60)
                    oCell.HorizontalAlign = HorizontalAlign.Center
                    Dim oCheckBox As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    ' The checkbox's server ID is the bare key. The saldakey attribute repeats the
                    ' key so it can be read from the element without parsing the ID.
                    oCheckBox.ID = oDataEnum.Current("CHIAVE")
                    ' Unlike the quantities and dates, this checkbox's state is not appended to
                    ' Url here.
                    oCheckBox.Attributes.Add("saldakey", oDataEnum.Current("CHIAVE"))
                    oCell.Controls.Add(oCheckBox)
                    oDataRow.Cells.Add(oCell)

                    oCell = New TableCell
                    oCell.Width = Unit.Pixel(10)
                    oCell.HorizontalAlign = HorizontalAlign.Center
                    oCheckBox = New System.Web.UI.HtmlControls.HtmlInputCheckBox
                    ' The second checkbox sits under the blank spacer header and carries the key
                    ' in the keytemp attribute, with an ID prefixed "KeyTemp_" so it does not
                    ' clash with the salda checkbox ID.
                    oCheckBox.ID = "KeyTemp_" & oDataEnum.Current("CHIAVE")
                    oCheckBox.Attributes.Add("keytemp", oDataEnum.Current("CHIAVE"))
                    oCell.Controls.Add(oCheckBox)
                    oDataRow.Cells.Add(oCell)

                    oTable.Rows.Add(oDataRow)

                Loop

            End If

            ' Returns either the one-row message table or one row per pending record. When the
            ' query finds nothing, only the empty table is returned.
            Return oTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Only the connection opened here is closed. DBData stays open because it belongs to
            ' the caller.
            If DBDataTM.State <> ConnectionState.Closed Then
                DBDataTM.Close()
            End If
        End Try
    End Function
#End Region

End Class
