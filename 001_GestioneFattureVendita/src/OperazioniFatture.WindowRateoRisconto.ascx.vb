' Builds a popup window for entering accrual and deferral entries on one sales invoice, identified
' by the "chiavefattura" request value. GeneraWindowRateoRisconto loads the invoice header, its
' causale, its rows and any rateo/risconto records already saved. It totals row amounts per
' product account, and it builds a client-side query string that reads every row's inputs by
' control ID. An explanatory heading table goes into the window first, then a ScrollTable whose
' body, header and footer come from the helper methods. Keyboard managers and two empty DIVs are
' added to the control last.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    'Variabili Generali

    Private Sub GeneraWindowRateoRisconto()
        ' One ODBC connection serves every lookup and is also passed to the body builder; the
        ' Finally block closes it on every path, including after an exception.
        Dim DbConnection As New OdbcConnection
        Try
            DbConnection.ConnectionString = Login.DBAziendaString
            DbConnection.Open()
            'Crea Window
            Dim WindowRateoRisconto As New WebWindow.WebWindow(Login, "windowrateorisconto", True, Request("container2"))
            ' When the language dictionary has no entry, the raw key is used as the title.
            If Language.ContainsKey("gestiscirateorisconto") Then WindowRateoRisconto.Title = Language("gestiscirateorisconto") Else WindowRateoRisconto.Title = "gestiscirateorisconto"
            WindowRateoRisconto.Width = 750
            WindowRateoRisconto.Height = 400
            ' The heading table is added to the window before the ScrollTable, so it renders above
            ' the grid.
            GeneraWindowRateoRisconto_Tabella_Intestazione(WindowRateoRisconto)
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "scrollrateirisconti", 290, True, 750, True, True)
            WindowRateoRisconto.Controls.Add(ScrollTable)

            ' CInt throws when "chiavefattura" is missing or not numeric; the Catch below then
            ' logs the error and the window is never added to the page.
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DbConnection, CInt(Request("chiavefattura")))
            ' A key of zero or less is treated as invoice not found, and the logged message
            ' carries the requested key.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_TestataFattura_" & Request("chiavefattura"))
            End If
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DbConnection, TestataFattura.Causale)
            ' An empty causale code aborts the build, because the causale type later decides the
            ' sign of every amount.
            If (Causale.Codice & "").Trim = "" Then
                Throw New Exception("er_Causale_" & TestataFattura.Causale)
            End If
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DbConnection, TestataFattura.Chiave, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Sanitizzata, "", "")

            'Recupera I ratei riscontri Esistenti
            Dim ListaRateiRiscontiDaKFatt As ArrayList = FunzioniFattureVendita.RecuperaListaRateiRiscontiDaKFatt(DbConnection, TestataFattura.Chiave)
            ' Maps each trimmed product account code to the Decimal sum of its row amounts; this
            ' is what the body builder receives as proposed amounts.
            Dim RateoRiscontoHash As New Hashtable

            'Cookiemanager
            Dim CookieManager As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("app") & "").Trim)
            CookieManager &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            CookieManager &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione") & "")

            'Genera Tabella Dettaglio
            Dim NumeroRigheDefault As Integer = 1
            Dim NumeroRigheVuote As Integer = 2
            ' Set to True only when saved records exist, and passed on to the footer builder.
            Dim TabellaSenzaRate As Boolean = False
            Dim ListaContiMovimentati As New ArrayList
            Dim ContoDefault As String = ""
            Dim ListaContiDaEliminare As String = ""
            Dim ListaContiTotali As New Dictionary(Of String, PWKernel.FunzioniAnagraficheCoge.Conto)
            Dim ListaAssoggettamentiFiscali As New Dictionary(Of String, PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale)
            ' Accounts of saved records are registered first, so invoice rows on those accounts
            ' are not added to ContoDefault later. They are also collected as a quoted list such
            ' as 'A','B',.
            If ListaRateiRiscontiDaKFatt IsNot Nothing AndAlso ListaRateiRiscontiDaKFatt.Count > 0 Then
                TabellaSenzaRate = True
                For Each KeyFatt As Object In ListaRateiRiscontiDaKFatt
                    Dim CurrentRatei As PWKernel.FunzioniFattureVendita.RateoRiscontoFatVen = DirectCast(KeyFatt, PWKernel.FunzioniFattureVendita.RateoRiscontoFatVen)
                    ListaContiMovimentati.Add((CurrentRatei.Conto & "").Trim)
                    ListaContiDaEliminare &= "'" & (CurrentRatei.Conto & "").Trim & "',"
                Next
                ' Drops the trailing comma: "'A','B'," becomes "'A','B'".
                If (ListaContiDaEliminare & "").Trim.EndsWith(",") Then ListaContiDaEliminare = (ListaContiDaEliminare & "").Trim.TrimEnd(",")
            End If
            Dim Conto As PWKernel.FunzioniAnagraficheCoge.Conto = Nothing
            Dim AssoggettamentoFiscale As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            ' Rows with TipoRiga 4 and rows without a product account are skipped. Accounts and
            ' tax treatments are cached per code, so each distinct code costs one query.
            For Each Key As Object In ListaRigheFattura
                Dim Riga As PWKernel.FunzioniFattureVendita.RigaFattura = DirectCast(Key, PWKernel.FunzioniFattureVendita.RigaFattura)
                If Riga.TipoRiga = 4 OrElse (Riga.ContoProdotto & "").Trim = "" Then Continue For
                If Not ListaContiTotali.ContainsKey((Riga.ContoProdotto & "").Trim) Then
                    Conto = FunzioniAnagraficheCoge.RecuperaConto(DbConnection, (Riga.ContoProdotto & "").Trim, False)
                    If (Conto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & (Riga.ContoProdotto & "").Trim)
                    ListaContiTotali.Add((Conto.Codice & "").Trim, Conto)
                Else
                    Conto = ListaContiTotali.Item((Riga.ContoProdotto & "").Trim)
                End If
                ' A lookup result is cached even when its code is empty. The check below then
                ' throws on the first row that uses that VAT code.
                If Not ListaAssoggettamentiFiscali.ContainsKey((Riga.CodiceIva & "").Trim) Then
                    ListaAssoggettamentiFiscali.Add((Riga.CodiceIva & "").Trim, FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DbConnection, (Riga.CodiceIva & "").Trim))
                End If
                AssoggettamentoFiscale = ListaAssoggettamentiFiscali.Item((Riga.CodiceIva & "").Trim)
                If (AssoggettamentoFiscale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & (Riga.CodiceIva & "").Trim)
                ' Only accounts with TipoConto 1 get a row in the grid or an amount in the hash.
                If Conto.TipoConto = 1 Then
                    ' Saved-record accounts are already in the list, so only accounts new to this
                    ' window are appended to ContoDefault.
                    If Not ListaContiMovimentati.Contains((Riga.ContoProdotto & "").Trim) Then
                        ListaContiMovimentati.Add((Riga.ContoProdotto & "").Trim)
                        ContoDefault &= "'" & (Riga.ContoProdotto & "").Trim & "',"
                    End If
                    Dim ImportoRiga As Decimal = Riga.VaTot
                    ' The non-deductible share of VAT is added to the net amount, with each step
                    ' rounded to cents away from zero. Example: VaTot 100, Aliquota 22, PercIndetr
                    ' 50 gives VAT 22.00, a share of 11.00 and ImportoRiga 111.00.
                    If AssoggettamentoFiscale.PercIndetr > 0 Then
                        Dim ImportoIVARiga As Decimal = Math.Round((Riga.VaTot * AssoggettamentoFiscale.Aliquota) / 100, 2, MidpointRounding.AwayFromZero)
                        ImportoRiga += Math.Round((ImportoIVARiga * AssoggettamentoFiscale.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                    End If
                    ' Credit-note causali flip the sign, so the example becomes -111.00.
                    If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Accredito Then ImportoRiga *= -1
                    ' Several rows on the same account add up: rows of 111.00 and 50.00 on account
                    ' A store 161.00.
                    If Not RateoRiscontoHash.ContainsKey((Riga.ContoProdotto & "").Trim) Then
                        RateoRiscontoHash.Add((Riga.ContoProdotto & "").Trim, ImportoRiga)
                    Else
                        RateoRiscontoHash.Item((Riga.ContoProdotto & "").Trim) += ImportoRiga
                    End If
                End If
            Next
            ' Same trailing-comma trim as for the saved-record list.
            If (ContoDefault & "").Trim.EndsWith(",") Then ContoDefault = (ContoDefault & "").Trim.TrimEnd(",")

            ' Row n reads controls whose IDs are ClientID plus _TextImporto_n,
            ' _RicercaConto_n_Hidden, _TextDesc_n, _DropRateoRisconto_n and _CheckAnalitica_n,
            ' plus the two date pickers through SelezionaData.GetRequest. These IDs must match the
            ' ones the body gives its row controls, or the script reads nothing for that row.
            For RigaCorrente As Integer = 1 To ListaContiMovimentati.Count
                CookieManager &= "&importo_" & RigaCorrente & "='+encodeURIComponent($('" & Me.ClientID & "_TextImporto_" & RigaCorrente & "').value)+'"
                CookieManager &= "&conto_" & RigaCorrente & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaConto_" & RigaCorrente & "_Hidden').value)+'"
                CookieManager &= "&desc_" & RigaCorrente & "='+encodeURIComponent($('" & Me.ClientID & "_TextDesc_" & RigaCorrente & "').value)+'"
                CookieManager &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataCompIni_" & RigaCorrente, "datacompini_" & RigaCorrente)
                CookieManager &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataCompFine_" & RigaCorrente, "datacompfine_" & RigaCorrente)
                CookieManager &= "&rateorisconto_" & RigaCorrente & "='+ encodeURIComponent($('" & Me.ClientID & "_DropRateoRisconto_" & RigaCorrente & "').value)+'"
                ' The checkbox is referenced by its ID as a global script name rather than through
                ' $(), and its checked state is sent as true or false.
                CookieManager &= "&checkanalitica_" & RigaCorrente & "='+encodeURIComponent(" & Me.ClientID & "_CheckAnalitica_" & RigaCorrente & ".checked) +'"
                NumeroRigheDefault += 1
            Next

            ' The range 0 To NumeroRigheVuote covers three blank rows. With two accounts the
            ' filled rows are 1 and 2 and the blank rows are 3, 4 and 5.
            For RigaVuota As Integer = 0 To NumeroRigheVuote
                CookieManager &= "&importo_" & NumeroRigheDefault + RigaVuota & "='+encodeURIComponent($('" & Me.ClientID & "_TextImporto_" & NumeroRigheDefault + RigaVuota & "').value)+'"
                CookieManager &= "&conto_" & NumeroRigheDefault + RigaVuota & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaConto_" & NumeroRigheDefault + RigaVuota & "_Hidden').value)+'"
                CookieManager &= "&desc_" & NumeroRigheDefault + RigaVuota & "='+encodeURIComponent($('" & Me.ClientID & "_TextDesc_" & NumeroRigheDefault + RigaVuota & "').value)+'"
                CookieManager &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataCompIni_" & NumeroRigheDefault + RigaVuota, "datacompini_" & NumeroRigheDefault + RigaVuota)
                CookieManager &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataCompFine_" & NumeroRigheDefault + RigaVuota, "datacompfine_" & NumeroRigheDefault + RigaVuota)
                CookieManager &= "&rateorisconto_" & NumeroRigheDefault + RigaVuota & "='+ encodeURIComponent($('" & Me.ClientID & "_DropRateoRisconto_" & NumeroRigheDefault + RigaVuota & "').value)+'"
                CookieManager &= "&checkanalitica_" & NumeroRigheDefault + RigaVuota & "='+encodeURIComponent(" & Me.ClientID & "_CheckAnalitica_" & NumeroRigheDefault + RigaVuota & ".checked) +'"
            Next

            ' Sends the highest row index, Count+1+NumeroRigheVuote: 5 in the two-account example.
            CookieManager &= "&ncontixratris=" & (NumeroRigheDefault + NumeroRigheVuote)
            GeneraUrl(CookieManager, False, False, True)
            ' Merges the two quoted lists: saved "'A'" plus default "'B','C'" gives "'A','B','C'".
            ' When there are no saved records the default list is used as it is.
            If (ContoDefault & "").Trim <> "" Then
                If (ListaContiDaEliminare & "").Trim <> "" Then
                    ListaContiDaEliminare &= "," & ContoDefault
                Else
                    ListaContiDaEliminare = ContoDefault
                End If
            End If
            ' The body is built first, from the totals, the saved records, the merged account list
            ' and the blank-row count. The footer receives the finished query string and the
            ' saved-records flag.
            ScrollTable.Body = GeneraWindowRateoRisconto_Tabella_Body(DbConnection, RateoRiscontoHash, ListaRateiRiscontiDaKFatt, ListaContiDaEliminare, NumeroRigheVuote)
            ScrollTable.Header = GeneraWindowRateoRisconto_Tabella_Header()
            ScrollTable.Footer = GeneraWindowRateoRisconto_Tabella_Footer(CookieManager, TabellaSenzaRate)

            ' Closing the window turns off the two key lists registered below under the same
            ' names, "windowrateorisconto" and "toolwindowrateorisconto".
            WindowRateoRisconto.OnCloseWindow = "DeActivateActionKeyList('windowrateorisconto');DeActivateFunctionKeyList('toolwindowrateorisconto');"
            Me.Controls.Add(WindowRateoRisconto)

            Dim WindowKeyAction As New KeyboardManager.KeyboardButtonsListAction
            ' Enter presses the confirm button identified by ClientID_ButtonConferma.
            WindowKeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim WindowRateoRischontoAction As New KeyboardManager(Login, WindowKeyAction, "windowrateorisconto")
            Me.Controls.Add(WindowRateoRischontoAction)

            Dim WindowKeyFunction As New KeyboardManager.KeyboardButtonsListFunction
            ' Registered with an empty function-key list, so the name that the close script
            ' deactivates exists.
            Dim WindowRateoRischontoFunction As New KeyboardManager(Login, WindowKeyFunction, "toolwindowrateorisconto")
            Me.Controls.Add(WindowRateoRischontoFunction)

            ' Two empty DIVs with fixed IDs are added to the control itself, outside the window;
            ' nothing here fills them.
            Dim ContainerRicerca As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerRicerca.ID = "Container4"
            Me.Controls.Add(ContainerRicerca)

            Dim ContainerRicerca2 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerRicerca2.ID = "Container5"
            Me.Controls.Add(ContainerRicerca2)

            ' Closed explicitly on success; the Finally check covers exits through an exception.
            DbConnection.Close()
        Catch ex As Exception
            ' Errors are logged and swallowed. If the failure comes before the window is added,
            ' the control renders without it.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table: a 60-pixel cell with the medium invoice icon, and a cell with the
    ''' translated explanation. The table is added to the given window.
    ''' </summary>
    Private Sub GeneraWindowRateoRisconto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'Crea Tabella Intestazione
            Dim TabellaIntestazione As New Table
            TabellaIntestazione.CssClass = "WhiteTable"
            TabellaIntestazione.Width = Unit.Percentage(100)
            'set di 3 px di margine
            TabellaIntestazione.CellPadding = 3
            TabellaIntestazione.CellSpacing = 3

            Dim FirstTableRow As New TableRow

            'Crea Icona 
            Dim IconCell As New TableCell
            IconCell.Width = Unit.Pixel(60)
            Dim Icona As New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium" & " " & "FattureVendita")
            IconCell.Controls.Add(Icona)
            FirstTableRow.Cells.Add(IconCell)

            'Crea descrizione operazione
            Dim SpiegazioneCell As New TableCell
            SpiegazioneCell.Text = Language.Translate("spiegazionegestionerateorisconto", "")
            FirstTableRow.Cells.Add(SpiegazioneCell)

            TabellaIntestazione.Rows.Add(FirstTableRow)
            Window.Controls.Add(TabellaIntestazione)
        Catch ex As Exception
            ' A failure here is logged only, and the window is still built without its heading.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a six-column header whose widths add up to 100% (10+16+24+15+25+10). The columns are
    ''' type, period, account, amount, description and analytics flag, and the body rows are
    ''' expected to follow that order.
    ''' </summary>
    Private Function GeneraWindowRateoRisconto_Tabella_Header() As Table
        Try
            Dim PopupRicerca As PopUpRicerca.PopupRicerca = Nothing
            Dim ButtonRicerca As HtmlControls.HtmlInputButton = Nothing

            Dim TabellaHeader As New Table
            TabellaHeader.CssClass = "CoolGrid"

            Dim TRHeader As New TableRow
            TRHeader.CssClass = "HeaderRow"

            Dim THTipo As New TableHeaderCell
            THTipo.Width = Unit.Percentage(10)
            THTipo.Text = Language.Translate("tipo", "")
            TRHeader.Cells.Add(THTipo)

            Dim THCompetenza As New TableHeaderCell
            THCompetenza.Width = Unit.Percentage(16)
            THCompetenza.Text = Language.Translate("competenza", "")
            TRHeader.Cells.Add(THCompetenza)

            Dim THConto As New TableHeaderCell
            THConto.Width = Unit.Percentage(24)
            THConto.Text = Language.Translate("conto", "")
            TRHeader.Cells.Add(THConto)


            Dim THImporto As New TableHeaderCell
            THImporto.Width = Unit.Percentage(15)
            THImporto.Text = Language.Translate("importo", "")
            TRHeader.Cells.Add(THImporto)

            Dim THDescrizione As New TableHeaderCell
            THDescrizione.Width = Unit.Percentage(25)
            THDescrizione.Text = Language.Translate("descrizione", "")
            TRHeader.Cells.Add(THDescrizione)

            Dim THAnalitica As New TableHeaderCell
            THAnalitica.Width = Unit.Percentage(10)
            THAnalitica.Text = Language.Translate("usaanalitica", "")
            TRHeader.Cells.Add(THAnalitica)

            TabellaHeader.Rows.Add(TRHeader)
            GeneraWindowRateoRisconto_Tabella_Header = TabellaHeader
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the function returns Nothing, and the caller assigns that to
            ' ScrollTable.Header.
            GeneraWindowRateoRisconto_Tabella_Header = Nothing
        End Try
    End Function
End Class
