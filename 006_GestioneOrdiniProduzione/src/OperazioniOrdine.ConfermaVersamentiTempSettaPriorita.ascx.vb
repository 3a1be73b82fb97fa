' Handles pending production output held in tm_import_vers, along with an order's priority. The
' popup footer posts azione=confermaversamenti with the keys of the checked TableRigheSosp rows.
' ConfermaVersamentiTemp then processes each key inside one transaction and deletes its temp row,
' so a failure on any key rolls back everything written through that transaction. The priority
' window posts the dropdown value back with confermato=true, and SettaPriorita saves it. Window
' builders log and swallow errors, while both actions finish by calling VaiRicercaOrdine or
' VaiSchedaOrdine with an ok_ or er_ code.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports ControlliGrafici.KeyboardManager

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Oggetti"
#End Region

#Region "Generazione popup versamenti temp"
    ''' <summary>
    ''' Builds the confirm bar of the pending-output popup. The URL carries two client-built lists:
    ''' the keytemp values of the checked rows as krighetemp and their saldakey values. UrlRighe is
    ''' appended unchanged after them, and ConfermaVersamentiTemp splits both lists on commas.
    ''' Returns Nothing after logging if anything fails.
    ''' </summary>
    Private Function GeneraWindowVersTemp_Footer(ByRef DBDAta As OdbcConnection, ByRef UrlRighe As String) As Table
        Try
            Dim Url As String = ""
            Url &= "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            Url &= "&azione=confermaversamenti"
            ' The fragment closes the JavaScript literal, inserts the encoded CheckedDataToString
            ' result when the button is clicked, and reopens the literal inside AjaxExecute's
            ' first argument.
            Url &= "&krighetemp='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableRigheSosp','keytemp')) + '"
            Url &= "&saldakey='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableRigheSosp','saldakey')) + '"
            ' ConfermaVersamentiTemp reads per-key fields named qtsca, qtavers, dataini and
            ' datafine followed by the key. None of them is added here, so they reach the request
            ' through UrlRighe or other posted data.
            Url &= UrlRighe
            GeneraUrl(Url, True, True, False)

            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.Width = Unit.Percentage(100)
            Cella.HorizontalAlign = HorizontalAlign.Right

            Dim IButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            IButtonConferma.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then IButtonConferma.Value = Language.Item("conferma") Else IButtonConferma.Value = "conferma"
            IButtonConferma.Attributes.Add("class", "ButtonBlue")
            IButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowverstemp');" & _
                                            "DeActivateFunctionKeyList('toolwindowverstemp');" & _
                                            "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "") & "','POST','windowverstemp')")
            Cella.Controls.Add(IButtonConferma)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Conferma Versamenti Temp"
    ''' <summary>
    ''' Applies each checked pending output to its production order. Writes go through DBDAta inside
    ''' DBTrans. DBDataElimina is a second connection outside that transaction; it is used to read
    ''' the product and is also passed to SaldaOrdineProduzione.
    ''' </summary>
    Private Sub ConfermaVersamentiTemp()
        Dim DBDAta As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Dim DBDataElimina As New OdbcConnection

        Try
            DBDAta.ConnectionString = Login.DBAziendaString
            DBDAta.Open()

            DBTrans = DBDAta.BeginTransaction

            DBDataElimina.ConnectionString = Login.DBAziendaString
            DBDataElimina.Open()

            Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = Nothing
            Dim Impianto As FunzioniAnagrafiche.ImpiantoProduzione = Nothing
            Dim ListaImpianti As ArrayList = Nothing
            Dim QtVers As Decimal = 0
            Dim QtScart As Decimal = 0
            ' krighetemp is split on commas, and blank or "null" entries are skipped, so
            ' "5,,null,7" processes only keys 5 and 7.
            For Each KeyTemp In (Request.Item("krighetemp") & "").Trim.Split(",")
                If (KeyTemp & "").Trim <> "" AndAlso (KeyTemp & "").Trim <> "null" Then
                    QtVers = 0
                    QtScart = 0
                    Dim ChiaveTemp As Long
                    ' A non-numeric key aborts the whole batch: "5a" raises
                    ' er_ChiaveVersamentoTemp_5a.
                    If Not Long.TryParse((KeyTemp & "").Trim, ChiaveTemp) Then
                        Throw New Exception("er_ChiaveVersamentoTemp_" & KeyTemp)
                    End If
                    Dim chiaveordine As String = 0
                    Dim Chiaveordinecmd As String = "SELECT CHIAVEORDINE from tm_import_vers where chiave=?"
                    Dim Comando As New OdbcCommand(Chiaveordinecmd, DBDAta, DBTrans)
                    Comando.Parameters.AddWithValue("chiave", ChiaveTemp)
                    ' When no tm_import_vers row has this key, ExecuteScalar returns Nothing and
                    ' the & "" yields an empty order key. The check below treats an order whose
                    ' Chiave is zero or less as not found.
                    chiaveordine = Comando.ExecuteScalar() & ""

                    Ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBDAta, DBTrans, (chiaveordine & "").Trim, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If Ordine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & (chiaveordine & "").Trim)
                    End If
                    ' The product is read on DBDataElimina, outside the transaction. An empty
                    ' Codice means it was not found.
                    Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBDataElimina, Ordine.CodiceProdotto, False, False)
                    If (Prodotto.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & Ordine.CodiceProdotto)
                    End If
                    ' An order already in the consuntivato state gets no output and no closing,
                    ' but its temp row is still deleted below.
                    If Ordine.StatoOrdine <> FunzioniOrdiniProduzione.StatoOrdineProduzione.consuntivato Then
                        ListaImpianti = FunzioniAnagrafiche.RecuperaListaImpiantiDaLineaProduzione(DBDAta, DBTrans, Ordine.LineaProduzione)

                        If Not ListaImpianti Is Nothing AndAlso Not ListaImpianti Is System.DBNull.Value AndAlso ListaImpianti.Count > 0 Then
                            ' The first plant of the order's production line supplies the plant
                            ' code, the worker count and the machine count. A line with no plants
                            ' aborts the batch.
                            Impianto = CType(ListaImpianti(0), FunzioniAnagrafiche.ImpiantoProduzione)
                        Else
                            Throw New Exception("er_RecuperaListaImpiantiDaLineaProduzione_" & Ordine.LineaProduzione)
                        End If

                        ' Commas become dots before Double.Parse with FormatoDecimali, so "2,5"
                        ' and "2.5" both give 2.5 when that format uses a dot separator. An empty
                        ' field means zero scrap.
                        If (Request.Item("qtsca" & KeyTemp) & "").Trim <> "" Then
                            QtScart = CDec(Double.Parse((Request.Item("qtsca" & KeyTemp) & "").Trim.Replace(",", "."), FormatoDecimali))
                        Else
                            QtScart = 0
                        End If

                        If (Request.Item("qtavers" & KeyTemp) & "").Trim <> "" Then
                            ' The quantity passed on includes scrap: qtavers 10 with qtsca 2 gives
                            ' QtVers 12 and QtScart 2. An empty qtavers leaves QtVers equal to the
                            ' scrap.
                            QtVers = CDec(Double.Parse((Request.Item("qtavers" & KeyTemp) & "").Trim.Replace(",", "."), FormatoDecimali) + QtScart)
                        Else
                            QtVers = 0 + QtScart
                        End If

                        ' Dates arrive as yyyyMMdd and get the current hour and minute with
                        ' seconds at 00, so start and end share the same time of day. A missing or
                        ' malformed value throws and rolls back the batch.
                        Dim DataInizio As Date = Date.ParseExact((Request.Item("dataini" & KeyTemp) & "").Trim & " " & Date.Now.Hour.ToString.PadLeft(2, "0") & ":" & Date.Now.Minute.ToString.PadLeft(2, "0") & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo)
                        Dim DataFine As Date = Date.ParseExact((Request.Item("datafine" & KeyTemp) & "").Trim & " " & Date.Now.Hour.ToString.PadLeft(2, "0") & ":" & Date.Now.Minute.ToString.PadLeft(2, "0") & ":00", "yyyyMMdd HH:mm:ss", New Globalization.DateTimeFormatInfo)

                        ' Adds one blank entry per unit of scrap, so QtScart 2 gives two entries.
                        ' The Decimal loop bound is rounded when converted to Integer, so QtScart
                        ' 2.5 gives a bound of 2 and three entries.
                        Dim ListaMacchinari As New ArrayList
                        If QtScart > 0 Then
                            For i As Integer = 0 To QtScart - 1
                                ListaMacchinari.Add(" ")
                            Next
                        End If

                        ' Nothing is inserted when both quantities are zero. The last argument is
                        ' the weight: QtVers times the per-unit factor from
                        ' ConversionePesoProdotti, so 12 units at 0.5 give 6.
                        If QtVers <> 0 OrElse QtScart <> 0 Then
                            If Not FunzioniOrdiniProduzione.InserisciVersamentoManualeProduzione(DBDAta, DBTrans, ListaParametri,
                                                                                                                      Ordine.Chiave,
                                                                                                                      Ordine.CodiceProdotto, Impianto.Codice, Ordine.LineaProduzione,
                                                                                                                      DataInizio, DataFine, QtVers, QtScart, 0, New ArrayList, Impianto.NumeroOperai, "",
                                                                                                                      Impianto.NumeroMacchine, ListaMacchinari, "", QtVers * Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso)) Then
                                Throw New Exception("er_InserisciVersamentoManualeProduzione")
                            End If
                        End If

                        ' Both saldakey and the key are wrapped in commas so that only whole keys
                        ' match. With saldakey "15,7", key 7 matches ",7,", but key 5 does not
                        ' match inside 15. A match closes the order through SaldaOrdineProduzione.
                        If ("," & (Request.Item("saldakey") & "").Trim & ",").Contains("," & KeyTemp & ",") AndAlso Ordine.StatoOrdine <> FunzioniOrdiniProduzione.StatoOrdineProduzione.consuntivato Then
                            If Not FunzioniOrdiniProduzione.SaldaOrdineProduzione(DBDataElimina, DBDAta, DBTrans, Ordine.Chiave) Then
                                Throw New Exception("er_SaldaOrdineProduzione_" & Ordine.Chiave)
                            End If
                        End If

                    End If

                    ' Each processed key deletes its temp row, including keys for consuntivato
                    ' orders. Exactly one row must be removed, otherwise the batch aborts.
                    Dim WhereRec As New Specialized.StringCollection
                    WhereRec.Add("CHIAVE=" & ChiaveTemp)
                    If Utility.DeleteRecord(DBDAta, DBTrans, "tm_import_vers", WhereRec, True) <> 1 Then
                        Throw New Exception("er_EliminaVersamentoProduzione_" & KeyTemp)
                    End If
                End If
            Next

            DBTrans.Commit()

            DBDAta.Close()
            DBDataElimina.Close()

            ' On success the search view opens with no message. On failure the transaction is
            ' rolled back if it was started, and the user sees er_confermaversamentitemp while the
            ' details go only to the log.
            VaiRicercaOrdine("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Call VaiRicercaOrdine("er_confermaversamentitemp")
        Finally
            If DBDAta.State <> Data.ConnectionState.Closed Then DBDAta.Close()
            If DBDataElimina.State <> Data.ConnectionState.Closed Then DBDataElimina.Close()
        End Try
    End Sub
#End Region

#Region "Imposta Priorità"
    ''' <summary>
    ''' Builds the 300 by 200 priority popup. GeneraWindowSettaPriorita_Tabella supplies its body,
    ''' including the ButtonPriorita that the Enter key is bound to. The window is added even when
    ''' that call fails, in which case it stays empty.
    ''' </summary>
    Private Sub GeneraWindowSettaPriorita()
        Try
            Dim NewWindow As New WebWindow.WebWindow(Login, "windowpriorita", True, Request.Item("container2"))
            NewWindow.Width = 300
            NewWindow.Height = 200

            If Language.ContainsKey("impostapriorita") Then NewWindow.Title = Language.Item("impostapriorita") Else NewWindow.Title = "impostapriorita"

            Call GeneraWindowSettaPriorita_Tabella(NewWindow)
            NewWindow.OnCloseWindow = "DeActivateActionKeyList('windowpriorita');" & _
                                      "DeActivateFunctionKeyList('toolwindowpriorita');"

            Me.Controls.Add(NewWindow)

            Dim Actions As New KeyboardButtonsListAction
            Actions.EnterKey = Me.ClientID & "_ButtonPriorita"

            Dim NewKeyboardManager As New ControlliGrafici.KeyboardManager(Login, Actions, "windowpriorita")
            Me.Controls.Add(NewKeyboardManager)

            Dim KeyboardFunction As New ControlliGrafici.KeyboardManager(Login, New KeyboardButtonsListFunction, "toolwindowpriorita")
            Me.Controls.Add(KeyboardFunction)

            Dim ContainerDiv4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerDiv4.ID = "Container4"
            Me.Controls.Add(ContainerDiv4)

            Dim ContainerDiv5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerDiv5.ID = "Container5"
            Me.Controls.Add(ContainerDiv5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the order named by chiaveordine on its own connection, without a transaction. Only if
    ''' the order exists does it add the header and the table with the priority dropdown and the
    ''' confirm button. An unknown key is logged, and the window is left without content.
    ''' </summary>
    Private Sub GeneraWindowSettaPriorita_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBDAta As New OdbcConnection

        Try
            DBDAta.ConnectionString = Login.DBAziendaString
            DBDAta.Open()

            Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBDAta, (Request.Item("chiaveordine") & "").Trim, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & (Request.Item("chiaveordine") & "").Trim)
            End If

            Call GeneraWindowSettaPriorita_Tabella_Intestazione(Window)

            Dim PadTable As New Table
            PadTable.CssClass = "PadTable"
            PadTable.Width = Unit.Percentage(100)

            Dim PadRow As New TableRow

            Dim PadCell As New TableCell
            PadCell.CssClass = "PadCell"

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Percentage(20)
            If Language.ContainsKey("priorita") Then Cell.Text = Language.Item("priorita") Else Cell.Text = "priorita"
            Row.Cells.Add(Cell)

            Cell = New TableCell

            Dim DropPriorita As New DropDownList
            DropPriorita.ID = "DropPriorita"
            DropPriorita.CssClass = "InputWhite"
            DropPriorita.Width = Unit.Percentage(70)

            ' Item values are the Priorita enum members converted to their numeric strings.
            ' SettaPriorita turns them back into integers with CInt.
            Dim ItemPriorita As New ListItem
            ItemPriorita.Value = FunzioniAnagrafiche.Priorita.Bassa
            If Language.ContainsKey("bassa") Then ItemPriorita.Text = Language.Item("bassa") Else ItemPriorita.Text = "bassa"
            DropPriorita.Items.Add(ItemPriorita)

            ItemPriorita = New ListItem
            ItemPriorita.Value = FunzioniAnagrafiche.Priorita.Normale
            If Language.ContainsKey("normale") Then ItemPriorita.Text = Language.Item("normale") Else ItemPriorita.Text = "normale"
            DropPriorita.Items.Add(ItemPriorita)

            ItemPriorita = New ListItem
            ItemPriorita.Value = FunzioniAnagrafiche.Priorita.Urgente
            If Language.ContainsKey("urgente") Then ItemPriorita.Text = Language.Item("urgente") Else ItemPriorita.Text = "urgente"
            DropPriorita.Items.Add(ItemPriorita)

            ItemPriorita = New ListItem
            ItemPriorita.Value = FunzioniAnagrafiche.Priorita.Bloccante
            If Language.ContainsKey("bloccante") Then ItemPriorita.Text = Language.Item("bloccante") Else ItemPriorita.Text = "bloccante"
            DropPriorita.Items.Add(ItemPriorita)

            ' A priorita already in the request takes precedence over the stored order priority,
            ' keeping the user's choice when the window is rebuilt. A value that matches none of
            ' the four items makes the assignment throw, and the catch then leaves the window
            ' without this table.
            If (Request.Item("priorita") & "").Trim <> "" Then
                DropPriorita.SelectedValue = (Request.Item("priorita") & "").Trim
            Else
                DropPriorita.SelectedValue = Ordine.Priorita
            End If

            Cell.Controls.Add(DropPriorita)
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Row = New TableRow

            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonPriorita As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonPriorita.ID = "ButtonPriorita"
            ButtonPriorita.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then ButtonPriorita.Value = Language.Item("conferma") Else ButtonPriorita.Value = "conferma"

            Dim Url As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request.Item("azione") & "")
            Call GeneraUrl(Url, True, True, False)
            ' The priority is read from the ClientID_DropPriorita dropdown at click time. It is
            ' added after GeneraUrl has run, as are confermato and chiaveordine.
            Url &= "&priorita='+ encodeURIComponent($('" & Me.ClientID & "_DropPriorita').value) +'"
            Url &= "&confermato=true"
            Url &= "&chiaveordine=" & Uri.EscapeDataString((Request.Item("chiaveordine") & "").Trim)

            ButtonPriorita.Attributes.Add("onclick", "DeActivateActionKeyList('windowpriorita');" & _
                                            "DeActivateFunctionKeyList('toolwindowpriorita');" & _
                                            "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "") & "','POST','windowpriorita');")
            Cell.Controls.Add(ButtonPriorita)
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            PadCell.Controls.Add(Table)

            PadRow.Cells.Add(PadCell)

            PadTable.Rows.Add(PadRow)

            Window.Controls.Add(PadTable)

            DBDAta.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBDAta.State <> Data.ConnectionState.Closed Then DBDAta.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header row containing an icon DIV and the translated intestazionesettapriorita text.
    ''' </summary>
    Private Sub GeneraWindowSettaPriorita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim ContainerIcone As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerIcone.Attributes.Add("Class", "IconDiv Promo")
            Cella.Controls.Add(ContainerIcone)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionesettapriorita") Then Cella.Text = Language.Item("intestazionesettapriorita") Else Cella.Text = "intestazionesettapriorita"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chosen priority inside a transaction, and an empty priorita defaults to Normale. A
    ''' non-numeric value makes CInt throw, and a false result from
    ''' FunzioniAnagrafiche.SettaPriorita also throws. Either case rolls back and returns to the
    ''' order page with er_settapriorita instead of ok_settapriorita.
    ''' </summary>
    Private Sub SettaPriorita()
        Dim DBDAta As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBDAta.ConnectionString = Login.DBAziendaString
            DBDAta.Open()

            DBTrans = DBDAta.BeginTransaction

            Dim Priorita As FunzioniAnagrafiche.Priorita = FunzioniAnagrafiche.Priorita.Normale

            If (Request.Item("priorita") & "").Trim <> "" Then Priorita = CInt((Request.Item("priorita") & "").Trim)

            If Not FunzioniAnagrafiche.SettaPriorita(DBDAta, DBTrans, "produzione", (Request.Item("chiaveordine") & "").Trim, Priorita) Then
                Throw New Exception("er_settaPrioritaOrdine_" & (Request.Item("chiaveordine") & "").Trim)
            End If

            DBTrans.Commit()

            DBDAta.Close()

            Call VaiSchedaOrdine("ok_settapriorita")

        Catch ex As Exception
            ' Rollback happens only once BeginTransaction has been reached; if Open failed,
            ' DBTrans is still Nothing.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Call VaiSchedaOrdine("er_settapriorita")

        Finally
            If DBDAta.State <> Data.ConnectionState.Closed Then DBDAta.Close()
        End Try
    End Sub
#End Region

End Class
