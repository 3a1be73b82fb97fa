' Builds the GALDANEX stamping-label dialog for a production order and produces the related PDF
' prints. The window builder opens one ODBC connection and loads the order from the "chiaveordine"
' request value. It adds a header, a label-count box and a lookup whose contents depend on the
' production line: origin lots traced back through material withdrawals and a recursive helper, or
' mixture products from the order's bill rows. The confirm button posts these values through
' AjaxExecute, and the label print reads them back from the request. The other print methods
' generate a document, archive it on the order, then open it, and every method logs its exceptions
' instead of passing them on.
Imports System.IO
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports Siberix.ReportWriter
Imports Newtonsoft
Imports Newtonsoft.Json
Imports ExcelMaker

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    'Utility


    'Funzionalità

#End Region

#Region "GALDANEX"

    ''' <summary>
    ''' The one connection opened here is shared by every lookup, including the recursive helper,
    ''' and it is closed on success and again in Finally. The header is attached to Window before
    ''' anything else, while Tabella is attached only at the end. If any step throws, the window
    ''' therefore shows only the header, and the exception is logged.
    ''' </summary>
    Private Sub GALDANEXCartellinoStampaggio_GeneraWindow_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New Odbc.OdbcConnection
        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()


            'Intestazione
            Call GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_Intestazione(Window)

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim RigaTabella As Web.UI.WebControls.TableRow
            Dim CellaTabella As Web.UI.WebControls.TableCell

            RigaTabella = New Web.UI.WebControls.TableRow
            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(40)
            CellaTabella.CssClass = "BlueCell"
            CellaTabella.Text = Language("numcartellini")
            RigaTabella.Cells.Add(CellaTabella)
            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(60)
            Dim TextBox As New Web.UI.WebControls.TextBox
            ' This ID is read on the client as ClientID & "_TextCartellini" when the confirm Url
            ' is built below, so the two must change together.
            TextBox.ID = "TextCartellini"
            TextBox.CssClass = "InputWhite"
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(80)
            ' The check runs only in the browser. The print method converts numcartellini to
            ' Integer on the server, and a non-numeric value makes that print fail and be logged.
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")

            CellaTabella.Controls.Add(TextBox)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            Dim OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, Request("chiaveordine"), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A Chiave of 0 or below means the order was not found. The thrown message key reaches
            ' only the log through the Catch.
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")


            ' The branch below depends on the production line. Any line other than "LI00" gets an
            ' origin-lot lookup, but only when the order has exactly one bill row. "LI00" gets a
            ' mixture lookup built from all bill rows.
            Dim DistinteOrdine As ArrayList = Me.FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connessione, OrdineProduzione.Chiave, "")
            If OrdineProduzione.LineaProduzione <> "LI00" Then
                If DistinteOrdine.Count = 1 Then
                    ' ListaPrelievi records the stock-lot keys already handled across both
                    ' withdrawal passes, so a lot withdrawn several times is expanded only once.
                    ' ListaLottiRicevuti collects the stock records offered as origin lots and is
                    ' also filled by the helper.
                    Dim ListaPrelievi As New ArrayList
                    Dim ListaLottiRicevuti As New ArrayList
                    ' First pass: withdrawals made into the single bill row from warehouse "TR".
                    Dim Prelievi As ArrayList = Me.FunzioniControlloQualita.RecuperaPrelievi(Connessione, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProduzione, DistinteOrdine(0).Chiave, "TR", 0)
                    For Each Prelievo As FunzioniControlloQualita.Prelievo In Prelievi
                        Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzaLotto(Connessione, Prelievo.ChiaveLottoPrelievo)
                        If GiacenzaLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
                        If Not ListaPrelievi.Contains(GiacenzaLotto.Chiave) Then
                            ' Raw-material and WIP lots are offered directly. First-purchase and
                            ' contract-work lots are traced upstream by the helper, which appends
                            ' what it finds to the same list. Any other lot type contributes
                            ' nothing.
                            If GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoMateriaPrima OrElse GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoWIP Then
                                If Not ListaLottiRicevuti.Contains(GiacenzaLotto) Then
                                    ListaLottiRicevuti.Add(GiacenzaLotto)
                                End If
                            ElseIf GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoPrimoAcquisto OrElse GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoContoLavoro Then
                                Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(Connessione, ListaLottiRicevuti, GiacenzaLotto, "TR")
                                If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                            End If
                        End If
                        ' The key is recorded whatever the lot type, so a repeated withdrawal of
                        ' an unhandled lot is also skipped.
                        ListaPrelievi.Add(GiacenzaLotto.Chiave)
                    Next

                    ' Second pass: withdrawals into under-line stock for the same bill key and
                    ' warehouse. It reuses ListaPrelievi, so lots already seen in the first pass
                    ' are not expanded again.
                    Prelievi = Me.FunzioniControlloQualita.RecuperaPrelievi(Connessione, FunzioniControlloQualita.TipoDestinazionePrelievo.ScorteSottoLinea, DistinteOrdine(0).Chiave, "TR", 0)
                    For Each Prelievo As FunzioniControlloQualita.Prelievo In Prelievi
                        Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzaLotto(Connessione, Prelievo.ChiaveLottoPrelievo)
                        If GiacenzaLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
                        If Not ListaPrelievi.Contains(GiacenzaLotto.Chiave) Then
                            If GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoMateriaPrima OrElse GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoWIP Then
                                If Not ListaLottiRicevuti.Contains(GiacenzaLotto) Then
                                    ListaLottiRicevuti.Add(GiacenzaLotto)
                                End If
                            ElseIf GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoPrimoAcquisto OrElse GiacenzaLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoContoLavoro Then
                                Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(Connessione, ListaLottiRicevuti, GiacenzaLotto, "TR")
                                If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                            End If
                        End If
                        ListaPrelievi.Add(GiacenzaLotto.Chiave)
                    Next

                    RigaTabella = New Web.UI.WebControls.TableRow
                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(40)
                    CellaTabella.CssClass = "BlueCell"
                    If Language.ContainsKey("lottoorigine") Then
                        CellaTabella.Text = Language("lottoorigine")
                    Else
                        CellaTabella.Text = "lotto origine"
                    End If
                    RigaTabella.Cells.Add(CellaTabella)
                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(60)

                    ' The control ID "RicercaLottoOrigine" produces the client field
                    ' ClientID_RicercaLottoOrigine_Hidden, which the confirm Url reads. CHIAVE is
                    ' both the code field and the filter column.
                    Dim RicercaLottoOrigine As New PopUpRicerca.PopupRicerca(Login, "RicercaLottoOrigine", "dt_lotti_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    RicercaLottoOrigine.Width = Web.UI.WebControls.Unit.Percentage(80)
                    RicercaLottoOrigine.CodeField = "CHIAVE"
                    RicercaLottoOrigine.DescriptionField = "DESCRIZIONE"
                    Dim StringaChiaveTestataLotti As String = ""
                    ' The filter uses the header keys of the collected lots. For example, header
                    ' keys 12 and 15 give "12,15,", which is trimmed to "12,15" and becomes
                    ' "CHIAVE IN(12,15)".
                    For Each GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto In ListaLottiRicevuti
                        StringaChiaveTestataLotti &= GiacenzaLotto.ChiaveTestataLotto & ","
                    Next
                    If StringaChiaveTestataLotti.EndsWith(",") Then StringaChiaveTestataLotti = StringaChiaveTestataLotti.Remove(StringaChiaveTestataLotti.Length - 1, 1)
                    If If(StringaChiaveTestataLotti, "").Trim <> "" Then
                        RicercaLottoOrigine.Filter = "CHIAVE IN(" & StringaChiaveTestataLotti & ")"
                    Else
                        ' With no collected lots this filter replaces what would otherwise be an
                        ' empty IN() list.
                        RicercaLottoOrigine.Filter = "CHIAVE=0"
                    End If
                    RicercaLottoOrigine.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                    CellaTabella.Controls.Add(RicercaLottoOrigine)

                    RigaTabella.Cells.Add(CellaTabella)
                    Tabella.Rows.Add(RigaTabella)
                End If
            ElseIf OrdineProduzione.LineaProduzione = "LI00" Then
                Dim StringaMescole As String = ""
                ' Collects the codes of bill-row products whose type is "ME", doubling single
                ' quotes for the SQL literal. A product that cannot be read aborts the whole
                ' window.
                For Each DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                    Dim Prodotto As FunzioniProdotti.Prodotto = Me.FunzioniProdotti.PrelevaProdotto(Connessione, DistintaOrdine.CodiceProdotto, False, False)
                    If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                    If Prodotto.TipoProdotto = "ME" Then
                        StringaMescole &= Prodotto.Codice.Replace("'", "''") & ","
                    End If
                Next
                If StringaMescole.EndsWith(",") Then StringaMescole = StringaMescole.Remove(StringaMescole.Length - 1, 1)

                RigaTabella = New Web.UI.WebControls.TableRow
                CellaTabella = New Web.UI.WebControls.TableCell
                CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(40)
                CellaTabella.CssClass = "BlueCell"
                If Language.ContainsKey("mescola") Then
                    CellaTabella.Text = Language("mescola")
                Else
                    CellaTabella.Text = "mescola"
                End If
                RigaTabella.Cells.Add(CellaTabella)
                CellaTabella = New Web.UI.WebControls.TableCell
                CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(60)

                Dim Mescole As New PopUpRicerca.PopupRicerca(Login, "RicercaMescole", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Mescole.Width = Web.UI.WebControls.Unit.Percentage(80)
                Mescole.CodeField = "CODICE"
                Mescole.DescriptionField = "DESCRIZIONE"

                ' Splits the comma list into quoted items. For example, codes A and B'1 give
                ' "A,B''1" and then CODICE IN('A','B''1'). With no "ME" product the filter is
                ' IN(''), which matches only an empty code.
                Mescole.Filter = "CODICE IN('" & StringaMescole.Replace(",", "','") & "')"
                CellaTabella.Controls.Add(Mescole)

                RigaTabella.Cells.Add(CellaTabella)
                Tabella.Rows.Add(RigaTabella)
            End If

            RigaTabella = New Web.UI.WebControls.TableRow
            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.ColumnSpan = 2
            CellaTabella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right


            Dim Button As New Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            ' Request values are JavaScript-string-encoded because they are embedded in the
            ' single-quoted literal passed to AjaxExecute.
            Dim Url As String = "app=" & Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&chiaveordine=" & Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            ' The fragment '+ ... +' closes the JS string and concatenates the textbox value read
            ' at click time, not at render time.
            Url &= "&numcartellini='+ $('" & Me.ClientID & "_TextCartellini').value +'"
            ' These conditions repeat the ones that created the lookups, so the Url refers only to
            ' hidden fields that were actually rendered.
            If OrdineProduzione.LineaProduzione <> "LI00" Then
                If DistinteOrdine.Count = 1 Then
                    Url &= "&lottoorigine='+ $('" & Me.ClientID & "_RicercaLottoOrigine_Hidden').value +'"
                End If
            ElseIf OrdineProduzione.LineaProduzione = "LI00" Then
                Url &= "&mescola='+ $('" & Me.ClientID & "_RicercaMescole_Hidden').value +'"
            End If

            Me.GeneraUrl(Url, True, True, False)
            ' Disables the dialog's key lists, then posts the Url into the container named by the
            ' "container2" request value, with 'windowcartellinostampaggio' as the window
            ' identifier.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcartellinostampaggio');" &
                                             "DeActivateFunctionKeyList('toolwindowcartellinostampaggio');" &
                                             "AjaxExecute('" & Url & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcartellinostampaggio')")

            Button.Attributes.Add("class", "ButtonBlue")
            Button.Value = Language("conferma")
            CellaTabella.Controls.Add(Button)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)

            Connessione.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the Try block threw before the
            ' normal Close, so the connection is closed here instead.
            If Connessione.State <> 0 Then
                Connessione.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Expands one first-purchase or contract-work lot into its upstream raw-material and WIP lots,
    ''' appending them to the shared ListaLottiRicevuti. It reads the lot header and follows its
    ''' origin, which is either a production order or a supplier delivery row linked to a
    ''' contract-work order. For each withdrawal on the origin's bill rows, raw-material and WIP
    ''' lots are added once, and first-purchase or contract-work lots recurse with the same list and
    ''' warehouse. It returns True when the origin matches neither case, adding nothing. Any
    ''' exception, including one from a nested call, is logged and returns False, which the caller
    ''' turns into an exception.
    ''' </summary>
    Private Function GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(ByRef DBData As Odbc.OdbcConnection, ByRef ListaLottiRicevuti As ArrayList, ByVal GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto, ByVal MagazzinoTransitoProd As String) As Boolean
        Try
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBData, GiacenzaLotto.ChiaveTestataLotto)
            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
            ' A production-order origin is followed through the header-level reference key, while
            ' the supplier-delivery branch below uses the row-level key.
            If TestataLotto.TipoRiferimentoOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineProduzione AndAlso TestataLotto.ChiaveTestataRiferimentoOrigine > 0 Then 'Ordine di Produzione
                Dim FunzioniOrdineProduzione As New FunzioniOrdiniProduzione(Login)

                Dim DistinteOrdine As ArrayList = FunzioniOrdineProduzione.RecuperaDistinteOrdine(DBData, TestataLotto.ChiaveTestataRiferimentoOrigine, "")
                For Each DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdine
                    ' Withdrawals on the originating order's bill rows are read from the warehouse
                    ' passed in ("TR" from the window builder).
                    Dim ListaPrelievi As ArrayList = Me.FunzioniControlloQualita.RecuperaPrelievi(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProduzione, DistintaOrdine.Chiave, MagazzinoTransitoProd, 0)
                    For Each Prelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi
                        Dim GiacenzaLottoComponente As FunzioniControlloQualita.GiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, Prelievo.ChiaveLottoPrelievo)
                        If GiacenzaLottoComponente.Chiave <= 0 Then Throw New Exception("er_RecuraGiacenzaLottoComponente")
                        If GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoMateriaPrima OrElse GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoWIP Then
                            If Not ListaLottiRicevuti.Contains(GiacenzaLottoComponente) Then
                                ListaLottiRicevuti.Add(GiacenzaLottoComponente)
                            End If
                        ElseIf GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoPrimoAcquisto Then
                            Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                            If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                        ElseIf GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoContoLavoro Then
                            Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                            If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                        End If
                    Next
                Next
            ElseIf TestataLotto.TipoRiferimentoOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore AndAlso TestataLotto.ChiaveRigaRiferimentoOrigine > 0 Then 'Primo Acquisto
                Dim FunzioniDDTFornitore As New FunzioniDDTFornitore(Login)
                Dim RigaDDTFornitore As FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBData, TestataLotto.ChiaveRigaRiferimentoOrigine, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If RigaDDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")
                ' Only delivery rows of order type ContoLavoro with a linked order row are
                ' followed. Other rows add nothing, and the function still returns True.
                If RigaDDTFornitore.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro AndAlso RigaDDTFornitore.ChiaveRigaOrdine > 0 Then 'Ordine di Conto Lavoro
                    Dim FunzioniOrdineContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim RigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunzioniOrdineContoLavoro.RecuperaRigaOrdineContoLavoro(DBData, RigaDDTFornitore.ChiaveRigaOrdine, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")

                    Dim ListaDistinte As ArrayList = RigaOrdineContoLavoro.DistinteRiga
                    For Each Distinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ListaDistinte
                        ' Here the warehouse argument is the contract-work supplier of the order
                        ' row, not MagazzinoTransitoProd. The recursive calls below still pass
                        ' MagazzinoTransitoProd on unchanged.
                        Dim Prelievi As ArrayList = Me.FunzioniControlloQualita.RecuperaPrelievi(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaMDOConto, Distinta.Chiave, RigaOrdineContoLavoro.Fornitore, 0)
                        For Each PrelievoDistinta As FunzioniControlloQualita.Prelievo In Prelievi
                            Dim GiacenzaLottoComponente As FunzioniControlloQualita.GiacenzaLotto = Me.FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, PrelievoDistinta.ChiaveLottoPrelievo)
                            If GiacenzaLottoComponente.Chiave <= 0 Then Throw New Exception("er_RecuraGiacenzaLottoComponente")
                            If GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoMateriaPrima OrElse GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoWIP Then
                                If Not ListaLottiRicevuti.Contains(GiacenzaLottoComponente) Then
                                    ListaLottiRicevuti.Add(GiacenzaLottoComponente)
                                End If
                            ElseIf GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoPrimoAcquisto Then
                                Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                                If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                            ElseIf GiacenzaLottoComponente.TipoLotto = FunzioniControlloQualita.TipoLotto.LottoContoLavoro Then
                                Dim Risultato As Boolean = Me.GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                                If Risultato = False Then Throw New Exception("er_GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_RecuperaLottoRicevutoClienteAcquisto")
                            End If
                        Next
                    Next

                End If
            End If


            ' Reached also when neither origin case applies, so True means the lookup completed
            ' without error, not that any lot was added.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the dialog's header: an icon cell styled with Login.Icona and an explanation cell.
    ''' When the label is missing from Language, the raw key text is shown instead. Errors are
    ''' logged and leave the window without a header.
    ''' </summary>
    Private Sub GALDANEXCartellinoStampaggio_GeneraWindow_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            'Intestazione
            Dim IntestazioneTable As New Web.UI.WebControls.Table
            IntestazioneTable.CssClass = "WhiteTable"
            IntestazioneTable.Width = Web.UI.WebControls.Unit.Percentage(100)
            IntestazioneTable.CellPadding = 3
            IntestazioneTable.CellSpacing = 3
            Dim IntestazioneRow As Web.UI.WebControls.TableRow
            Dim IntestazioneCell As Web.UI.WebControls.TableCell
            IntestazioneRow = New Web.UI.WebControls.TableRow
            IntestazioneCell = New Web.UI.WebControls.TableCell
            IntestazioneCell.Width = Web.UI.WebControls.Unit.Pixel(100)
            Dim IconDiv As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            IntestazioneCell.Controls.Add(IconDiv)
            IntestazioneRow.Cells.Add(IntestazioneCell)

            IntestazioneCell = New Web.UI.WebControls.TableCell
            IntestazioneCell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionestampacartellinostampaggio") Then
                IntestazioneCell.Text = Language("spiegazionestampacartellinostampaggio")
            Else
                IntestazioneCell.Text = "spiegazionestampacartellinostampaggio"
            End If
            IntestazioneRow.Cells.Add(IntestazioneCell)
            IntestazioneTable.Rows.Add(IntestazioneRow)
            Window.Controls.Add(IntestazioneTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the confirm post. It reads the values put in the Url by the window builder,
    ''' generates the label PDF and opens it in the file viewer. Missing values fall back to 1
    ''' label, lot key 0 and an empty mixture. Any conversion or generation error is only logged,
    ''' and no viewer opens.
    ''' </summary>
    Private Sub GALDANEXCartellinoStampaggio_GeneraStampa()
        Try

            Dim StampaCartelliniStampaggio As New GALDANEX_CartellinoStampaggio(Login)
            Dim ChiaveOrdine As Integer = Request("chiaveordine")
            Dim NumeroCartellini As Integer = 1
            ' For example, numcartellini=3 prints 3 labels, while an absent or empty value keeps
            ' 1. Unlike the next two values, this one is not trimmed before the check.
            If If(Request("numcartellini"), "") <> "" Then NumeroCartellini = Request("numcartellini")
            Dim ChiaveLottoOrigine As Integer = 0
            If If(Request("lottoorigine"), "").Trim <> "" Then ChiaveLottoOrigine = Request("lottoorigine")
            Dim Mescola As String = ""
            If If(Request("mescola"), "").Trim <> "" Then Mescola = Request("mescola")

            Dim FileName As String = StampaCartelliniStampaggio.GeneraStampa(ChiaveOrdine, ChiaveLottoOrigine, NumeroCartellini, Mescola)

            ' An empty name from the generator is treated as a failed report and goes to the log.
            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            Dim scriptopen As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The returned name is placed in the viewer URL as is. The archiving methods below
            ' pass the same kind of returned value through Utility.DecryptData, but only for the
            ' archive call.
            scriptopen.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
            Me.Controls.Add(scriptopen)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Generates the production sheet for the order, archives it on the order as document type
    ''' "HTPSCHPRODUZIONE", then opens it. A failed archive (result 0 or below) throws before the
    ''' viewer script is added, so the sheet is shown only after it has been archived.
    ''' </summary>
    Private Sub GALDANEXShedaProduzione_GeneraStampa()
        Try

            Dim StampaSheedaProduzione As New GALDANEX_SchedaProduzione(Login)
            Dim ChiaveOrdine As Integer = Request("chiaveordine")

            Dim FileName As String = StampaSheedaProduzione.GeneraStampa(ChiaveOrdine)

            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            If If(FileName, "").Trim <> "" Then
                ' The archive receives the decrypted form of the name, while the viewer script
                ' below still uses the value exactly as returned.
                Dim Risultato As Integer = Me.FunzioniOrdiniProduzione.ArchiviaDocOrdineProduzione(Request("chiaveordine"), Utility.DecryptData(FileName), "HTPSCHPRODUZIONE")
                If Risultato <= 0 Then Throw New Exception("er_ArchiviaDocContrManuten")

                Dim scriptopen As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                scriptopen.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
                Me.Controls.Add(scriptopen)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the production sheet for the machine-parameter document, archived as type
    ''' "HTPMODPARMACCHINA". The viewer opens only when archiving returns a positive result.
    ''' </summary>
    Private Sub GALDANEXParametriMacchina_GeneraStampa()
        Try

            Dim StampaParametriMacchina As New GALDANEX_ParametriMacchina(Login)
            Dim ChiaveOrdine As Integer = Request("chiaveordine")

            Dim FileName As String = StampaParametriMacchina.GeneraStampa(ChiaveOrdine)

            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            If If(FileName, "").Trim <> "" Then
                ' The archive gets the decrypted name, and a result of 0 or below is logged
                ' instead of opening the document.
                Dim Risultato As Integer = Me.FunzioniOrdiniProduzione.ArchiviaDocOrdineProduzione(Request("chiaveordine"), Utility.DecryptData(FileName), "HTPMODPARMACCHINA")
                If Risultato <= 0 Then Throw New Exception("er_ArchiviaDocContrManuten")

                Dim scriptopen As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                scriptopen.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"
                Me.Controls.Add(scriptopen)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
