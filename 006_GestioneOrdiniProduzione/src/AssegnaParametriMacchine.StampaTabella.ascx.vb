' Builds the filter row and the paged data grid of a user control that lists records of
' dt_stamppresmesc. Each record combines a stamp, a press, a compound, an optional supplier and,
' unless the request carries origine=GestioneProdotti, a product. The search values travel in the
' request as cercaprodotto, cercastampo, cercapressa, cercamescola and cercafornitore.
' StampaTabella_HerderRow_Filtri reads them to prefill the search popups, and StampaTabella_Dati
' reads the same keys to build its WHERE clause, so the visible filters and the query stay
' aligned. StampaTabella_Dati resolves the sort column through ColonnaOrdinamentoTabella, uses the
' class members ActualPage, NumeroRighePerPagina, TotalPage, Ord_Dettaglio and Ord_Verso for
' paging and sorting, and calls StampaTabella_Dati_CascadeMenu once per row to append the action
' menu cell.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici


Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

#Region " Routine Standard "

    'StrutturaLogin contenente le informazioni dell'utente collegato

    'Classe di utilita

    'Dizionario contenente le traduzioni della pagina

    'Dizionario contenente le impostazioni della funzione

    'Numero di righe da visualizzare per pagina

    'Numero di pagine totali

    'Numero pagina corrente

    'Variabile per la memorizzazione del dettaglio su cui fare l'ordinamento

    'Variabile per la definizione del verso di ordinamento

#End Region


