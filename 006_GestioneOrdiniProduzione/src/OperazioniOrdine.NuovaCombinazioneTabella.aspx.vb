' Builds the content of the "new combination" window for one production order as a step-by-step
' form that lets the operator pick a mold for the order's product, press and compound. It loads
' the order named by the request key chiaveordine. The product comes from the order row, the press
' from the planned work centre of the stamping phase, and the compound from the first
' bill-of-materials component of type "ME". The request parameters azione2, stampo and
' chiavedettaglio then decide which step is shown: the list of combinations, the list of details
' for one mold, or the final questions. Every button reposts through AjaxExecute with the
' parameters gathered so far, so the next request lands in the next step. One ODBC connection is
' shared by all lookups, and any exception is logged rather than raised.
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Globalization

Imports TelnoVan.Utils
Imports PWKernel.FunzioniContratti
Imports PWKernel.FunzioniAziende
Imports PWKernel.FunzioniDocumento
Imports PWKernel.FunzioniProdotti
Imports PWKernel.GestioneDatabase
Imports PWKernel.FunzioniContabilita
Imports PWKernel.FunzioniCentroProduttivo
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniCommenti


Imports System.Web.Configuration
Imports System.Net.Mail

Imports System.Data.Odbc
Imports System.Net.Mime

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Finestre"

