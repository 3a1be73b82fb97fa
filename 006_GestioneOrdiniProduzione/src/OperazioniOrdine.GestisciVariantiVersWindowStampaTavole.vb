' Builds and serves pop-up windows and actions for production orders. The confirm footer posts the
' window's URL back through AjaxExecute with confermato=true. The variant-saving routine reads an
' hours recording and, inside one transaction, deletes every variant already stored for each of
' its production deposits and inserts the ones posted in the form. Two small routines queue or
' unqueue an order and then return to the order sheet with an outcome code. The label-print window
' collects distinct formats and printers from the print configurations of the posted orders, then
' builds a header with filter drop-downs, a two-row column header and a scrolling body.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Globalization.NumberFormatInfo
Imports ControlliGrafici
Imports WebWindow
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ExcelMaker

Imports System.Web.UI.WebControls.WebControl
Imports System.Web
Imports Siberix.ReportWriter

Imports DM = GestioneOrdiniProduzione.DateManagerProduzione


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl



    ''' <summary>
    ''' Returns a one-row, one-cell table holding only the right-aligned confirm button, or Nothing
    ''' if building it throws.
    ''' </summary>
    Private Function GeneraWindowVariantiVers_Tabella_Footer(ByRef Url As String) As Table
        Try

            Dim txtvarvers As TextBox = Nothing

            Dim Tab_Footer As New Table
            Tab_Footer.CssClass = "WhiteTable"


            Dim row As New TableRow
            Dim cella As New TableCell
            cella.HorizontalAlign = WebControls.HorizontalAlign.Right
            Dim button As New System.Web.UI.HtmlControls.HtmlInputButton
            button.ID = "ButtonConferma"
            button.Attributes.Add("class", "ButtonBlue")
            ' The click disables the window's key lists and re-posts the same Url with
            ' confermato=true, sending the response into the client container named by the
            ' container2 request value, which is escaped to fit inside the single-quoted
            ' JavaScript literal.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowvarvers');DeActivateFunctionKeyList('toolwindowvarvers');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowvarvers');")
            ' Captions use the Language dictionary when it has the key and fall back to the key
            ' itself, a pattern repeated for every caption below.
            If Language.ContainsKey("conferma") Then
                button.Value = Language("conferma")
            Else
                button.Value = "conferma"
            End If
            cella.Controls.Add(button)

            row.Cells.Add(cella)
            Tab_Footer.Rows.Add(row)


            Return Tab_Footer
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks only that the company database can be opened and closed: it returns an empty string
    ''' on success and the code er_controlladativariantivers after logging any failure.
    ''' </summary>
    Private Function ControllaDatiVariantiVers() As String
        Dim DBAzienda As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAzienda.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladativariantivers"
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored variants of every production deposit linked to the requested hours
    ''' recording with the rows posted in the form, as a single transaction. Failures are logged and
    ''' rolled back, and the method still returns normally.
    ''' </summary>
    Public Sub GestisciVariantiVers()
        Dim DBAzienda As New OdbcConnection
        ' Lookups run on DBAzienda outside the transaction, while every read, delete and insert of
        ' variants goes through DBAziendaVar and Transazione, so they commit or roll back
        ' together.
        Dim DBAziendaVar As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBAziendaVar.ConnectionString = Login.DBAziendaString
            DBAziendaVar.Open()

            Transazione = DBAziendaVar.BeginTransaction()

            Dim NumeroVarianti As Integer = 0
            ' Falls back to 5 when the parameter is absent or blank; a non-numeric value makes
            ' Integer.Parse throw, which rolls the whole operation back.
            If ListaParametri.ContainsKey("NUMVARIANTI") AndAlso (ListaParametri("NUMVARIANTI") IsNot Nothing AndAlso ListaParametri("NUMVARIANTI").Trim <> "") Then
                NumeroVarianti = Integer.Parse(ListaParametri("NUMVARIANTI"))
            Else
                NumeroVarianti = 5
            End If

            Dim RilevazioneOre As FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBAzienda, If(Me.Request("chiaverilevazione") IsNot Nothing, Me.Request("chiaverilevazione").Trim, ""))

            ' A key of zero or less means the recording was not found; the thrown message carries
            ' the posted key, e.g. er_RecuperaRilevazioneOre_17.
            If RilevazioneOre.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre_" & If(Me.Request("chiaverilevazione") IsNot Nothing, Me.Request("chiaverilevazione").Trim, ""))
            End If

            ' Each entry maps a deposit key to an ArrayList of its current variants; only deposits
            ' present here are processed, so form fields for other deposits are ignored.
            Dim HashVersamenti As Hashtable = FunzioniOrdiniProduzione.RecuperaVariantiVersProdDaRilevazione(DBAziendaVar, Transazione, RilevazioneOre.Chiave)

            Dim VersamentoProduzione As FunzioniOrdiniProduzione.VersamentoProduzione = Nothing
            Dim QuantitaVers As Decimal = 0
            Dim QuantitaSC As Decimal = 0

            Dim Entry As DictionaryEntry
            Dim CollVarianti As ArrayList = Nothing
            For Each Entry In HashVersamenti
                VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBAzienda, Entry.Key)
                If VersamentoProduzione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaVersamentoProduzione_" & Entry.Key)
                End If

                CollVarianti = Entry.Value
                If CollVarianti IsNot Nothing AndAlso CollVarianti.Count > 0 Then
                    Dim Variante As FunzioniOrdiniProduzione.VarianteVersProduzione
                    For Each Variante In CollVarianti
                        ' Existing variants are deleted before inserting, so saving the same form
                        ' twice replaces the rows instead of duplicating them.
                        If Not FunzioniOrdiniProduzione.EliminaVarianteVersDiProduzione(DBAziendaVar, Transazione, Variante.Chiave) Then
                            Throw New Exception("er_EliminaVarianteVersDiProduzione_" & Variante.Chiave)
                        End If
                    Next

                End If


                ' Form fields are named by deposit key and row number: for deposit 42 with
                ' numvarianti_42=2, rows variante_42_1 and variante_42_2 are read together with
                ' their qtavers_ and qtasc_ fields. When numvarianti is missing or blank, the
                ' deposit is left with no variants.
                If (Me.Request("numvarianti_" & VersamentoProduzione.Chiave) IsNot Nothing AndAlso Me.Request("numvarianti_" & VersamentoProduzione.Chiave).Trim <> "") Then
                    Dim NumVarianti As Integer = Integer.Parse(Me.Request("numvarianti_" & VersamentoProduzione.Chiave).Trim)
                    For CountVar = 1 To NumVarianti
                        ' Rows with a blank variant code are skipped, so the form can leave empty
                        ' slots.
                        If (Me.Request("variante_" & VersamentoProduzione.Chiave & "_" & CountVar) IsNot Nothing AndAlso Me.Request("variante_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim <> "") Then
                            ' Both quantities are reset for each row, so a blank quantity field
                            ' stores 0 rather than the previous row's value.
                            QuantitaVers = 0
                            QuantitaSC = 0

                            If (Me.Request("qtavers_" & VersamentoProduzione.Chiave & "_" & CountVar) IsNot Nothing AndAlso Me.Request("qtavers_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim <> "") Then
                                ' Commas are turned into dots before parsing with FormatoDecimali,
                                ' so "1,5" and "1.5" both reach the parser as "1.5".
                                QuantitaVers = Decimal.Parse(Me.Request("qtavers_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim.Replace(",", "."), FormatoDecimali)
                            End If

                            If (Me.Request("qtasc_" & VersamentoProduzione.Chiave & "_" & CountVar) IsNot Nothing AndAlso Me.Request("qtasc_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim <> "") Then
                                QuantitaSC = Decimal.Parse(Me.Request("qtasc_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim.Replace(",", "."), FormatoDecimali)
                            End If

                            ' A returned key of zero or less counts as a failed insert and aborts
                            ' the transaction; the message names the variant code and the deposit
                            ' key.
                            If FunzioniOrdiniProduzione.InserisciVarianteVersDiProduzione(DBAziendaVar, Transazione, VersamentoProduzione.ChiaveOrdine, VersamentoProduzione.Chiave, Me.Request("variante_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim, QuantitaVers, QuantitaSC) <= 0 Then
                                Throw New Exception("er_InserisciVarianteVersDiProduzione_" & Me.Request("variante_" & VersamentoProduzione.Chiave & "_" & CountVar).Trim & "_KVERS_" & VersamentoProduzione.Chiave)
                            End If

                        End If
                    Next
                End If

            Next

            ' Commit happens only after every deposit has been processed, so one bad row discards
            ' all deletes and inserts from this call.
            Transazione.Commit()
            DBAziendaVar.Close()
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is Nothing when opening a connection failed, so there is nothing to roll
            ' back in that case.
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
        Finally
            If DBAziendaVar.State <> ConnectionState.Closed Then
                DBAziendaVar.Close()
            End If

            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Adds the order named by chiaveordine to the sending queue in its own transaction, then shows
    ''' the order sheet with ok_inviamaga or er_inviamaga.
    ''' </summary>
    Private Sub InviaOrdineAMaga()
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Transazione = DBAzienda.BeginTransaction()
            ' CInt throws when chiaveordine is missing or not numeric, which goes to the catch and
            ' the er_inviamaga outcome.
            If Not FunzioniOrdiniProduzione.InserisciOrdPrzInCoda(DBAzienda, Transazione, CInt(Me.Request("chiaveordine"))) Then
                Throw New Exception("er_InserisciOrdPrzInCoda_" & Me.Request("chiaveordine"))
            End If
            Transazione.Commit()
            DBAzienda.Close()

            ' Navigation happens only after the commit and the connection close, so the order
            ' sheet reloads with the queued state already stored.
            VaiSchedaOrdine("ok_inviamaga")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            VaiSchedaOrdine("er_inviamaga")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Removes the order named by chiaveordine from the sending queue, mirroring the queueing
    ''' routine, with outcome codes ok_eliminainvioamaga or er_eliminainvioamaga.
    ''' </summary>
    Private Sub RimuoviOrdineAMaga()
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Transazione = DBAzienda.BeginTransaction()
            If Not FunzioniOrdiniProduzione.EliminaOrdinePrzDaCodaInvio(DBAzienda, Transazione, CInt(Me.Request("chiaveordine"))) Then
                Throw New Exception("er_EliminaOrdinePrzDaCodaInvio_" & Me.Request("chiaveordine"))
            End If
            Transazione.Commit()
            DBAzienda.Close()

            VaiSchedaOrdine("ok_eliminainvioamaga")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            VaiSchedaOrdine("er_eliminainvioamaga")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the label-print window for the comma-separated order keys in keyordini. It gathers
    ''' formats, printers and the pallet flag from the orders' print configurations before rendering
    ''' the header, column header and body into a ScrollTable.
    ''' </summary>
    Private Sub GeneraWindowStampaTavole()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Window As New WebWindow.WebWindow(Login, "windowprinttav", True, Me.Request("container2"))
            Window.Width = 900
            Window.Height = 500

            If Language.ContainsKey("etichette") Then
                Window.Title = Language("etichette")
            Else
                Window.Title = "etichette"
            End If

            Dim VersProd As FunzioniOrdiniProduzione.VersamentoProduzione = Nothing
            Dim ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione = Nothing
            Dim ObjProgramma As FunzioniOrdiniProduzione.ProgrammaProduzione = Nothing
            Dim ArrayFormati As New ArrayList

            Dim HashStampanti As New Hashtable


            Dim CollConfigStampa As ArrayList = Nothing

            Dim TrovatoUtilizzaPalletID As Boolean = False

            Dim ArrayVersamenti As New ArrayList

            If Me.Request("keyordini") IsNot Nothing AndAlso Me.Request("keyordini").Trim <> "" Then
                For Each Chiave As String In Me.Request("keyordini").Trim.Split(",")
                    ' Empty items and the literal text "null" in the key list are skipped, so
                    ' "12,,null,15" loads orders 12 and 15 only.
                    If (Chiave IsNot Nothing AndAlso Chiave.Trim <> "" AndAlso Chiave.Trim <> "null") Then
                        ObjOrdPrz = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt(Chiave), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        ' Orders that cannot be found come back with a key of zero or less; they
                        ' add no configurations and get no body row.
                        If ObjOrdPrz.Chiave > 0 Then


                            ' Configurations are looked up by the order's product code for the
                            ' board-print type and the current user, with the other filters left
                            ' empty.
                            CollConfigStampa = FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.StampaTavole, "", ObjOrdPrz.CodiceProdotto, 0, "", Login.Utente, "", "")
                            If CollConfigStampa IsNot Nothing AndAlso CollConfigStampa.Count > 0 Then
                                Dim ConfigStampa As FunzioniStampe.ConfigurazioneStampa
                                For Each ConfigStampa In CollConfigStampa
                                    ' The flag becomes true if any configuration of any listed
                                    ' order uses a pallet ID, and it never resets to false.
                                    If (ConfigStampa.UtilizzaPalletID) Then
                                        TrovatoUtilizzaPalletID = True
                                    End If

                                    ' Formats are kept once each, trimmed, with Nothing treated as
                                    ' an empty string; two orders that both use format A4 give a
                                    ' single A4 entry.
                                    If Not ArrayFormati.Contains(If(ConfigStampa.Formato, "").Trim) Then
                                        ArrayFormati.Add(If(ConfigStampa.Formato, "").Trim)
                                    End If

                                    ' Printers are keyed by the configured name. The stored value
                                    ' is the name returned by RecuperaStampanteOri, or the
                                    ' configured name itself when that lookup gives a blank
                                    ' result.
                                    If Not HashStampanti.ContainsKey(If(ConfigStampa.Stampante, "").Trim) Then
                                        Dim NomeOriginale As String = FunzioniStampe.RecuperaStampanteOri(DBData, Login.Utente, If(ConfigStampa.Stampante, "").Trim)

                                        If (If(NomeOriginale, "").Trim = "") Then
                                            HashStampanti.Add(If(ConfigStampa.Stampante, "").Trim, If(ConfigStampa.Stampante, "").Trim)

                                        Else
                                            HashStampanti.Add(If(ConfigStampa.Stampante, "").Trim, If(NomeOriginale, "").Trim)


                                        End If

                                    End If

                                Next

                            End If

                            ' Only orders that were found are passed on to build the body rows.
                            ArrayVersamenti.Add(ObjOrdPrz)

                        End If

                    End If

                Next

            End If

            Dim Url As String = ""
            ' Each request value is URL-encoded before it is appended, so commas in keyordini
            ' travel as %2C and are decoded back on the next request.
            Url = "app=" & HttpUtility.UrlEncode(Me.Request("app"))
            Url = Url & "&page=" & HttpUtility.UrlEncode(Me.Request("page"))
            Url = Url & "&azione=" & HttpUtility.UrlEncode(Me.Request("azione"))
            Url = Url & "&keyordini=" & HttpUtility.UrlEncode(Me.Request("keyordini"))
            Url = Url & "&azionenext=" & HttpUtility.UrlEncode(Me.Request("azionenext"))
            GeneraUrl(Url, True, True, False)

            ' ObjOrdPrz here is the last order loaded by the loop, or Nothing when keyordini was
            ' empty. Url is passed ByRef and gains the filter fragments, so this call must come
            ' before the body is built for the body to see them.
            GeneraWindowStampaTavole_Intestazione(DBData, ObjOrdPrz, Url, ArrayFormati, HashStampanti)
            Dim tab As ScrollTable = New ScrollTable(Login, Me.ClientID, Window.ID, 360, True, 650, True, True)
            Me.Controls.Add(tab)

            ' The header is built from the pallet flag gathered across all orders.
            tab.Header = GeneraWindowStampaTavole_HeaderRow(TrovatoUtilizzaPalletID)

            ' The body receives the Url already extended with the format and printer filters,
            ' together with the orders that were found.
            tab.Body = GeneraWindowStampaTavole_Dati(DBData, Url, ArrayVersamenti)

            ' Closing the window disables the same action and function key lists that the
            ' drop-downs disable before reloading.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowprinttav');DeActivateFunctionKeyList('toolwindowprinttav');  "
            Me.Controls.Add(Window)

            Dim Action As KeyboardManager.KeyboardButtonsListAction = Nothing
            Action.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim KeyManager1 As KeyboardManager = New KeyboardManager(Login, Action, "etichette")
            Me.Controls.Add(KeyManager1)

            Dim div As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container4"
            Me.Controls.Add(div)

            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container5"
            Me.Controls.Add(div)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Renders the icon cell and the format and printer drop-downs, and adds them straight to the
    ''' control. It also extends the caller's Url so that later reloads carry the selected filters.
    ''' </summary>
    Private Sub GeneraWindowStampaTavole_Intestazione(ByRef DBData As OdbcConnection, ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione, ByRef Url As String, ArrayFormati As ArrayList, HashStampanti As Hashtable)
        Try


            Dim lblformato As Label = Nothing
            Dim DropListFormati As DropDownList = Nothing
            Dim lblstampante As Label = Nothing
            Dim DropStampante As DropDownList = Nothing

            Dim listastampanib As String = ""


            'Intestazione tabella record
            Dim Tab_Intestazione As New Table
            Tab_Intestazione.CssClass = "WhiteTable"
            Tab_Intestazione.Width = Unit.Percentage(100)
            Tab_Intestazione.CellPadding = 5
            Tab_Intestazione.CellSpacing = 0

            Dim Row_Intestazione As New TableRow


            Dim Cell_Icon As New TableCell
            Cell_Icon.Width = Unit.Percentage(10)

            Dim divicon As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            divicon.Attributes.Add("Class", "IconDiv Barcode")

            Cell_Icon.Controls.Add(divicon)

            Row_Intestazione.Cells.Add(Cell_Icon)

            Dim Cell_intestazione As New TableCell
            Cell_intestazione.CssClass = "BlueCell"
            Cell_intestazione.Width = Unit.Percentage(40)
            Cell_intestazione.Text = " "
            Row_Intestazione.Cells.Add(Cell_intestazione)

            Cell_intestazione = New TableCell

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)

            Dim SubRow As New TableRow

            Dim subcell As New TableCell
            subcell.Width = Unit.Percentage(40)
            lblformato = New Label
            lblformato.CssClass = "BlueCell"
            If Language.ContainsKey("formato") Then
                lblformato.Text = Language("formato")
            Else
                lblformato.Text = "formato"
            End If

            subcell.Controls.Add(lblformato)
            DropListFormati = New DropDownList
            DropListFormati.ID = "DropFormato"
            DropListFormati.CssClass = "InputWhite"
            DropListFormati.Width = Unit.Percentage(67)

            ' The first blank item stands for no filter and is what stays selected when nothing
            ' was posted.
            DropListFormati.Items.Add(New ListItem("", ""))
            For Each Formato As String In ArrayFormati
                DropListFormati.Items.Add(New ListItem(Formato, Formato))
            Next


            ' Restores the choice after the AJAX reload. A posted value not among the items makes
            ' the setter throw, the catch logs it, and the header is not added.
            If Me.Request("findformato") IsNot Nothing AndAlso Me.Request("findformato").Trim <> "" Then
                DropListFormati.SelectedValue = Me.Request("findformato").Trim
            End If
            ' The fragment closes the JavaScript string, appends the drop-down's value at the
            ' moment of the click and reopens the string. Each reload therefore sends the current
            ' selection, not the one rendered on the server.
            Url = Url & "&findformato='+ encodeURIComponent($('" & Me.ClientID & "_DropFormato').value) +'"
            DropListFormati.Attributes.Add("onchange", "DeActivateActionKeyList('windowprinttav');DeActivateFunctionKeyList('toolwindowprinttav');AjaxExecute('" + Url + "','" & HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowprinttav');")
            subcell.Controls.Add(DropListFormati)
            SubRow.Cells.Add(subcell)
            Table.Rows.Add(SubRow)

            SubRow = New TableRow

            subcell = New TableCell
            subcell.Width = Unit.Percentage(40)
            lblstampante = New Label
            lblstampante.CssClass = "BlueCell"
            If Language.ContainsKey("stampante") Then
                lblstampante.Text = Language("stampante")
            Else
                lblstampante.Text = "stampante"
            End If

            subcell.Controls.Add(lblstampante)
            DropStampante = New DropDownList
            DropStampante.ID = "DropStampante"
            DropStampante.CssClass = "InputWhite"
            DropStampante.Width = Unit.Percentage(63)

            DropStampante.Items.Add(New ListItem("", ""))
            Dim Entr As DictionaryEntry
            ' Hashtable enumeration order is not defined, so printers are not listed in insertion
            ' or alphabetical order.
            For Each Entr In HashStampanti
                ' The text shown is the configured printer name and the value is the resolved
                ' original name, so findstampante is matched against the resolved name.
                DropStampante.Items.Add(New ListItem(Entr.Key, Entr.Value))
            Next


            If Me.Request("findstampante") IsNot Nothing AndAlso Me.Request("findstampante").Trim <> "" Then
                DropStampante.SelectedValue = Me.Request("findstampante").Trim
            End If
            ' The printer fragment is appended after the format one, so a printer change posts
            ' both filters, while a format change posts only findformato.
            Url = Url & "&findstampante='+ encodeURIComponent($('" & Me.ClientID & "_DropStampante').value) +'"
            DropStampante.Attributes.Add("onchange", "DeActivateActionKeyList('windowprinttav');DeActivateFunctionKeyList('toolwindowprinttav');AjaxExecute('" + Url + "','" & HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowprinttav');")
            subcell.Controls.Add(DropStampante)
            SubRow.Cells.Add(subcell)

            Table.Rows.Add(SubRow)

            Cell_intestazione.Controls.Add(Table)

            Row_Intestazione.Cells.Add(Cell_intestazione)

            Tab_Intestazione.Rows.Add(Row_Intestazione)

            ' The header goes into the control's own Controls collection rather than into the
            ' window, right before the ScrollTable that the caller adds.
            Me.Controls.Add(Tab_Intestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Returns a two-row header whose column widths total 100 percent (15+20+18+20+10+13+2+2), or
    ''' Nothing if building it throws.
    ''' </summary>
    Private Function GeneraWindowStampaTavole_HeaderRow(TrovatoUtilizzaPalletID As Boolean) As Table
        Try
            Dim Tab_ColumnRecord As New Table
            Tab_ColumnRecord.CssClass = "HeaderTable"
            Tab_ColumnRecord.Width = Unit.Percentage(100)
            Tab_ColumnRecord.CellSpacing = 0
            Tab_ColumnRecord.CellPadding = 0

            Dim Row_ColumnRecord As New TableRow
            Row_ColumnRecord.CssClass = "HeaderRow"
            Dim Cell_ColumnRecord As TableHeaderCell = Nothing


            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(15)
            If Language.ContainsKey("ordine") Then
                Cell_ColumnRecord.Text = Language("ordine")
            Else
                Cell_ColumnRecord.Text = "ordine"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(20)
            If Language.ContainsKey("prodotto") Then
                Cell_ColumnRecord.Text = Language("prodotto")
            Else
                Cell_ColumnRecord.Text = "prodotto"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(18)
            If Language.ContainsKey("formato") Then
                Cell_ColumnRecord.Text = Language("formato")
            Else
                Cell_ColumnRecord.Text = "formato"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(20)
            If Language.ContainsKey("stampante") Then
                Cell_ColumnRecord.Text = Language("stampante")
            Else
                Cell_ColumnRecord.Text = "stampante"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(10)
            If Language.ContainsKey("stampa") Then
                Cell_ColumnRecord.Text = Language("stampa")
            Else
                Cell_ColumnRecord.Text = "stampa"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(13)
            If Language.ContainsKey("netichette") Then
                Cell_ColumnRecord.Text = Language("netichette")
            Else
                Cell_ColumnRecord.Text = "netichette"
            End If
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(2)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)


            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(2)
            Cell_ColumnRecord.Text = " "


            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)


            Tab_ColumnRecord.Rows.Add(Row_ColumnRecord)


            'riga
            Row_ColumnRecord = New TableRow
            ' The second row repeats the first row's widths so its cells line up, and only its
            ' print column has content.
            Row_ColumnRecord.CssClass = "HeaderRow"

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(15)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(20)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)


            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(18)
            Cell_ColumnRecord.Text = " "
            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(20)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(10)


            Dim button As New System.Web.UI.HtmlControls.HtmlInputButton
            ' These two buttons call CheckboxSelection with true or false on the element with id
            ' ClientID_TableEtich, ticking or clearing all label checkboxes in the body at once.
            button.Attributes.Add("onclick", "CheckboxSelection(true,'" & Me.ClientID & "_TableEtich');")
            button.Attributes.Add("class", "ButtonCheck")
            Cell_ColumnRecord.Controls.Add(button)
            button = New System.Web.UI.HtmlControls.HtmlInputButton
            button.Attributes.Add("onclick", "CheckboxSelection(false,'" & Me.ClientID & "_TableEtich');")
            button.Attributes.Add("class", "ButtonUncheck")
            Cell_ColumnRecord.Controls.Add(button)

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(13)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)


            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(2)
            Cell_ColumnRecord.Text = " "

            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)


            Cell_ColumnRecord = New TableHeaderCell
            Cell_ColumnRecord.Width = Unit.Percentage(2)
            Cell_ColumnRecord.Text = " "


            Row_ColumnRecord.Cells.Add(Cell_ColumnRecord)

            Tab_ColumnRecord.Rows.Add(Row_ColumnRecord)


            Return Tab_ColumnRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
