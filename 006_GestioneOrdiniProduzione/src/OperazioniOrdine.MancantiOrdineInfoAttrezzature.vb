' Builds the HTML tables for two popup windows: one that lists the component shortages of a
' production order, and one that shows information on the equipment of a plant named in the
' request. For each shortage, the shortages table follows chains of linked warehouses to sum stock
' in the related areas. It also sums stock across every test-area warehouse, colours each row by
' urgency and can swap the first-supply figures for programmed production orders. The info window
' opens its own database connection and stacks a descriptive band and a scrolling table inside a
' WebWindow, then registers keyboard handlers for it. The shared fields must be set before these
' methods run. Every method catches its own exceptions and logs them with Utility.LogRecord, and
' the functions then return Nothing.
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Used for the test-area warehouse list, linked-warehouse codes and stock lookups; if it is
    ''' not assigned, the resulting exception is caught and the shortages body comes back as
    ''' Nothing.
    ''' </summary>
    Dim FunzioniMagazzino As PWKernel.FunzioniMagazzino
    Dim FunzioniLogistica As PWKernel.FunzioniLogistica


#Region "Variabili private"

    ''' <summary>
    ''' Number of decimals put into the "N" format string of every quantity cell, so a value of 2
    ''' gives "N2" and 1234.5 is shown with two decimals and group separators of the current
    ''' culture.
    ''' </summary>
    Dim NumeroDecimaliQuantita As Integer


#End Region

