' Builds the table of documents linked to the current sales invoice, as shown on the invoice form.
' One private function reads link records through FunzioniLegami, one document type after another,
' in a fixed order: OFFERTAVENDITA, ORDINEVENDITA, ALLESTIMENTOVENDITA, DDTVENDITA, PACKINGLIST,
' COMMESSA, FATTURAVENDITA, FATTURAELETTRONICA, PREMIO, RECLAMO and RESOCOMM. For each link it
' loads the document header through that type's manager, then emits a title row and one row per
' document with open, PDF and delete buttons. Commesse and packing lists are also gathered as
' second-level links while earlier sections render, so those sections must come later. Any
' exception discards the whole table.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl


#Region " StampaTabellaDocumentiLegati_RigheDati"
    ''' <summary>
    ''' Returns one Table in which every row has four cells sized 94%, 2%, 2% and 2%, so title rows
    ''' and document rows line up in the same columns. A section is emitted only when its link list
    ''' has entries, so an invoice with no links gives an empty Table, not Nothing; Nothing comes
    ''' only from the Catch block. Every query goes through DBData. The rendering also reads
    ''' TestataFatturaVendita, Language, Request and Login from the control, so these must be set
    ''' before the call.
    ''' </summary>
    Private Function StampaTabellaDocumentiLegati_RigheDati(ByRef DBData As OdbcConnection) As Table
        ' The Try covers the whole build, including the explicit Throw statements for a missing
        ' packing list, electronic invoice state or premio. Each of these lands in the Catch at
        ' the end, so a single bad link hides every section, not only the one being built when it
        ' failed.
        Try
            'componi la riga della testata
            'Qui mostro le informazioni sulla cui commessa collegata
            Dim listaCommesseCodici As New Collections.Specialized.StringCollection

            ' Each document manager is built from the current Login and reused for every row of
            ' its section. GestReclami also receives Nothing as its second constructor argument.
            Dim GestCommessa As New FunzioniCommessa(Me.Login)
            ' Legame objects for commesse reached through other linked documents, kept in the
            ' order they are first met. It is filled inside the OFFERTAVENDITA, ORDINEVENDITA,
            ' ALLESTIMENTOVENDITA and DDTVENDITA loops and read only in the commesse section. It
            ' stays in step with listaCommesseCodici because every append adds to both lists
            ' together.
            Dim ListaTestateCommesse As New ArrayList
            Dim listaCodiciCommesseSecondoLivello As New Collections.Specialized.StringCollection
            Dim GestOrdV As New FunzioniOrdiniVendita(Me.Login)
            Dim GestAllestV As New FunzioniAllestimentiVendita(Me.Login)
            Dim GestPrev As New FunzioniOfferteVendita(Me.Login)
            Dim GestReclami As New FunzioniReclami(Me.Login, Nothing)

            'conterrà i legami della seconda via
            Dim ListaLegamiDaCommesse As New ArrayList
            ' All rows go into this single table. Sections are separated only by their BlueTitle
            ' rows, so the CoolGrid class, the full width, padding 3 and zero spacing apply to
            ' every section alike.
            Dim tabDoc As New Table
            tabDoc.CssClass = "CoolGrid"


            tabDoc.Width = Unit.Percentage(100)
            tabDoc.CellPadding = 3
            tabDoc.CellSpacing = 0
            Dim GestLeg As New FunzioniLegami(Me.Login)
            ' firstRow and firstCell are scratch references reused for every row and cell. Each
            ' Add call hands the current object to its parent before the variable is pointed at a
            ' new instance, so reassigning them later never changes rows already in the table.
            Dim firstRow As TableRow = Nothing
            Dim firstCell As TableCell = Nothing

            '#Preventivi vendita
            Dim ListaLegamiPreventiviVendita As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "OFFERTAVENDITA")
            If ListaLegamiPreventiviVendita.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                ' 94% here plus three 2% cells makes exactly 100%. Keep these widths matched
                ' across rows when adding a column.
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("offertevendita") Then
                    firstCell.Text = Language.Item("offertevendita")
                Else
                    firstCell.Text = "offertevendita"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim testataPrevVend As New FunzioniOfferteVendita.TestataOffertaVendita
                ' One row per linked offer. legame.Codice is converted to Integer for the header
                ' lookup, so a non-numeric code raises a cast exception that ends in the Catch and
                ' makes the whole method return Nothing.
                For Each legame As FunzioniLegami.Legame In ListaLegamiPreventiviVendita
                    testataPrevVend = GestPrev.RecuperaTestataOffertaVendita(DBData, CType(legame.Codice, Integer))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    ' The first cell holds the number label, the number, the date label and the
                    ' date, separated by single spaces. The text is not HTML-encoded here, since
                    ' TableCell.Text is written into the page as is.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataPrevVend.NumeroOfferta
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    ' Stored dates are eight-digit yyyyMMdd strings. ParseExact reads the first
                    ' four digits as the year, the next two as the month and the last two as the
                    ' day, and the result is shown as dd/MM/yyyy. The slash in that output pattern
                    ' is the current culture's date separator. Only a value accepted by
                    ' Utility.IsDate reaches ParseExact; any other value leaves just the label and
                    ' its spaces.
                    If Utility.IsDate(testataPrevVend.DataOfferta) Then
                        firstCell.Text &= Date.ParseExact(testataPrevVend.DataOfferta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' A PDF button can appear only when the offer is marked Stampato. The archive
                    ' is then searched by the offer key and the type OFFERTAVENDITA, and only the
                    ' first returned document is used. The button is added only if that document
                    ' has a file name and GeneraUrlFilePdf returns a non-empty string. In every
                    ' other case the cell is still added, empty, to keep the four columns.
                    If testataPrevVend.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataPrevVend.Chiave, "OFFERTAVENDITA")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    ' The string returned by GeneraUrlFilePdf is placed directly
                                    ' in onclick, so it runs as script when the button is clicked.
                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaOfferta As New HtmlControls.HtmlInputButton
                    aperturaOfferta.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apriofferta") Then
                        titolo = Language.Item("apriofferta")
                    Else
                        titolo = "apriofferta"
                    End If
                    aperturaOfferta.Attributes.Add("title", titolo)
                    ' Open button for the offer: CreaScriptCambioTab receives the address of page
                    ' 6 of GestioneOfferteVendita with chiaveofferta and view mode. Its second
                    ' argument is empty here, as in every open button this method builds.
                    aperturaOfferta.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOfferteVendita&page=6&chiaveofferta=" & testataPrevVend.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaOfferta)


                    firstRow.Cells.Add(firstCell)

                    ' The fourth cell stays empty for offers: offer links get no delete button,
                    ' unlike order, DDT, commessa, invoice, electronic invoice and return links.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)

                    ' Second-level lookup: commesse linked to this offer are queued for the
                    ' commesse section, skipping any code already queued. For example, if an offer
                    ' and an order both link commessa C1, only the first encounter adds it, and C1
                    ' shows once in the commesse section.
                    Dim ListaLegamiDaPreventiviV As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", legame.Codice, "OFFERTAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "COMMESSA")
                    For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDaPreventiviV
                        If (Not listaCommesseCodici.Contains(L.Codice)) Then

                            ListaTestateCommesse.Add(L)
                            listaCommesseCodici.Add(L.Codice)

                        End If


                    Next

                Next
            End If
            'ORDINI DI VENDITA
            Dim ListaLegamiOrdiniVendita As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "ORDINEVENDITA")
            ' The title row is added when either ListaLegamiDaCommesse or the order link list has
            ' entries. The row loop below walks only the order links.
            If ListaLegamiDaCommesse.Count > 0 OrElse ListaLegamiOrdiniVendita.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("ordinivendita") Then
                    firstCell.Text = Language.Item("ordinivendita")
                Else
                    firstCell.Text = "ordinivendita"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim testataOrdineVend As FunzioniOrdiniVendita.TestataOrdineVendita
                For Each legame As FunzioniLegami.Legame In ListaLegamiOrdiniVendita
                    ' The order header is loaded by the integer form of the link code, and the row
                    ' is built from whatever header comes back. Of all the sections, only packing
                    ' lists, electronic invoices and premi reject a non-positive key.
                    testataOrdineVend = GestOrdV.RecuperaTestataOrdineVendita(DBData, CType(legame.Codice, Integer))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataOrdineVend.NumeroOrdine
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    ' Same yyyyMMdd to dd/MM/yyyy conversion as the offers. The date part is left
                    ' out when Utility.IsDate rejects DataOrdine.
                    If Utility.IsDate(testataOrdineVend.DataOrdine) Then
                        firstCell.Text &= Date.ParseExact(testataOrdineVend.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The PDF lookup for a printed order uses the type ORDINEVENDITA and the first
                    ' archived document only. The cell is added whether or not a button was placed
                    ' in it.
                    If testataOrdineVend.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataOrdineVend.Chiave, "ORDINEVENDITA")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaordine As New HtmlControls.HtmlInputButton
                    aperturaordine.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apriordine") Then
                        titolo = Language.Item("apriordine")
                    Else
                        titolo = "apriordine"
                    End If
                    aperturaordine.Attributes.Add("title", titolo)
                    ' The order opens on page 6 of GestioneOrdiniVendita through chiaveordine, in
                    ' view mode.
                    aperturaordine.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & testataOrdineVend.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaordine)


                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' Only links flagged Manuale get a delete button; links not flagged Manuale
                    ' keep an empty fourth cell, so they cannot be removed from this table.
                    If legame.Manuale Then
                        'inserisco la x per eliminare i legami manuali
                        Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                        btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                        ' Delete request: here the order is the parent and the invoice the child.
                        ' For order link code 57 and invoice key 120 the string becomes
                        ' app=(escaped
                        ' app)&page=3&azione=eliminalegadocumentomanuale&chiavepadre=57&tipopadre=ORDINEVENDITA&chiavefiglio=120&tipofiglio=FATTURAVENDITA.
                        ' The app value is percent-escaped, and a missing app parameter becomes an
                        ' empty string.
                        Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                        querystring &= "&page=3"
                        querystring &= "&azione=eliminalegadocumentomanuale"
                        querystring &= "&chiavepadre=" & legame.Codice
                        querystring &= "&tipopadre=ORDINEVENDITA"
                        'tipo figlio e chiave figlio la strurra documento e la chiave documento
                        querystring &= "&chiavefiglio=" & TestataFatturaVendita.Chiave
                        querystring &= "&tipofiglio=FATTURAVENDITA"
                        ' GeneraUrl is handed the query string with four True flags before it is
                        ' embedded. The onclick below uses whatever querystring holds after that
                        ' call.
                        GeneraUrl(querystring, True, True, True, True)

                        ' AjaxExecute gets three arguments: the query string, the container2
                        ' request value encoded for a JavaScript string literal, and POST. Both
                        ' values sit inside single-quoted literals in the generated script.
                        btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                    End If


                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)

                    ' Commesse linked to each order join the same queue as those from offers,
                    ' using the same code check. A commessa already queued from an offer is not
                    ' added again.
                    Dim ListaLegamiDaOrdiniV As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", legame.Codice, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "COMMESSA")

                    For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDaOrdiniV
                        If (Not listaCommesseCodici.Contains(L.Codice)) Then

                            ListaTestateCommesse.Add(L)
                            listaCommesseCodici.Add(L.Codice)

                        End If


                    Next

                Next
            End If
            'ALLESTIMENTI VENDITA
            Dim ListaLegamiAllestimentiVendita As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "ALLESTIMENTOVENDITA")
            ' This section renders ALLESTIMENTOVENDITA links. It has the same four-column layout
            ' but no delete button.
            If ListaLegamiAllestimentiVendita.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("allestimentivendita") Then
                    firstCell.Text = Language.Item("allestimentivendita")
                Else
                    firstCell.Text = "allestimentivendita"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim testataAllestV As New FunzioniAllestimentiVendita.TestataAllestimentoVendita
                For Each legame As FunzioniLegami.Legame In ListaLegamiAllestimentiVendita
                    ' Each header is looked up by the integer form of the link code. As with
                    ' orders, the row is built from whatever header comes back.
                    testataAllestV = GestAllestV.RecuperaTestataAllestimentoVendita(DBData, CType(legame.Codice, Integer))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataAllestV.NumeroAllestimento
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    If Utility.IsDate(testataAllestV.DataAllestimento) Then
                        firstCell.Text &= Date.ParseExact(testataAllestV.DataAllestimento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The PDF lookup for a printed document uses the type ALLESTIMENTOVENDITA and
                    ' the first archived document only.
                    If testataAllestV.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataAllestV.Chiave, "ALLESTIMENTOVENDITA")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaallestimento As New HtmlControls.HtmlInputButton
                    aperturaallestimento.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apriallestimento") Then
                        titolo = Language.Item("apriallestimento")
                    Else
                        titolo = "apriallestimento"
                    End If
                    aperturaallestimento.Attributes.Add("title", titolo)
                    ' This type opens on page 3 of GestioneAllestimentiVendita, not page 6 like
                    ' the other types, through chiaveallestimento.
                    aperturaallestimento.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneAllestimentiVendita&page=3&chiaveallestimento=" & testataAllestV.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaallestimento)


                    firstRow.Cells.Add(firstCell)

                    ' An empty fourth cell keeps the column count even though no delete button is
                    ' offered here.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)

                    ' Commesse linked to each ALLESTIMENTOVENDITA document are queued with the
                    ' same deduplication by code as offers and orders.
                    Dim ListaLegamiDaAllestimentiV As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", legame.Codice, "ALLESTIMENTOVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "COMMESSA")

                    For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDaAllestimentiV
                        If (Not listaCommesseCodici.Contains(L.Codice)) Then

                            ListaTestateCommesse.Add(L)
                            listaCommesseCodici.Add(L.Codice)

                        End If


                    Next

                Next
            End If

            'ddt Vendita
            Dim listaCodiciDDTVendita As New ArrayList
            Dim ListaLegamiDDTVendita As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "DDTVENDITA")
            If ListaLegamiDDTVendita.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                Dim GestDDTV As New FunzioniDDTVendita(Me.Login)
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("ddtvendite") Then
                    firstCell.Text = Language.Item("ddtvendite")
                Else
                    firstCell.Text = "ddtvendite"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim testataDDTV As FunzioniDDTVendita.TestataDDTVendita
                For Each legame As FunzioniLegami.Legame In ListaLegamiDDTVendita
                    ' Each DDT header is loaded by the integer code of the link and rendered as
                    ' number and date, like the other sections.
                    testataDDTV = GestDDTV.RecuperaTestataDDTVendita(DBData, CType(legame.Codice, Integer))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataDDTV.NumeroDDT
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    ' DataDDT goes through the same Utility.IsDate guard and yyyyMMdd to
                    ' dd/MM/yyyy conversion as the other sections.
                    If Utility.IsDate(testataDDTV.DataDDT) Then
                        firstCell.Text &= Date.ParseExact(testataDDTV.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The PDF lookup for a printed DDT uses the type DDTVENDITA and the first
                    ' archived document only.
                    If testataDDTV.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataDDTV.Chiave, "DDTVENDITA")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaddt As New HtmlControls.HtmlInputButton
                    aperturaddt.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apriddt") Then
                        titolo = Language.Item("apriddt")
                    Else
                        titolo = "apriddt"
                    End If
                    aperturaddt.Attributes.Add("title", titolo)
                    ' The DDT opens on page 6 of GestioneDDTVendita through chiaveddt, in view
                    ' mode.
                    aperturaddt.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDDTVendita&page=6&chiaveddt=" & testataDDTV.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaddt)


                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    If legame.Manuale Then
                        'inserisco la x per eliminare i legami manuali
                        Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                        btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                        ' Delete request with the DDT as parent and the invoice as child. It has
                        ' the same shape as the order request, with tipopadre set to DDTVENDITA.
                        Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                        querystring &= "&page=3"
                        querystring &= "&azione=eliminalegadocumentomanuale"
                        querystring &= "&chiavepadre=" & legame.Codice
                        querystring &= "&tipopadre=DDTVENDITA"
                        'tipo figlio e chiave figlio la strurra documento e la chiave documento
                        querystring &= "&chiavefiglio=" & TestataFatturaVendita.Chiave
                        querystring &= "&tipofiglio=FATTURAVENDITA"
                        GeneraUrl(querystring, True, True, True, True)

                        btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                    End If

                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)
                Next

                ' A second pass over the same DDT links gathers commesse and packing lists once
                ' every DDT row is already in the table. Both lists must be complete before their
                ' sections run further down.
                For Each legame As FunzioniLegami.Legame In ListaLegamiDDTVendita
                    '###### COMMESSE

                    Dim ListaLegamiDaDDTV As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", legame.Codice, "DDTVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "COMMESSA")
                    For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDaDDTV
                        If (Not listaCommesseCodici.Contains(L.Codice)) Then
                            'aggiungo i legami commessa alla lista dei legami delle commesse
                            ListaTestateCommesse.Add(L)
                            listaCommesseCodici.Add(L.Codice)
                        End If
                    Next

                    'packinglist
                    Dim ListaLegamiDaDDTV2 As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", legame.Codice, "DDTVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "PACKINGLIST")

                    For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDaDDTV2
                        ' Packing list duplicates are filtered by ArrayList.Contains on the Legame
                        ' object itself, which relies on that object's Equals. The commesse lists
                        ' compare Codice strings instead.
                        If Not listaCodiciDDTVendita.Contains(L) Then
                            listaCodiciDDTVendita.Add(L)
                        End If
                    Next

                Next

            End If

            ' The packing list section depends only on what the DDT pass collected; packing lists
            ' linked directly to the invoice are not read here.
            If listaCodiciDDTVendita.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                Dim GestPackingV As New FunzioniPackingList(Me.Login)
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("packinglist") Then
                    firstCell.Text = Language.Item("packinglist")
                Else
                    firstCell.Text = "packinglist"
                End If

                firstRow.Cells.Add(firstCell)

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                For Each legame As FunzioniLegami.Legame In listaCodiciDDTVendita
                    ' The packing list header is loaded by integer code. A key of zero or less
                    ' counts as not found and throws er_RecuperaPackingList, which the Catch logs
                    ' before returning Nothing for the whole table.
                    Dim testataPackingV As FunzioniPackingList.TestataPackingList = GestPackingV.RecuperaPackingList(DBData, CInt(legame.Codice))
                    If testataPackingV.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataPackingV.Numero
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    If Utility.IsDate(testataPackingV.Data) Then
                        firstCell.Text &= Date.ParseExact(testataPackingV.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The PDF lookup for a printed packing list uses the type PACKINGLIST and the
                    ' first archived document only.
                    If testataPackingV.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataPackingV.Chiave, "PACKINGLIST")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaddt As New HtmlControls.HtmlInputButton
                    aperturaddt.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apripackinglist") Then
                        titolo = Language.Item("apripackinglist")
                    Else
                        titolo = "apripackinglist"
                    End If
                    aperturaddt.Attributes.Add("title", titolo)
                    ' The packing list opens on page 2 of GestionePackingList through
                    ' chiavepackinglist, in view mode.
                    aperturaddt.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestionePackingList&page=2&chiavepackinglist=" & testataPackingV.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaddt)


                    firstRow.Cells.Add(firstCell)

                    ' Packing lists are reached only through DDTs, so their rows carry no delete
                    ' button; the fourth cell is left empty.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)


                Next


            End If
            'LEGAMI COMMESSE VECCHIO

            Dim ListaLegamiDirettiDaFatture As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "COMMESSA")
            If ListaTestateCommesse.Count > 0 OrElse ListaLegamiDirettiDaFatture.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("commesse") Then
                    firstCell.Text = Language.Item("commesse")
                Else
                    firstCell.Text = "commesse"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE
            End If
            If ListaTestateCommesse.Count > 0 Then

                For Each legame As PWKernel.FunzioniLegami.Legame In ListaTestateCommesse
                    ' RecuperaTestataCommessa takes the link code as a string, with False as its
                    ' third argument. The row shows the code and the HTML-encoded description,
                    ' with no date and no PDF button.
                    Dim testataCommessa As PWKernel.FunzioniCommessa.TestataCommessa = GestCommessa.RecuperaTestataCommessa(DBData, legame.Codice, False)
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataCommessa.Codice & " - " & System.Web.HttpUtility.HtmlEncode(testataCommessa.Descrizione)
                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim btnApriCMT As New HtmlControls.HtmlInputButton
                    btnApriCMT.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apricommessa") Then
                        titolo = Language.Item("apricommessa")
                    Else
                        titolo = "apricommessa"
                    End If
                    btnApriCMT.Attributes.Add("title", titolo)
                    ' The commessa opens on page 16 of GestioneCommessa by its code. Unlike the
                    ' other types, no view-mode parameter is passed.
                    btnApriCMT.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=16&commessa=" & testataCommessa.Codice, ""))
                    firstCell.Controls.Add(btnApriCMT)
                    firstRow.Cells.Add(firstCell)

                    ' Commesse reached through another document get no delete button, because
                    ' their link belongs to that document and not to this invoice.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)
                    tabDoc.Rows.Add(firstRow)
                Next
            End If
            If ListaLegamiDirettiDaFatture.Count > 0 Then

                For Each legame As PWKernel.FunzioniLegami.Legame In ListaLegamiDirettiDaFatture
                    ' A direct commessa whose code was already queued from a second-level link is
                    ' skipped here. It is shown once in the loop above, and that row has no delete
                    ' button even when the direct link is manual.
                    If Not listaCommesseCodici.Contains(legame.Codice) Then
                        Dim testataCommessa As PWKernel.FunzioniCommessa.TestataCommessa = GestCommessa.RecuperaTestataCommessa(DBData, legame.Codice, False)
                        '###### RIGA TESTATA FISSA ###
                        firstRow = New TableRow
                        firstCell = New TableCell
                        firstCell.Width = Unit.Percentage(94)
                        If Language.ContainsKey("numero") Then
                            firstCell.Text = Language.Item("numero")
                        Else
                            firstCell.Text = "numero"
                        End If
                        firstCell.Text &= " "
                        firstCell.Text &= testataCommessa.Codice & " - " & System.Web.HttpUtility.HtmlEncode(testataCommessa.Descrizione)
                        firstRow.Cells.Add(firstCell)


                        firstCell = New TableCell
                        firstCell.Width = Unit.Percentage(2)
                        firstCell.Text = ""
                        firstRow.Cells.Add(firstCell)

                        firstCell = New TableCell
                        firstCell.Width = Unit.Percentage(2)

                        Dim btnApriCMT As New HtmlControls.HtmlInputButton
                        btnApriCMT.Attributes.Add("class", "ButtonInfo")
                        Dim titolo As String = ""
                        If Language.ContainsKey("apricommessa") Then
                            titolo = Language.Item("apricommessa")
                        Else
                            titolo = "apricommessa"
                        End If
                        btnApriCMT.Attributes.Add("title", titolo)
                        btnApriCMT.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=16&commessa=" & testataCommessa.Codice, ""))
                        firstCell.Controls.Add(btnApriCMT)
                        firstRow.Cells.Add(firstCell)

                        firstCell = New TableCell
                        firstCell.Width = Unit.Percentage(2)
                        ' Only manual direct links to a commessa can be removed from this row.
                        If legame.Manuale Then
                            'inserisco la x per eliminare i legami manuali
                            Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                            btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                            Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                            querystring &= "&page=3"
                            querystring &= "&azione=eliminalegadocumentomanuale"
                            ' Here the invoice is the parent and the commessa the child, the
                            ' reverse of the order and DDT requests. For example, invoice key 120
                            ' and commessa C1 give
                            ' chiavepadre=120&tipopadre=FATTURAVENDITA&chiavefiglio=C1&tipofiglio=COMMESSA.
                            querystring &= "&chiavepadre=" & TestataFatturaVendita.Chiave
                            querystring &= "&tipopadre=FATTURAVENDITA"
                            'tipo figlio e chiave figlio la strurra documento e la chiave documento
                            querystring &= "&chiavefiglio=" & legame.Codice
                            querystring &= "&tipofiglio=COMMESSA"
                            GeneraUrl(querystring, True, True, True, True)

                            btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                            firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                        End If
                        firstRow.Cells.Add(firstCell)
                        tabDoc.Rows.Add(firstRow)
                    End If
                Next
            End If
            'AGGIUNGO LE NOTE DI CREDITO
            Dim ListaLegamiFattureVend As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "FATTURAVENDITA")

            ' This section lists other FATTURAVENDITA documents linked to this invoice through the
            ' same dt_legami table.
            If ListaLegamiFattureVend.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("fatture") Then
                    firstCell.Text = Language.Item("fatture")
                Else
                    firstCell.Text = "fatture"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim testataFatture As FunzioniFattureVendita.TestataFatturaVendita
                For Each legame As FunzioniLegami.Legame In ListaLegamiFattureVend
                    ' Unlike the other headers, the linked invoice is loaded through the shared
                    ' RecuperaTestataFatturaVendita on the type itself, not through a manager
                    ' instance.
                    testataFatture = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CType(legame.Codice, Integer))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= testataFatture.NumeroFattura
                    firstCell.Text &= " "
                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    If Utility.IsDate(testataFatture.DataFattura) Then
                        firstCell.Text &= Date.ParseExact(testataFatture.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The PDF lookup for a printed linked invoice uses the type FATTURAVENDITA and
                    ' the first archived document only.
                    If testataFatture.Stampato Then
                        Dim DocumentoTrovato As PWKernel.FunzioniDocumentale.DocumentProperty
                        'Devo comporre la stringa con l'url
                        Dim listaDocPdf As ArrayList = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, testataFatture.Chiave, "FATTURAVENDITA")
                        If listaDocPdf.Count > 0 Then
                            DocumentoTrovato = CType(listaDocPdf(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If DocumentoTrovato.File <> "" Then
                                Dim UrlPerDownload As String = ""
                                UrlPerDownload = Me.GeneraUrlFilePdf(DBData, DocumentoTrovato)
                                If UrlPerDownload <> "" Then
                                    Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                    btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        btnVisDoc.Attributes.Add("title", Language.Item("visualizzapdf"))
                                    Else
                                        btnVisDoc.Attributes.Add("title", "Visualizza pdf")
                                    End If


                                    btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                                    firstCell.Controls.Add(btnVisDoc)
                                End If

                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)


                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim aperturaddt As New HtmlControls.HtmlInputButton
                    aperturaddt.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("aprifattura") Then
                        titolo = Language.Item("aprifattura")
                    Else
                        titolo = "aprifattura"
                    End If
                    aperturaddt.Attributes.Add("title", titolo)
                    ' The open button reuses the current escaped app parameter instead of a fixed
                    ' application name, then adds page 6 and chiavefattura.
                    aperturaddt.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=" & Uri.EscapeDataString(If(Request("app"), "")) & "&page=6&chiavefattura=" & testataFatture.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(aperturaddt)


                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    If legame.Manuale Then
                        'inserisco la x per eliminare i legami manuali
                        Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                        btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                        Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                        querystring &= "&page=3"
                        querystring &= "&azione=eliminalegadocumentomanuale"
                        ' The current invoice is the parent and the linked invoice the child, so
                        ' both tipopadre and tipofiglio are FATTURAVENDITA.
                        querystring &= "&chiavepadre=" & TestataFatturaVendita.Chiave
                        querystring &= "&tipopadre=FATTURAVENDITA"
                        'tipo figlio e chiave figlio la strurra documento e la chiave documento
                        querystring &= "&chiavefiglio=" & legame.Codice
                        querystring &= "&tipofiglio=FATTURAVENDITA"
                        GeneraUrl(querystring, True, True, True, True)

                        btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                    End If

                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)

                Next
            End If

            'AGGIUNGO FATTUREELETTRONICHE

            Dim stato As FunzioniFattureVendita.StatoFattElettronica = Nothing

            ' Electronic invoice links, one row each. Each link code is the key of an electronic
            ' invoice state record, not of a document header.
            Dim ListaLegamiFattureElettroniche As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "FATTURAELETTRONICA")
            If ListaLegamiFattureElettroniche.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("fattele") Then
                    firstCell.Text = Language.Item("fattele")
                Else
                    firstCell.Text = "fattele"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                For Each legame As FunzioniLegami.Legame In ListaLegamiFattureElettroniche
                    ' RecuperaStatoFattElettronicaDaChiave must return a positive Chiave.
                    ' Otherwise the method throws with the link code appended to the message, e.g.
                    ' er_RecuperaStatoFattElettronicaDaChiave_45 for code 45.
                    stato = FunzioniFattureVendita.RecuperaStatoFattElettronicaDaChiave(DBData, CInt(legame.Codice))
                    If stato.Chiave <= 0 Then Throw New Exception("er_RecuperaStatoFattElettronicaDaChiave_" & legame.Codice)
                    '###### RIGA TESTATA FISSA ###
                    Dim proprieta As New PWKernel.FunzioniDocumentale.DocumentProperty
                    Dim UrlPerDownload As String = ""
                    ' The archived file is reached only through stato.KDoc. When KDoc is zero or
                    ' below, proprieta stays a newly constructed DocumentProperty and
                    ' UrlPerDownload stays empty, so the row gets that object's description and no
                    ' XML button.
                    If stato.KDoc > 0 Then
                        proprieta = FunzioniDocumentale.ProprietaDocumento(DBData, CLng(stato.KDoc))
                        If proprieta.File <> "" Then
                            UrlPerDownload = Me.GeneraUrlFilePdf(DBData, proprieta)
                        End If
                    End If

                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)
                    ' The HTML-encoded document description is the only text in this row; there is
                    ' no number or date for electronic invoices.
                    firstCell.Text = System.Web.HttpUtility.HtmlEncode(proprieta.Descrizione)
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    If UrlPerDownload <> "" Then
                        Dim btnVisDoc As New HtmlControls.HtmlInputButton
                        ' The button uses class ButtonFileXml and an XML title, but the same
                        ' GeneraUrlFilePdf script as the PDF buttons.
                        btnVisDoc.Attributes.Add("class", "ButtonFileXml")
                        If Language.ContainsKey("visualizzaxml") Then
                            btnVisDoc.Attributes.Add("title", Language.Item("visualizzaxml"))
                        Else
                            btnVisDoc.Attributes.Add("title", "Visualizza XML")
                        End If
                        btnVisDoc.Attributes.Add("onclick", UrlPerDownload)
                        firstCell.Controls.Add(btnVisDoc)
                    End If
                    firstRow.Cells.Add(firstCell)


                    ' The third column stays empty: there is no open button for electronic
                    ' invoices.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    If legame.Manuale Then
                        'inserisco la x per eliminare i legami manuali
                        Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                        btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                        Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                        querystring &= "&page=3"
                        querystring &= "&azione=eliminalegadocumentomanuale"
                        ' The electronic invoice state record is the parent and the invoice the
                        ' child in this delete request.
                        querystring &= "&chiavepadre=" & legame.Codice
                        querystring &= "&tipopadre=FATTURAELETTRONICA"
                        'tipo figlio e chiave figlio la strurra documento e la chiave documento
                        querystring &= "&chiavefiglio=" & TestataFatturaVendita.Chiave
                        querystring &= "&tipofiglio=FATTURAVENDITA"
                        GeneraUrl(querystring, True, True, True, True)

                        btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                    End If
                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)
                Next
            End If


            'premi
            Dim ListaLegamiDirettiDaPremi As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legamipass", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "PREMIO")
            If ListaLegamiDirettiDaPremi.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("premi") Then
                    firstCell.Text = Language.Item("premi")
                Else
                    firstCell.Text = "premi"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                'Per i premi devo usare un funzioni premi

                Dim PremiMgr As New PWKernel.FunzioniPremi(Me.Login)
                Dim premio As PWKernel.FunzioniPremi.Premio

                For Each L As PWKernel.FunzioniLegami.Legame In ListaLegamiDirettiDaPremi
                    ' A premio with a key of zero or less throws er_RecuperaPremio followed by the
                    ' link code. That aborts the whole table through the Catch.
                    premio = PremiMgr.RecuperaPremio(DBData, CInt(L.Codice))
                    If premio.Chiave <= 0 Then Throw New Exception("er_RecuperaPremio_" & L.Codice)
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)

                    ' The row text is the object label and the HTML-encoded object, then the
                    ' validity-from and validity-to labels, each followed by its date. Each date
                    ' is shown only when Utility.IsDate accepts it.
                    firstCell.Text = If(Language.ContainsKey("oggetto"), Language.Item("oggetto"), "oggetto")
                    firstCell.Text &= " " & System.Web.HttpUtility.HtmlEncode(premio.Oggetto)
                    firstCell.Text &= " - " & If(Language.ContainsKey("validitada"), Language.Item("validitada"), "validitada")
                    firstCell.Text &= " "
                    If Utility.IsDate(premio.ValiditaDa) Then
                        firstCell.Text &= Date.ParseExact(premio.ValiditaDa, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " " & If(Language.ContainsKey("validitaa"), Language.Item("validitaa"), "validitaa")
                    firstCell.Text &= " "
                    If Utility.IsDate(premio.ValiditaA) Then
                        firstCell.Text &= Date.ParseExact(premio.ValiditaA, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    firstRow.Cells.Add(firstCell)

                    ' Premi use a different layout: the second and third cells stay empty and the
                    ' open button sits in the fourth cell, with no delete button.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstCell.Text = ""
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    Dim btnApriPremio As New HtmlControls.HtmlInputButton
                    btnApriPremio.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("apripremio") Then
                        titolo = Language.Item("apripremio")
                    Else
                        titolo = "apripremio"
                    End If
                    btnApriPremio.Attributes.Add("title", titolo)
                    ' The premio opens on page 2 of GestionePremi with kpremio set to
                    ' premio.Numero, not to the link code or Chiave.
                    btnApriPremio.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestionePremi&page=2&kpremio=" & premio.Numero & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(btnApriPremio)
                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)
                Next
            End If

            'LEGAMI RECLAMI
            Dim ListaReclami As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "RECLAMO")
            ' Complaint links come from dt_legami with target type RECLAMO. They are shown with
            ' number, date, PDF and open buttons.
            If ListaReclami.Count > 0 Then
                'AGGIUNGO LA RIGA TITOLO DELLA TABELLA INTERNA PROVVISORIA
                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                If Language.ContainsKey("reclami") Then
                    firstCell.Text = Language.Item("reclami")
                Else
                    firstCell.Text = "reclami"
                End If

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)
                'AGGIUNGO LE RIGHE SEGUENTE

                Dim reclamo As New PWKernel.FunzioniReclami.Reclamo
                For Each L As PWKernel.FunzioniLegami.Legame In ListaReclami
                    ' The complaint is loaded by the integer form of the link code, and the row is
                    ' built from whatever record comes back.
                    reclamo = GestReclami.RecuperaReclamo(DBData, CInt(L.Codice))
                    '###### RIGA TESTATA FISSA ###
                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)

                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= reclamo.NumeroReclamo
                    firstCell.Text &= " "

                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    If Utility.IsDate(reclamo.DataReclamo) Then
                        firstCell.Text &= Date.ParseExact(reclamo.DataReclamo, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "

                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' An archived complaint gets a PDF button from one document fetched by
                    ' PrelevaDocumentoDaChiaveDoc with type RECL, not from a list. The button
                    ' still needs a file name and a non-empty script.
                    If reclamo.Archiviato Then
                        Dim documento As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBData, reclamo.Chiave, "RECL")
                        If documento.File <> "" Then
                            Dim urlStringa As String = Me.GeneraUrlFilePdf(DBData, documento)
                            If urlStringa <> "" Then
                                Dim btnVisDoc As New HtmlControls.HtmlInputButton
                                btnVisDoc.Attributes.Add("class", "ButtonFilePdf")
                                btnVisDoc.Attributes.Add("title", If(Language.ContainsKey("visualizzapdf"), Language.Item("visualizzapdf"), "Visualizza pdf"))
                                btnVisDoc.Attributes.Add("onclick", urlStringa)
                                firstCell.Controls.Add(btnVisDoc)
                            End If
                        End If
                    End If

                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)

                    Dim btnApriReclamo As New HtmlControls.HtmlInputButton
                    btnApriReclamo.Attributes.Add("class", "ButtonInfo")
                    btnApriReclamo.Attributes.Add("title", If(Language.ContainsKey("aprireclamo"), Language.Item("aprireclamo"), "aprireclamo"))
                    ' The complaint opens on page 2 of GestioneReclami through kreclamo, which is
                    ' the complaint key.
                    btnApriReclamo.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneReclami&page=2&kreclamo=" & reclamo.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(btnApriReclamo)


                    firstRow.Cells.Add(firstCell)
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    ' The fourth cell holds a single space instead of being empty; complaints get
                    ' no delete button.
                    firstCell.Text = " "
                    firstRow.Cells.Add(firstCell)
                    tabDoc.Rows.Add(firstRow)
                Next
            End If

            'AGGIUNGO I LEGAMI DIRETTI VERSO RESCOMM
            Dim ListaLegamiResi As ArrayList = GestLeg.RecuperaLegame(DBData, "dt_legami", TestataFatturaVendita.Chiave, "FATTURAVENDITA", FunzioniLegami.TipiLegami.Entrambi, FunzioniLegami.FiltroLegame.Uguaglianza, "RESOCOMM")
            ' Return links, target type RESOCOMM, with an open button and, for manual links, a
            ' delete button.
            If ListaLegamiResi.Count > 0 Then

                firstRow = New TableRow
                firstRow.CssClass = "BlueTitle"

                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(94)

                ' This title comes from Language.Translate with an empty second argument, while
                ' the other sections test ContainsKey and fall back to the key.
                firstCell.Text = Language.Translate("resicomm", "")

                firstRow.Cells.Add(firstCell)


                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                firstCell = New TableCell
                firstCell.Width = Unit.Percentage(2)
                firstCell.Text = ""
                firstRow.Cells.Add(firstCell)
                tabDoc.Rows.Add(firstRow)

                For Each legame As PWKernel.FunzioniLegami.Legame In ListaLegamiResi
                    ' The return header is loaded through the shared
                    ' FunzioniResiComm.RecuperaTestataReso by integer code.
                    Dim reso As FunzioniResiComm.TestataReso = FunzioniResiComm.RecuperaTestataReso(DBData, CType(legame.Codice, Integer))

                    firstRow = New TableRow
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(94)

                    If Language.ContainsKey("numero") Then
                        firstCell.Text = Language.Item("numero")
                    Else
                        firstCell.Text = "numero"
                    End If
                    firstCell.Text &= " "
                    firstCell.Text &= reso.Numero
                    firstCell.Text &= " "

                    If Language.ContainsKey("data") Then
                        firstCell.Text &= Language.Item("data")
                    Else
                        firstCell.Text &= "data"
                    End If
                    firstCell.Text &= " "
                    If Utility.IsDate(reso.Data) Then
                        firstCell.Text &= Date.ParseExact(reso.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    firstCell.Text &= " "

                    firstRow.Cells.Add(firstCell)

                    ' The second cell stays empty because no archived document is looked up for
                    ' returns.
                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    Dim btnApriReso As New HtmlControls.HtmlInputButton
                    btnApriReso.Attributes.Add("class", "ButtonInfo")
                    Dim titolo As String = ""
                    If Language.ContainsKey("aprireso") Then
                        titolo = Language.Item("aprireso")
                    Else
                        titolo = "aprireso"
                    End If
                    btnApriReso.Attributes.Add("title", titolo)
                    ' The return opens on page 3 of GestioneResiComm through chiavereso, in view
                    ' mode.
                    btnApriReso.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneResiComm&page=3&chiavereso=" & reso.Chiave & "&modalitascheda=visualizza", ""))
                    firstCell.Controls.Add(btnApriReso)
                    firstRow.Cells.Add(firstCell)

                    firstCell = New TableCell
                    firstCell.Width = Unit.Percentage(2)
                    If legame.Manuale Then
                        'inserisco la x per eliminare i legami manuali
                        Dim btnDeleteCodiceRigaOrdine As New HtmlControls.HtmlInputButton
                        btnDeleteCodiceRigaOrdine.Attributes.Add("class", "ButtonDelete")
                        Dim querystring As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
                        querystring &= "&page=3"
                        querystring &= "&azione=eliminalegadocumentomanuale"
                        ' The invoice is the parent and the return the child, the same orientation
                        ' as commesse and linked invoices.
                        querystring &= "&chiavepadre=" & TestataFatturaVendita.Chiave
                        querystring &= "&tipopadre=FATTURAVENDITA"
                        querystring &= "&chiavefiglio=" & legame.Codice
                        querystring &= "&tipofiglio=RESOCOMM"
                        GeneraUrl(querystring, True, True, True, True)
                        btnDeleteCodiceRigaOrdine.Attributes.Add("onclick", "AjaxExecute('" & querystring & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        firstCell.Controls.Add(btnDeleteCodiceRigaOrdine)
                    End If
                    firstRow.Cells.Add(firstCell)

                    tabDoc.Rows.Add(firstRow)
                Next
            End If

            ' The table holds the sections in the fixed order they were built; sections with no
            ' links add no rows.
            Return tabDoc
        Catch ex As Exception
            ' Errors from any lookup, integer conversion, ParseExact or explicit Throw end here.
            ' The exception is logged against Login.Utente and Nothing is returned, so the caller
            ' must check for Nothing before placing the table on the page.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region


End Class
