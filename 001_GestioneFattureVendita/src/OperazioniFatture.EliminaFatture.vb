' Builds the filter window for deleting sales invoices in bulk, checks the chosen filters, turns
' them into a query, and counts or deletes the matching invoices. It also holds two navigation
' helpers used after an invoice is created or reopened for editing.
' GeneraWindowEliminaFatture_Tabella renders the filters and a Continua button that posts them
' back with confermato=true. The request keys it sends (datafatturada, datafatturaa, numeroda,
' numeroa, intestatario, causale, agente) are the same keys that ControllaDatiEliminaFatture,
' GeneraSQLEliminaFatture, ControllaNumeroFatture_EliminaFatture and EliminaFatture read. All of
' them share Request, Login, Language and ListaFunzioni.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Elimina Fatture"
    ''' <summary>
    ''' Builds the search form into Window: a header row, then a padded container table that wraps
    ''' the filter table. Each field is prefilled from the matching request parameter, so a window
    ''' rebuilt after a message keeps what the user entered. Any exception is only logged.
    ''' </summary>
    Private Sub GeneraWindowEliminaFatture_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            ' The header is added before the container table so that it renders above the filters.
            GeneraWindowEliminaFatture_Tabella_Intestazione(Window)

            Dim TableContenitore As Table = New Table
            TableContenitore.CssClass = "PadTable"
            TableContenitore.Width = Unit.Percentage(100)

            Dim RigaContenitore As TableRow = New TableRow
            Dim CellaContenitore As TableCell = New TableCell
            CellaContenitore.CssClass = "PadCell"

            Dim TableRicerca As Table = New Table
            TableRicerca.CssClass = "WhiteTable"
            TableRicerca.CellSpacing = 0
            TableRicerca.CellPadding = 2
            TableRicerca.Width = Unit.Percentage(100)
            'Table ricerca - Carica riga (Inizio)
            Dim RigaRicerca As TableRow = New TableRow
            Dim CellaRicerca As TableCell = New TableCell
            ' datada
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(20)
            CellaRicerca.CssClass = "BlueCell"
            ' Every label looks up its key in Language and falls back to the key itself, so a
            ' missing translation shows the raw key rather than failing.
            If Language.ContainsKey("datada") Then
                CellaRicerca.Text = Language("datada")
            Else
                CellaRicerca.Text = "datada"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(35)
            Dim WCtrlDataDa As SelezionaData.SelezionaData
            ' The id DataFattureDa has to stay in step with the _DataFattureDa_Anno/_Mese/_Giorno
            ' element ids that the Continua script reads below.
            WCtrlDataDa = New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID & "_Container5", False)
            ' Appending "" turns a missing parameter (Nothing) into an empty string, so Trim
            ' cannot fail. The date is parsed into the control only when Utility.IsDate accepts
            ' it.
            If Utility.IsDate((Request("datafatturada") & "").Trim) Then
                WCtrlDataDa.Parse(Request("datafatturada"))
            End If
            CellaRicerca.Controls.Add(WCtrlDataDa)
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(10)
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("a") Then
                CellaRicerca.Text = Language("a")
            Else
                CellaRicerca.Text = "a"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(35)
            Dim WCtrlDataA As SelezionaData.SelezionaData
            WCtrlDataA = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID & "_Container5", False)
            If Utility.IsDate((Request("datafatturaa") & "").Trim) Then
                WCtrlDataA.Parse(Request("datafatturaa"))
            End If
            CellaRicerca.Controls.Add(WCtrlDataA)
            RigaRicerca.Cells.Add(CellaRicerca)

            TableRicerca.Rows.Add(RigaRicerca)

            ' oppure
            RigaRicerca = New TableRow
            ' The "oppure" row separates the date pair from the number pair.
            ' GeneraSQLEliminaFatture uses the number range only when neither date is valid.
            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 4
            CellaRicerca.CssClass = "BlueCell"
            CellaRicerca.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("oppure") Then
                CellaRicerca.Text = Language("oppure")
            Else
                CellaRicerca.Text = "oppure"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            ' numeroda
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(20)
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("numeroda") Then
                CellaRicerca.Text = Language("numeroda")
            Else
                CellaRicerca.Text = "numeroda"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(35)
            Dim TextNumeroDa As TextBox = New TextBox
            TextNumeroDa.Width = Unit.Percentage(65)
            ' The Continua script finds this box as ClientID & "_TextNumeroDa", so renaming the ID
            ' means changing the script too. The same applies to TextNumeroA.
            TextNumeroDa.ID = "TextNumeroDa"
            TextNumeroDa.CssClass = "InputWhite"
            If (Request("numeroda") & "").Trim <> "" Then
                TextNumeroDa.Text = Request("numeroda")
            End If
            CellaRicerca.Controls.Add(TextNumeroDa)
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(10)
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("a") Then
                CellaRicerca.Text = Language("a")
            Else
                CellaRicerca.Text = "a"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.Width = Unit.Percentage(35)
            Dim TextNumeroA As TextBox = New TextBox
            TextNumeroA.Width = Unit.Percentage(65)
            TextNumeroA.ID = "TextNumeroA"
            TextNumeroA.CssClass = "InputWhite"
            If (Request("numeroa") & "").Trim <> "" Then
                TextNumeroA.Text = Request("numeroa")
            End If
            CellaRicerca.Controls.Add(TextNumeroA)
            RigaRicerca.Cells.Add(CellaRicerca)

            TableRicerca.Rows.Add(RigaRicerca)

            ' Vuota
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 4
            CellaRicerca.Text = "&nbsp;"
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            'Intestatario - CarcaRiga
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("intestatario") Then
                CellaRicerca.Text = Language("intestatario")
            Else
                CellaRicerca.Text = "intestatario"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 3
            Dim WRicercaIntestatario As PopUpRicerca.PopupRicerca
            ' The script reads the selected holder code from the RicercaIntestatario_Hidden
            ' element, so this control name is tied to that id.
            WRicercaIntestatario = New PopUpRicerca.PopupRicerca(Login, "RicercaIntestatario", "vl_enti_indi", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            WRicercaIntestatario.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            WRicercaIntestatario.WidthWindow = 900
            WRicercaIntestatario.Width = Unit.Percentage(80)
            WRicercaIntestatario.DescriptionField = "RAGIONE"
            WRicercaIntestatario.FiltraDitta = True
            WRicercaIntestatario.FiltraStato = True
            If (Request("intestatario") & "").Trim <> "" Then
                WRicercaIntestatario.Value = Request("intestatario")
            End If
            ' Offers only clients whose code equals their own billing client, plus agents and
            ' consortia.
            WRicercaIntestatario.Filter = " ((TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) OR TIPO='AGENTE' OR TIPO='CONSORZIO')"
            CellaRicerca.Controls.Add(WRicercaIntestatario)
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            'Causale CarcaRiga
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                CellaRicerca.Text = Language("causale")
            Else
                CellaRicerca.Text = "causale"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 3
            Dim WRicercaCausale As PopUpRicerca.PopupRicerca
            WRicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaCausale", "an_causaliven", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            WRicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            ' Excludes three TIPOCAUSALE values from the causal search.
            WRicercaCausale.Filter = "TIPOCAUSALE NOT IN('P','T','O')"
            WRicercaCausale.Width = Unit.Percentage(80)
            If (Request("causale") & "").Trim <> "" Then
                WRicercaCausale.Value = Request("causale")
            End If
            CellaRicerca.Controls.Add(WRicercaCausale)
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            ' Agente
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.CssClass = "BlueCell"
            If Language.ContainsKey("agente") Then
                CellaRicerca.Text = Language("agente")
            Else
                CellaRicerca.Text = "agente"
            End If
            RigaRicerca.Cells.Add(CellaRicerca)

            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 3
            Dim WRicercaAgente As PopUpRicerca.PopupRicerca
            WRicercaAgente = New PopUpRicerca.PopupRicerca(Login, "RicercaAgente", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            WRicercaAgente.Filter = "TIPO='AGENTE'"

            ' When AUTORIZZATUTTIAGENTI parses as True, the agent search is left unrestricted.
            ' Otherwise a non-empty AGENTIAUTORIZZATI list is turned into an IN clause: for
            ' example, "A1,A2" becomes CODICE IN ('A1','A2'). Boolean.Parse throws on a value that
            ' is not a boolean, and the outer Catch then stops the build.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") = True AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                ' Autorizzato a vedere tutti gli agenti
            ElseIf ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") = True AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                ' Autorizzato a vedere solo determinati agenti
                WRicercaAgente.Filter &= " AND CODICE IN ('" & ListaFunzioni("AGENTIAUTORIZZATI").Replace(",", "','") & "')"
            End If

            WRicercaAgente.CodeField = "CODICE"
            WRicercaAgente.DescriptionField = "RAGIONE"
            WRicercaAgente.Width = Unit.Percentage(80)
            ' A requested agent wins. Failing that, the first code of Login.ElementoCollegato is
            ' looked up (for "AG01,X" that is "AG01") and preselected only if its type is AGENTE.
            If (Request("agente") & "").Trim <> "" Then
                WRicercaAgente.Value = Request("agente")
            ElseIf Login.ElementoCollegato <> "" Then
                Dim Anagrafe As PWKernel.FunzioniElementi.AnagraficaElementi
                Anagrafe = FunzioniElementi.PrelevaAnagraficaElementi(Login.ElementoCollegato.Split(","c)(0), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, False, False, False, False)
                ' A blank code from the lookup raises an error. The outer Catch then logs it, and
                ' the filter table is never attached to Window.
                If (Anagrafe.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Login.ElementoCollegato.Split(","c)(0))
                Else
                    If Anagrafe.Tipo = "AGENTE" Then
                        WRicercaAgente.Value = Anagrafe.Codice
                    End If
                End If
            End If
            CellaRicerca.Controls.Add(WRicercaAgente)
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            ' Vuota
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 4
            CellaRicerca.Text = "&nbsp;"
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)

            'Pulsante
            RigaRicerca = New TableRow
            CellaRicerca = New TableCell
            CellaRicerca.ColumnSpan = 4
            CellaRicerca.HorizontalAlign = HorizontalAlign.Right
            Dim WButton As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            WButton.Value = "Continua"
            WButton.Attributes.Add("class", "ButtonBlue")
            ' Despite its name, SQL holds the query string for the post-back, not a database
            ' query.
            Dim SQL As String = ""
            SQL = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            SQL &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            SQL &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            SQL &= "&confermato=true"
            ' Each '+ ... +' fragment closes the single-quoted JavaScript literal, reads the field
            ' in the browser at click time, and reopens the literal.
            SQL &= "&numeroda='+ $('" & Me.ClientID & "_TextNumeroDa').value +'"
            SQL &= "&numeroa='+ $('" & Me.ClientID & "_TextNumeroA').value +'"
            ' Year, month and day are padded to 4, 2 and 2 digits to form an eight-digit value, so
            ' a month of "3" becomes "03". GeneraSQLEliminaFatture parses that value as a Long.
            SQL &= "&datafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
            SQL &= "&datafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
            SQL &= "&intestatario='+ $('" & Me.ClientID & "_RicercaIntestatario_Hidden').value +'"
            SQL &= "&causale='+ $('" & Me.ClientID & "_RicercaCausale_Hidden').value +'"
            SQL &= "&agente='+ $('" & Me.ClientID & "_RicercaAgente_Hidden').value +'"

            ' With all flags False, GeneraUrl adds only the container, mode and provenance groups,
            ' plus prefattura when it is not blank. The deletion query therefore keeps the same
            ' PREFATTURA filter.
            GeneraUrl(SQL, False, False, False)
            Dim Script As String
            ' Clicking first releases the window's key lists and then posts the filters into the
            ' container named by container2.
            Script = "DeActivateActionKeyList('windoweliminafatture');DeActivateFunctionKeyList('toolwindoweliminafatture');AjaxExecute('" & SQL & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windoweliminafatture')"
            WButton.Attributes.Add("onclick", Script)
            CellaRicerca.Controls.Add(WButton)
            RigaRicerca.Cells.Add(CellaRicerca)
            TableRicerca.Rows.Add(RigaRicerca)


            'Table Ricerca - Carica Riga (Fine)
            CellaContenitore.Controls.Add(TableRicerca)
            RigaContenitore.Cells.Add(CellaContenitore)
            TableContenitore.Rows.Add(RigaContenitore)
            ' The container is attached last, so an exception anywhere above leaves Window without
            ' any filter table.
            Window.Controls.Add(TableContenitore)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a single row to Window: an icon cell 60 pixels wide and the translated title
    ''' "eliminafatture".
    ''' </summary>
    Private Sub GeneraWindowEliminaFatture_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Riga As TableRow
            Dim Cella As TableCell
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            'Aggiunge Icona
            Dim Icona As HtmlControls.HtmlGenericControl
            Icona = New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("eliminafatture") Then
                Cella.Text = Language("eliminafatture")
            Else
                Cella.Text = "eliminafatture"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key, where an empty string means the filters are acceptable. At least one
    ''' valid date or one non-blank number is required: a request with only intestatario returns
    ''' "at_filtrieliminafatture". A user limited by AGENTIAUTORIZZATI must name a listed agent:
    ''' with "A1,A2", agente "A3" or a blank agente returns "at_agente".
    ''' </summary>
    Private Function ControllaDatiEliminaFatture() As String
        Try
            If Not Utility.IsDate((Request("datafatturada") & "").Trim) AndAlso Not Utility.IsDate((Request("datafatturaa") & "").Trim) AndAlso (Request("numeroda") & "").Trim = "" AndAlso (Request("numeroa") & "").Trim = "" Then
                Return "at_filtrieliminafatture"
            Else
                If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") = True AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                    ' Autorizzato a vedere tutti gli agenti
                ElseIf ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") = True AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    ' Autorizzato a vedere solo determinati agenti
                    If (Request("agente") & "").Trim = "" OrElse Array.IndexOf(ListaFunzioni("AGENTIAUTORIZZATI").Split(","c), (Request("agente") & "").Trim) < 0 Then
                        Return "at_agente"
                    End If
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error key is non-empty, so a caller that tests for "" cannot mistake a failure
            ' for a pass.
            Return "er_ControllaDatiEliminaFatture"
        End Try
    End Function

    ''' <summary>
    ''' Returns the SELECT text for the invoices to delete, or Nothing on any exception. It always
    ''' requires a blank STATO and a DITTA that is blank or equal to the login company. The other
    ''' conditions are then added from the request.
    ''' </summary>
    Private Function GeneraSQLEliminaFatture()
        Try
            Dim PreFattura As Boolean = False
            ' A missing prefattura means False, which selects only PREFATTURA=0 rows. A value that
            ' is neither True nor False throws, and the function returns Nothing.
            If (Request("prefattura") & "").Trim <> "" Then
                PreFattura = Boolean.Parse(Request("prefattura"))
            End If
            Dim SQL As String
            ' The DITTA test also keeps rows that belong to no company.
            SQL = "SELECT * FROM vl_fatven_head_enti WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Dates take priority. If either date is valid, any number range is ignored:
            ' datafatturada valid plus numeroda "10" filters on the date alone.
            If Utility.IsDate((Request("datafatturada") & "").Trim) OrElse Utility.IsDate((Request("datafatturaa") & "").Trim) Then
                If Utility.IsDate((Request("datafatturada") & "").Trim) Then
                    ' Parsing to Long and printing with the invariant culture means only a plain
                    ' integer reaches the query. A value that Utility.IsDate accepts but that is
                    ' not a whole number throws here.
                    SQL &= " AND DATAFATTURA>=" & Long.Parse(Request("datafatturada").Trim, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
                If Utility.IsDate((Request("datafatturaa") & "").Trim) Then
                    SQL &= " AND DATAFATTURA<=" & Long.Parse(Request("datafatturaa").Trim, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            Else
                If (Request("numeroda") & "").Trim <> "" Then
                    ' Invoice numbers go in as quoted literals with each single quote doubled, so
                    ' O'B becomes 'O''B'.
                    SQL &= " AND NUMEROFATTURA>='" & Request("numeroda").Replace("'", "''") & "'"
                End If
                If (Request("numeroa") & "").Trim <> "" Then
                    SQL &= " AND NUMEROFATTURA<='" & Request("numeroa").Replace("'", "''") & "'"
                End If
            End If
            If (Request("intestatario") & "").Trim <> "" Then
                SQL &= " AND INTESTATARIO='" & Request("intestatario").Replace("'", "''") & "'"
            End If
            If (Request("causale") & "").Trim <> "" Then
                SQL &= " AND CAUSALE='" & Request("causale").Replace("'", "''") & "'"
            End If
            If (Request("agente") & "").Trim <> "" Then
                SQL &= " AND AGENTE='" & Request("agente").Replace("'", "''") & "'"
            End If
            If PreFattura = True Then
                SQL &= " AND PREFATTURA=1"
            Else
                SQL &= " AND PREFATTURA=0"
            End If

            ' Rows whose STATOFATTELETTRONICA is one of these five codes are excluded from both
            ' the count and the deletion. Under standard SQL a NULL state makes NOT IN unknown, so
            ' such rows are left out as well.
            SQL &= " AND STATOFATTELETTRONICA NOT IN ("
            SQL &= 4 & ","
            SQL &= 5 & ","
            SQL &= 1 & ","
            SQL &= 2 & ","
            SQL &= 7 & ")"

            Return SQL
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of invoices the deletion would touch, 0 for none, or -1 when anything
    ''' fails. If GeneraSQLEliminaFatture returns Nothing, the Replace call throws and the result is
    ''' -1.
    ''' </summary>
    Private Function ControllaNumeroFatture_EliminaFatture() As Integer
        Dim ConnessioneAzienda As New OdbcConnection
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            Dim Contatore As Integer = 0
            Dim SQL As String
            SQL = GeneraSQLEliminaFatture()
            ' The swap matches the exact prefix written in GeneraSQLEliminaFatture, so editing
            ' that SELECT text without editing this one would count nothing different and return
            ' the full rows instead.
            SQL = SQL.Replace("SELECT * FROM vl_fatven_head_enti", "SELECT COUNT(*) FROM vl_fatven_head_enti")
            Dim Comando As OdbcCommand = New OdbcCommand(SQL, ConnessioneAzienda)
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
            Contatore = Comando.ExecuteScalar
            ConnessioneAzienda.Close()
            Return Contatore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If ConnessioneAzienda.State <> ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every invoice the filters select, each one in its own pair of transactions.
    ''' ConnessioneAzienda reads the list and is passed without a transaction. ConnessioneTemp (same
    ''' company database) and ConnessioneArchivio carry the transactional writes. One invoice
    ''' failing rolls back only its own pair, and the loop moves on to the next.
    ''' </summary>
    Private Sub EliminaFatture()
        Dim ConnessioneTemp As New OdbcConnection
        Dim TransazioneTemp As OdbcTransaction = Nothing

        Dim ConnessioneArchivio As New OdbcConnection
        Dim TransazioneArchivio As OdbcTransaction = Nothing

        Dim ConnessioneAzienda As New OdbcConnection

        Try
            'Sblocca le fatture vendita in lavorazione
            FunzioniFattureVendita.SbloccaRecordFattureInTransito()

            ConnessioneTemp.ConnectionString = Login.DBAziendaString
            ConnessioneTemp.Open()

            ConnessioneArchivio.ConnectionString = Login.DBArchivioString
            ConnessioneArchivio.Open()

            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            Dim Contatore As Integer = 0
            Dim EliminataUnaFattura As Boolean = False
            Dim SQL As String = GeneraSQLEliminaFatture()
            ' Appending "" turns Nothing into an empty string, so a failed query build stops the
            ' method before any deletion.
            If (SQL & "").Trim = "" Then
                Throw New Exception("Er_GeneraSQLEliminaFatture")
            End If
            Dim Comando As OdbcCommand = New OdbcCommand(SQL, ConnessioneAzienda)
            Dim DataAdapter As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim Tabella As DataTable = New DataTable
            ' The whole list is read into memory before the first deletion starts.
            ' Tabella.Rows.Count later serves as the total in the result message.
            DataAdapter.Fill(Tabella)
            For Each Record As DataRow In Tabella.Rows
                Try
                    ' Fresh transactions are opened for each invoice, so a commit or rollback
                    ' affects only that invoice.
                    TransazioneTemp = ConnessioneTemp.BeginTransaction
                    TransazioneArchivio = ConnessioneArchivio.BeginTransaction

                    If FunzioniFattureVendita.EliminaFatturaVendita(ConnessioneAzienda, ConnessioneTemp, TransazioneTemp, ConnessioneArchivio, TransazioneArchivio, CInt(Record("CHIAVE"))) = False Then
                        Throw New Exception("er_EliminaFatturaVendita_" & Record("CHIAVE"))
                    End If
                    ' The archive transaction is committed first and then set to Nothing, so that
                    ' a failure in the following Temp commit does not try to roll back an archive
                    ' transaction that is already committed.
                    TransazioneArchivio.Commit()
                    TransazioneArchivio = Nothing
                    TransazioneTemp.Commit()
                    ' Only successful deletions are counted. With three rows and one failure, the
                    ' message reads "2 di 3".
                    Contatore += 1
                Catch ex As Exception
                    Utility.LogRecord(ex, Login.Utente)
                    If TransazioneArchivio IsNot Nothing Then
                        TransazioneArchivio.Rollback()
                    End If
                    If TransazioneTemp IsNot Nothing Then
                        TransazioneTemp.Rollback()
                    End If
                End Try
                ' This is set after every row, whatever its outcome, so it is True whenever the
                ' query returned at least one row.
                EliminataUnaFattura = True
            Next
            ' All connections are closed before navigating away. The Finally then finds them
            ' already closed.
            ConnessioneArchivio.Close()
            ConnessioneTemp.Close()
            ConnessioneAzienda.Close()
            If EliminataUnaFattura = True Then
                VaiRicercaFattura("ok_eliminafatture", Contatore & " di " & Tabella.Rows.Count)
            Else
                ' When nothing matched, the filter window is rebuilt and an at_nessunafatturasel
                ' message is shown over it.
                GeneraWindowEliminaFatture()
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_nessunafatturasel", Request, "", "", "", "", "", ""))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error outside the per-invoice Try, for example while loading the list, sends the
            ' user to the search page with er_eliminafatture.
            VaiRicercaFattura("er_eliminafatture", "")
        Finally
            If ConnessioneArchivio.State <> ConnectionState.Closed Then
                ConnessioneArchivio.Close()
            End If
            If ConnessioneTemp.State <> ConnectionState.Closed Then
                ConnessioneTemp.Close()
            End If
            If ConnessioneAzienda.State <> ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Asks whether to open the newly created invoice. The buttons depend on azione. The three
    ''' named actions switch tab to Default.aspx with the key on Yes. Only the
    ''' credit-note-from-return action sets a No, which posts confermato=apriddt. Any other action
    ''' posts back through AjaxExecute for both answers.
    ''' </summary>
    Private Sub GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura As Integer)
        Try
            Dim WRFinestra As WebWindow.QuestionWindow
            WRFinestra = New WebWindow.QuestionWindow(Login, "windowrichiestapassaggioascheda")
            WRFinestra.Width = 300
            WRFinestra.Height = 100
            If Language.ContainsKey("richiestapassaggioascheda") Then
                WRFinestra.Title = Language("richiestapassaggioascheda")
            Else
                WRFinestra.Title = "richiestapassaggioascheda"
            End If
            If Language.ContainsKey("domandarichiestapassaggioascheda") Then
                WRFinestra.Message &= Language("domandarichiestapassaggioascheda")
            Else
                WRFinestra.Message &= "domandarichiestapassaggioascheda"
            End If

            Dim SQL As String = ""
            SQL = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            SQL &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            SQL &= "&azione=richiestapassaggioascheda"
            SQL &= "&tab=" & HttpUtility.JavaScriptStringEncode(Request("tab"))
            ' UsaTipoRiga=True adds tiporiga, and the fixed azione=richiestapassaggioascheda
            ' routes the answer back to this dialog's handler.
            GeneraUrl(SQL, True, False, False)

            Select Case (Request("azione") & "").Trim
                Case "creanotaaccreditodaresocommerciale"
                    ' The key is turned into a string and passed through Utility.ValidateString
                    ' with the Integers match type. It is then encoded in the browser by
                    ' encodeURIComponent inside the reopened script literal.
                    WRFinestra.ActionOnYes = Utility.CreaScriptCambioTab("Default.aspx?" & SQL & "&confermato=true&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(ChiaveFattura & "", TelnoVan.TelnoVan.MatchType.Integers) & "')+'", "")
                    WRFinestra.ActionOnNo = "AjaxExecute('" & SQL & "&confermato=apriddt','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                Case "creafatturaaccontodaordinevendita"
                    WRFinestra.ActionOnYes = Utility.CreaScriptCambioTab("Default.aspx?" & SQL & "&confermato=true&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(ChiaveFattura & "", TelnoVan.TelnoVan.MatchType.Integers) & "')+'", "")
                Case "creanotacdareclamo"
                    WRFinestra.ActionOnYes = Utility.CreaScriptCambioTab("Default.aspx?" & SQL & "&confermato=true&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(ChiaveFattura & "", TelnoVan.TelnoVan.MatchType.Integers) & "')+'", "")
                Case Else
                    ' Yes posts the key with confermato=true into container2. No posts
                    ' confermato=apriddt to the same address.
                    WRFinestra.ActionOnYes = "AjaxExecute('" & SQL & "&confermato=true&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(ChiaveFattura & "", TelnoVan.TelnoVan.MatchType.Integers) & "')+'','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                    WRFinestra.ActionOnNo = "AjaxExecute('" & SQL & "&confermato=apriddt','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            End Select
            Me.Controls.Add(WRFinestra)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the in-transit lock and then reloads the whole page on the invoice sheet (page 6)
    ''' in modifica mode for the requested chiavefattura.
    ''' </summary>
    Private Sub ApriSchedaFatturaInModifica()
        Try
            'Sblocca la fattura
            Dim Esito As Boolean
            ' If the unlock reports failure, an exception is raised, so no redirect script is
            ' emitted and the user stays where they are.
            Esito = FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, "SessionID")
            If Esito = False Then
                Throw New Exception("er_SbloccaRecordFattureInTransito")
            End If

            Dim Script As HtmlControls.HtmlGenericControl
            Script = New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String = ""
            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & 6
            ' Both values are JavaScript-encoded because they end up inside a single-quoted
            ' literal in the emitted script.
            Url &= "&chiavefattura=" & HttpUtility.JavaScriptStringEncode(Request("chiavefattura"))

            ' The redirect runs when the browser executes this SCRIPT element, so it happens only
            ' after the control has rendered.
            Script.InnerHtml = "window.location.href = 'default.aspx?" & Url & "&modalitascheda=modifica';"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