#Region "Funzioni/Sub/Routine private"


    ''' <summary>
    ''' Returns one row per component that is short for the given ODL, or a single placeholder row
    ''' when none qualifies. Any exception, including the ones thrown here with an "er_" code, is
    ''' logged and turns the result into Nothing.
    ''' </summary>
    Private Function GeneraWindowVisualizzaMancantiOrdine_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            ' Set only when at least one shortage row reaches the table; it decides whether the
            ' "nessunmancante" placeholder is appended at the end.
            Dim ImpostatoMancanteAreaCollaudo As Boolean = False
            Dim CodiceMagazzinoLEStart As New List(Of String)
            Dim MagazziniCollaudo As Dictionary(Of String, PWKernel.FunzioniMagazzino.Magazzino) = FunzioniMagazzino.RecuperaMagazziniCollaudo(DBData)
            If MagazziniCollaudo Is Nothing Then Throw New Exception("er_RecuperaMagazziniCollaudo")
            ' The keys of the test-area warehouses are taken once and reused for every shortage to
            ' sum the stock shown in the warehouse column.
            CodiceMagazzinoLEStart = MagazziniCollaudo.Keys.ToList

            ' Shortages are fetched for the order key as an ODL order type; a Nothing result is
            ' treated as a failure of the whole table.
            Dim Mancanti As List(Of PWKernel.FunzioniLogistica.Mancante) = FunzioniLogistica.RecuperaListaMancantiOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ODL, 0, Ordine.Chiave)
            If Mancanti Is Nothing Then Throw New Exception("er_RecuperaListaMancantiOrdine_" & Ordine.Chiave)

            For Each M As PWKernel.FunzioniLogistica.Mancante In Mancanti
                Dim GiacenzaMancante As Decimal = 0
                Dim GiacenzaMagazzinoColl As Decimal = 0
                Dim CollegatoLE As New List(Of String)


                ' Breadth-first walk that starts from the warehouse the component is committed to.
                Dim CodiceMagazzinoLE As New List(Of String) From {
                    M.MagazzinoImpegno
                }
                'scorro le le con le fino ad esuarimento... per trovare tutti gli ld legati 
                While CodiceMagazzinoLE.Count > 0
                    Dim CodiceMagazzinoLEAppoggio As New List(Of String)
                    For Each CodiceMagazzino As String In CodiceMagazzinoLE
                        Dim RecuperaLD As String = FunzioniMagazzino.RecuperaCodiciMagazziniLE(DBData, CodiceMagazzino)

                        For Each C As String In RecuperaLD.Split(",")
                            If Not CollegatoLE.Contains(C) Then
                                CodiceMagazzinoLEAppoggio.Add(C)
                                CollegatoLE.Add(C)
                            End If
                        Next
                    Next
                    CodiceMagazzinoLE = CodiceMagazzinoLEAppoggio
                End While
                'se contiene, anche il codiceMagazzinoLE padre---> toglierlo
                If CollegatoLE.Contains(M.MagazzinoImpegno) Then CollegatoLE.Remove(M.MagazzinoImpegno)
                Dim CodiceMagazzinoColl As String = String.Join(",", CollegatoLE)

                ' With no linked warehouse the stock call is skipped and the test-area quantity
                ' stays 0.
                If CodiceMagazzinoColl.IsNotEmpty Then
                    Dim GiacenzeMagazzinoColl As ArrayList = FunzioniMagazzino.RecuperaGiacenzeProdotto(M.CodiceProdotto, CodiceMagazzinoColl, Nothing, Nothing, Nothing, False)
                    If GiacenzeMagazzinoColl Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdotto_" & CodiceMagazzinoColl)
                    For Each Giac As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino In GiacenzeMagazzinoColl
                        GiacenzaMagazzinoColl += Giac.Quantita
                    Next
                End If
                ' Stock of the same product summed over all test-area warehouses in one call with
                ' a comma-joined code list.
                If CodiceMagazzinoLEStart.Count > 0 Then
                    Dim GiacenzeMancanti As ArrayList = FunzioniMagazzino.RecuperaGiacenzeProdotto(M.CodiceProdotto, String.Join(",", CodiceMagazzinoLEStart), Nothing, Nothing, Nothing, False)
                    If GiacenzeMancanti Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdotto_" & String.Join(",", CodiceMagazzinoLEStart))
                    For Each Giac As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino In GiacenzeMancanti
                        GiacenzaMancante += Giac.Quantita
                    Next
                End If
                ' Stock is computed before this filter, but a shortage is shown only when it is
                ' positive for the order or for the week.
                If M.QuantitaMancanteSettimana <= 0 AndAlso M.QuantitaMancanteSuOrdine <= 0 Then Continue For

                Dim TableRow As New TableRow
                ' An order shortage takes precedence (red) over a weekly one (yellow).
                If M.QuantitaMancanteSuOrdine > 0 Then
                    TableRow.CssClass = "RedRow"
                ElseIf M.QuantitaMancanteSettimana > 0 Then
                    TableRow.CssClass = "YellowRow"
                Else
                    Continue For
                End If
                ImpostatoMancanteAreaCollaudo = True

                Dim TableCell As TableCell

                ' The supply columns start from the component's first supply, and the
                ' programmed-production check below may replace them.
                Dim QuantitaPrimoApprovvigionamento As Decimal = M.QtaApprovv
                Dim DataPrimoApprovvigionamento As Integer = M.DataPrimoApprovv
                Dim FornitorePrimoApprovvigionamento As String = M.FornitoreApprovv
                Dim VisualizzazioneProgrammato As Boolean = False

                'controllo qua -- se, ci sono ordini prod programmati (se ci sono, metto quelli, anziche quelli del primo approvvigionamento)
                If Utility.IsDate(Ordine.DataConsegnaRichiesta) AndAlso M.QuantitaMancanteSuOrdine > 0 AndAlso M.TipoLineaApprovvigionamento = "P" Then
                    ' Runs only when the requested delivery date is valid, the order itself is
                    ' short and the supply line type is "P". It sums the quantity and takes the
                    ' latest end date of programmed production rows for Ordine.CodiceProdotto
                    ' whose status is neither 'F' nor empty and whose end date falls on or before
                    ' the requested delivery.
                    Dim Query = "SELECT COALESCE(SUM(QUANTITA),0.0) AS QTA,COALESCE(MAX(" & Utility.SQL_ConvertDateToInt("DATAFINE") & "),0) AS DATA FROM vl_ordprz_prog" & _
                                " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CODICEPRODOTTO = '" & Replace(Ordine.CodiceProdotto, "'", "''") & "' AND STATOPROGRAMMA NOT IN ('F','')  AND " & Utility.SQL_ConvertDateToInt("DATAFINE") & " <= " & Ordine.DataConsegnaRichiesta
                    Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, Query, Nothing)
                    ' COALESCE makes the aggregate return one row even with no matches; only a
                    ' positive total replaces the supply figures, clears the supplier and marks
                    ' the row as programmed.
                    If Righe.MoveNext Then
                        Dim QuantitaProgrammata As Decimal = Righe.Current("QTA")
                        If QuantitaProgrammata > 0 Then
                            QuantitaPrimoApprovvigionamento = QuantitaProgrammata
                            DataPrimoApprovvigionamento = Righe.Current("DATA")
                            FornitorePrimoApprovvigionamento = ""
                            VisualizzazioneProgrammato = True
                        End If
                    End If
                End If
                ' A red row becomes yellow when the expected supply covers the order shortage and
                ' arrives before the requested delivery. With a shortage of 10, a supply of 12
                ' with an earlier date turns yellow, while a supply of 8 stays red.
                If M.QuantitaMancanteSuOrdine > 0 AndAlso M.QuantitaMancanteSuOrdine <= QuantitaPrimoApprovvigionamento AndAlso Utility.IsDate(DataPrimoApprovvigionamento) AndAlso DataPrimoApprovvigionamento < Ordine.DataConsegnaRichiesta Then TableRow.CssClass = "YellowRow"

                'colonna prodotto
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(25)
                TableCell.Text = M.CodiceProdotto & " - " & M.DescrizioneProdotto
                TableCell.ToolTip = TableCell.Text
                TableCell.CssClass = "textTruncate"
                TableRow.Cells.Add(TableCell)

                'colonna qta impegnata su componente
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(8)
                TableCell.Text = M.QuantitaImpegnataOrdine.ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna qta mancante su ordine
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(8)
                ' Negative shortages are shown as 0, and the same clamp applies to the stock
                ' columns below.
                TableCell.Text = Math.Max(M.QuantitaMancanteSuOrdine, 0).ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna qta mancante da giacenza spedizione entro settimana
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(8)
                TableCell.Text = Math.Max(M.QuantitaMancanteSettimana, 0).ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna qta prodotto presente in area collaudo
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(8)
                TableCell.Text = Math.Max(GiacenzaMagazzinoColl, 0).ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna qta prodotto presente nel magazzino
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(8)
                TableCell.Text = Math.Max(GiacenzaMancante, 0).ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna tipo approvvigionamento (testo) usare dizionario
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(3)
                ' The cell shows the raw type letter; only "A", "T" and "P" get a translated
                ' tooltip, and any other code has none.
                TableCell.Text = M.TipoLineaApprovvigionamento
                Select Case M.TipoLineaApprovvigionamento
                    Case "A"
                        TableCell.ToolTip = If(Language.ContainsKey("acquisto"), Language("acquisto"), "acquisto")
                    Case "T"
                        TableCell.ToolTip = If(Language.ContainsKey("terzista"), Language("terzista"), "terzista")
                    Case "P"
                        TableCell.ToolTip = If(Language.ContainsKey("prodinterna"), Language("prodinterna"), "prodinterna")
                End Select
                TableCell.HorizontalAlign = HorizontalAlign.Center
                TableRow.Cells.Add(TableCell)

                'colonna qta su ultimo approvvigionamento
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(9)
                ' Left empty when there is no supply quantity.
                If QuantitaPrimoApprovvigionamento > 0 Then TableCell.Text = QuantitaPrimoApprovvigionamento.ToString("N" & NumeroDecimaliQuantita)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableRow.Cells.Add(TableCell)

                'colonna data ultimo approvvigionamento
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(6)
                ' The supply date is kept as an integer and converted with DateFromString before
                ' formatting as day/month/year.
                If Utility.IsDate(DataPrimoApprovvigionamento) Then TableCell.Text = DataPrimoApprovvigionamento.DateFromString.ToString("dd/MM/yyyy")
                TableCell.HorizontalAlign = HorizontalAlign.Center
                TableRow.Cells.Add(TableCell)

                'colonna fornitore
                TableCell = New TableCell
                TableCell.CssClass = "textTruncate"
                TableCell.Width = Unit.Percentage(15)
                If FornitorePrimoApprovvigionamento.IsNotEmpty Then
                    ' The supplier code is looked up in an_enti by CODICE so the cell shows the
                    ' code followed by the company name.
                    TableCell.Text = Utility.GetCodeValue(DBData, "an_enti", FornitorePrimoApprovvigionamento, "CODICE", "CONCAT(CODICE,' - ',RAGIONE)", True, Nothing, "", -1)
                    TableCell.ToolTip = TableCell.Text
                End If
                TableCell.HorizontalAlign = HorizontalAlign.Left
                TableRow.Cells.Add(TableCell)

                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(2)
                TableCell.Text = ""

                ' Marks the rows whose supply columns come from programmed production rather than
                ' the first supply.
                If VisualizzazioneProgrammato Then
                    TableCell.Text = "P"
                    TableCell.ToolTip = If(Language.ContainsKey("programmato"), Language("programmato"), "programmato")
                End If
                TableRow.Cells.Add(TableCell)

                Tabella.Rows.Add(TableRow)
            Next

            ' Keeps the table from rendering empty when every shortage was filtered out.
            If Not ImpostatoMancanteAreaCollaudo Then
                Dim TableRow As New TableRow
                Dim TableCell As New TableCell
                TableCell.HorizontalAlign = HorizontalAlign.Center
                TableCell.Text = If(Language.ContainsKey("nessunmancante"), Language("nessunmancante"), "nessunmancante")
                TableRow.CssClass = "WhiteRow"
                TableRow.Cells.Add(TableCell)
                Tabella.Rows.Add(TableRow)
            End If

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates the "windowinfoattr" window inside the container named by the "container2" request
    ''' value and fills it before adding it to the page. It then registers the action and function
    ''' keyboard handlers under the same IDs, followed by two empty DIVs with fixed IDs.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaInfoAttrezzatureImpianto()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowinfoattr", True, Request("container2"))
            If Language.ContainsKey("infoattr") Then
                Window.Title = Language("infoattr")
            Else
                Window.Title = "infoattr"
            End If
            Window.Width = 850
            Window.Height = 300
            GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella(Window)
            ' The close script switches off the two key lists registered below; their IDs must
            ' stay identical to the ones passed to the KeyboardManager instances.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowinfoattr');DeActivateFunctionKeyList('toolwindowinfoattr');"
            Me.Controls.Add(Window)

            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the client element whose ID is this control's ClientID plus
            ' "_ButtonCercaCarico".
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonCercaCarico"
            Dim KeyboardActionKey As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowinfoattr")
            Me.Controls.Add(KeyboardActionKey)
            Dim KeyboardFunctionKey As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowinfoattr")
            Me.Controls.Add(KeyboardFunctionKey)

            Dim divContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            divContainer.ID = "Container4"
            Me.Controls.Add(divContainer)
            divContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            divContainer.ID = "Container5"
            Me.Controls.Add(divContainer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString and reads the plant code from the
    ''' "impianto" request value. The descriptive band is added to the window before the scroll
    ''' table, so it renders above it. Finally closes the connection if an error left it open.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTerm As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Impianto As String = Request("impianto")
            ' Equipment labels come from a separate dictionary of the GestioneAttrezzature
            ' application in the user's language, while the page's own Language is still used for
            ' shared labels.
            Dim LanguageAttr As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneAttrezzature\Dictionary"), "application")
            GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Intestazione(Window, Impianto)
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollmancanti", 240, True, Window.Width, True, True)
            ScrollTable.Header = GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Header(LanguageAttr)
            ScrollTable.Body = GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Body(DBData, Impianto, LanguageAttr)
            Window.Controls.Add(ScrollTable)
            ' Closed explicitly on success; the Finally block covers the failure path.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Top band of the info window: an icon cell styled by Login.Icona next to the translated
    ''' explanation text.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal Impianto As String)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim TableRow As New TableRow

            Dim TableCell As New TableCell
            TableCell.Width = Unit.Pixel(60)
            Dim IconDiv As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDivSmall " & Login.Icona)
            TableCell.Controls.Add(IconDiv)
            TableRow.Cells.Add(TableCell)

            TableCell = New TableCell
            TableCell.CssClass = "BlueCell"
            TableCell.ColumnSpan = 5
            ' The plant code comes from the request and is HTML-encoded before it replaces
            ' %PARAMETRO%, because cell Text is rendered as raw markup.
            TableCell.Text = Language.Translate("spiegazioneinfoattr", "").Replace("%PARAMETRO%", Server.HtmlEncode(Impianto))
            TableRow.Cells.Add(TableCell)

            Tabella.Rows.Add(TableRow)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Header row of three columns at 50, 35 and 15 percent; the product label comes from the page
    ''' dictionary, while status and usage come from the equipment dictionary, each falling back to
    ''' its key when missing.
    ''' </summary>
    Private Function GeneraWindowVisualizzaInfoAttrezzatureImpianto_Tabella_Header(ByVal LanguageAttr As Dictionary(Of String, String)) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim TableRow As New TableRow
            TableRow.CssClass = "HeaderRow"

            Dim TableCell As New TableCell

            TableCell.CssClass = "BlueCell"
            TableCell.Width = Unit.Percentage(50)
            If Language.ContainsKey("prodotto") Then
                TableCell.Text = Language("prodotto")
            Else
                TableCell.Text = "prodotto"
            End If
            TableRow.Cells.Add(TableCell)

            TableCell = New TableCell
            TableCell.Width = Unit.Percentage(35)
            TableCell.CssClass = "BlueCell"
            If LanguageAttr.ContainsKey("stato") Then
                TableCell.Text = LanguageAttr("stato")
            Else
                TableCell.Text = "stato"
            End If
            TableRow.Cells.Add(TableCell)

            TableCell = New TableCell
            TableCell.CssClass = "BlueCell"
            TableCell.Width = Unit.Percentage(15)
            If LanguageAttr.ContainsKey("utilizzo") Then
                TableCell.Text = LanguageAttr("utilizzo")
            Else
                TableCell.Text = "utilizzo"
            End If
            TableRow.Cells.Add(TableCell)

            Tabella.Rows.Add(TableRow)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
