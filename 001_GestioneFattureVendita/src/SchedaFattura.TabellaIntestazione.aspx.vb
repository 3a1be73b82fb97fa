' Builds the read-only header block shown at the top of the sales-invoice card and adds it to the
' user control. StampaTabella creates a full-width three-row table: the header from
' StampaTabella_Intestazione, the tabs from StampaTabella_Tabs, and the data container from
' StampaTabella_ContainerDati. The header puts an icon cell beside the table built by
' StampaTabella_Intestazione_DatiFattura. That table reads the shared TestataFatturaVendita,
' queries the open ODBC connection and appends conditional warning rows in a fixed order. Each
' method catches its own exceptions and logs them with the current user.
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions

Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

    '----------------------------------------------------------------------------------------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub StampaTabella(ByRef DBData As OdbcConnection, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Each of the three parts goes in its own single-cell row, so the header, tabs and data
        ' container stack vertically at full width. Any exception is logged and swallowed, and if
        ' it happens before the final Add nothing is attached to the control.
        Try
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            'Stampo intestazione
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Percentage(100)
            Cella.Controls.Add(StampaTabella_Intestazione(DBData, ObjCausale))
            ' Only the header cell gets a bottom border, which visually separates it from the tabs
            ' row below.
            Cella.Style.Add("border-bottom", "1px solid #999")
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'Stampo tabs 
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(100)
            ' StampaTabella_Tabs and StampaTabella_ContainerDati are called in this order, after
            ' the header, so the header's database queries run first on the same connection.
            Cella.Controls.Add(StampaTabella_Tabs(DBData))
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            'Stampo contenitore dati
            Riga = New TableRow
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            Cella.Controls.Add(StampaTabella_ContainerDati)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' The table is attached only once all three rows are built, so a failure part-way
            ' leaves the page without a partial header.
            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a one-row table with an 80-pixel icon cell and a data cell, or Nothing when an
    ''' exception is logged, so the caller receives no header control in that case.
    ''' </summary>
    Private Function StampaTabella_Intestazione(ByRef DBData As OdbcConnection, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita) As Table
        Try
            Dim Tabella_DatiFattura As New Table
            Tabella_DatiFattura.CssClass = "WhiteTable"
            Tabella_DatiFattura.Width = Unit.Percentage(100)
            Tabella_DatiFattura.CellPadding = 2
            Tabella_DatiFattura.CellSpacing = 0

            Dim Dati_Riga As New TableRow
            Dim Dati_Cella As New TableCell
            Dim Dati_Div As HtmlControls.HtmlGenericControl

            'Icona
            Dati_Cella.Width = Unit.Pixel(80)
            Dati_Div = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The icon comes only from the CSS classes on an empty DIV, with no image URL in the
            ' markup.
            Dati_Div.Attributes.Add("Class", "IconDiv FattureVendita")
            Dati_Cella.Controls.Add(Dati_Div)
            Dati_Riga.Cells.Add(Dati_Cella)

            'Dati
            Dati_Cella = New TableCell
            ' The data cell holds the full invoice detail table, including every warning row
            ' described below.
            Dati_Cella.Controls.Add(StampaTabella_Intestazione_DatiFattura(DBData, ObjCausale))
            Dati_Riga.Cells.Add(Dati_Cella)

            Tabella_DatiFattura.Rows.Add(Dati_Riga)
            Return Tabella_DatiFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the invoice detail grid: a first row with number and dates, a second row with holder,
    ''' causal and three status buttons, then zero or more full-width warning rows. Every lookup
    ''' uses DBData and TestataFatturaVendita. Any exception, including the ones thrown here on
    ''' failed lookups, is logged and an empty Table is returned in place of the grid.
    ''' </summary>
    Private Function StampaTabella_Intestazione_DatiFattura(ByRef DBData As OdbcConnection, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita) As Table
        Try
            Dim StringaEs As String = ""
            ' Only non-zero coupon values are selected. ExecuteScalar returns the first column of
            ' the first matching row, or Nothing when no invoice row has a coupon, which leaves
            ' Coupon at 0.
            Dim StringaSql As String = "SELECT COUPON FROM dt_fatven_rows WHERE CHIAVEFATTURA=? AND COUPON<>0"
            Dim CMD As New Odbc.OdbcCommand(StringaSql, DBData)
            CMD.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFatturaVendita.Chiave))
            Dim Valore = CMD.ExecuteScalar()
            Dim Coupon As Integer = 0
            If Valore IsNot Nothing AndAlso Valore IsNot DBNull.Value Then
                Coupon = Integer.Parse(Valore)
            End If
            ' A default Coupon object is kept even when no coupon is used, so the coupon warning
            ' row further down can safely test Coupon alone.
            Dim ObjCoupon As New PWKernel.FunzioniCoupon.Coupon
            If Coupon <> 0 Then
                Dim FunzioniCoupon As New PWKernel.FunzioniCoupon(Login)
                ObjCoupon = FunzioniCoupon.RecuperaCoupon(DBData, Coupon)
                ' A negative Chiave from RecuperaCoupon is treated as a failed lookup and aborts
                ' the whole grid through the catch below.
                If ObjCoupon.Chiave < 0 Then
                    Throw New Exception("er_RecuperaCoupon_" & Coupon)
                End If
            End If
            Dim Tabella_DatiFattura As New Table
            Tabella_DatiFattura.Width = Unit.Percentage(100)
            Tabella_DatiFattura.CellPadding = 1
            Tabella_DatiFattura.CellSpacing = 0

            Dim Dati_Riga As New TableRow
            Dim Dati_Cella As New TableCell

            'Numero Fattura
            Dati_Cella.CssClass = "BlueCell"
            ' The three label/value pairs of this first row use widths 8+25, 8+25 and 9+25, which
            ' add up to 100%.
            Dati_Cella.Width = Unit.Percentage(8)
            Dati_Cella.Text += Language.Translate("numerofattura")
            Dati_Riga.Cells.Add(Dati_Cella)

            Dim Valore_Riga As New TableCell
            Valore_Riga.Width = Unit.Percentage(25)
            Valore_Riga.Text = TestataFatturaVendita.NumeroFattura
            Dati_Riga.Cells.Add(Valore_Riga)

            'Data Fattura
            Dati_Cella = New TableCell
            Dati_Cella.CssClass = "BlueCell"
            Dati_Cella.Width = Unit.Percentage(8)
            Dati_Cella.Text = Language.Translate("datafattura")
            Dati_Riga.Cells.Add(Dati_Cella)

            Valore_Riga = New TableCell
            Valore_Riga.Width = Unit.Percentage(25)
            ' Dates are stored as yyyyMMdd strings and shown as dd/MM/yyyy, so "20150321" becomes
            ' "21/03/2015". When Utility.IsDate rejects the value, the cell stays empty and no
            ' parse is attempted.
            If Utility.IsDate(TestataFatturaVendita.DataFattura) = True Then
                Valore_Riga.Text = Date.ParseExact(TestataFatturaVendita.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            Dati_Riga.Cells.Add(Valore_Riga)

            'Data Competenza
            Dati_Cella = New TableCell
            Dati_Cella.CssClass = "BlueCell"
            Dati_Cella.Width = Unit.Percentage(9)
            Dati_Cella.Text = Language.Translate("datacompetenza")
            Dati_Riga.Cells.Add(Dati_Cella)

            Valore_Riga = New TableCell
            Valore_Riga.Width = Unit.Percentage(25)
            If Utility.IsDate(TestataFatturaVendita.DataCompetenza) = True Then
                Valore_Riga.Text = Date.ParseExact(TestataFatturaVendita.DataCompetenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            Dati_Riga.Cells.Add(Valore_Riga)

            Tabella_DatiFattura.Rows.Add(Dati_Riga)

            'Cliente 
            Dati_Riga = New TableRow
            Dati_Cella = New TableCell
            Dati_Cella.CssClass = "BlueCell"
            Dati_Cella.Text = Language.Translate("intestatario")
            Dati_Riga.Cells.Add(Dati_Cella)

            Valore_Riga = New TableCell
            Valore_Riga.CssClass = "LinkCell"
            ' Concatenating with "" turns a Nothing code into an empty string before Trim, so a
            ' missing holder gives an empty cell and no description lookup.
            If (TestataFatturaVendita.IntestatarioOriginale & "").Trim <> "" Then
                Valore_Riga.Text = TestataFatturaVendita.IntestatarioOriginale &
                    " - " & Utility.GetCodeValue(DBData, "an_enti", TestataFatturaVendita.IntestatarioOriginale, "CODICE", "RAGIONE") & ""
            End If
            ' The double-click handler is added even when the holder code is empty, and it opens
            ' the GestioneElementi record view for that code in a new tab.
            Valore_Riga.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & TestataFatturaVendita.IntestatarioOriginale & "&modalitascheda=visualizza"))
            Dati_Riga.Cells.Add(Valore_Riga)

            'Causale
            Dati_Cella = New TableCell
            Dati_Cella.CssClass = "BlueCell"
            Dati_Cella.Text = Language.Translate("causale")
            Dati_Riga.Cells.Add(Dati_Cella)

            Valore_Riga = New TableCell
            ' The cell shows "code - description", with the description read from an_causaliven by
            ' CODICE.
            If (TestataFatturaVendita.Causale & "").Trim <> "" Then
                Valore_Riga.Text += TestataFatturaVendita.Causale & " - " &
                    Utility.GetCodeValue(DBData, "an_causaliven", TestataFatturaVendita.Causale, "CODICE", "DESCRIZIONE") & ""

            End If
            Dati_Riga.Cells.Add(Valore_Riga)


            Dati_Cella = New TableCell
            ' One cell spanning two columns holds the three status buttons: archive, mail and
            ' electronic invoicing.
            Dati_Cella.ColumnSpan = 2

            'icona documento
            Dim Button_Documento As New HtmlControls.HtmlInputButton
            ' Stampato 0 gives a red folder and 1 a green one. Any other value leaves the button
            ' without a class or title.
            Select Case TestataFatturaVendita.Stampato
                Case 0
                    Call Button_Documento.Attributes.Add("class", "ButtonFolderRed")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docnonarchiviato"))
                Case 1
                    Call Button_Documento.Attributes.Add("class", "ButtonFolderGreen")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docarchiviato"))
            End Select
            'apri pannello documentale
            Dim DocumentoFattura As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBData, TestataFatturaVendita.Chiave, "FATTURAVENDITA")
            If DocumentoFattura.Codice > 0 Then
                StringaEs = "app=GestioneDocumentale"
                StringaEs &= "&page=10"
                StringaEs &= "&azione=dettaglidoc"
                StringaEs &= "&codicedoc=" & DocumentoFattura.Codice

                ' StringaEs is passed to GeneraUrl before it is embedded, so the URL that
                ' AjaxExecute posts is whatever StringaEs holds after that call. The target
                ' container comes from the request's container2 value, JavaScript-encoded for the
                ' quoted script argument.
                GeneraUrl(StringaEs, True, False, False, False)
                Call Button_Documento.Attributes.Add("onclick", "AjaxExecute('" & StringaEs & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
            End If

            Call Dati_Cella.Controls.Add(Button_Documento)

            'icona mail
            Button_Documento = New HtmlControls.HtmlInputButton

            ' The flag records the one sending state whose click opens the transit-area page and
            ' not the document details.
            Dim InAreaTransito As Boolean = False
            Select Case TestataFatturaVendita.Inviato
                ' InVersione, Eliminato and Inviato all show the same green "sent" icon. Sending
                ' states not listed in this Select leave the button without a class or title.
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InVersione,
                     PWKernel.FunzioniDocumentale.StatoInvioDocumento.Eliminato,
                     PWKernel.FunzioniDocumentale.StatoInvioDocumento.Inviato
                    Call Button_Documento.Attributes.Add("class", "ButtonMailGreen")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docinviato"))
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InAreaDiTransito
                    Call Button_Documento.Attributes.Add("class", "ButtonMailOrange")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docinareatransito"))
                    InAreaTransito = True
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InCodaDiInvio
                    Call Button_Documento.Attributes.Add("class", "ButtonMailOrange")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docincodadiinvio"))
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InviatoVersione
                    Call Button_Documento.Attributes.Add("class", "ButtonMailOrange")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docinviatoversione"))
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InCodaDiInvioVersione
                    Call Button_Documento.Attributes.Add("class", "ButtonMailOrange")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docincodadiinvioversione"))
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.NonInviabile
                    Call Button_Documento.Attributes.Add("class", "ButtonMailRed")
                    Call Button_Documento.Attributes.Add("title", Language.Translate("docnoninviato"))
            End Select

            ' In the transit area, the click opens GestioneDocumentale page 2 in a new tab. In
            ' every other state it opens the same document-detail request as the folder button,
            ' but only if a document exists.
            If InAreaTransito = True Then
                Call Button_Documento.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDocumentale&page=2"))
            Else
                If DocumentoFattura.Codice > 0 Then
                    StringaEs = "app=GestioneDocumentale"
                    StringaEs &= "&page=10"
                    StringaEs &= "&azione=dettaglidoc"
                    StringaEs &= "&codicedoc=" & DocumentoFattura.Codice

                    GeneraUrl(StringaEs, True, False, False, False)
                    Call Button_Documento.Attributes.Add("onclick", "AjaxExecute('" & StringaEs & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                End If

            End If
            Call Dati_Cella.Controls.Add(Button_Documento)

            'icona stato fatturazione elettronica   
            Button_Documento = New HtmlControls.HtmlInputButton
            ' Maps the electronic-invoice state to an icon class and a translated title. A state
            ' not listed here leaves the button with neither.
            Select Case TestataFatturaVendita.StatoFattElettronica
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Nessuno
                    Button_Documento.Attributes.Add("class", "ButtonFEBlack")
                    Button_Documento.Attributes.Add("title", Language.Translate("nessuno"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.InCoda
                    Button_Documento.Attributes.Add("class", "ButtonNext")
                    Button_Documento.Attributes.Add("title", Language.Translate("incoda"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.MandataASdi_DaInviare ' equivale a inviata a sdi 
                    Button_Documento.Attributes.Add("class", "ButtonFEPink")
                    Button_Documento.Attributes.Add("title", Language.Translate("intransitoversosdi"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Inviata
                    Button_Documento.Attributes.Add("class", "ButtonFECyan")
                    Button_Documento.Attributes.Add("title", Language.Translate("inviato"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.InviataASdi_Confermato ' in realtà è state confermate le fatture elettroniche compresa consegnata
                    Button_Documento.Attributes.Add("class", "ButtonFEBlue")
                    Button_Documento.Attributes.Add("title", Language.Translate("inviatosdi"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Anomalia
                    Button_Documento.Attributes.Add("class", "ButtonFEOrange")
                    Button_Documento.Attributes.Add("title", Language.Translate("anomalia"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Scartata
                    Button_Documento.Attributes.Add("class", "ButtonFERed")
                    Button_Documento.Attributes.Add("title", Language.Translate("scartata"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Confermata
                    Button_Documento.Attributes.Add("class", "ButtonFEGreen")
                    Button_Documento.Attributes.Add("title", Language.Translate("confermata"))
                Case PWKernel.FunzioniFattureVendita.StatoFattVend_FattElettr.Esclusa
                    Button_Documento.Attributes.Add("class", "ButtonFEGray")
                    Button_Documento.Attributes.Add("title", Language.Translate("esclusa"))
            End Select
            Call Dati_Cella.Controls.Add(Button_Documento)

            ' The second row now holds holder label and value, causal label and value, and the
            ' two-column button cell.
            Dati_Riga.Cells.Add(Dati_Cella)
            Tabella_DatiFattura.Rows.Add(Dati_Riga)


            'Aggiunta 13/07/2014 aggiunto avviso elemento bloccato del cliente della fattura
            Dim ParamFin = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, TestataFatturaVendita.IntestatarioOriginale)
            If ParamFin.Codice > 0 Then
                ' A non-zero BlkOffVen adds a red warning row: an empty first cell, then the
                ' message spanning 7 columns.
                If ParamFin.BlkOffVen <> 0 Then
                    Dati_Riga = New TableRow
                    Dati_Cella = New TableCell
                    Dati_Cella.Text = ""
                    Dati_Riga.Cells.Add(Dati_Cella)

                    Dati_Cella = New TableCell
                    Dati_Cella.CssClass = "RedCell"
                    Dati_Cella.HorizontalAlign = HorizontalAlign.Left
                    Dati_Cella.ColumnSpan = 7
                    Dati_Cella.Text = Language.Translate("avvisoelemento")

                    Dati_Riga.Cells.Add(Dati_Cella)

                    Tabella_DatiFattura.Rows.Add(Dati_Riga)
                End If
            End If
            ' Coupon is non-zero only if a coupon row was found and its lookup succeeded.
            ' Otherwise an exception would already have been thrown above.
            If Coupon <> 0 Then
                Dati_Riga = New TableRow

                Dati_Cella = New TableCell
                Dati_Cella.CssClass = "GreenCell"
                Dati_Cella.ColumnSpan = 8
                ' The issuer's company name is read from an_enti using the coupon's
                ' CodiceElemento.
                Dati_Cella.Text = "Utilizzato il coupon  numero : " & ObjCoupon.CodiceCoupon & " emesso da " & Utility.GetCodeValue(DBData, "an_enti", ObjCoupon.CodiceElemento, "CODICE", "RAGIONE")
                Dati_Riga.Cells.Add(Dati_Cella)

                Tabella_DatiFattura.Rows.Add(Dati_Riga)

            End If
            ' Looks up the exemption declarations available for the billing customer, matched
            ' against the invoice date, company-currency total and causal for a sales-type causal.
            Dim ArrayDA = FunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBData, TestataFatturaVendita.ClienteFatturazione,
                                                                                     TestataFatturaVendita.DataFattura,
                                                                                     TestataFatturaVendita.TotaleValAzienda,
                                                                                     TestataFatturaVendita.Causale,
                                                                                     PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)
            If ArrayDA IsNot Nothing AndAlso ArrayDA IsNot DBNull.Value AndAlso ArrayDA.Count > 0 Then
                ' The warning appears only when declarations exist and the invoice has no
                ' exemption set, that is, EsenzioneIva is 0 or negative.
                If TestataFatturaVendita.EsenzioneIva <= 0 Then
                    Dati_Riga = New TableRow

                    Dati_Cella = New TableCell
                    Dati_Cella.CssClass = "RedCell"
                    Dati_Cella.ColumnSpan = 8
                    Dati_Cella.Text = Language.Translate("esenzionedisponibile")


                    ' In edit mode the warning is clickable and posts the applicaesenzione action
                    ' to page 3 of the current app. In other modes it is plain text.
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                        StringaEs = "app=" & Request("app")
                        StringaEs &= "&page=3"
                        StringaEs &= "&azione=applicaesenzione"

                        GeneraUrl(StringaEs, True, True, True, True)
                        Call Dati_Cella.Attributes.Add("onclick", "AjaxExecute('" & StringaEs & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                    End If
                    Dati_Riga.Cells.Add(Dati_Cella)

                    Tabella_DatiFattura.Rows.Add(Dati_Riga)

                End If
            End If
            ' The stamp-duty warning needs three things: an exemption or a virtual-stamp VAT line
            ' in the invoice, a total above ImportoFatturaMinBollo, and BolloVirtuale not already
            ' set. For example, with an exemption, a threshold of 77.47 and a total of 100, the
            ' row appears unless the stamp is already applied. With a total of exactly the
            ' threshold, it does not.
            If (TestataFatturaVendita.EsenzioneIva > 0 OrElse FunzioniFattureVendita.VerificaPresenzaIvaBolloVirtInFatt(DBData, TestataFatturaVendita.Chiave) = TelnoVan.TelnoVan.stResult.Presente) AndAlso
                    TestataFatturaVendita.TotaleValAzienda > ImportoFatturaMinBollo AndAlso TestataFatturaVendita.BolloVirtuale = False Then
                Dati_Riga = New TableRow

                Dati_Cella = New TableCell
                Dati_Cella.CssClass = "RedCell"
                Dati_Cella.ColumnSpan = 8
                Dati_Cella.Text = Language.Translate("bolloapplicabile")


                ' As with the exemption row, only edit mode makes the warning clickable, here
                ' posting the applicabollo action.
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                    StringaEs = "app=" & Request("app")
                    StringaEs &= "&page=3"
                    StringaEs &= "&azione=applicabollo"

                    GeneraUrl(StringaEs, True, True, True, True)
                    Call Dati_Cella.Attributes.Add("onclick", "AjaxExecute('" & StringaEs & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                End If
                Dati_Riga.Cells.Add(Dati_Cella)

                Tabella_DatiFattura.Rows.Add(Dati_Riga)
            End If

            '21/10/2015 aggiunto controllo presenza fatture acconto posso collegare (FATT ACCONTO COLLEGABILI ALLE SUCCESSIVE FATT DI VENDITA)
            If ObjCausale.TipoCausale <> 6 Then ' i buoni ordine non possono collegare le fatture acconto
                ' Nothing from RecuperaFattAccontoCollegataOrdine is treated as a failure and
                ' aborts the grid. An empty list means no advance invoice is linked yet.
                Dim FattureAccontoCollegate = FunzioniFattureVendita.RecuperaFattAccontoCollegataOrdine(DBData, TestataFatturaVendita)
                If FattureAccontoCollegate Is Nothing Then Throw New Exception("er_RecuperaFattAccontoCollegataOrdine_" & TestataFatturaVendita.Chiave)
                If FattureAccontoCollegate.Count > 0 Then
                    Dim NumeriFattAccontoCollegati As String = ""
                    For Each FattAcconto In FattureAccontoCollegate
                        NumeriFattAccontoCollegati &= FattAcconto.NumeroFattura & ", "
                    Next
                    ' The loop leaves a trailing ", ". Trim removes the space and TrimEnd removes
                    ' the comma, so invoices 12 and 15 give "12, 15".
                    NumeriFattAccontoCollegati = NumeriFattAccontoCollegati.Trim.TrimEnd(","c)
                    Dati_Riga = New TableRow

                    Dati_Cella = New TableCell
                    Dati_Cella.CssClass = "RedCell"
                    Dati_Cella.ColumnSpan = 8
                    ' The [%NUMERIACCONTI%] placeholder in the translated text is replaced with
                    ' the list of linked advance-invoice numbers.
                    Dati_Cella.Text = Language.Translate("presenzafattaccontocoolegateordine").Replace("[%NUMERIACCONTI%]", NumeriFattAccontoCollegati)
                    Dati_Riga.Cells.Add(Dati_Cella)

                    Tabella_DatiFattura.Rows.Add(Dati_Riga)
                Else
                    'reperimento fatture acconto non collegate si puo richiamare con la TRANSACTION a null perche non esegue inserimento
                    If FunzioniFattureVendita.VerificaPresenzaFattAccontoCollegabili(DBData, , TestataFatturaVendita) = TelnoVan.TelnoVan.stResult.Presente Then
                        Dati_Riga = New TableRow
                        Dati_Cella = New TableCell
                        Dati_Cella.CssClass = "RedCell"
                        Dati_Cella.ColumnSpan = 8
                        Dati_Cella.Text = Language.Translate("presenzafattacconto")
                        Dati_Riga.Cells.Add(Dati_Cella)

                        Tabella_DatiFattura.Rows.Add(Dati_Riga)
                    End If
                End If
            End If

            ' The credit check runs only when financial parameters were found for the holder.
            If ParamFin.Codice > 0 Then
                Dim TipoBlk = FunzioniPegasoWeb.RecuperaBlkDaControllareDaSoggettoFunzione(PWKernel.FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione.VenditaIT, ParamFin)
                'Modifica 03/08/2016 aggiunto controllo nuovo blocco mov per singola fattura
                If TipoBlk = TelnoVan.TelnoVan.TipoBloccoMov.Null Then Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione.VenditaIT & "_CodEle_" & TestataFatturaVendita.IntestatarioOriginale)
                ' A credit check applies only with a positive franchise, and it is skipped when
                ' the block type is AttesaDocumento.
                If ParamFin.ValFranchigia > 0 AndAlso TipoBlk <> TelnoVan.TelnoVan.TipoBloccoMov.AttesaDocumento Then 'aggiunto 26/11/2014 controllo valore franchigia
                    Dim FidoSpeso As TelnoVan.TelnoVan.TipoBloccoMov = 0
                    ' CalcolaTipiDocFidoTempoReale supplies the document-type list that is
                    ' inserted as text into the IN clause. Only ELEMENTO is bound as a parameter.
                    Dim TipoDoc = FunzioniElementi.CalcolaTipiDocFidoTempoReale(DBData, PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione.VenditaIT, FidoSpeso)
                    Dim FidoClienteEsposto As Decimal = 0
                    Dim StringaSqlFido = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & TipoDoc & ")"
                    Dim CMDFido As New Odbc.OdbcCommand(StringaSqlFido, DBData)
                    CMDFido.Parameters.AddWithValue("@ELEMENTO", (TestataFatturaVendita.IntestatarioOriginale & "").Trim)
                    Dim ValoreFido = CMDFido.ExecuteScalar
                    ' SUM gives DBNull when no row matches, and then the exposure stays 0.
                    If ValoreFido IsNot DBNull.Value AndAlso ValoreFido IsNot Nothing Then
                        FidoClienteEsposto = Decimal.Parse(ValoreFido)
                    End If
                    ' The warning is shown only when exposure strictly exceeds the franchise. With
                    ' a franchise of 5000, an exposure of 6200 shows it and an exposure of exactly
                    ' 5000 does not.
                    If FidoClienteEsposto > ParamFin.ValFranchigia Then
                        Dati_Riga = New TableRow
                        Dati_Cella = New TableCell
                        Dati_Cella.ColumnSpan = 8
                        Dati_Cella.CssClass = "RedCell"
                        Dati_Cella.Text = Language.Translate("at_clientefuorifido")
                        Dati_Riga.Cells.Add(Dati_Cella)
                        Tabella_DatiFattura.Rows.Add(Dati_Riga)
                    End If
                End If
            End If
            ' Unlike the exemption and stamp rows, this row is clickable in every mode, and it
            ' posts the visualizzacontabilitaanalitica action to page 3.
            If TestataFatturaVendita.EseguitoSuddCoan = True Then
                Dati_Riga = New TableRow
                Dati_Cella = New TableCell
                Dati_Cella.ColumnSpan = 8
                Dati_Cella.CssClass = "RedCell"
                Dati_Cella.Text = Language.Translate("at_eseguitosuddcoan")

                StringaEs = "app=" & Request("app")
                StringaEs &= "&page=3"
                StringaEs &= "&azione=visualizzacontabilitaanalitica"

                GeneraUrl(StringaEs, True, True, True, True)
                Call Dati_Cella.Attributes.Add("onclick", "AjaxExecute('" & StringaEs & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")

                Dati_Riga.Cells.Add(Dati_Cella)
                Tabella_DatiFattura.Rows.Add(Dati_Riga)
            End If
            ' The warning rows above are appended in a fixed order: blocked customer, coupon,
            ' exemption, stamp duty, advance invoices, credit, analytic accounting.
            Return Tabella_DatiFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the caller gets an empty Table, not Nothing, so the header still has a
            ' valid control to place in its cell.
            Return New Table
        End Try

    End Function

End Class