#Region "Finestra Nuova Combinazione"
    ''' <summary>
    ''' Genera tabella per inserire i parametri di una nuova combinazione.
    ''' A valle dell risposta alle domande, avvia la generazione dei bottoni di tutte le combinazioni possibili.
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowNuovaCombinazione_Tabella(ByRef Window As WebWindow.WebWindow)

        ' ======================================================================================
        '
        '   ATTENZIONE 181120111
        '
        '   Questa sub si limita a gestire le combinazioni di prodotto  -  pressa  -  mescola
        '
        ' ======================================================================================

        Dim Connection As New OdbcConnection
        ' Everything from opening the connection to adding the tables sits in this one Try, so a
        ' failure at any point is logged and ends rendering. Whatever was already added to Window
        ' stays there, and the Finally block still releases the connection.
        Try

            ' The connection is opened once here and shared by every kernel lookup, every
            ' OdbcDataAdapter and every Utility.GetCodeValue call below. It must stay open until
            ' the last table row is built.
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            ' === ANALISI PARAMETRI 


            ' ---------------
            '   Prodotto ( indipendente da tutto )
            ' ---------------

            Dim CodiceProdotto As String = ""

            ' ---------------
            '   Mescola ( recuperata dalle distinte dell'ordine )
            '
            ' ---------------
            Dim CodiceMescola As String = ""

            ' ---------------
            '   Pressa ( recuperata dalla fase di stampaggio )
            ' ---------------
            Dim Impianto As String = ""

            ' This flag only matters in the final fallback branch, where it decides whether the
            ' press search box and confirm button are offered. It is set only when the stamping
            ' phase lookup returns a record with a positive key.
            Dim FaseStampaggioPresente As Boolean = False

            '==========================================================================================================

            Dim datiOrdine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connection, CInt(Request("chiaveordine")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' chiaveordine is converted with CInt in three separate lookups. If it is missing or
            ' not numeric, the first conversion throws and jumps to the Catch before the header is
            ' drawn, so the window gets no content.
            CodiceProdotto = datiOrdine.CodiceProdotto

            ' 25/02/2022 -- Aggiunto centro stampa estruso 
            ' Prima veniva recuperato l'impianto in esecuzione o  dal programma di produzione    oppure dal centro stampa gomma ai valori precedenti
            Dim datiStampaggio As FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(Connection, CInt(Request("chiaveordine")))

            ' A key greater than zero counts as "the order has a stamping phase". In that case the
            ' press is the phase's planned work centre, not any machine actually running it.
            ' Otherwise Impianto stays empty, which later forces the branch that asks for the
            ' missing parameters.
            If datiStampaggio.Chiave > 0 Then
                Impianto = datiStampaggio.CentroDiLavoroPrevisto
                FaseStampaggioPresente = True
            End If

            ' Passing an empty string as the last argument asks for the order's distinte with no
            ' further restriction. The rows are scanned in the order the kernel returns them.
            Dim DistinteCommessa As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connection, CInt(Request("chiaveordine")), "")
            For Each DistintaCommessa As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In DistinteCommessa
                Dim CodiceComponente As String = DistintaCommessa.CodiceProdotto
                ' Each component is loaded with its own PrelevaProdotto call until one matches. If
                ' no component has type "ME", CodiceMescola stays empty and the combination list
                ' cannot be shown.
                If FunzioniProdotti.PrelevaProdotto(Connection, CodiceComponente, False, False).TipoProdotto = "ME" Then
                    CodiceMescola = CodiceComponente
                    ' Exit For keeps only the first matching component. With two "ME" components
                    ' in the bill, the second is ignored for this combination.
                    Exit For
                End If
            Next

            ' === GENERAZIONE FINESTRA ===
            GeneraWindowNuovaCombinazione_Tabella_Intestazione(Window, Connection, CodiceProdotto, CodiceMescola, Impianto)


            ' The step is decided only from request parameters, and the order of the tests
            ' matters. Requests from the detail step still carry stampo, so chiavedettaglio has to
            ' be tested first. For example, azione2=inseriscicombinazione, stampo=S and
            ' chiavedettaglio=7 gives the questions step. The same request without chiavedettaglio
            ' gives the detail list. Any other azione2 gives the combination list.
            If (Request("azione2") = "inseriscicombinazione" OrElse Request("azione2") = "inseriscicombinazionedaordine") AndAlso Request("chiavedettaglio") <> "" Then

                ' ========================================================================================
                '   L'operatore ha selezionato un dettaglio stampo 
                ' ========================================================================================



                Dim TabellaScelteDettaglio As New Table
                TabellaScelteDettaglio.CssClass = "CoolGridSmall"
                TabellaScelteDettaglio.Width = Unit.Percentage(100)
                TabellaScelteDettaglio.CellPadding = 1
                TabellaScelteDettaglio.CellSpacing = 0

                Dim RigaScelteDettaglio As New TableRow
                Dim CellaScelteDettaglio As New TableCell
                CellaScelteDettaglio.CssClass = "BlueCell"

                ' The cell text is raw HTML with <BR> separators. The request value stampo is
                ' HTML-encoded before it is inserted. Each Language lookup falls back to its own
                ' key when the translation is missing, and GetCodeValue turns the mold code into
                ' its an_prod description.
                CellaScelteDettaglio.Text = "<BR>" & _
                    If(Language.ContainsKey("rispondialledomande"), Language("rispondialledomande"), "rispondialledomande") & _
                    If(Language.ContainsKey("stamposelezionato"), Language("stamposelezionato"), "stamposelezionato") & " : " & _
                    HttpUtility.HtmlEncode(Request("stampo")) & " - " & _
                    Utility.GetCodeValue(Connection, "an_prod", Request("stampo"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)

                ' chiavedettaglio goes through CInt, so a non-numeric value throws into the Catch.
                ' Here the loaded detail is used only to show its type description, mold number
                ' and position count.
                Dim dettagliostampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(Connection, CInt(Request("chiavedettaglio")))

                CellaScelteDettaglio.Text &= "<BR>" & _
                    Utility.GetCodeValue(Connection, "an_tipostampo", dettagliostampo.TipoStampo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & _
                    " N° Stampo : " & dettagliostampo.NumeroStampo & _
                    " N° Posizioni : " & dettagliostampo.NumeroPosizioni & "<BR><BR>"

                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)

                CellaScelteDettaglio = New TableCell
                Dim bottoneAnnulla As New HtmlInputButton
                bottoneAnnulla.Attributes.Add("class", "ButtonCancel")
                ' Every request value placed in these URLs goes through JavaScriptStringEncode.
                ' The whole URL ends up inside a single-quoted JavaScript literal in an onclick
                ' attribute, and a raw quote would break the call.
                Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                GeneraUrl(url, True, True, False)
                ' The cancel URL leaves out azione2, stampo and chiavedettaglio. The reposted
                ' request therefore fails both step tests at the top and falls back to the
                ' combination list for the same order.
                url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                ' AjaxExecute receives the URL, the container to refresh (taken from container2),
                ' the POST method and the window identifier windownuovacombinazione.
                url = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione')"
                bottoneAnnulla.Attributes.Add("onclick", url)

                CellaScelteDettaglio.Controls.Add(bottoneAnnulla)
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                TabellaScelteDettaglio.Rows.Add(RigaScelteDettaglio)

                ' === FINITIME GENERALI  ===

                ' Piastra intermedia ?
                RigaScelteDettaglio = New TableRow
                CellaScelteDettaglio = New TableCell
                ' The three question labels are fixed Italian text and are not looked up in
                ' Language like the other captions.
                CellaScelteDettaglio.Text = "Piastra intermedia ?"
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                CellaScelteDettaglio = New TableCell
                Dim checkOpzione As New HtmlInputCheckBox
                ' The confirm button reads these checkboxes by Me.ClientID & "_checkdomandaN".
                ' Renaming any of the three IDs requires the same change in the matching risposta
                ' line.
                checkOpzione.ID = "checkdomanda1"

                CellaScelteDettaglio.Controls.Add(checkOpzione)
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                TabellaScelteDettaglio.Rows.Add(RigaScelteDettaglio)

                ' Impostazione realtive di macchina necessarie
                RigaScelteDettaglio = New TableRow
                CellaScelteDettaglio = New TableCell
                CellaScelteDettaglio.Text = "Impostazione blocchi e parametri macchina inizio produzione ?"
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                CellaScelteDettaglio = New TableCell
                checkOpzione = New HtmlInputCheckBox
                checkOpzione.ID = "checkdomanda2"

                CellaScelteDettaglio.Controls.Add(checkOpzione)
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                TabellaScelteDettaglio.Rows.Add(RigaScelteDettaglio)

                ' Pulizia iniziale area stampaggio
                RigaScelteDettaglio = New TableRow
                CellaScelteDettaglio = New TableCell
                CellaScelteDettaglio.Text = "Pulizia iniziale area stampaggio ?"
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                CellaScelteDettaglio = New TableCell
                checkOpzione = New HtmlInputCheckBox
                checkOpzione.ID = "checkdomanda3"

                CellaScelteDettaglio.Controls.Add(checkOpzione)
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                TabellaScelteDettaglio.Rows.Add(RigaScelteDettaglio)


                RigaScelteDettaglio = New TableRow
                CellaScelteDettaglio = New TableCell
                ' The confirm cell spans both the question column and the checkbox column, so the
                ' button is right-aligned under the whole table.
                CellaScelteDettaglio.ColumnSpan = 2
                CellaScelteDettaglio.HorizontalAlign = HorizontalAlign.Right
                Dim bottoneConferma As New HtmlInputButton
                bottoneConferma.Attributes.Add("class", "ButtonBlue")
                bottoneConferma.Value = If(Language.ContainsKey("conferma"), Language("conferma"), "conferma")
                url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                ' azione2, chiavecombinazione, stampo and chiavedettaglio are passed on unchanged,
                ' so the request triggered by confirm still carries the complete selection from
                ' the earlier steps.
                url &= "&azione2=" & HttpUtility.JavaScriptStringEncode(Request("azione2"))
                url &= "&chiavecombinazione=" & HttpUtility.JavaScriptStringEncode(Request("chiavecombinazione"))
                url &= "&stampo=" & HttpUtility.JavaScriptStringEncode(Request("stampo"))
                url &= "&chiavedettaglio=" & HttpUtility.JavaScriptStringEncode(Request("chiavedettaglio"))
                ' The server-side string closes the JavaScript literal, inserts the checkbox's
                ' checked property and reopens the literal. The value is therefore read only at
                ' click time and sent as true or false, for example &risposta1=true. $ must return
                ' the element itself, because .checked is read directly.
                url &= "&risposta1='+ $('" & Me.ClientID & "_checkdomanda1').checked +'"
                url &= "&risposta2='+ $('" & Me.ClientID & "_checkdomanda2').checked +'"
                url &= "&risposta3='+ $('" & Me.ClientID & "_checkdomanda3').checked +'"

                GeneraUrl(url, True, True, False)
                url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                ' Before posting, the action-key and function-key lists of the window and of its
                ' toolbar are deactivated. The AjaxExecute call then reloads container2 with the
                ' confirmed answers.
                bottoneConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione')")

                CellaScelteDettaglio.Controls.Add(bottoneConferma)
                RigaScelteDettaglio.Cells.Add(CellaScelteDettaglio)
                TabellaScelteDettaglio.Rows.Add(RigaScelteDettaglio)

                ' The questions step adds only this table. The detail list and the combination
                ' list are not built in the same request.
                Window.Controls.Add(TabellaScelteDettaglio)

            ElseIf (Request("azione2") = "inseriscicombinazione" OrElse Request("azione2") = "inseriscicombinazionedaordine") AndAlso Request("stampo") <> "" Then

                ' L'operatore ha selezionato il codide stampo
                ' Invio la possibilità di selezionare il dettaglio fra quelli disponibili
                Dim TabellaSelezioneDettaglio As New Table
                TabellaSelezioneDettaglio.CssClass = "CoolGridSmall"
                TabellaSelezioneDettaglio.Width = Unit.Percentage(100)
                TabellaSelezioneDettaglio.CellPadding = 1
                TabellaSelezioneDettaglio.CellSpacing = 0

                Dim RigaSelezioneDettaglio As New TableRow
                Dim CellaSelezioneDettaglio As New TableCell
                CellaSelezioneDettaglio.CssClass = "BlueCell"
                ' The title spans the type, number and position columns, and the cancel button
                ' sits in the fourth, narrow column.
                CellaSelezioneDettaglio.ColumnSpan = 3

                CellaSelezioneDettaglio.Text = If(Language.ContainsKey("selezionaildettagliostampoperstampo"), Language("selezionaildettagliostampoperstampo"), "selezionaildettagliostampoperstampo") & " : " & _
                    HttpUtility.HtmlEncode(Request("stampo")) & " - " & _
                    Utility.GetCodeValue(Connection, "an_prod", Request("stampo"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)

                RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)

                CellaSelezioneDettaglio = New TableCell
                Dim bottoneAnnulla As New HtmlInputButton
                bottoneAnnulla.Attributes.Add("class", "ButtonCancel")
                ' Like the other cancel button, this URL drops azione2 and stampo so the repost
                ' returns to the combination list. Unlike the first one, it also deactivates the
                ' key lists before posting.
                Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                GeneraUrl(url, True, True, False)
                url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                bottoneAnnulla.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione')")

                CellaSelezioneDettaglio.Controls.Add(bottoneAnnulla)
                RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)
                TabellaSelezioneDettaglio.Rows.Add(RigaSelezioneDettaglio)


                ' OK Posso passare a selezionare il dettaglio
                RigaSelezioneDettaglio = New TableRow
                RigaSelezioneDettaglio.CssClass = "HeaderRow"
                Dim CellaHeader As TableHeaderCell
                CellaHeader = New TableHeaderCell
                ' The column widths are 50, 24, 24 and 2 percent, which add up to the full table
                ' width.
                CellaHeader.Width = Unit.Percentage(50)
                CellaHeader.Text = If(Language.ContainsKey("tipostampo"), Language("tipostampo"), "tipostampo")
                RigaSelezioneDettaglio.Cells.Add(CellaHeader)

                CellaHeader = New TableHeaderCell
                CellaHeader.Text = If(Language.ContainsKey("numerostampo"), Language("numerostampo"), "numerostampo")
                CellaHeader.Width = Unit.Percentage(24)
                RigaSelezioneDettaglio.Cells.Add(CellaHeader)

                CellaHeader = New TableHeaderCell
                CellaHeader.Text = If(Language.ContainsKey("numeroposizioni"), Language("numeroposizioni"), "numeroposizioni")
                CellaHeader.Width = Unit.Percentage(24)

                RigaSelezioneDettaglio.Cells.Add(CellaHeader)
                CellaHeader = New TableHeaderCell
                CellaHeader.Width = Unit.Percentage(2)
                CellaHeader.Text = " "
                RigaSelezioneDettaglio.Cells.Add(CellaHeader)
                TabellaSelezioneDettaglio.Rows.Add(RigaSelezioneDettaglio)


                ' The ? placeholder is filled from the parameter added next. Because this branch
                ' runs only when stampo is non-empty, the query always receives a real mold code.
                Dim scriptdettagliostampo As String = "SELECT * FROM an_prod_detsta WHERE CODICEPRODOTTO=? "
                Dim comando_dettagliostampo As New OdbcDataAdapter(scriptdettagliostampo, Connection)
                comando_dettagliostampo.SelectCommand.Parameters.AddWithValue("@stampo", If(Request("stampo"), ""))
                Dim tabella_dettagliostampo As New DataTable
                ' All rows are loaded into memory before the loop. The loop then reads from the
                ' DataTable while GetCodeValue runs its own lookups on the same connection for
                ' each row.
                comando_dettagliostampo.Fill(tabella_dettagliostampo)
                Dim reader As IDataReader = tabella_dettagliostampo.CreateDataReader
                While reader.Read
                    RigaSelezioneDettaglio = New TableRow

                    Dim bottoneAccetta As HtmlInputButton

                    CellaSelezioneDettaglio = New TableCell
                    ' The type code of each detail row is resolved to its an_tipostampo
                    ' description, which costs one extra lookup per row.
                    CellaSelezioneDettaglio.Text = Utility.GetCodeValue(Connection, "an_tipostampo", reader("TIPOSTAMPO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                    RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)
                    CellaSelezioneDettaglio = New TableCell
                    CellaSelezioneDettaglio.Text = reader("NUMEROSTAMPO")
                    RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)
                    CellaSelezioneDettaglio = New TableCell
                    CellaSelezioneDettaglio.Text = reader("NUMEROPOSIZIONI")
                    RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)
                    CellaSelezioneDettaglio = New TableCell

                    bottoneAccetta = New HtmlInputButton
                    bottoneAccetta.Attributes.Add("class", "ButtonAccept")
                    url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                    url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                    url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                    url &= "&azione2=" & HttpUtility.JavaScriptStringEncode(Request("azione2"))
                    url &= "&chiavecombinazione=" & HttpUtility.JavaScriptStringEncode(Request("chiavecombinazione"))
                    url &= "&stampo=" & HttpUtility.JavaScriptStringEncode(Request("stampo"))
                    ' The row's CHIAVE becomes chiavedettaglio. Clicking this button therefore
                    ' sends the next request to the questions step, while azione2,
                    ' chiavecombinazione and stampo are carried along unchanged.
                    url &= "&chiavedettaglio=" & reader("CHIAVE")
                    GeneraUrl(url, True, True, False)
                    url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                    bottoneAccetta.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione')")

                    CellaSelezioneDettaglio.Controls.Add(bottoneAccetta)
                    RigaSelezioneDettaglio.Cells.Add(CellaSelezioneDettaglio)
                    TabellaSelezioneDettaglio.Rows.Add(RigaSelezioneDettaglio)
                End While
                Window.Controls.Add(TabellaSelezioneDettaglio)

            Else
                ' All three codes must be non-empty to list combinations. For example, an order
                ' without a stamping phase has Impianto = "" and always gets the "missing
                ' parameters" table instead.
                If CodiceProdotto <> "" AndAlso CodiceMescola <> "" AndAlso Impianto <> "" Then

                    ' ==============================================================================
                    '   Presento gli stampi delle combinazioni prodotto - pressa - mescola
                    ' ==============================================================================

                    Dim TabellaCombinazioni As New Table
                    TabellaCombinazioni.CssClass = "CoolGridSmall"
                    TabellaCombinazioni.Width = Unit.Percentage(100)
                    TabellaCombinazioni.CellPadding = 1
                    TabellaCombinazioni.CellSpacing = 0

                    Dim RigaCombinazioni As New TableRow
                    RigaCombinazioni.CssClass = "HeaderRow"
                    Dim CellaCombinazioni As TableCell
                    Dim HeaderCell As New TableHeaderCell
                    ' The mold header spans two columns at 98 percent, and the last 2 percent
                    ' column holds the accept buttons of each row.
                    HeaderCell.Width = Unit.Percentage(98)
                    HeaderCell.ColumnSpan = 2
                    HeaderCell.Text = If(Language.ContainsKey("stampo"), Language("stampo"), "stampo")
                    RigaCombinazioni.Cells.Add(HeaderCell)


                    HeaderCell = New TableHeaderCell
                    HeaderCell.Width = Unit.Percentage(2)
                    RigaCombinazioni.Cells.Add(HeaderCell)
                    TabellaCombinazioni.Rows.Add(RigaCombinazioni)


                    ' === RIGHE DERIVATE DA COMBINAZIONI 

                    RigaCombinazioni = New TableRow
                    ' The orange row is only a section caption. Its empty second cell keeps the
                    ' three-column layout of the grid.
                    RigaCombinazioni.CssClass = "OrangeRow"
                    CellaCombinazioni = New TableCell
                    CellaCombinazioni.ColumnSpan = 2
                    CellaCombinazioni.Text = If(Language.ContainsKey("righederivatedacombinazioni"), Language("righederivatedacombinazioni"), "righederivatedacombinazioni")
                    RigaCombinazioni.Cells.Add(CellaCombinazioni)
                    CellaCombinazioni = New TableCell
                    RigaCombinazioni.Cells.Add(CellaCombinazioni)
                    TabellaCombinazioni.Rows.Add(RigaCombinazioni)

                    ' ODBC binds ? placeholders by position, not by the names given to
                    ' AddWithValue. The parameters must therefore be added in the order product,
                    ' press, compound.
                    Dim scriptcombinazioni As String = "SELECT * FROM dt_stamppresmesc WHERE PRODOTTO=? AND PRESSA=? AND MESCOLA=?"
                    Dim comandocombinazioni As New OdbcDataAdapter(scriptcombinazioni, Connection)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@prodotto", CodiceProdotto)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@pressa", Impianto)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@mescola", CodiceMescola)
                    Dim tabella_combinazioni As New DataTable
                    comandocombinazioni.Fill(tabella_combinazioni)
                    Dim reader As IDataReader = tabella_combinazioni.CreateDataReader
                    While reader.Read
                        RigaCombinazioni = New TableRow
                        CellaCombinazioni = New TableCell
                        CellaCombinazioni.ColumnSpan = 2
                        CellaCombinazioni.Text = reader("STAMPO") & " - " & _
                            Utility.GetCodeValue(Connection, "an_prod", reader("STAMPO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)

                        ' The supplier code and its RAGIONE from an_enti are appended only when
                        ' the row's FORNITORE is not an empty string.
                        If reader("FORNITORE") <> "" Then
                            CellaCombinazioni.Text &= " " & reader("FORNITORE") & " - " & Utility.GetCodeValue(Connection, "an_enti", reader("FORNITORE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                        End If
                        RigaCombinazioni.Cells.Add(CellaCombinazioni)

                        CellaCombinazioni = New TableCell
                        Dim bottoneAccetta As New HtmlInputButton
                        bottoneAccetta.Attributes.Add("class", "ButtonAccept")
                        Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                        url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                        url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                        ' This button sets azione2=inseriscicombinazione, the stored combination
                        ' key and its mold, but no chiavedettaglio. The next request therefore
                        ' shows the detail list for that mold.
                        url &= "&azione2=inseriscicombinazione"
                        url &= "&chiavecombinazione=" & reader("CHIAVE")
                        url &= "&stampo=" & reader("STAMPO")
                        GeneraUrl(url, True, True, False)
                        url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                        bottoneAccetta.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione')")

                        CellaCombinazioni.Controls.Add(bottoneAccetta)
                        RigaCombinazioni.Cells.Add(CellaCombinazioni)
                        TabellaCombinazioni.Rows.Add(RigaCombinazioni)
                    End While
                    reader.Close()


                    ' === RIGHE DERIVATE DAGLI ORDINI PRECEDENTI === 

                    RigaCombinazioni = New TableRow
                    RigaCombinazioni.CssClass = "OrangeRow"
                    CellaCombinazioni = New TableCell
                    CellaCombinazioni.ColumnSpan = 2
                    ' The second section lists the mold used by the most recent earlier order with
                    ' the same product, press and compound.
                    CellaCombinazioni.Text = If(Language.ContainsKey("stampoordineprecedente"), Language("stampoordineprecedente"), "stampoordineprecedente")
                    RigaCombinazioni.Cells.Add(CellaCombinazioni)
                    CellaCombinazioni = New TableCell
                    RigaCombinazioni.Cells.Add(CellaCombinazioni)
                    TabellaCombinazioni.Rows.Add(RigaCombinazioni)

                    ' N.B. se è impostato il prodotto in qualche ordine precendente, allora cerco la prima riga che ha i 3 prodotti
                    scriptcombinazioni = "SELECT STAMPO,NUMEROORDINE,DATAORDINE,CHIAVE FROM dt_ordprz_prstme " & _
                        " WHERE PRODOTTO=? AND PRESSA=? AND MESCOLA=? ORDER BY DATAORDINE DESC"

                    ' The same positional parameter order applies here as in the first query. The
                    ' adapter, the DataTable and the reader variables are reused for the second
                    ' section.
                    comandocombinazioni = New OdbcDataAdapter(scriptcombinazioni, Connection)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@prodotto", CodiceProdotto)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@pressa", Impianto)
                    comandocombinazioni.SelectCommand.Parameters.AddWithValue("@mescola", CodiceMescola)
                    tabella_combinazioni = New DataTable
                    comandocombinazioni.Fill(tabella_combinazioni)
                    reader = tabella_combinazioni.CreateDataReader
                    While reader.Read
                        RigaCombinazioni = New TableRow
                        CellaCombinazioni = New TableCell
                        CellaCombinazioni.Text = reader("STAMPO") & " - " & _
                            Utility.GetCodeValue(Connection, "an_prod", reader("STAMPO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                        RigaCombinazioni.Cells.Add(CellaCombinazioni)

                        CellaCombinazioni = New TableCell
                        CellaCombinazioni.Text = If(Language.ContainsKey("ordine"), Language("ordine"), "ordine") & " : " & reader("NUMEROORDINE") & " " & _
                             DateTime.ParseExact(reader("DATAORDINE"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                        RigaCombinazioni.Cells.Add(CellaCombinazioni)

                        CellaCombinazioni = New TableCell
                        Dim bottoneAccetta As New HtmlInputButton
                        bottoneAccetta.Attributes.Add("class", "ButtonAccept")
                        Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & ""
                        url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                        url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                        ' The different azione2 value still passes the step tests at the top, so
                        ' the same detail and question steps follow. Each later step copies
                        ' azione2 forward, so the choice's origin stays in every following
                        ' request.
                        url &= "&azione2=inseriscicombinazionedaordine"
                        ' Here chiavecombinazione carries the key of the earlier-order row from
                        ' dt_ordprz_prstme, not a dt_stamppresmesc key. Which table the key
                        ' belongs to depends on the azione2 value sent with it.
                        url &= "&chiavecombinazione=" & reader("CHIAVE")
                        url &= "&stampo=" & reader("STAMPO")
                        GeneraUrl(url, True, True, False)
                        url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                        bottoneAccetta.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione');")

                        CellaCombinazioni.Controls.Add(bottoneAccetta)
                        RigaCombinazioni.Cells.Add(CellaCombinazioni)
                        TabellaCombinazioni.Rows.Add(RigaCombinazioni)

                        ' Exit While ends the loop after the first row, so at most one earlier
                        ' order is offered.
                        Exit While
                    End While
                    reader.Close()

                    ' The combination table is added only after both sections are filled. An error
                    ' in either section leaves it off the window entirely.
                    Window.Controls.Add(TabellaCombinazioni)

                Else

                    Dim Tabella As New Table
                    Tabella.CssClass = "InTable"
                    Tabella.Width = Unit.Percentage(100)
                    Tabella.CellPadding = 1
                    Tabella.CellSpacing = 0

                    Dim Riga As New TableRow
                    Riga.CssClass = "HeaderRow"
                    Dim Cella As TableCell
                    Dim header As New TableHeaderCell
                    header.Text = If(Language.ContainsKey("stampo"), Language("stampo"), "stampo")
                    Riga.Cells.Add(header)

                    Tabella.Rows.Add(Riga)

                    ' se non c'è almeno una combinazione allora devo andare a cercare tutti gli elementi necessari
                    Riga = New TableRow
                    Cella = New TableCell
                    Cella.CssClass = "RedCell"
                    ' The red message row is shown whenever the product, compound or press is
                    ' empty, whatever the cause.
                    Cella.Text = If(Language.ContainsKey("mancanoalcuniparametriperpoterselezionarelacombinazione"), Language("mancanoalcuniparametriperpoterselezionarelacombinazione"), "mancanoalcuniparametriperpoterselezionarelacombinazione")
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)

                    Riga = New TableRow
                    Cella = New TableCell
                    Cella.Text = "&nbsp;"
                    Riga.Cells.Add(Cella)
                    Tabella.Rows.Add(Riga)


                    ' The press picker is offered only when a stamping phase exists. Without one,
                    ' only the message is shown, and this window gives no way to continue.
                    If FaseStampaggioPresente Then

                        ' L'ordine ha una fase di stampaggio: si può indicare la pressa

                        ' === INSERIMENTO PRESSA  ===
                        Riga = New TableRow
                        Cella = New TableCell
                        Dim Etichetta As New Label
                        Etichetta.CssClass = "BlueCell"
                        Etichetta.Width = Unit.Pixel(200)
                        If Language.ContainsKey("pressa") Then
                            Etichetta.Text = Language("pressa")
                        Else
                            Etichetta.Text = "pressa"
                        End If
                        Cella.Controls.Add(Etichetta)

                        ' A search popup over an_prz_impianti, identified as RicercaPressa, is
                        ' created. Its hidden field is read by the confirm button below.
                        Dim odl As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaPressa", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                        odl.Width = Unit.Percentage(80)
                        odl.CodeField = "CODICE"
                        odl.DescriptionField = "DESCRIZIONE"

                        ' The filter keeps presses whose LINEAPRODUZIONE contains the order's
                        ' production line as a substring. An empty line value gives LIKE '%%',
                        ' which matches every press.
                        odl.Filter = "LINEAPRODUZIONE LIKE'%" & datiOrdine.LineaProduzione & "%'"

                        ' 06/04/2022 : correzione risoluzione errore 278029
                        If (Request("impiantoprevisto") & "").Trim <> "" Then
                            odl.Value = Request("impiantoprevisto")
                        End If

                        Cella.Controls.Add(odl)
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)

                        ' === CONFERMA  ===
                        Riga = New TableRow
                        Cella = New TableCell
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Dim bottoneConferma As New HtmlInputButton
                        bottoneConferma.Attributes.Add("class", "ButtonBlue")
                        bottoneConferma.ID = "ButtonConferma"
                        If Language.ContainsKey("conferma") Then
                            bottoneConferma.Value = Language("conferma")
                        Else
                            bottoneConferma.Value = "conferma"
                        End If
                        Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                        url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                        url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                        url &= "&azione2=inseriscipressacombinazione"
                        url &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
                        ' The chosen press is read at click time from the popup's hidden field,
                        ' then passed through encodeURIComponent and escape before being appended.
                        ' azione2=inseriscipressacombinazione is not one of the values tested at
                        ' the top of this method.
                        url &= "&pressa='+ escape(encodeURIComponent($('" & Me.ClientID & "_RicercaPressa_Hidden').value)) +'"
                        GeneraUrl(url, True, True, False)
                        bottoneConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windownuovacombinazione');DeActivateFunctionKeyList('toolwindownuovacombinazione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownuovacombinazione');")
                        Cella.Controls.Add(bottoneConferma)
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)

                    End If
                    Window.Controls.Add(Tabella)

                End If

            End If


            ' The connection is closed here on success. The Finally block closes it again only if
            ' it is still open, which covers the exception path.
            Connection.Close()

        Catch ex As Exception
            ' The exception is logged together with the current user and is not rethrown. The
            ' caller gets no error, and the window shows whatever was added before the failure.
            Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            ' Testing the state first means the Finally block does nothing after a normal Close,
            ' and closes the connection only when an exception interrupted the Try.
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
        End Try

    End Sub

#End Region

#End Region
End Class
