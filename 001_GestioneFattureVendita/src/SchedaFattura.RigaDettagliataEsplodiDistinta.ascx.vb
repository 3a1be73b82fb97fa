' Builds the extra detail rows added to the invoice lines table of SchedaFattura: a job row with
' note rows, a row of accounting codes, and rows listing a product's components. Each method
' creates TableRow and TableCell objects and fills them from the RigaFattura passed in and from
' descriptions read with Utility.GetCodeValue. It then appends them to the Table the caller owns,
' so the order of calls sets the order of rows. Column spans and widths follow the
' VISUALIZZAFOTOPRODOTTO and VISUALIZZACAMPOMAGAZZINO flags in ListaParametri, which keeps the
' added rows aligned whichever optional columns are on. Every method catches any exception and
' passes it to Utility.LogRecord, so a failure keeps the rows already added and ends only that
' method.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniProdotti

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appends to Row one cell holding a thumbnail of the product's FRONTE image, at most 50 by 50
    ''' pixels, with a double-click script that opens the product in view mode. The cell joins Row
    ''' only at the end, so if any step throws, the exception is logged and Row gets no cell from
    ''' this call.
    ''' </summary>
    Private Sub InserisciImmagine(ByRef DBData As OdbcConnection, ByRef Row As System.Web.UI.WebControls.TableRow, ByVal CodiceProdotto As String)
        Try

            ' Bounding box for the thumbnail; both variables are later overwritten with the scaled
            ' size that is actually rendered.
            Dim dim_x As Integer = 50
            Dim dim_y As Integer = 50

            Dim Cell As New System.Web.UI.WebControls.TableCell

            ' The 6% width matches the amount the description cells subtract when the photo column
            ' is shown.
            Cell.Width = Unit.Percentage(6)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Middle
            ' Start from the placeholder picture; it stays in use unless a document with a
            ' non-empty file is found below.
            Dim UrlPhysic As String = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
            Dim UrlVirtual As String = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"

            ' An id of 0 is treated as no image document for this product, which keeps the
            ' placeholder.
            Dim IdFoto As Integer = FunzioniProdotti.RecuperaCodiceDocumentoImmaginePerScheda(DBData, CodiceProdotto, "FRONTE")

            If IdFoto <> 0 Then

                Dim [Property] As PWKernel.FunzioniDocumentale.DocumentProperty = Nothing
                [Property] = FunzioniDocumentale.ProprietaDocumento(DBData, IdFoto)

                If [Property].File <> String.Empty Then
                    ' The browser URL and the disk path are built from the same Login.RootPath
                    ' plus file, so the existence check below tests the same file that
                    ' Fileviewer.aspx is asked to serve.
                    UrlVirtual = "~\Fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "\" & [Property].File) & "&mime=" & [Property].Mime & "&contenttype=image"
                    UrlPhysic = Login.RootPath & "\" & [Property].File
                End If

            End If

            ' A document whose file is not on disk falls back to the placeholder, so FromFile
            ' below reads either an existing stored file or the placeholder.
            If IO.File.Exists(UrlPhysic) = False Then
                UrlPhysic = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
                UrlVirtual = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"
            End If

            ' The image is loaded only to read its pixel size, and it is disposed right after the
            ' scaled size is computed, which releases the file.
            Dim Bitmap As System.Drawing.Image = System.Drawing.Image.FromFile(UrlPhysic)

            Dim Proporzione_x_y As Boolean = False
            Dim Proporzione As Double = 1
            ' Proporzione is the divisor that fits the longer side to 50 px and keeps the aspect
            ' ratio; images already inside the box are not enlarged. Example: 200x100 gives 200/50
            ' = 4 and a 50x25 thumbnail; 30x80 gives 80/50 = 1.6 and CInt(18.75) = 19, so 19x50;
            ' 40x30 stays 40x30.
            If Bitmap.Width <= dim_x AndAlso Bitmap.Height <= dim_y Then
                Proporzione = 1
            Else
                If Bitmap.Width >= Bitmap.Height Then
                    Proporzione = Bitmap.Width / dim_x
                Else
                    Proporzione = Bitmap.Height / dim_y
                End If
            End If

            dim_x = CInt(Bitmap.Width / Proporzione)
            dim_y = CInt(Bitmap.Height / Proporzione)
            Bitmap.Dispose()

            Dim image As New System.Web.UI.WebControls.Image
            image.ImageUrl = UrlVirtual
            image.Height = Unit.Pixel(dim_y)
            image.Width = Unit.Pixel(dim_x)

            Cell.Controls.Add(image)

            ' Query string for the product card: page 3 of GestioneProdotti in visualizza mode.
            ' The product code is treated as empty when Nothing and is passed through
            ' Utility.ValidateString with MatchType.NoSpecial before it is appended.
            Dim LinkVisProd As String = "app=GestioneProdotti"
            LinkVisProd &= "&page=3"
            LinkVisProd &= "&codice=" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.NoSpecial)
            LinkVisProd &= "&modalitascheda=visualizza"

            ' Double-clicking the image cell runs the script that Utility.CreaScriptCambioTab
            ' builds for default.aspx with that query.
            Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & LinkVisProd, ""))

            Row.Cells.Add(Cell)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds, after an invoice line, an optional full-width job row and one row for each note in
    ''' Riga.ListaNote. HashCommesse is a job-code-to-description cache supplied by the caller, so
    ''' each description is read from dt_commes once per dictionary even when many lines share the
    ''' job.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga_Dettagliata(ByRef DBData As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ByVal Riga As RigaFattura, ByRef HashCommesse As System.Collections.Generic.Dictionary(Of String, String))

        Try
            ' Full table width in columns: 13 base columns plus one each for the photo and
            ' warehouse columns when those parameters are True, giving 13, 14 or 15. Boolean.Parse
            ' throws on a value that is not True or False, and that exception ends in the catch
            ' below.
            Dim ColSpan As Integer = 13

            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                ColSpan += 1
            End If

            If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                ColSpan += 1
            End If

            ' The job row appears only when GESTIONECOMMESSA is True and the line has a non-empty
            ' job code; otherwise only the note rows are added.
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) = True Then
                If Riga.Commessa <> "" Then
                    Dim Row As System.Web.UI.WebControls.TableRow = New System.Web.UI.WebControls.TableRow
                    Dim Cell As System.Web.UI.WebControls.TableCell = New System.Web.UI.WebControls.TableCell

                    Row.CssClass = "LightGrayRow"
                    Cell.ColumnSpan = ColSpan

                    ' Double-click opens page 3 of GestioneCommessa for this job through
                    ' Utility.CreaScriptCambioTab.
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=3&commessa=" & Riga.Commessa, ""))
                    Cell.CssClass = "LinkCell"

                    ' The description is looked up only on a cache miss, and the added entry is
                    ' reused by later lines with the same job.
                    If HashCommesse.ContainsKey(Riga.Commessa) = False Then
                        HashCommesse.Add(Riga.Commessa, CStr(Utility.GetCodeValue(DBData, "dt_commes", Riga.Commessa, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)))
                    End If

                    ' The label falls back to the literal key when Language has no entry, which is
                    ' the pattern used for the labels here. The code and description are
                    ' HTML-encoded before display.
                    Cell.Text = "  " & If(Language.ContainsKey("commessa"), Language("commessa"), "commessa") & ": " & Server.HtmlEncode(Riga.Commessa) & " - " & Server.HtmlEncode(HashCommesse(Riga.Commessa))
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End If
            End If

            ' Each note becomes a row of two cells whose spans add back to ColSpan: the text gets
            ' ColSpan - 5 and the flag cell gets 5. For example, 10 + 5 = 15 when the photo and
            ' warehouse columns are both shown.
            For Each item As PWKernel.FunzioniCommenti.Nota In Riga.ListaNote
                Dim Row As System.Web.UI.WebControls.TableRow = New System.Web.UI.WebControls.TableRow
                Dim Cell As System.Web.UI.WebControls.TableCell = New System.Web.UI.WebControls.TableCell

                Row.CssClass = "LightGrayRow"
                Cell.ColumnSpan = ColSpan - 5

                Cell.Text = Server.HtmlEncode(item.Nota)
                Row.Cells.Add(Cell)

                Dim StrData As String = ""
                Dim Tooltip As String = ""

                StrData &= If(Language.ContainsKey("riportanota"), Language("riportanota"), "riportanota") & ": "

                ' R.F. and its tooltip are added only when the note's RIPORTASUFATTURA field
                ' converts to True; otherwise the cell shows just the riportanota label.
                If CBool(item.CampiCodice("RIPORTASUFATTURA")) Then
                    StrData &= "R.F."
                    Tooltip &= If(Language.ContainsKey("riportasufattura"), Language("riportasufattura"), "riportasufattura")
                End If

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.ColumnSpan = 5
                Cell.Text = StrData
                Cell.ToolTip = Tooltip
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)
            Next

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row for the line with contostandard, centrodicosto and vocedicosto, each shown as
    ''' label, code and description. The cells span 3, 5, and then 9 or 8 columns, and a section
    ''' whose parameter is off shows a single space so the row keeps its shape.
    ''' </summary>
    Private Sub StampaTabellaRighe_Riga_DettagliataCoge(ByRef DBData As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ByVal ObjRigaFatt As RigaFattura)

        Try

            Dim Row As System.Web.UI.WebControls.TableRow
            Dim Cell As System.Web.UI.WebControls.TableCell

            Row = New System.Web.UI.WebControls.TableRow
            Row.CssClass = "LightGrayRow"

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 3
            Cell.CssClass = "textTruncate"
            ' When ABILITACONTOSTANDARD is True the label is shown. The code and its vl_conti_coge
            ' description are added only for a line with Chiave > 0 and a non-blank ContoProdotto;
            ' otherwise the label stands alone.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") = True AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) = True Then
                If Language.ContainsKey("contostandard") = True Then
                    Cell.Text = Language("contostandard")
                Else
                    Cell.Text = "contostandard"
                End If
                Cell.Text &= ": "

                If ObjRigaFatt.Chiave > 0 AndAlso If(ObjRigaFatt.ContoProdotto, "").Trim <> "" Then
                    Cell.Text &= " " & Server.HtmlEncode(ObjRigaFatt.ContoProdotto) & " - " & Server.HtmlEncode(Convert.ToString(Utility.GetCodeValue(DBData, "vl_conti_coge", ObjRigaFatt.ContoProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)))
                End If
            Else
                Cell.Text = " "
            End If
            Row.Cells.Add(Cell)

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 5
            Cell.CssClass = "textTruncate"
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") = True AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) = True Then
                If Language.ContainsKey("centrodicosto") = True Then
                    Cell.Text = Language("centrodicosto")
                Else
                    Cell.Text = "centrodicosto"
                End If
                Cell.Text &= ": "
                ' Unlike the contostandard cell, a line without a positive Chiave or without a
                ' CentroDiCosto code has its whole text, label included, replaced by a space.
                ' Descriptions come from an_coan_ccost.
                If ObjRigaFatt.Chiave > 0 AndAlso If(ObjRigaFatt.CentroDiCosto, "").Trim <> "" Then
                    Cell.Text &= " " & Server.HtmlEncode(If(ObjRigaFatt.CentroDiCosto, "").Trim) & " - " & Server.HtmlEncode(Convert.ToString(Utility.GetCodeValue(DBData, "an_coan_ccost", If(ObjRigaFatt.CentroDiCosto, "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)))
                Else
                    Cell.Text = " "
                End If
            Else
                Cell.Text = " "
            End If
            Row.Cells.Add(Cell)

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.ColumnSpan = 5
            ' The span becomes 9 when MODALITACOMMESSA is True and 8 otherwise, replacing the 5
            ' set just above. Its content depends on the same ABILITAVOCE_CENTRODICOSTO flag as
            ' the centrodicosto cell, so both appear or neither does.
            If ListaParametri.ContainsKey("MODALITACOMMESSA") = True AndAlso Boolean.Parse(ListaParametri("MODALITACOMMESSA")) = True Then
                Cell.ColumnSpan = 9
            Else
                Cell.ColumnSpan = 8
            End If
            Cell.CssClass = "textTruncate"
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") = True AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) = True Then
                If Language.ContainsKey("vocedicosto") = True Then
                    Cell.Text = Language("vocedicosto")
                Else
                    Cell.Text = "vocedicosto"
                End If
                Cell.Text &= ": "
                ' Descriptions come from an_coan_vcost. A missing Chiave or a blank VoceDiCosto
                ' blanks the whole cell, as in the centrodicosto cell.
                If ObjRigaFatt.Chiave > 0 AndAlso If(ObjRigaFatt.VoceDiCosto, "").Trim <> "" Then
                    Cell.Text &= " " & Server.HtmlEncode(If(ObjRigaFatt.VoceDiCosto, "").Trim) & " - " & Server.HtmlEncode(Convert.ToString(Utility.GetCodeValue(DBData, "an_coan_vcost", If(ObjRigaFatt.VoceDiCosto, "").Trim, "CODICE", "DESCRIZIONE", False, Nothing, "", -1)))
                Else
                    Cell.Text = " "
                End If
            Else
                Cell.Text = " "
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one white row for each component stored for this invoice line in dt_fatven_rows_dis.
    ''' Apart from the component code and description, the unit of measure and the scaled quantity,
    ''' the cells stay empty and serve only to keep the columns aligned.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_EsplodiDistinta_Elos(ByRef DBData As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ByVal RigaFattura As RigaFattura)

        Try
            ' ODBC binds parameters by position to the ? marker, so the name @CHIAVERIGA plays no
            ' part in matching; the line key is passed as a string.
            Dim Query As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
            Dim StrCommand As OdbcDataAdapter = New OdbcDataAdapter(Query, DBData)
            StrCommand.SelectCommand.Parameters.AddWithValue("@CHIAVERIGA", CStr(RigaFattura.Chiave))
            Dim Ds As DataTable = New DataTable

            ' Fill opens and closes the connection itself when it is closed; an empty result adds
            ' no rows.
            StrCommand.Fill(Ds)

            For Each RowTemp As DataRow In Ds.Rows
                Dim Row As System.Web.UI.WebControls.TableRow
                Dim Cell As System.Web.UI.WebControls.TableCell

                Row = New System.Web.UI.WebControls.TableRow
                Row.CssClass = "WhiteRow"

                Cell = New System.Web.UI.WebControls.TableCell
                Row.Cells.Add(Cell)

                ' Here the photo column gets an empty cell rather than a picture, unlike the
                ' RecuperaFigli listing, which calls InserisciImmagine.
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                    Cell = New System.Web.UI.WebControls.TableCell
                    Row.Cells.Add(Cell)
                End If

                Cell = New System.Web.UI.WebControls.TableCell
                ' The description width shrinks by the 6% photo cell and the 10% warehouse cell
                ' when those exist, so the row's percentages add up the same: 41, 35, 31 or 25 (41
                ' - 6 - 10).
                Dim ColWidth As Integer = 41
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                    ColWidth -= 6
                End If
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    ColWidth -= 10
                End If
                Cell.Width = Unit.Percentage(ColWidth)
                ' Shows the component code and its an_prod description, both HTML-encoded.
                Cell.Text = Server.HtmlEncode(Convert.ToString(RowTemp.Item("PRODOTTO"))) & " - " & Server.HtmlEncode(Convert.ToString(Utility.GetCodeValue(DBData, "an_prod", RowTemp.Item("PRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)))
                Row.Cells.Add(Cell)


                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(12)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Row.Cells.Add(Cell)

                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    Cell = New System.Web.UI.WebControls.TableCell
                    ' This 10% cell is the warehouse column whose width the description cell gave
                    ' up.
                    Cell.Width = Unit.Percentage(10)
                    Row.Cells.Add(Cell)

                End If

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text = ""
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' Components are shown in the parent line's unit of measure.
                Cell.Text = Server.HtmlEncode(RigaFattura.UnitaMisura)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                ' The component quantity is COEFFICIENTE times the line quantity; for example, 2.5
                ' x 4 = 10, shown as 10.00 or 10,00 when NumeroDecimaliQuantita is 2, depending on
                ' the culture. The product passes through CStr and Decimal.Parse, which both use
                ' the current culture.
                Cell.Text = Decimal.Parse(CStr(RowTemp.Item("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N" & NumeroDecimaliQuantita)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                ' The remaining right-aligned cells stay empty, so component rows show no prices
                ' or amounts.
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(3)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)
            Next
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the children of RigaFattura.Prodotto returned by FunzioniDistintaBase.RecuperaFigli
    ''' for the invoice date and CodiceIntestatario. The list sits under a heading row, and each
    ''' child has its scaled quantity.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_EsplodiDistinta_Jalvevio(ByRef DBData As OdbcConnection, ByRef Table As System.Web.UI.WebControls.Table, ByVal RigaFattura As RigaFattura)
        Try
            Dim DB As New PWKernel.FunzioniDistintaBase(Login)
            Dim ListaTemp As ArrayList = DB.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1D, False)

            ' The compostoda heading row is added only when there is at least one child. After a
            ' leading cell holding a non-breaking space, its label cell spans 1, 2 or 3 columns
            ' depending on the photo and warehouse flags.
            If ListaTemp.Count > 0 Then
                Dim Row As System.Web.UI.WebControls.TableRow
                Dim Cell As System.Web.UI.WebControls.TableCell

                Row = New System.Web.UI.WebControls.TableRow
                Row.CssClass = "LightGrayRow"

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)

                Dim ColSpan As Integer = 1
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                    ColSpan += 1
                End If

                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    ColSpan += 1
                End If

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.ColumnSpan = ColSpan
                Cell.Text = Language("compostoda")
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)
            End If

            For Each ObjDistintaBase As PWKernel.FunzioniDistintaBase.DistintaBase In ListaTemp
                Dim Row As System.Web.UI.WebControls.TableRow
                Dim Cell As System.Web.UI.WebControls.TableCell

                Row = New System.Web.UI.WebControls.TableRow
                Row.CssClass = "LightGrayRow"
                Cell = New System.Web.UI.WebControls.TableCell

                Row.Cells.Add(Cell)

                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                    ' With photos on, InserisciImmagine appends the child's thumbnail cell to this
                    ' row.
                    Call Me.InserisciImmagine(DBData, Row, ObjDistintaBase.Codice)
                End If

                Cell = New System.Web.UI.WebControls.TableCell
                ' Same width rule as the dt_fatven_rows_dis listing: 41% minus 6 for the photo
                ' cell and minus 10 for the warehouse cell.
                Dim ColWidth As Integer = 41
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) = True Then
                    ColWidth -= 6
                End If
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    ColWidth -= 10
                End If
                Cell.Width = Unit.Percentage(ColWidth)
                Cell.Text = Server.HtmlEncode(ObjDistintaBase.Codice) & " - " & Server.HtmlEncode(Convert.ToString(Utility.GetCodeValue(DBData, "an_prod", ObjDistintaBase.Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)))
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(12)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Row.Cells.Add(Cell)

                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") = True AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) = True Then
                    Cell = New System.Web.UI.WebControls.TableCell
                    Cell.Width = Unit.Percentage(10)
                    Row.Cells.Add(Cell)

                End If

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text = ""
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' The unit of measure is the parent line's, as in the other listing.
                Cell.Text = Server.HtmlEncode(RigaFattura.UnitaMisura)
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                ' The quantity is the child's Coefficiente times the line quantity; for example,
                ' 0.5 x 6 = 3, formatted with NumeroDecimaliQuantita decimals.
                Cell.Text = Decimal.Parse(CStr(ObjDistintaBase.Coefficiente * RigaFattura.Quantita)).ToString("N" & NumeroDecimaliQuantita)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'La riga del listino la metto sul prodotto padre
                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Row.Cells.Add(Cell)

                Cell = New System.Web.UI.WebControls.TableCell
                Cell.Width = Unit.Percentage(3)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Row.Cells.Add(Cell)

                ' A final unsized cell closes the row. The cell sequence matches the
                ' dt_fatven_rows_dis listing, so both listings fill the same columns.
                Cell = New System.Web.UI.WebControls.TableCell
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)
            Next

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