#Region " Filtri "

    ''' <summary>
    ''' Appends one filter row to Table whose cells line up with the data columns built by
    ''' StampaTabella_Dati: the optional product search, then stamp, press, compound and supplier
    ''' searches, an empty cell under the alert column and the search button under the menu column.
    ''' The row is added only at the end, so an exception before that leaves Table without a filter
    ''' row and is only logged.
    ''' </summary>
    Private Sub StampaTabella_HerderRow_Filtri(ByRef Table As Table)
        Try
            'Stringa per postback del filtra
            Dim Postaback_Filtra As String
            ' The search URL starts from the current app, page and azione, so pressing the button
            ' re-runs the same action of the page.
            Postaback_Filtra = "app=" & Request("app")
            Postaback_Filtra &= "&page=" & Request("page")
            Postaback_Filtra &= "&azione=" & Request("azione")
            ' GeneraUrl is applied here with the fourth flag False, while the menu links in
            ' StampaTabella_Dati_CascadeMenu pass True; the resulting string is what the onclick
            ' script below posts.
            GeneraUrl(Postaback_Filtra, True, True, False, True)


            'Aggiunta riga filtri
            Dim FilterRow As New TableRow
            FilterRow.CssClass = "TrSearch"
            FilterRow.VerticalAlign = VerticalAlign.Top

            ' The product search is skipped when the control is opened from GestioneProdotti,
            ' matching the product column that StampaTabella_Dati omits in the same case; a
            ' missing origine counts as any other origin.
            If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then
                'Aggiunta prodotto
                Dim Cell As New TableCell
                ' Product, stamp and compound searches all look up an_prod; every popup gets the
                ' same container2 and container3 values and the company connection string from
                ' Login.
                Dim ProdottoSearch As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                ProdottoSearch.Width = Unit.Percentage(90)
                ' A blank or missing request value leaves the popup empty; otherwise it is
                ' prefilled, so the last search stays visible after the reload.
                If Request("cercaprodotto") IsNot Nothing AndAlso Request("cercaprodotto") <> "" Then
                    ProdottoSearch.Value = Request("cercaprodotto")
                End If

                Cell.Controls.Add(ProdottoSearch)
                FilterRow.Cells.Add(Cell)
            End If

            'Aggiunta stampo
            Dim CellStampo As New TableCell
            Dim StampoSearch As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaStampo", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            StampoSearch.Width = Unit.Percentage(90)
            If Request("cercastampo") IsNot Nothing AndAlso Request("cercastampo") <> "" Then
                StampoSearch.Value = Request("cercastampo")
            End If

            CellStampo.Controls.Add(StampoSearch)
            FilterRow.Cells.Add(CellStampo)

            'Aggiunta pressa
            Dim CellPressa As New TableCell
            ' Presses are looked up in an_prz_impianti, the same table used to describe the PRESSA
            ' column of the grid.
            Dim PressaSearch As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaPressa", "an_prz_impianti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            PressaSearch.Width = Unit.Percentage(90)
            If Request("cercapressa") IsNot Nothing AndAlso Request("cercapressa") <> "" Then
                PressaSearch.Value = Request("cercapressa")
            End If

            CellPressa.Controls.Add(PressaSearch)
            FilterRow.Cells.Add(CellPressa)


            'Aggiunta fase Mescola
            Dim CellMescola As New TableCell
            Dim MescolaSearch As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaMescola", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            MescolaSearch.Width = Unit.Percentage(90)
            If Request("cercamescola") IsNot Nothing AndAlso Request("cercamescola") <> "" Then
                MescolaSearch.Value = Request("cercamescola")
            End If

            CellMescola.Controls.Add(MescolaSearch)
            FilterRow.Cells.Add(CellMescola)


            'Aggiunta fornitore
            Dim CellFornitore As New TableCell
            ' Suppliers come from an_enti with RAGIONE as description, as in the FORNITORE cell of
            ' the grid.
            Dim FornitoreSearch As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaFornitore", "an_enti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            FornitoreSearch.Width = Unit.Percentage(90)
            FornitoreSearch.DescriptionField = "RAGIONE"
            If Request("cercafornitore") IsNot Nothing AndAlso Request("cercafornitore") <> "" Then
                FornitoreSearch.Value = Request("cercafornitore")
            End If

            CellFornitore.Controls.Add(FornitoreSearch)
            FilterRow.Cells.Add(CellFornitore)

            'Aggiunta cella vuota
            Dim CellButton As New TableCell
            ' Placeholder under the alert column of the data rows, which keeps the search button
            ' under the menu column.
            FilterRow.Cells.Add(CellButton)

            'Aggiunta cella cerca
            Dim CellCerca As New TableCell
            Dim Cerca As New System.Web.UI.HtmlControls.HtmlInputButton
            Cerca.ID = "ButtonCerca"
            Cerca.Attributes.Add("class", "ButtonSearch")
            ' The click posts the filter URL through AjaxExecute into container1, while every menu
            ' action targets container2; the container name is JavaScript-escaped because it is
            ' written inside a quoted script literal.
            Cerca.Attributes.Add("onclick", "AjaxExecute('" & Postaback_Filtra & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
            CellCerca.Controls.Add(Cerca)
            FilterRow.Cells.Add(CellCerca)

            'Aggiunta riga alla tabella
            Table.Rows.Add(FilterRow)

        Catch ex As Exception
            'Si è verificato un errore, lo scrivo sul db
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region


#Region " Dati "
    ''' <summary>
    ''' Queries one page of dt_stamppresmesc filtered by company and by the cerca* request values.
    ''' It sets TotalPage from a separate COUNT(*) with the same conditions and turns each record
    ''' into a TableRow. If anything throws, it logs the error and returns Nothing, so the caller
    ''' must handle a missing table.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As OdbcConnection) As Table
        Try
            Dim TableDati As New Table
            TableDati.CssClass = "CoolGridSmall"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellSpacing = 0
            TableDati.CellPadding = 0

            'Stringa di l'SQL principale per il recupero dei dati
            Dim sql As String
            sql = "SELECT * FROM dt_stamppresmesc"

            'Stringa contenente le condizioni dell'SQL
            Dim Where As String
            'Valori dei parametri delle condizioni, nell'ordine dei segnaposto
            Dim ParametriWhere As New List(Of String)
            ' Records with a NULL or empty DITTA are shown to every company, alongside those of
            ' the logged-in company.
            Where = " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            ' ODBC placeholders are positional, so values go into ParametriWhere in the same order
            ' as their ? marks appear in Where. Concatenating with "" turns a Nothing company into
            ' an empty string.
            ParametriWhere.Add(Login.Azienda & "")

            'Inserisco nella where tutti i parametri passati dal filtro
            If (Request("cercaprodotto") IsNot Nothing AndAlso Request("cercaprodotto").Trim() <> "") Then
                Where &= " AND PRODOTTO =?"
                ' Each condition is added only when its value is non-blank after trimming. The
                ' value passes through Utility.ValidateString and is bound as a parameter, never
                ' concatenated into the SQL.
                ParametriWhere.Add(Utility.ValidateString(Request("cercaprodotto"), TelnoVan.TelnoVan.MatchType.AndOnlyAlphabeticCharacters))
            End If
            If (Request("cercastampo") IsNot Nothing AndAlso Request("cercastampo").Trim() <> "") Then
                Where &= " AND STAMPO =?"
                ParametriWhere.Add(Utility.ValidateString(Request("cercastampo"), TelnoVan.TelnoVan.MatchType.AndOnlyAlphabeticCharacters))
            End If
            If (Request("cercapressa") IsNot Nothing AndAlso Request("cercapressa").Trim() <> "") Then
                Where &= " AND PRESSA =?"
                ParametriWhere.Add(Utility.ValidateString(Request("cercapressa"), TelnoVan.TelnoVan.MatchType.AndOnlyAlphabeticCharacters))
            End If
            If (Request("cercamescola") IsNot Nothing AndAlso Request("cercamescola").Trim() <> "") Then
                Where &= " AND MESCOLA =?"
                ParametriWhere.Add(Utility.ValidateString(Request("cercamescola"), TelnoVan.TelnoVan.MatchType.AndOnlyAlphabeticCharacters))
            End If
            If (Request("cercafornitore") IsNot Nothing AndAlso Request("cercafornitore").Trim() <> "") Then
                Where &= " AND FORNITORE=?"
                ParametriWhere.Add(Utility.ValidateString(Request("cercafornitore"), TelnoVan.TelnoVan.MatchType.AndOnlyAlphabeticCharacters))
            End If


            'Aggiungo le condizioni all'sql principale
            sql &= Where


            'Aggiungo l'ordinamento
            Dim ColonnaOrdinamento As String = ColonnaOrdinamentoTabella(DBData, Ord_Dettaglio)
            ' A custom order is used only when ColonnaOrdinamentoTabella resolves Ord_Dettaglio to
            ' a real column and Ord_Verso is non-blank. A direction other than crescente or
            ' decrescente, compared case-insensitively, adds no keyword and leaves the SQL default
            ' ascending order.
            If (ColonnaOrdinamento IsNot Nothing AndAlso Ord_Verso IsNot Nothing AndAlso Ord_Verso.Trim() <> "") Then
                sql &= " ORDER BY " & ColonnaOrdinamento

                'Controllo il verso dell'ordinamento
                If (Ord_Verso.ToLower() = "crescente") Then
                    sql &= " ASC"
                ElseIf (Ord_Verso.ToLower() = "decrescente") Then
                    sql &= " DESC"
                End If
            Else
                ' Without a valid sort request the grid falls back to CHIAVE order, which keeps
                ' the page sequence stable.
                sql &= "ORDER BY CHIAVE"
            End If
            'Setto il numero di risultati per pagina
            NumeroRighePerPagina = ListaFunzioni.GetInt("RIGHEPERPAGINA", 20, Integer.MinValue, Integer.MaxValue)

            'setto l'SQL per la paginazione
            sql &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)

            'Recupero il count totale senza limiti
            Dim sqlCount As String
            ' The count and the data adapter both bind the same ParametriWhere list in the same
            ' order, because both queries contain Where exactly once.
            sqlCount = "SELECT COUNT(*) FROM dt_stamppresmesc " & Where
            Dim SqlCountCmd As New OdbcCommand(sqlCount, DBData)
            For Each Parametro As String In ParametriWhere
                SqlCountCmd.Parameters.AddWithValue("?", Parametro)
            Next
            Dim nr_result As Integer = Integer.Parse(SqlCountCmd.ExecuteScalar())
            ' Example: 45 matching records at 20 per page give 45 / 20 = 2.25, rounded up to 3
            ' pages; a count of 0 gives 0 pages.
            TotalPage = Math.Ceiling(nr_result / NumeroRighePerPagina)

            'Eseguo l'SQL per comporre la griglia
            Dim CmdData As New OdbcDataAdapter(sql, DBData)
            For Each Parametro As String In ParametriWhere
                CmdData.SelectCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DtTableData As New DataTable
            CmdData.Fill(DtTableData)

            'Ciclo sulle righe e le aggiungo al loro dettaglio alla griglia
            Dim DatiIterator As IEnumerator = DtTableData.Rows.GetEnumerator()
            ' The enumerator itself is handed to StampaTabella_Dati_CascadeMenu while it points at
            ' the current record, so the menu must be built before the next MoveNext.
            While DatiIterator.MoveNext()
                Dim Row As New TableRow

                ' Each code column shows "code - description", with the description looked up by
                ' CODICE in the same table that the matching filter popup searches.
                If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then

                    'Prodotto
                    Dim CellProdotto As New TableCell
                    CellProdotto.Width = Unit.Percentage(20)
                    CellProdotto.Text = DatiIterator.Current("PRODOTTO") & " - " & Utility.GetCodeValue(DBData, "an_prod", DatiIterator.Current("PRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                    Row.Cells.Add(CellProdotto)
                End If

                'Stampo
                Dim CellStampo As New TableCell
                ' Without the product column the other widths grow: stamp, press and compound take
                ' 25% each and supplier takes 21%, which totals 100% with the two 2% columns.
                If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then
                    CellStampo.Width = Unit.Percentage(20)
                Else
                    CellStampo.Width = Unit.Percentage(25)
                End If

                CellStampo.Text = DatiIterator.Current("STAMPO") & " - " & Utility.GetCodeValue(DBData, "an_prod", DatiIterator.Current("STAMPO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(CellStampo)


                'Pressa
                Dim CellPressa As New TableCell
                If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then
                    CellPressa.Width = Unit.Percentage(20)
                Else
                    CellPressa.Width = Unit.Percentage(25)
                End If

                CellPressa.Text = DatiIterator.Current("PRESSA") & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", DatiIterator.Current("PRESSA"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(CellPressa)


                'Mescola
                Dim CellMescola As New TableCell
                If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then
                    CellMescola.Width = Unit.Percentage(20)
                Else
                    CellMescola.Width = Unit.Percentage(25)
                End If

                CellMescola.Text = DatiIterator.Current("MESCOLA") & " - " & Utility.GetCodeValue(DBData, "an_prod", DatiIterator.Current("MESCOLA"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Row.Cells.Add(CellMescola)


                'Fornitore
                Dim CellFornitore As New TableCell
                If (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti") Then
                    CellFornitore.Width = Unit.Percentage(17)
                Else
                    CellFornitore.Width = Unit.Percentage(21)
                End If
                ' Concatenating with "" turns a DBNull supplier into an empty string, so a record
                ' without a supplier leaves the cell blank instead of showing a lone " - ".
                If (DatiIterator.Current("FORNITORE") & "").trim() <> "" Then
                    CellFornitore.Text = DatiIterator.Current("FORNITORE") & " - " & Utility.GetCodeValue(DBData, "an_enti", DatiIterator.Current("FORNITORE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                End If
                Row.Cells.Add(CellFornitore)

                'Aggiunta colonna segnalaizoen
                Dim CellSegnalazioni As New TableCell
                CellSegnalazioni.Width = Unit.Percentage(2)
                ' For records with active alerts, the tooltip is assembled from translations,
                ' falling back to the key itself. With no translations and NUMEROESITINEGATIVI = 3
                ' it reads "segnalazioniattive. numeroesitinegativi: 3". An error-styled button is
                ' also added to the cell.
                If (DatiIterator.Current("ATTIVASEGNALAZIONE") = 1) Then
                    If (Language.ContainsKey("segnalazioniattive")) Then
                        CellSegnalazioni.ToolTip &= Language("segnalazioniattive")
                    Else
                        CellSegnalazioni.ToolTip &= "segnalazioniattive"
                    End If

                    CellSegnalazioni.ToolTip &= ". "
                    If (Language.ContainsKey("numeroesitinegativi")) Then
                        CellSegnalazioni.ToolTip &= Language("numeroesitinegativi")
                    Else
                        CellSegnalazioni.ToolTip &= "numeroesitinegativi"
                    End If

                    CellSegnalazioni.ToolTip &= ": " & DatiIterator.Current("NUMEROESITINEGATIVI")

                    Dim ButtonAttivaSegnalazione As New System.Web.UI.HtmlControls.HtmlInputButton
                    ' The button ID carries CHIAVE, so each row's button gets its own ID within
                    ' the control.
                    ButtonAttivaSegnalazione.ID = "ButtonAttivaSegnalazione_" & DatiIterator.Current("CHIAVE")
                    ButtonAttivaSegnalazione.Attributes.Add("class", "ButtonError")
                    CellSegnalazioni.Controls.Add(ButtonAttivaSegnalazione)
                    CellSegnalazioni.HorizontalAlign = HorizontalAlign.Center
                End If
                Row.Cells.Add(CellSegnalazioni)

                'Aggiungo il menu di azione
                StampaTabella_Dati_CascadeMenu(DBData, Row, DatiIterator)

                'Aggiungo la riga alla tabella
                TableDati.Rows.Add(Row)
            End While


            Return TableDati
        Catch ex As Exception
            'Si è verificato un errore, lo scrivo sul db
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a requested sort detail to a column of dt_stamppresmesc. It returns Nothing for a
    ''' blank request or for a name the table lacks, so only an existing column name is ever
    ''' appended after ORDER BY.
    ''' </summary>
    Private Function ColonnaOrdinamentoTabella(ByRef DBData As OdbcConnection, ByVal Dettaglio As String) As String
        If (Dettaglio Is Nothing OrElse Dettaglio.Trim() = "") Then
            Return Nothing
        End If
        ' WHERE 1=0 returns no rows but still fills the DataTable's columns, which gives the
        ' table's schema on each call.
        Using CmdSchema As New OdbcDataAdapter("SELECT * FROM dt_stamppresmesc WHERE 1=0", DBData)
            Dim Schema As New DataTable
            CmdSchema.Fill(Schema)
            If Schema.Columns.Contains(Dettaglio.Trim()) Then
                ' The name is returned as spelled in the schema rather than as requested, after
                ' the input has been trimmed.
                Return Schema.Columns(Dettaglio.Trim()).ColumnName
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends the action cell to Row for the record RigheDati currently points at. The menu button
    ''' and its cascade menu are added only when the user may edit or the record has notes. Unless
    ''' an exception is logged first, the cell itself is always added, so every data row keeps the
    ''' same number of cells.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal RigheDati As IEnumerator)
        Try

            Dim CellMenu As New TableCell
            CellMenu.Width = Unit.Percentage(2)
            CellMenu.VerticalAlign = VerticalAlign.Top
            CellMenu.HorizontalAlign = HorizontalAlign.Center
            Dim MostraLog As Boolean = False

            'Determino se posso dare i permessi di modificare
            Dim ModificaPermesso As Boolean = (Request("origine") Is Nothing OrElse Request("origine").Trim() <> "GestioneProdotti" OrElse If(Request("modalitascheda"), "").Trim() = "1")


            'Aggiungo il pulsantino del menu
            Dim ButtonMenu As New System.Web.UI.HtmlControls.HtmlInputButton
            ' Button and menu IDs both embed CHIAVE, so LinkToControl below pairs each row's
            ' button with its own menu.
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")

            ' The note count comes from GetCodeValue asking for COUNT(*) from
            ' dt_stamppresmesc_note where CHIAVECOMBINAZIONE equals the record key. A count above
            ' zero switches the button to the with-note style.
            Dim NumeroNote As Integer = CType(Utility.GetCodeValue(DBData, "dt_stamppresmesc_note", RigheDati.Current("CHIAVE"), "CHIAVECOMBINAZIONE", "COUNT(*)", True, Nothing, "", -1), Integer)
            If NumeroNote > 0 Then
                ButtonMenu.Attributes.Add("class", "ButtonDownloadWithNote")
            Else
                ButtonMenu.Attributes.Add("class", "ButtonDownload")
            End If


            'Aggiungo il pulsantino di download
            Dim MenuTitle As String = ""
            ' The menu heading is translated when an "azioni" entry exists and otherwise is the
            ' key itself; every label below uses the same fallback.
            If Language.ContainsKey("azioni") Then
                MenuTitle = Language("azioni")
            Else
                MenuTitle = "azioni"
            End If

            ' After this constructor call, MenuTitle is reused as the label of each button added
            ' below.
            Dim CascadingMenu As New CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, MenuTitle, 0)

            Dim Postback_Url As String = ""

            ' Editing is allowed when the control is not opened from GestioneProdotti, or when it
            ' is and modalitascheda is "1"; a missing modalitascheda counts as empty.
            If ModificaPermesso Then

                'Gestione abbinamento prodotto
                Postback_Url = "app=" & Request("app")
                ' Each action rebuilds the URL from app, page and the record key before GeneraUrl,
                ' then appends its own azione, so no action carries over another action's azione.
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                If Language.ContainsKey("gestione") Then
                    MenuTitle = Language("gestione")
                Else
                    MenuTitle = "gestione"
                End If

                ' The manage action opens gestioneabbinamento_parametri for this record and posts
                ' into container2, like every other menu action.
                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=gestioneabbinamento_parametri','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", MenuTitle, CascadeMenu.Direzione.Destra)


                'Livello segnalazioni
                Postback_Url = "app=" & Request("app")
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                If Language.ContainsKey("livellosegnalazioni") Then
                    MenuTitle = Language("livellosegnalazioni")
                Else
                    MenuTitle = "livellosegnalazioni"
                End If

                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=livellosegnalazioni','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", MenuTitle, CascadeMenu.Direzione.Destra)

                'Gestione note abbinamento prodotto
                Postback_Url = "app=" & Request("app")
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                If Language.ContainsKey("gestionenote") Then
                    MenuTitle = Language("gestionenote")
                Else
                    MenuTitle = "gestionenote"
                End If

                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=gestionenote','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonNote", MenuTitle, CascadeMenu.Direzione.Destra)

                'Copia abbinamento prodotto
                Postback_Url = "app=" & Request("app")
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                If Language.ContainsKey("copia") Then
                    MenuTitle = Language("copia")
                Else
                    MenuTitle = "copia"
                End If

                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=copiaabbinamento','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonCopy", MenuTitle, CascadeMenu.Direzione.Destra)

                '------------------------------------CANCELLAZIONI------------------------------------
                'Cancellazione abbinamento prodotto
                Postback_Url = "app=" & Request("app")
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                If Language.ContainsKey("elimina") Then
                    MenuTitle = Language("elimina")
                Else
                    MenuTitle = "elimina"
                End If

                ' Delete is offered only in the editing branch, together with the other modifying
                ' actions.
                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=eliminaabbinamento','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonDelete", MenuTitle, CascadeMenu.Direzione.Destra)

            ElseIf NumeroNote > 0 Then
                'Visualizza note di abbinamento prodotto
                Postback_Url = "app=" & Request("app")
                ' Users without edit rights get a single view-notes action, and only when the
                ' record has at least one note.
                Postback_Url &= "&page=" & Request("page")
                Postback_Url &= "&chiavecombinazione=" & RigheDati.Current("CHIAVE")

                GeneraUrl(Postback_Url, True, True, True, True)
                CascadingMenu.AddButton("AjaxExecute('" & Postback_Url & "&azione=visualizzanote','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonNote", Language.Translate("visualizzanote", ""), CascadeMenu.Direzione.Destra)
            End If


            ' With neither edit rights nor notes, no menu is created and the cell stays empty.
            If ModificaPermesso OrElse NumeroNote > 0 Then
                CellMenu.Controls.Add(ButtonMenu)
                ' The menu is added to the user control's own Controls rather than to the cell,
                ' then linked so that a left click on the row's button opens it toward the left.
                Me.Controls.Add(CascadingMenu)
                CascadingMenu.LinkToControl(ButtonMenu, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Sinistra, False)

            End If


            'Aggiungo la cella menu
            Row.Cells.Add(CellMenu)

        Catch ex As Exception
            'Si è verificato un errore, lo scrivo sul db
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region

End Class
