' Builds parts of the pro-forma invoice card: one row per sales-order line that can be brought
' into the invoice, a product thumbnail cell, note rows for the detailed view, the totals footer,
' a script that opens a linked document, and the linked-documents panel with its toolbar. Row
' builders append to a table they are given, while the panel methods add controls directly to this
' user control. All of them read the shared ListaParametri, Language, Login and request values.
' Each builder catches its own exceptions and logs them, so a failing row is skipped rather than
' stopping the page. ParametroUrl and ParametroScript encode request values before they go into
' query strings and script literals.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports ControlliGrafici.SelectionBox
Imports TelnoVan.Extensions.DictionaryExtensions
Imports PWKernel.FunzioniFattureProforma

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appends one grey row for a sales-order line. The widths add up to 98%: 43 + 12 + 41 (nine
    ''' columns, or the one spanning cell) + 2 for the add button. With the photo cell they are 6 +
    ''' 37 + 12 + 41 + 2. The row is added to the table only at the end, so any exception before
    ''' that leaves the table without this line.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_RigaOrdine(ByRef DBData As Odbc.OdbcConnection, ByRef Table As WebControls.Table, ByVal RigaOrdine As FunzioniOrdiniVendita.RigaOrdine)
        Try
            Dim ToolTip As String = ""

            Dim OpeningPath As String
            Dim Row As New WebControls.TableRow
            Dim Cell As WebControls.TableCell

            Row.CssClass = "GrayRow"
            ' Boolean.Parse accepts only "True" or "False", in any case. Any other value throws,
            ' and the whole row is then dropped through the catch.
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                InserisciImmagine(DBData, Row, RigaOrdine.Prodotto)
            End If


            'Codice e Descrizione Prodotto
            Cell = New WebControls.TableCell
            ' The description gives up the 6 points used by the photo cell, so the row width stays
            ' the same whichever way the parameter is set.
            Dim cellWidth As Integer = 43
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                cellWidth -= 6
            End If
            Cell.Width = Unit.Percentage(cellWidth)
            If truncateDesc Then
                Cell.CssClass = "textTruncate LinkCell"
            Else
                Cell.CssClass = "LinkCell"
            End If

            ' Line types not listed here leave the description cell empty. Only product lines get
            ' a double-click link, and its quotes and plus signs splice an encodeURIComponent call
            ' into the script string.
            Select Case RigaOrdine.TipoRiga
                Case TipoRigaCicloAttivo.Prodotto
                    Cell.Text &= System.Web.HttpUtility.HtmlEncode(RigaOrdine.Prodotto & " - " & RigaOrdine.DescrizioneProdotto)
                    OpeningPath = "app=GestioneProdotti&page=3&codice='+ encodeURIComponent('" & Utility.ValidateString(RigaOrdine.Prodotto, MatchType.Var_DB) & "') + '"
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & OpeningPath & "&modalitascheda=visualizza"))
                Case TipoRigaCicloAttivo.Descrizione
                    Cell.Text = System.Web.HttpUtility.HtmlEncode(RigaOrdine.Prodotto & " - " & RigaOrdine.DescrizioneProdotto)
                Case TipoRigaCicloAttivo.Sottoconto, TipoRigaCicloAttivo.Conto, TipoRigaCicloAttivo.Riga_vuota
                    Cell.Text = System.Web.HttpUtility.HtmlEncode(RigaOrdine.DescrizioneProdotto)
            End Select
            ' The text above is HTML-encoded, so it is decoded for the tooltip, which would
            ' otherwise show entities such as &amp;.
            Cell.ToolTip = System.Web.HttpUtility.HtmlDecode(Cell.Text)
            Row.Cells.Add(Cell)

            'Ordine
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(12)
            Cell.CssClass = "LinkCell"
            ' DataOrdine must be an eight-digit yyyyMMdd string. For example, 20240131 shows as
            ' 31/01/2024, and any other value throws and drops the row.
            Cell.Text = "<font class='BlueCell'>N.</font>" & RigaOrdine.NumeroOrdine & " <font class='BlueCell'>dt.</font> " & Date.ParseExact(CType(RigaOrdine.DataOrdine, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & RigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza"))
            Row.Cells.Add(Cell)


            ' Empty lines get a single cell spanning the nine columns from delivery date to VAT
            ' code, at 41% (6+6+2+4+2+6+6+6+3), so the add-button column stays aligned.
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Riga_vuota Then
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(41)
                Cell.ColumnSpan = 9
                Row.Cells.Add(Cell)
            Else
                'Data consegna richiesta
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
                If Utility.IsDate(CType(RigaOrdine.DataConsegnaRichiesta, String)) Then
                    Cell.Text = Date.ParseExact(CType(RigaOrdine.DataConsegnaRichiesta, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Cell.Text = ""
                End If
                Row.Cells.Add(Cell)

                'Colonna vuota (Prezzo netto unitario)
                Cell = New WebControls.TableCell
                ' This blank cell keeps the net-unit-price column so that the following cells line
                ' up with the invoice rows.
                Cell.Width = Unit.Percentage(6)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'UM
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Cell.Text = RigaOrdine.UnitaMisura
                Row.Cells.Add(Cell)

                'Quantita
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(4)
                ' NumeroDecimaliQuantita builds a format such as "N3", so 12.5 is shown as 12.500
                ' with group separators taken from the current culture.
                Cell.Text = RigaOrdine.Quantita.ToString("N" & NumeroDecimaliQuantita)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'Omaggio
                Cell = New WebControls.TableCell
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Cell.Width = Unit.Percentage(2)
                If RigaOrdine.Omaggio Then
                    Dim within2 As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                    within2.Attributes.Add("class", "ButtonRegalo")
                    Cell.Controls.Add(within2)
                End If
                Row.Cells.Add(Cell)

                'Prezzo
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.Text = RigaOrdine.Prezzo.ToString("N" & NumeroDecimaliValori)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'Sconti
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                ' Only positive discounts are shown, joined by "+". For example, 10 and 5 give
                ' "10.00+5.00" with two decimals, and if only Sconto2 is set the text starts with
                ' "+".
                If RigaOrdine.Sconto1 > 0 Then
                    Cell.Text &= RigaOrdine.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto2 > 0 Then
                    Cell.Text &= "+" & RigaOrdine.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto3 > 0 Then
                    Cell.Text &= "+" & RigaOrdine.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'Importo
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(6)
                ' The amount is the quantity times the unit price returned by
                ' CalcolaPrezzoScontatoRigaOrdine. It is only displayed and is not added to any
                ' running total.
                Cell.Text = (RigaOrdine.Quantita * FunzioniOrdiniVendita.CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)).ToString("N" & NumeroDecimaliTotali)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Row.Cells.Add(Cell)

                'Iva
                Cell = New WebControls.TableCell
                Cell.Width = Unit.Percentage(3)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
                Cell.Text = RigaOrdine.CodiceIva
                Row.Cells.Add(Cell)
            End If

            'Aggiungi 
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(2)
            ' The add button exists only in insertion mode, but the cell is always added so the
            ' column count stays fixed.
            If ModalitaScheda = ModalitaScheda.Inserimento Then
                Dim AddImg As New System.Web.UI.HtmlControls.HtmlInputButton
                AddImg.Attributes.Add("class", "ButtonAdd")
                Dim sPath As String
                sPath = "app=" & ParametroUrl("app")
                sPath &= "&page=10"
                sPath &= "&azione=inseriscirigafatturadaordine"
                ' The line key is validated and then spliced into the script through
                ' encodeURIComponent. Clicking posts the inseriscirigafatturadaordine action to
                ' the JS-encoded container2 target.
                sPath &= "&chiaverigaordine='+ encodeURIComponent('" & Utility.ValidateString(RigaOrdine.Chiave, MatchType.Var_DB) & "')+'"
                GeneraUrl(sPath, True, True, True)
                AddImg.Attributes.Add("onclick", "AjaxExecute('" & sPath & "','" & ParametroScript("container2") & "','POST');")
                ' A missing translation falls back to the key itself as the tooltip.
                If Language.ContainsKey("inseriscirigaddt") Then
                    ToolTip = Language("inseriscirigaddt")
                Else
                    ToolTip = "inseriscirigaddt"
                End If
                AddImg.Attributes.Add("title", ToolTip)
                Cell.Controls.Add(AddImg)
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a 6% cell holding the product's FRONTE image, scaled to fit 50x50 pixels while keeping
    ''' its aspect ratio. The placeholder image is used when there is no document, the document has
    ''' no file, or the file is missing. On any exception an empty 6% cell is added instead, so the
    ''' row keeps its column count.
    ''' </summary>
    Private Sub InserisciImmagine(ByRef DBData As Odbc.OdbcConnection, ByRef Row As WebControls.TableRow, ByVal CodiceProdotto As String)
        'Prendo la chiave dell'immagine da inserire
        Try
            Dim W As Integer = 50
            Dim H As Integer = 50

            Dim Cell As New WebControls.TableCell
            Cell.Width = Unit.Percentage(6)

            'Campo cella
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            Cell.VerticalAlign = WebControls.VerticalAlign.Middle

            Dim filePath As String
            Dim thumbnail As String
            filePath = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
            thumbnail = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"

            ' A value of 0 means no image document is registered, and the placeholder paths set
            ' above then remain.
            Dim idDocumento As Integer = FunzioniProdotti.RecuperaCodiceDocumentoImmaginePerScheda(DBData, CodiceProdotto, "FRONTE")

            If idDocumento <> 0 Then
                Dim Doc As New FunzioniDocumentale.DocumentProperty
                Doc = FunzioniDocumentale.ProprietaDocumento(DBData, idDocumento)
                If Doc.File <> "" Then
                    ' The browser URL goes through Fileviewer with an encrypted path, while
                    ' filePath keeps the disk path, which is needed below to read the image size
                    ' on the server.
                    thumbnail = "~\Fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "\" & Doc.File) & "&mime=" & Doc.Mime & "&contenttype=image"
                    filePath = Login.RootPath & "\" & Doc.File
                End If
            End If

            ' This check also covers a registered document whose file is absent, falling back to
            ' the placeholder for both paths together.
            If Not IO.File.Exists(filePath) Then
                filePath = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
                thumbnail = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"
            End If

            ' The file is opened only to read its width and height. It is disposed straight after,
            ' releasing the lock that Image.FromFile keeps on the file.
            Dim img1 As Drawing.Image = Drawing.Image.FromFile(filePath)
            Dim sovraLarghezza = False

            '----------------
            'Calcolo dimensioni immagine ridimensionata
            '----------------
            Dim Divisore As Double = 1
            ' Only an image larger than the box is scaled, and the longer side sets the divisor.
            ' For example, 200x100 gives 4, so 50x25. 80x160 gives 3.2, so 25x50. 40x30 gives 1
            ' and stays as it is.
            If img1.Width <= W AndAlso img1.Height <= H Then
                Divisore = 1
            Else
                If img1.Width >= img1.Height Then
                    Divisore = img1.Width / W
                Else
                    Divisore = img1.Height / H
                End If
            End If
            ' The Double quotients are rounded to Integer pixels when assigned.
            W = img1.Width / Divisore
            H = img1.Height / Divisore

            img1.Dispose()

            'Inserisce l'immagine
            Dim image As New WebControls.Image
            image.ImageUrl = thumbnail
            image.Height = WebControls.Unit.Pixel(H)
            image.Width = WebControls.Unit.Pixel(W)
            Cell.Controls.Add(image)

            'Si può andare sul tab delle foto
            Dim OpeningPath As String
            ' Double-clicking the thumbnail opens page 10 of the product application for this
            ' code, in view mode.
            OpeningPath = "app=GestioneProdotti"
            OpeningPath &= "&page=10"
            OpeningPath &= "&codice=" & Utility.ValidateString(CodiceProdotto, MatchType.Var_DB)
            OpeningPath &= "&modalitascheda=visualizza"
            Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & OpeningPath))
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Row.Cells.Add(New WebControls.TableCell With {.Width = Unit.Percentage(6)})
        End Try
    End Sub

    ''' <summary>
    ''' Adds one light-grey row per note of the invoice line, in the order of ListaNote. The note
    ''' text spans all columns but the last five, and the final cell spans those five. A line with
    ''' no notes adds nothing.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_Riga_Dettagliata(ByRef Table As WebControls.Table, ByVal RigaFatturaProforma As RigaFatturaProforma)
        Try
            Dim viewby As String = ""
            Dim note As String = ""

            Dim row As WebControls.TableRow = Nothing
            Dim cell As WebControls.TableCell = Nothing

            Const x_colspan_note As Integer = 5

            Dim span As Integer = 12

            'Note
            For Each Nota As FunzioniCommenti.Nota In RigaFatturaProforma.ListaNote
                row = New WebControls.TableRow
                row.CssClass = "LightGrayRow"


                ' The span is reset on each pass, so that the photo column adds one column per row
                ' and not one per note. Without the photo the text spans 7 columns, and with it 8.
                span = 12

                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                    span += 1
                End If
                cell = New WebControls.TableCell
                cell.ColumnSpan = span - x_colspan_note
                cell.Text = Nota.Nota

                row.Cells.Add(cell)
                viewby = ""
                note = ""
                ' The label always starts with the translated "riportanota" prefix. "R.F." and its
                ' tooltip are added only when the note's RIPORTASUFATTURA flag is set, otherwise
                ' the tooltip is empty.
                viewby &= If(Language.ContainsKey("riportanota"), Language("riportanota"), "riportanota") & ": "

                If Nota.CampiCodice("RIPORTASUFATTURA") Then
                    viewby &= "R.F."
                    note &= If(Language.ContainsKey("riportasufattura"), Language("riportasufattura"), "riportasufattura")
                End If

                '--------------------------
                'Visualizzazione riporta su
                '--------------------------
                cell = New WebControls.TableCell
                cell.ColumnSpan = x_colspan_note
                cell.Text = viewby
                cell.ToolTip = note
                row.Cells.Add(cell)

                Table.Rows.Add(row)

            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a separate full-width footer table. The caller must cope with Nothing, which is
    ''' returned when an exception is logged.
    ''' </summary>
    Private Function StampaTabellaRighe_Totale(ByVal Totale As Double, ByVal NumRighe As Integer, ByVal TotQta As Generic.Dictionary(Of String, Decimal)) As WebControls.Table
        Try
            ' The quantity block needs both this flag and at least one unit in TotQta, which is
            ' keyed by unit of measure.
            Dim visualizzafooter As Boolean = TelnoVan.Extensions.DictionaryExtensions.GetFlag(ListaParametri, "VISUALIZZATOTQTA")
            Dim Table As New WebControls.Table
            Table.CssClass = "FooterTable"

            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            'Totali
            '-----------------
            Dim Row As New WebControls.TableRow
            Dim Cell As WebControls.TableCell

            Row.CssClass = "WhiteRow"

            ' Imposto una width relativa per le celle
            Dim x_width_basis As Integer = 57

            Cell = New WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(x_width_basis)
            Cell.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "numrighe", "") & " : " & NumRighe
            Row.Cells.Add(Cell)

            ' With the quantity block the widths are 57+12+2+4+14+2+4+5 = 100. Without it the
            ' first cell grows by 18 to 75, and 75+14+2+4+5 is still 100.
            If visualizzafooter AndAlso TotQta.Count > 0 Then
                Cell = New WebControls.TableCell
                Cell.CssClass = "BlueCell"
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                Cell.Width = Unit.Percentage(12)
                Cell.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "totaleqta", "") & ":"
                Row.Cells.Add(Cell)

                Cell = New WebControls.TableCell
                Cell.CssClass = "BlueCell"
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Center

                ' With several units, an info icon is shown whose tooltip lists one line per unit,
                ' such as "12.00 KG" and "3.00 PZ".
                If TotQta.Count > 1 Then
                    Dim hButtonInfo As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                    hButtonInfo.Attributes.Add("Class", "ButtonInfo")
                    hButtonInfo.Attributes.Add("style", "display:inline-block;vertical-align: bottom;")
                    hButtonInfo.Attributes.Add("title", String.Join(Environment.NewLine, TotQta.Select(Function(k) k.Value.ToString("N" & NumeroDecimaliQuantita) & " " & k.Key)))
                    Cell.Controls.Add(hButtonInfo)
                ElseIf TotQta.Count = 1 Then
                    Cell.Controls.Add(New WebControls.Label() With {
                        .Text = TotQta.Keys(0)
                    })
                End If
                Row.Cells.Add(Cell)

                Cell = New WebControls.TableCell
                Cell.CssClass = "BlueCell"
                Cell.Width = Unit.Percentage(4)
                Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' The figure is the sum over every unit, so 12 KG and 3 PZ show as 15. It is
                ' formatted with the totals decimals, not the quantity decimals.
                Cell.Text = TotQta.Select(Function(k) k.Value).Sum().ToString("N" & NumeroDecimaliTotali)
                Row.Cells.Add(Cell)
            Else
                ' No new cell was created on this path, so Cell is still the row-count cell and is
                ' widened in place.
                x_width_basis += 18
                Cell.Width = Unit.Percentage(x_width_basis)
            End If

            Cell = New WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(14)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
            Cell.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "totale", "") & ":"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(2)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
            Cell.Text = TestataFatturaProforma.Valuta
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Percentage(4)
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Right
            ' Totale arrives as a Double and is converted to Decimal here before it is formatted
            ' with NumeroDecimaliTotali.
            Cell.Text = Decimal.Parse(Totale).ToString("N" & NumeroDecimaliTotali)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(5)
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a window.open script that shows the document in fileviewer.aspx, chosen by where the
    ''' file is stored. The result is "" when the file is missing, the storage type is not handled,
    ''' or any step fails, since exceptions are logged and turned into "".
    ''' </summary>
    Private Function GeneraUrlFilePdf(ByRef DBdata As Odbc.OdbcConnection, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        Try
            Dim res As String = ""
            Select Case Doc.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.CondivisoNoDB
                    If Doc.File <> "" AndAlso IO.File.Exists(Doc.File) Then
                        ' For shared storage outside the database, Doc.File is already a full path
                        ' and is used as it is.
                        res &= "window.open('fileviewer.aspx?file=" & Utility.CryptData(Doc.File.ToString.Trim) & "&mime=" & Doc.Mime & "')"
                    End If
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    'Se il percorso è relativo allora va concatenato con la root e non può dare errore
                    If Doc.File <> "" AndAlso IO.File.Exists(Login.RootPath & "/" & Doc.File) Then
                        res = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "/" & Doc.File.ToString.Trim) & "&mime=" & Doc.Mime & "')"
                    End If
                Case FunzioniDocumentale.TipoPercorso.CondivisoDB
                    Dim filename As String = Doc.File
                    Dim path As String = Utility.CreatePath(TypePath.PathGeneric) & filename

                    If IO.File.Exists(path) Then
                        ' Any file already at the target path is removed first, so after a failed
                        ' retrieval no earlier copy is left there, and the exception below returns
                        ' "".
                        IO.File.Delete(path)
                    End If
                    If Not FunzioniDocumentale.RecuperaFileFromDatabase(Doc.Codice, path) Then
                        Throw New Exception("er_RecuperaFileFromDatabase")
                    End If
                    res = "window.open('fileviewer.aspx?file=" & Utility.CryptData(path) & "&mime=" & Doc.Mime & "');"
                Case FunzioniDocumentale.TipoPercorso.CondivisoDBArchivio
                    Dim Ext As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(DBdata, Doc.Codice)
                    ' A blank or Nothing result from the archive retrieval counts as failure.
                    If If(Ext, "").Trim = "" Then
                        Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    End If
                    res = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Ext) & "&mime=" & Doc.Mime & "');"
            End Select
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Renders the linked-documents panel: the toolbar always comes first, then either the graphic
    ''' container or the classic scroll table. Only the exact value "grafico" selects the graphic
    ''' mode, and a missing or any other value gives the classic table.
    ''' </summary>
    Private Sub StampaTabellaDocumentiLegati(ByRef DBData As Odbc.OdbcConnection)
        Try
            StampaTabellaDocumentiLegati_ToolBar()
            Dim scrollableDiv As ControlliGrafici.ScrollTable

            Dim Path As String

            If If(Request("modalitavisualizza"), "").Trim() <> "" AndAlso If(Request("modalitavisualizza"), "").Trim() = "grafico" Then
                Dim lHtmlControl As System.Web.UI.HtmlControls.HtmlGenericControl

                lHtmlControl = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                lHtmlControl.ID = "ContainerTableDatiGrafico"
                Me.Controls.Add(lHtmlControl)

                lHtmlControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

                Path = "app=GestioneDocumentale"
                Path &= "&page=4"
                Path &= "&findtipodocumento=FATTURAPROFORMA"
                Path &= "&findnumerodocumento=" & TestataFatturaProforma.NumeroFattura
                Path &= "&azione=caricatabella"
                Path &= "&origine=" & ParametroUrl("app")
                Path &= "&tab=" & ParametroUrl("tab")
                Path &= "&container1=" & Me.ClientID & "_ContainerTableDatiGrafico"
                Path &= "&container2=" & ParametroUrl("container2")
                Path &= "&container3=" & ParametroUrl("container3")

                ' The script element runs AjaxExecute on load. It fills the div added just above,
                ' whose client id is built from ClientID and the div's ID, with the
                ' document-management table filtered to this invoice number.
                lHtmlControl.InnerHtml = "AjaxExecute('" & Path & "','" & Me.ClientID & "_ContainerTableDatiGrafico','POST');"
                Me.Controls.Add(lHtmlControl)
            Else

                scrollableDiv = New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, "ScrollDocumentiLegati", 100, False, 0, True, True)

                Me.Controls.Add(scrollableDiv)

                ' The scroll table is added to the controls before its body is assigned.
                scrollableDiv.Body = StampaTabellaDocumentiLegati_RigheDati(DBData)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the panel toolbar. It has an F2 button to link a document by hand, shown only in
    ''' insertion mode, an always-present button that recomputes the links, and a view-mode dropdown
    ''' used as the caption.
    ''' </summary>
    Private Sub StampaTabellaDocumentiLegati_ToolBar()
        Try
            Dim Path As String = ""

            Dim toolbar As New ControlliGrafici.ToolBar(Me.Login, "ToolDocumentiLegati", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            Dim ToolTip As String

            ToolTip = ""

            ' Each button posts its action to page 10 of the current application, with the result
            ' going to the JS-encoded container2 target.
            If ModalitaScheda = ModalitaScheda.Inserimento Then
                Path = "app=" & ParametroUrl("app")
                Path &= "&page=10"
                Path &= "&azione=legadocumentomanuale"
                GeneraUrl(Path, True, True, True)
                toolbar.AddButton("AjaxExecute('" & Path & "','" & ParametroScript("container2") & "','POST');", "ButtonAdd", Language("aggiungilegamemanuale"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)
            End If

            Path = "app=" & ParametroUrl("app")
            Path &= "&page=10"
            Path &= "&azione=calcolalegami"
            GeneraUrl(Path, True, True, True)
            If Language.ContainsKey("calcolalegami") Then
                ToolTip = Language("calcolalegami")
            Else
                ToolTip = "calcolalegami"
            End If
            toolbar.AddButton("AjaxExecute('" & Path & "','" & ParametroScript("container2") & "','POST');", "ButtonRefresh", ToolTip)

            Dim DropToolMode As New WebControls.DropDownList
            DropToolMode.ID = "DropModalita"
            DropToolMode.CssClass = "InputWhite"
            Dim OptionMode As New WebControls.ListItem
            OptionMode.Value = "classica"
            If Language.ContainsKey("visualclassica") Then
                OptionMode.Text = Language("visualclassica")
            Else
                OptionMode.Text = "visualclassica"
            End If
            DropToolMode.Items.Add(OptionMode)

            'Aggiungo la visualizzazione grafica solo se inserito nei parametri del Documentale
            If ListaFunzioniDocumentale.ContainsKey("RIGHEPERPAGINA") Then
                OptionMode = New WebControls.ListItem
                OptionMode.Value = "grafico"
                If Language.ContainsKey("modalitagrafica") Then
                    OptionMode.Text = Language("modalitagrafica")
                Else
                    OptionMode.Text = "modalitagrafica"
                End If
                DropToolMode.Items.Add(OptionMode)
            End If

            ' The view mode travels in the modalitavisualizza request value, so the dropdown shows
            ' the mode used by the current request.
            If If(Request("modalitavisualizza"), "").Trim <> "" Then
                DropToolMode.SelectedValue = Request("modalitavisualizza")
            Else
                DropToolMode.SelectedValue = "normale"
            End If

            Path = "app=" & ParametroUrl("app")
            Path &= "&page=" & ParametroUrl("page")
            Path &= "&azione=caricatabelladocumentilegati"
            Path &= "&tab=" & ParametroUrl("tab")
            ' The quotes and plus signs splice a script expression into the URL that reads the
            ' dropdown's value when onchange fires, so the chosen mode is taken in the browser.
            Path &= "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"
            GeneraUrl(Path, True, True, True)
            DropToolMode.Attributes.Add("onchange", "AjaxExecute('" & Path & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            toolbar.Caption = DropToolMode
            Me.Controls.Add(toolbar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a request value for use as one query-string value, and a missing value becomes "".
    ''' For example, "a b&amp;c" becomes "a%20b%26c".
    ''' </summary>
    Private Function ParametroUrl(ByVal nome As String) As String
        Return Uri.EscapeDataString(If(Request(nome), ""))
    End Function

    ''' <summary>
    ''' Encodes a request value for a single-quoted script literal, escaping quotes, backslashes and
    ''' control characters, and a missing value becomes "".
    ''' </summary>
    Private Function ParametroScript(ByVal nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Request(nome), ""))
    End Function

End Class
