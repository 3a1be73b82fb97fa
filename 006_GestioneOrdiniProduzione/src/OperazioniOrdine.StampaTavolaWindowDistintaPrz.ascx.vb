' Builds a popup window for choosing label formats and printers for a comma-separated list of
' production orders, and queues drawing labels for printing. GeneraWindowStampaDistintaPrz reads
' the orders from the keyordini request value and collects their label configurations into format
' and printer choices. It then assembles the window from a header with two filter dropdowns, a
' two-row column header and a scrolling body. Changing either dropdown posts the same action back
' with findformato and findstampante appended, so the window is rebuilt with those filters.
' StampaTavola reads posted fields keyed by order, configuration and row number, and inserts one
' print document per label inside a single transaction.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Stampa"

    ''' <summary>
    ''' Uses two connections to the same database. DbData carries the one transaction that wraps
    ''' every print-queue insert, and DbDataMO serves the reads outside it. Any exception, for any
    ''' order, rolls back the whole batch, so no order is left with only part of its labels queued.
    ''' The exception text, such as "er_RecuperaRigaOrdineProduzione_12", is then passed to
    ''' VaiRicercaOrdine.
    ''' </summary>
    Private Sub StampaTavola()
        Dim DbData As New Odbc.OdbcConnection
        Dim Transact As Odbc.OdbcTransaction = Nothing
        Dim DbDataMO As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Transact = DbData.BeginTransaction()

            DbDataMO.ConnectionString = Login.DBAziendaString
            DbDataMO.Open()

            Dim Qta As Decimal = 0
            Dim NumEtich As Integer = 0


            Dim Array As ArrayList = Nothing
            Dim ObjOrdPrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = Nothing

            Dim VediPalletizzato As Boolean = False
            Dim ArrayKeyCfg As New ArrayList

            Dim ObjDocDisegno As New PWKernel.FunzioniDocumentale.DocumentProperty

            ' Empty entries and the literal "null" are skipped below, so "12,,null,15" processes
            ' orders 12 and 15. A non-numeric entry makes CInt throw and aborts the batch.
            Dim ArrayOrdini() As String = If(Request("keyordini"), "").Trim.Split(",")
            Dim Ordine As String
            For Each Ordine In ArrayOrdini
                ' Reset for each order, so the selections and drawing of the previous order never
                ' carry over into this one.
                ArrayKeyCfg = New ArrayList
                ObjDocDisegno = New PWKernel.FunzioniDocumentale.DocumentProperty
                If If(Ordine, "").Trim <> "" AndAlso If(Ordine, "").Trim <> "null" Then
                    ObjOrdPrz = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DbDataMO, CInt(Ordine), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    ' A key of zero or less means the order row was not found. Throwing here also
                    ' undoes anything already queued for earlier orders.
                    If ObjOrdPrz.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Ordine)
                    Else
                        ' Runs only when the parameter is set and non-blank. Exit For keeps only
                        ' the first attachment of that document type. With no parameter or no
                        ' attachment, ObjDocDisegno stays the fresh instance, and the order queues
                        ' nothing unless its Codice is positive.
                        If ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso If(ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO"), "").Trim <> "" Then
                            Dim ArrayDocDisegno As ArrayList = FunzioniProdotti.RecuperaAllegati(DbDataMO, If(ObjOrdPrz.CodiceProdotto, "").Trim, ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO"), Nothing)
                            Dim ObjAllegato As PWKernel.FunzioniProdotti.AllegatoProdotto
                            For Each ObjAllegato In ArrayDocDisegno
                                ObjDocDisegno = FunzioniDocumentale.ProprietaDocumento(DbDataMO, ObjAllegato.CodiceDocumento)
                                Exit For
                            Next
                        End If
                    End If
                    If ObjDocDisegno.Codice > 0 Then
                        ' Reads label configurations for this product and user, narrowed by the
                        ' format and printer currently chosen in the window's dropdowns.
                        Array = FunzioniStampe.RecuperaConfigurazioni(DbDataMO, PWKernel.FunzioniStampe.Tipologia.Etichetta, "", If(ObjOrdPrz.CodiceProdotto, "").Trim, 0, "", Login.Utente, If(Request("findformato"), "").Trim, If(Request("findstampante"), "").Trim)
                        If Array IsNot Nothing AndAlso Array IsNot System.DBNull.Value AndAlso Array.Count > 0 Then
                            ' This first pass only decides which configurations are selected. A
                            ' configuration qualifies when stampa_{order}_{config} parses as True
                            ' and at least one of its rows has a positive quantity and a non-blank
                            ' printer. Example: for order 7 and config 3, with numetichtostamp_7_3
                            ' = 2, row 1 has quantity 0 and row 2 has quantity 4 and a printer, so
                            ' config 3 is selected.
                            For Each ObjCfg As PWKernel.FunzioniStampe.ConfigurazioneStampa In Array
                                ' The count field is required for every returned configuration.
                                ' Integer.Parse on an empty string throws, which rolls back the
                                ' batch.
                                Dim NumTipoEtich As Integer = Integer.Parse(If(Request("numetichtostamp_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave), "").Trim)
                                For NumTipoEtichCorr As Integer = 1 To NumTipoEtich
                                    Qta = 0
                                    If If(Request("qtaetich_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr), "").Trim <> "" Then
                                        ' Uses Integer.Parse, so a fractional quantity such as
                                        ' "2.5" throws even though Qta is a Decimal.
                                        Qta = Integer.Parse(Request("qtaetich_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr))
                                    End If
                                    If Qta > 0 Then
                                        If If(Request("stampante_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr), "").Trim <> "" Then
                                            ' Boolean.Parse accepts only "True" or "False", in any
                                            ' letter case. Any other value, such as "on", throws.
                                            If If(Request("stampa_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave), "").Trim <> "" AndAlso Boolean.Parse(If(Request("stampa_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave), "").Trim) = True Then
                                                ' Several rows of the same configuration can
                                                ' qualify, so the key is stored once.
                                                If Not ArrayKeyCfg.Contains(ObjCfg.Chiave) Then
                                                    ArrayKeyCfg.Add(ObjCfg.Chiave)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If

                        If ArrayKeyCfg.Count > 0 Then
                            'aggiorna documenti da stampare
                            If Array IsNot Nothing AndAlso Array IsNot System.DBNull.Value AndAlso Array.Count > 0 Then
                                ' The second pass does the queuing. It handles only the
                                ' configurations selected above whose AutoStampa is one of the
                                ' three listed modes. A selected configuration in any other mode
                                ' queues nothing.
                                For Each ObjCfg As PWKernel.FunzioniStampe.ConfigurazioneStampa In Array
                                    If ArrayKeyCfg.Contains(ObjCfg.Chiave) Then
                                        If ObjCfg.AutoStampa = PWKernel.FunzioniStampe.EnumAutoStampa.StampaSempre OrElse ObjCfg.AutoStampa = PWKernel.FunzioniStampe.EnumAutoStampa.StampatoNessunaEtich _
                                           OrElse ObjCfg.AutoStampa = PWKernel.FunzioniStampe.EnumAutoStampa.StampaSempreSuStesso Then
                                            ' Rows are not filtered by printer here. Every row of
                                            ' a selected configuration queues its own quantity to
                                            ' whatever its stampante field holds.
                                            Dim NumTipoEtich As Integer = Integer.Parse(If(Request("numetichtostamp_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave), "").Trim)
                                            For NumTipoEtichCorr As Integer = 1 To NumTipoEtich
                                                ' A blank quantity is ignored, as in the first
                                                ' pass. A quantity of 0
                                                ' queues nothing.
                                                Dim QtaNumEtich As Integer = 0
                                                If If(Request("qtaetich_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr), "").Trim <> "" Then
                                                    QtaNumEtich = Integer.Parse(If(Request("qtaetich_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr), "").Trim)
                                                End If
                                                ' Makes one insert per label, each with quantity 1.
                                                ' A row quantity of 3 gives three print documents
                                                ' for the same drawing, each carrying the
                                                ' configuration key, its print queue and its
                                                ' increment flag. A False return throws and undoes
                                                ' the batch.
                                                For NumQtaEtichCorr As Integer = 1 To QtaNumEtich
                                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(DbData, Transact, "", If(Request("stampante_" & ObjOrdPrz.Chiave & "_" & ObjCfg.Chiave & "_" & NumTipoEtichCorr), "").Trim, "", ObjDocDisegno.Codice, PWKernel.FunzioniStampe.Tipologia.Etichetta, 1, 0, ObjCfg.Chiave, 0, 0, ObjCfg.CodaStampa, ObjCfg.IncrementaEtich, "") Then
                                                        Throw New Exception("er_InserisciDocumentoDaStampare_TavolaOrdine_" & Ordine)
                                                    End If
                                                Next
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Else
                    Continue For
                End If
            Next

            ' Commits only after every order has been processed, so all inserts become visible
            ' together.
            Transact.Commit()
            DbData.Close()
            DbDataMO.Close()

            ' With azionenext set, an injected script re-posts that action for the same order list
            ' into container2. Otherwise control returns to the order search with an empty
            ' message.
            If If(Request("azionenext"), "").Trim <> "" Then
                'torna alla modale precedente, con web window aperta
                Dim sc As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim Url As String = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=" & Request("azionenext")
                Url &= "&keyordini=" & Request("keyordini")
                GeneraUrl(Url, True, True, False)
                sc.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                Me.Controls.Add(sc)
            Else
                VaiRicercaOrdine("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transact is still Nothing only when the failure happened before BeginTransaction,
            ' for example while opening the connection.
            If Transact IsNot Nothing Then
                Transact.Rollback()
            End If
            VaiRicercaOrdine(ex.Message)
        Finally
            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If
            If DbDataMO.State <> ConnectionState.Closed Then
                DbDataMO.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Assembles the label window. The order loop collects the distinct formats, the printer name
    ''' map, the pallet flag and the orders that were found. These feed the header, the column
    ''' header and the body builders. Errors are only logged, so controls added before a failure
    ''' stay on the page.
    ''' </summary>
    Private Sub GeneraWindowStampaDistintaPrz()
        Dim DbData As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            ' "windowprintdis" is the same id the dropdown handlers and OnCloseWindow refer to.
            Dim WebWindow As New WebWindow.WebWindow(Login, "windowprintdis", True, Request("container2"))
            WebWindow.Width = 900
            WebWindow.Height = 500
            If Language.ContainsKey("etichette") Then
                WebWindow.Title = Language.Item("etichette")
            Else
                WebWindow.Title = "etichette"
            End If

            Dim ObjVersam As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = Nothing
            Dim ObjOrdinePrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = Nothing
            Dim ObjoFaseCommessa As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = Nothing
            Dim ArrayFormati As New ArrayList
            Dim HashStampanti As New Hashtable
            Dim Array As ArrayList = Nothing

            Dim TrovatoUtilizzaPalletID As Boolean = False
            Dim ArrayOrdPrz As New ArrayList

            If If(Request("keyordini"), "").Trim <> "" Then
                Dim ArrayOrdini() As String = If(Request("keyordini"), "").Trim.Split(",")
                Dim Ordine As String
                For Each Ordine In ArrayOrdini
                    If If(Ordine, "").Trim <> "" AndAlso If(Ordine, "").Trim <> "null" Then
                        ObjOrdinePrz = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DbData, CInt(Ordine), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If ObjOrdinePrz.Chiave > 0 Then
                            ' Reads EtichettaVersamento configurations with empty format and
                            ' printer filters, so the dropdowns always list every choice, whatever
                            ' the current selection.
                            Array = FunzioniStampe.RecuperaConfigurazioni(DbData, PWKernel.FunzioniStampe.Tipologia.EtichettaVersamento, "", ObjOrdinePrz.CodiceProdotto, 0, "", Login.Utente, "", "")
                            If Array IsNot Nothing AndAlso Array.Count > 0 Then
                                For Each Cfg As PWKernel.FunzioniStampe.ConfigurazioneStampa In Array
                                    ' Becomes True if any configuration of any order uses the
                                    ' pallet ID, and is then passed to the column header builder.
                                    If Cfg.UtilizzaPalletID Then
                                        TrovatoUtilizzaPalletID = True
                                    End If
                                    If Not ArrayFormati.Contains(If(Cfg.Formato, "").Trim) Then
                                        ArrayFormati.Add(If(Cfg.Formato, "").Trim)
                                    End If
                                    ' Builds the printer map. The key is the configured printer
                                    ' name. The value is the name RecuperaStampanteOri returns for
                                    ' this user, or the configured name itself when that lookup is
                                    ' blank. Example: "P1" resolving to "" maps P1 to P1.
                                    If Not HashStampanti.ContainsKey(If(Cfg.Stampante, "").Trim) Then
                                        Dim Stamp As String = FunzioniStampe.RecuperaStampanteOri(DbData, Login.Utente, If(Cfg.Stampante, "").Trim)
                                        If If(Stamp, "").Trim = "" Then
                                            HashStampanti.Add(If(Cfg.Stampante, "").Trim, If(Cfg.Stampante, "").Trim)
                                        Else
                                            HashStampanti.Add(If(Cfg.Stampante, "").Trim, If(Stamp, "").Trim)
                                        End If
                                    End If
                                Next
                            End If
                            ' Every order that was found is kept, even one with no configurations,
                            ' so it still reaches the body builder.
                            ArrayOrdPrz.Add(ObjOrdinePrz)
                        End If
                    Else
                        Continue For
                    End If
                Next
            End If

            Dim Url As String = ""
            Url = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            ' Uses the current azione, so a dropdown change rebuilds this same window instead of
            ' moving to another action.
            Url &= "&azione=" & Request("azione")
            Url &= "&keyordini=" & Request("keyordini")
            ' The query goes as it is into the handlers' quoted literals, where its GeneraUrl
            ' fragments and the dropdowns' ones appended after run.
            GeneraUrl(Url, True, True, False)

            ' ObjOrdinePrz is the last order read in the loop, or Nothing. Url is passed ByRef and
            ' comes back with the findformato and findstampante fragments appended. That longer
            ' Url is what _Dati receives.
            GeneraWindowStampaDistintaPrz_Intestazione(DbData, ObjOrdinePrz, Url, ArrayFormati, HashStampanti)

            ' The scroll table is tied to the window through WebWindow.ID.
            Dim Scroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, WebWindow.ID, 360, True, 650, True, True)
            Me.Controls.Add(Scroll)
            Scroll.Header = GeneraWindowStampaDistintaPrz_HeaderRow(TrovatoUtilizzaPalletID)
            Scroll.Body = GeneraWindowStampaDistintaPrz_Dati(DbData, Url, ArrayOrdPrz)

            ' Closing the window switches off the same action and function key lists that the
            ' dropdown handlers switch off before reloading.
            WebWindow.OnCloseWindow = "DeActivateActionKeyList('windowprintdis');DeActivateFunctionKeyList('toolwindowprintdis');  "
            Me.Controls.Add(WebWindow)

            Dim Action As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is routed to the control whose id is ClientID followed by "_ButtonCerca".
            Action.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim key As New ControlliGrafici.KeyboardManager(Login, Action, "etichette")
            Me.Controls.Add(key)

            'elenco throbber
            Dim objContainer As New HtmlControls.HtmlGenericControl("DIV")
            ' Adds two empty DIVs, Container4 and Container5, next to the window.
            objContainer.ID = "Container4"
            Me.Controls.Add(objContainer)
            objContainer = New HtmlControls.HtmlGenericControl("DIV")
            objContainer.ID = "Container5"
            Me.Controls.Add(objContainer)

            DbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table: an icon cell, a blank blue spacer, and a nested table holding the
    ''' format and printer dropdowns. The table is added straight to Me.Controls. On error it is
    ''' logged and nothing is added.
    ''' </summary>
    Private Sub GeneraWindowStampaDistintaPrz_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByVal ObjOrdPrz As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByRef Url As String, ArrayFormati As ArrayList, HashStampanti As Hashtable)
        Try
            Dim Span As Label = Nothing
            Dim Drop As DropDownList = Nothing
            Dim Htm As String = ""
            Dim TableData As New Table
            TableData.CssClass = "WhiteTable"
            TableData.Width = Unit.Percentage(100)
            TableData.CellPadding = 5
            TableData.CellSpacing = 0

            Dim RowData As New TableRow
            Dim CellData As New TableCell
            CellData.Width = Unit.Percentage(10)
            Dim div As New HtmlControls.HtmlGenericControl("DIV")
            div.Attributes.Add("Class", "IconDiv Barcode")
            CellData.Controls.Add(div)
            RowData.Cells.Add(CellData)

            CellData = New TableCell
            CellData.CssClass = "BlueCell"
            CellData.Width = Unit.Percentage(40)
            CellData.Text = " "
            RowData.Cells.Add(CellData)

            CellData = New TableCell
            Dim Tbl As New Table
            Tbl.CssClass = "WhiteTable"
            Tbl.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Percentage(40)
            Span = New Label
            Span.CssClass = "BlueCell"
            If Language.ContainsKey("formato") Then
                Span.Text = Language.Item("formato")
            Else
                Span.Text = "formato"
            End If
            Cella.Controls.Add(Span)
            Drop = New DropDownList
            Drop.ID = "DropFormato"
            Drop.CssClass = "InputWhite"
            Drop.Width = Unit.Percentage(67)
            ' The blank first item means no filter. While it is selected, findformato posts as "",
            ' and StampaTavola passes "" to RecuperaConfigurazioni.
            Drop.Items.Add(New ListItem("", ""))
            For Each F As String In ArrayFormati
                Drop.Items.Add(New ListItem(F, F))
            Next
            If If(Request("findformato"), "").Trim <> "" Then
                ' Setting SelectedValue to a value that is not among the items throws. The Catch
                ' then logs it, and the header table is not added.
                Drop.SelectedValue = If(Request("findformato"), "").Trim
            End If
            ' The fragment closes the JavaScript string literal, appends the dropdown's current
            ' value through encodeURIComponent, and reopens the literal. Because Url is changed in
            ' place, this format handler sends only findformato.
            Url &= "&findformato='+ encodeURIComponent($('" & Me.ClientID & "_DropFormato').value) +'"
            Drop.Attributes.Add("onchange", "DeActivateActionKeyList('windowprintdis');DeActivateFunctionKeyList('toolwindowprintdis');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprintdis');")
            Cella.Controls.Add(Drop)
            Riga.Cells.Add(Cella)
            Tbl.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(40)
            Span = New Label
            Span.CssClass = "BlueCell"
            If Language.ContainsKey("stampante") Then
                Span.Text = Language.Item("stampante")
            Else
                Span.Text = "stampante"
            End If
            Cella.Controls.Add(Span)
            Drop = New DropDownList
            Drop.ID = "DropStampante"
            Drop.CssClass = "InputWhite"
            Drop.Width = Unit.Percentage(63)
            Drop.Items.Add(New ListItem("", ""))
            For Each tmp As DictionaryEntry In HashStampanti
                ' The option text is the configured name and the value is the resolved printer, so
                ' findstampante carries the resolved name. Hashtable enumeration order is not
                ' defined, so the order of the options can vary.
                Drop.Items.Add(New ListItem(tmp.Key, tmp.Value))
            Next
            If If(Request("findstampante"), "").Trim <> "" Then
                Drop.SelectedValue = If(Request("findstampante"), "").Trim
            End If
            ' This is appended after the format fragment, so the printer handler posts both
            ' current selections, e.g. "&findformato=A4&findstampante=P1".
            Url &= "&findstampante='+ encodeURIComponent($('" & Me.ClientID & "_DropStampante').value) +'"
            Drop.Attributes.Add("onchange", "DeActivateActionKeyList('windowprintdis');DeActivateFunctionKeyList('toolwindowprintdis');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprintdis');")
            Cella.Controls.Add(Drop)
            Riga.Cells.Add(Cella)
            Tbl.Rows.Add(Riga)

            CellData.Controls.Add(Tbl)
            RowData.Cells.Add(CellData)
            TableData.Rows.Add(RowData)
            Me.Controls.Add(TableData)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds two header rows over eight columns whose widths add up to 100%:
    ''' 15+20+18+20+10+13+2+2. The first row holds the localized captions, and the second row is
    ''' blank except for the print column. On error it logs and returns Nothing, which then becomes
    ''' Scroll.Header.
    ''' </summary>
    Private Function GeneraWindowStampaDistintaPrz_HeaderRow(ByVal TrovatoUtilizzaPalletID As Boolean) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            Dim Cella As TableHeaderCell = Nothing

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("ordine") Then
                Cella.Text = Language.Item("ordine")
            Else
                Cella.Text = "ordine"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("prodotto") Then
                Cella.Text = Language.Item("prodotto")
            Else
                Cella.Text = "prodotto"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(18)
            If Language.ContainsKey("formato") Then
                Cella.Text = Language.Item("formato")
            Else
                Cella.Text = "formato"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("stampante") Then
                Cella.Text = Language.Item("stampante")
            Else
                Cella.Text = "stampante"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("stampa") Then
                Cella.Text = Language.Item("stampa")
            Else
                Cella.Text = "stampa"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(13)
            If Language.ContainsKey("netichette") Then
                Cella.Text = Language.Item("netichette")
            Else
                Cella.Text = "netichette"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(15)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(18)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            Dim Bottone As New HtmlControls.HtmlInputButton
            ' These two buttons call CheckboxSelection with True or False on the element whose id
            ' is ClientID followed by "_TableEtich", to tick or clear every checkbox at once.
            Bottone.Attributes.Add("onclick", "CheckboxSelection(true,'" & Me.ClientID & "_TableEtich');")
            Bottone.Attributes.Add("class", "ButtonCheck")
            Cella.Controls.Add(Bottone)
            Bottone = New HtmlControls.HtmlInputButton
            Bottone.Attributes.Add("onclick", "CheckboxSelection(false,'" & Me.ClientID & "_TableEtich');")
            Bottone.Attributes.Add("class", "ButtonUncheck")
            Cella.Controls.Add(Bottone)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(13)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = " "
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
