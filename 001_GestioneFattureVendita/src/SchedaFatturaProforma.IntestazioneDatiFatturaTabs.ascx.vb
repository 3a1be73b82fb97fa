' Builds the header area of a proforma invoice view as ASP.NET server controls and emits client
' scripts that load the rest of the view through AjaxExecute calls. The header table shows the
' invoice number and revision, the date, the archive and send status buttons, the holder with a
' possible financial block warning, and the sale reason. The tab strip and the data container both
' build their AJAX URLs through GeneraUrl, which carries the invoice key, the target container
' ids, the search page state and the current tab from the incoming request. That way, reloading or
' going back keeps the same context. The navigation routines unlock the invoice record through
' FunzioniFattureProforma before emitting a redirect script, and every builder logs exceptions
' through Utility.LogRecord and returns Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports ControlliGrafici
Imports System.Drawing.Color
Imports System.Data.Odbc

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione variabili"

#End Region

#Region "Funzioni/routine di stampa"

    ''' <summary>
    ''' Stampa la prima parte della testata fattura
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Function StampaTabella_Intestazione_DatiFattura(ByRef DBData As Odbc.OdbcConnection) As WebControls.Table
        ' The whole table is built inside one Try, so any exception returns Nothing instead of a
        ' partly filled table. This includes a DataFattura that does not parse and a failing
        ' lookup.
        Try
            ' Label cells use BlueCell, while the holder name uses LinkCell because it reacts to a
            ' double click.
            Dim CellStyle As String = "BlueCell"
            Dim LinkCellStyle As String = "LinkCell"

            ' This helper is created with the current Login and is used further down to read the
            ' holder's financial parameters.
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Tabella As New WebControls.Table
            ' The table fills its container, and the percentage widths given to the cells below
            ' split that width.
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As WebControls.TableRow
            Dim Cella As WebControls.TableCell

            'prima riga
            Riga = New WebControls.TableRow

            Cella = New WebControls.TableCell
            Cella.CssClass = CellStyle
            Cella.Width = Unit.Percentage(10)
            ' Each caption follows the same pattern: if the Language dictionary has no
            ' translation, the key itself is shown, so a missing entry shows up on screen instead
            ' of leaving an empty cell.
            If Language.ContainsKey("numerofattura") Then
                Cella.Text &= Language("numerofattura")
            Else
                Cella.Text &= "numerofattura"
            End If
            Riga.Cells.Add(Cella)
            Cella = New WebControls.TableCell

            Cella.Width = Unit.Percentage(30)
            ' The revision is appended only when it is positive, so number 125 with revision 2
            ' shows "125/2", while revision 0 shows just "125".
            If TestataFatturaProforma.Revisione > 0 Then
                Cella.Text = CStr(TestataFatturaProforma.NumeroFattura) & "/" & TestataFatturaProforma.Revisione
            Else
                Cella.Text = CStr(TestataFatturaProforma.NumeroFattura)
            End If

            Riga.Cells.Add(Cella)


            Cella = New WebControls.TableCell
            Cella.CssClass = CellStyle
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("datafattura") Then
                Cella.Text = Language("datafattura")
            Else
                Cella.Text = "datafattura"
            End If
            Riga.Cells.Add(Cella)
            Cella = New WebControls.TableCell

            Cella.Width = Unit.Percentage(30)
            ' DataFattura holds the date as yyyyMMdd digits, so it is turned into text, parsed
            ' with that exact pattern and shown as dd/MM/yyyy. A value in any other shape throws,
            ' and the method returns Nothing.
            Cella.Text = Date.ParseExact(CStr(TestataFatturaProforma.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Riga.Cells.Add(Cella)


            Cella = New WebControls.TableCell
            ' This last cell spans two columns and holds both status buttons, the archive folder
            ' and the mail button.
            Cella.ColumnSpan = 2


            Dim Button As New HtmlControls.HtmlInputButton
            ' The archive flag only chooses the colour class and the tooltip; whether the button
            ' is clickable depends on the document lookup below.
            Select Case TestataFatturaProforma.Stampato
                Case False
                    Button.Attributes.Add("class", "ButtonFolderRed")
                    If Language.ContainsKey("docnonarchiviato") Then
                        Button.Attributes.Add("title", Language("docnonarchiviato"))
                    Else
                        Button.Attributes.Add("title", "docnonarchiviato")
                    End If
                Case True
                    Button.Attributes.Add("class", "ButtonFolderGreen")
                    If Language.ContainsKey("docarchiviato") Then
                        Button.Attributes.Add("title", Language("docarchiviato"))
                    Else
                        Button.Attributes.Add("title", "docarchiviato")
                    End If
            End Select
            Dim TestataDoc As PWKernel.FunzioniDocumentale.DocumentProperty
            ' This looks up the archived document by the invoice key and the FATTURAPROFORMA type.
            ' A Codice greater than zero means a document exists; otherwise the button gets no
            ' onclick and does nothing.
            TestataDoc = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBData, TestataFatturaProforma.Chiave, "FATTURAPROFORMA")
            If TestataDoc.Codice > 0 Then
                Dim parametri As String = "app=GestioneDocumentale"
                parametri &= "&page=10"
                parametri &= "&azione=dettaglidoc"
                parametri &= "&codicedoc=" & TestataDoc.Codice
                ' With only IFContainer set, GeneraUrl adds the invoice key and the three
                ' container ids but no search or tab state. The document details are then loaded
                ' into container2.
                GeneraUrl(parametri, True, False, False)
                ' The container id is passed through CodificaJs so that it can sit inside the
                ' single-quoted JavaScript argument.
                Button.Attributes.Add("onclick", "AjaxExecute('" & parametri & "','" & CodificaJs(Request("container2")) & "','POST');")
            End If

            Cella.Controls.Add(Button)

            ' The variable is reused for the second button, and the first button has already been
            ' added to the cell.
            Button = New HtmlControls.HtmlInputButton
            ' ExtendedStyle is set only for the transit-area state. It makes the mail button open
            ' page 2 of the document management application instead of the document details.
            Dim ExtendedStyle As Boolean = False
            ' A send state that matches none of the cases leaves the button without a class or a
            ' title, but the button is still added to the cell.
            Select Case TestataFatturaProforma.Inviato
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.Inviato
                    Button.Attributes.Add("class", "ButtonMailGreen")
                    If Language.ContainsKey("docinviato") Then
                        Button.Attributes.Add("title", Language("docinviato"))
                    Else
                        Button.Attributes.Add("title", "docinviato")
                    End If


                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.AreaTransito
                    Button.Attributes.Add("class", "ButtonMailOrange")
                    If Language.ContainsKey("docinareatransito") Then
                        Button.Attributes.Add("title", Language("docinareatransito"))
                    Else
                        Button.Attributes.Add("title", "docinareatransito")
                    End If
                    ExtendedStyle = True
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.CodaInvio
                    Button.Attributes.Add("class", "ButtonMailOrange")
                    If Language.ContainsKey("docincodadiinvio") Then
                        Button.Attributes.Add("title", Language("docincodadiinvio"))
                    Else
                        Button.Attributes.Add("title", "docincodadiinvio")
                    End If
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.InviatoVersione
                    Button.Attributes.Add("class", "ButtonMailOrange")
                    If Language.ContainsKey("docinviatoversione") Then
                        Button.Attributes.Add("title", Language("docinviatoversione"))
                    Else
                        Button.Attributes.Add("title", "docinviatoversione")
                    End If
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.CodaInvioVersione
                    Button.Attributes.Add("class", "ButtonMailOrange")
                    If Language.ContainsKey("docincodadiinvioversione") Then
                        Button.Attributes.Add("title", Language("docincodadiinvioversione"))
                    Else
                        Button.Attributes.Add("title", "docincodadiinvioversione")
                    End If
                Case PWKernel.FunzioniDocumentale.StatoInvioDocumento.Non_Inviato
                    Button.Attributes.Add("class", "ButtonMailRed")
                    If Language.ContainsKey("docnoninviato") Then
                        Button.Attributes.Add("title", Language("docnoninviato"))
                    Else
                        Button.Attributes.Add("title", "docnoninviato")
                    End If

            End Select


            ' In the transit-area state the button always navigates, even when no archived
            ' document was found. In the other states it works only when TestataDoc.Codice is
            ' positive.
            If ExtendedStyle Then
                Button.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDocumentale&page=2", ""))
            Else
                If TestataDoc.Codice > 0 Then
                    Dim parametri As String = "app=GestioneDocumentale"
                    parametri &= "&page=10"
                    parametri &= "&azione=dettaglidoc"
                    parametri &= "&codicedoc=" & TestataDoc.Codice
                    GeneraUrl(parametri, True, False, False)
                    Button.Attributes.Add("onclick", "AjaxExecute('" & parametri & "','" & CodificaJs(Request("container2")) & "','POST');")
                End If
            End If


            Cella.Controls.Add(Button)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            'seconda riga
            Riga = New WebControls.TableRow

            Cella = New WebControls.TableCell
            Cella.CssClass = CellStyle
            If Language.ContainsKey("intestatario") Then
                Cella.Text = Language("intestatario")
            Else
                Cella.Text = "intestatario"
            End If
            Riga.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            Dim Label As Label
            Label = New Label
            ' The holder is shown as its code followed by the RAGIONE value read from an_enti
            ' where CODICE equals that code.
            Label.Text = TestataFatturaProforma.IntestatarioOriginale & " - " & Utility.GetCodeValue(DBData, "an_enti", TestataFatturaProforma.IntestatarioOriginale, "CODICE", "RAGIONE", True) & ""
            Label.CssClass = LinkCellStyle
            ' A double click opens the entity card for this holder in view mode, in a separate tab
            ' created by CreaScriptCambioTab.
            Label.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & TestataFatturaProforma.IntestatarioOriginale & "&modalitascheda=visualizza", ""))
            Cella.Controls.Add(Label)
            'qui il controllo sul blocco dell'offerta vendita
            Dim ParametriFin As PWKernel.FunzioniElementi.ParametriFinanziari
            ' The financial parameters are read for the holder. A positive Codice means a record
            ' was found, and only then is the BlkOffVen flag checked.
            ParametriFin = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, TestataFatturaProforma.IntestatarioOriginale)
            If ParametriFin.Codice > 0 Then
                If ParametriFin.BlkOffVen <> 0 Then
                    Label = New Label
                    ' The Label text holds raw markup, a line break and a RedCell font tag, so the
                    ' warning appears in red under the holder name.
                    Label.Text = "<br/><font class='RedCell'>"
                    If Language.ContainsKey("avvisoelemento") Then
                        Label.Text &= Language("avvisoelemento")
                    Else
                        Label.Text &= "avvisoelemento"
                    End If
                    Label.Text &= "</font>"
                    Cella.Controls.Add(Label)
                End If
            End If


            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = CellStyle
            If Language.ContainsKey("causale") Then
                Cella.Text = Language("causale")
            Else
                Cella.Text = "causale"
            End If
            Riga.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            ' When there is no reason code the cell stays empty. Otherwise it shows the code
            ' followed by its DESCRIZIONE from an_causaliven.
            If TestataFatturaProforma.Causale <> "" Then
                Cella.Text &= TestataFatturaProforma.Causale & " - " & Utility.GetCodeValue(DBData, "an_causaliven", TestataFatturaProforma.Causale, "CODICE", "DESCRIZIONE", True) & ""
            End If
            Riga.Cells.Add(Cella)


            ' This empty cell closes the second row and takes the remaining width next to the
            ' reason.
            Cella = New WebControls.TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = ""
            Riga.Cells.Add(Cella)


            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            ' Any exception is logged for the current user, and Nothing is returned to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' stampa la tabella dei tab
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StampaTabella_Tabs() As Tabs
        Try

            ' Each Add call takes the click script, the caption and the selected flag, then two
            ' more strings (the second one receives the tooltip for the comments tab), and finally
            ' a flag that receives whether related records exist.
            Dim Tabella As New Tabs(Login)
            Dim Stringa As String = ""
            Dim ForceEnabled As Boolean = False
            Dim URL As String
            Dim Filtro As String

            ' The base URL keeps app and page from the request. It gets the container ids and the
            ' search state but no tab, because each tab appends its own tab value.
            URL = "app=" & CodificaJs(Request("app"))
            URL &= "&page=" & CodificaJs(Request("page"))

            GeneraUrl(URL, True, True, False)

            If Language.ContainsKey("tabtestata") Then
                Stringa = Language("tabtestata")
            Else
                Stringa = "tabtestata"
            End If
            ' A missing tab parameter is read as Nothing, which VB compares as equal to "", so
            ' testata is selected both when it is requested and on first load.
            If Request("tab") = "testata" Then
                ForceEnabled = True
            Else
                ForceEnabled = False
            End If
            If Not ForceEnabled Then
                If Request("tab") = "" Then
                    ForceEnabled = True
                Else
                    ForceEnabled = False
                End If
            End If

            ' Every tab reloads the whole view into container1 with a different tab value, and
            ' StampaTabella_ContainerDati then picks the matching data request.
            Tabella.Add("AjaxExecute('" & URL & "&tab=testata','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", "", False)

            If Language.ContainsKey("tabrighe") Then
                Stringa = Language("tabrighe")
            Else
                Stringa = "tabrighe"
            End If
            If Request("tab") = "righe" Then
                ForceEnabled = True
            Else
                ForceEnabled = False
            End If
            Tabella.Add("AjaxExecute('" & URL & "&tab=righe','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", "", False)

            Dim Filtri As New Specialized.StringCollection

            Dim count As Integer

            ' The attachments tab appears only when both ListaParametri and ListaFunzioni contain
            ' the key set to a boolean true. Text that Boolean.Parse cannot read throws, and the
            ' whole tab strip becomes Nothing.
            If ListaParametri.ContainsKey("VISUALIZZATAB_ALLEGATI") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATAB_ALLEGATI")) Then
                If ListaFunzioni.ContainsKey("VISUALIZZATAB_ALLEGATI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZATAB_ALLEGATI")) Then
                    If Language.ContainsKey("taballegati") Then
                        Stringa = Language("taballegati")
                    Else
                        Stringa = "taballegati"
                    End If
                    If Request("tab") = "allegati" Then
                        ForceEnabled = True
                    Else
                        ForceEnabled = False
                    End If

                    ' This counts the attachment rows in dt_fatpro_all whose CHIAVEFATTURA matches
                    ' the invoice key, and the tab is flagged when there is at least one.
                    count = CType(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatpro_all", TestataFatturaProforma.Chiave, "CHIAVEFATTURA", "COUNT(CHIAVE)", True, Nothing, ""), Integer)
                    Tabella.Add("AjaxExecute('" & URL & "&tab=allegati','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", "", count > 0)
                End If
            End If

            If ListaParametri.ContainsKey("VISUALIZZATAB_NOTE") AndAlso Boolean.Parse(ListaParametri("VISUALIZZATAB_NOTE")) Then
                If ListaFunzioni.ContainsKey("VISUALIZZATAB_NOTE") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZATAB_NOTE")) Then
                    If Language.ContainsKey("tabnote") Then
                        Stringa = Language("tabnote")
                    Else
                        Stringa = "tabnote"
                    End If
                    If Request("tab") = "note" Then
                        ForceEnabled = True
                    Else
                        ForceEnabled = False
                    End If

                    ' The notes tab counts the notes whose TIPONOTA is not 4, and the comments tab
                    ' below counts those whose TIPONOTA is 4, so the two tabs split the notes of
                    ' this invoice by that type.
                    Filtri = New Specialized.StringCollection
                    Filtri.Add("TIPONOTA <> " & 4)
                    count = CType(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatpro_head_note", TestataFatturaProforma.Chiave, "CHIAVEFATTURA", "COUNT(CHIAVE)", True, Filtri, ""), Integer)

                    Tabella.Add("AjaxExecute('" & URL & "&tab=note','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", "", count > 0)

                    ' Of all the tabs, only the comments tab passes a tooltip.
                    Dim ToolTipString As String = ""
                    If Language.ContainsKey("tttabnotecomm") Then
                        ToolTipString = Language("tttabnotecomm")
                    Else
                        ToolTipString = "tttabnotecomm"
                    End If

                    If Language.ContainsKey("tabnotecomm") Then
                        Stringa = Language("tabnotecomm")
                    Else
                        Stringa = "tabnotecomm"
                    End If
                    If Request("tab") = "notecomm" Then
                        ForceEnabled = True
                    Else
                        ForceEnabled = False
                    End If

                    Filtri = New Specialized.StringCollection
                    Filtri.Add("TIPONOTA=" & 4)
                    count = CType(Utility.GetCodeValue(Login.DBAziendaString, "dt_fatpro_head_note", TestataFatturaProforma.Chiave, "CHIAVEFATTURA", "COUNT(CHIAVE)", True, Filtri, ""), Integer)

                    Tabella.Add("AjaxExecute('" & URL & "&tab=notecomm','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", ToolTipString, count > 0)
                End If
            End If

            ' The linked documents tab is always added, and its last flag is always False.
            If Language.ContainsKey("tabdocumentilegati") Then
                Stringa = Language("tabdocumentilegati")
            Else
                Stringa = "tabdocumentilegati"
            End If
            If Request("tab") = "documentilegati" Then
                ForceEnabled = True
            Else
                ForceEnabled = False
            End If
            Tabella.Add("AjaxExecute('" & URL & "&tab=documentilegati','" & CodificaJs(Request("container1")) & "','POST');", Stringa, ForceEnabled, "", "", False)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' funcione che stampa il container della tabella dei dati
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StampaTabella_ContainerDati() As HtmlControls.HtmlGenericControl
        Try
            ' The div gets a fixed ID. Once the caller places it in this control, ASP.NET renders
            ' it with this control's ClientID as prefix, which is the id the script below targets.
            Dim ContainerDati As New HtmlControls.HtmlGenericControl("DIV")
            ContainerDati.ID = "ContainerTableDati"
            ' This local variable hides the page's Request property, so the HTTP request is read
            ' through Me.Request inside this method.
            Dim Request As String = ""

            ' Appending "" turns a missing tab into "", so it loads the header data like an
            ' explicit testata. A tab value not listed here leaves the URL empty.
            Select Case Me.Request("tab") & ""
                Case "testata"
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabellatestata"
                    ' All three GeneraUrl flags are set, so the data request also carries the tab,
                    ' the view mode and the line filters.
                    GeneraUrl(Request, True, True, True)
                Case "righe"
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabellarighe"
                    GeneraUrl(Request, True, True, True)
                Case "allegati"
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabellaallegati"
                    ' Only the attachments request forwards the document type and the image type.
                    Request &= "&tipodocumento=" & CodificaJs(Me.Request("tipodocumento"))
                    Request &= "&tipoimmagine=" & CodificaJs(Me.Request("tipoimmagine"))
                    GeneraUrl(Request, True, True, True)
                ' Notes and comments share one action; which one is loaded travels in the tab
                ' value that GeneraUrl appends.
                Case "note", "notecomm"
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabellanote"
                    GeneraUrl(Request, True, True, True)
                Case "documentilegati"
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabelladocumentilegati"
                    GeneraUrl(Request, True, True, True)
                Case ""
                    Request = "app=" & CodificaJs(Me.Request("app"))
                    Request &= "&page=" & CodificaJs(Me.Request("page"))
                    Request &= "&azione=caricatabellatestata"
                    GeneraUrl(Request, True, True, True)
            End Select
            Dim script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script is added to this control's own Controls, so it runs when the page renders
            ' and fills the data div through AjaxExecute.
            script.InnerHtml = "AjaxExecute('" & Request & "','" & Me.ClientID & "_ContainerTableDati','POST');"
            Me.Controls.Add(script)

            Return ContainerDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Funzioni/routine sulle scritte nella testata, tornaADesktop e Informazioni"

    ''' <summary>
    ''' If unlocking fails, the exception is logged and no redirect script is added, so the user
    ''' stays on the invoice.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            'prima di tornare al Desktop dobbiamo sbloccare il record
            If Not FunzioniFattureProforma.SbloccaRecordFattureProforma(False, "SessionID") Then
                Throw New Exception("er_SbloccaRecordFattureProforma")
            End If

            Dim script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The redirect goes to page 1 of the same app, with the app value taken from the
            ' request.
            script.InnerHtml = "window.location.href = 'default.aspx?app=" & CodificaJs(Request("app")) & "&page=1'"
            Me.Controls.Add(script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' funzione per tornare indietro alla pagina DettagliRicerca
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TornaASelezione()
        Try
            'prima di tornare al Desktop dobbiamo sbloccare il record
            If Not FunzioniFattureProforma.SbloccaRecordFattureProforma(False, "SessionID") Then
                Throw New Exception("er_SbloccaRecordFattureProforma")
            End If

            ' The local name Request again hides the page's Request property, which is why
            ' Me.Request is used below.
            Dim Request As String
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Request = ""
            ' Starting from an empty string without container ids, GeneraUrl adds the invoice key
            ' and the search state, so the result list comes back with its paging, ordering and
            ' filters.
            Me.GeneraUrl(Request, False, True, False)
            ' Results reached from a search by lines go back to page 11, and all others go back to
            ' page 8.
            If (Me.Request("provenienza") & "").Trim = "ricercaxrighe" Then
                Request &= "&page=11"
            Else
                Request &= "&page=8"
            End If
            Script.InnerHtml = "window.location.href='default.aspx?app=" & CodificaJs(Me.Request("app")) & Request & "'"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The message is sent to page 10 with the informazioni action, and the answer is loaded into
    ''' container3.
    ''' </summary>
    Private Sub LanciaWindowInformazioni(ByVal Informazioni As String)
        Try

            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim parametri As String = "app=" & CodificaJs(Me.Request("app"))
            parametri &= "&page=10"
            parametri &= "&azione=informazioni"
            parametri &= "&informazioni=" & CodificaJs(Informazioni)
            Script.InnerHtml = "AjaxExecute('" & parametri & "','" & CodificaJs(Me.Request("container3")) & "','POST');"

            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' This opens the record-locked notice in container3 for the user who holds the lock.
    ''' </summary>
    Private Sub LanciaWindowRecordBloccato(ByVal UserInuse As String)
        Try

            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim parametri As String = "app=" & CodificaJs(Me.Request("app"))
            parametri &= "&page=10"
            parametri &= "&azione=informazionirecordlock"
            ' The user code is encrypted with the session id, then URL-encoded so that it survives
            ' the query string, and then JS-encoded for the quoted script argument; Nothing is
            ' first turned into an empty string.
            parametri &= "&usercode=" & CodificaJs(HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, UserInuse & "")))
            Script.InnerHtml = "AjaxExecute('" & parametri & "','" & CodificaJs(Me.Request("container3")) & "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' funzione che genera pezzi di url che vengono riportati in tutte le funzioni
    ''' </summary>
    ''' <param name="Url"></param>
    ''' <param name="IFContainer">se true viene inserito il pezzo di codice relativo ai container di destinazione</param>
    ''' <param name="IFDettagliRicerca">se true viene inserito il pezzo di codice relativo alla pagina DettagliRicerca</param>
    ''' <param name="IFDettagliScheda">se true viene inserito il pezzo di codice relativo alla pagina DettagliScheda</param>
    ''' <remarks></remarks>
    Private Sub GeneraUrl(ByRef Url As String, ByVal IFContainer As Boolean, ByVal IFDettagliRicerca As Boolean, ByVal IFDettagliScheda As Boolean)
        ' Url is passed ByRef, so on an exception it keeps whatever was appended before the
        ' failure.
        Try

            ' The invoice key is always appended, whatever the flags, so every generated URL
            ' refers to the same invoice.
            Url &= "&chiavefattura=" & CodificaJs(Me.Request("chiavefattura"))

            If IFContainer Then
                Url &= "&container1=" & CodificaJs(Me.Request("container1"))
                Url &= "&container2=" & CodificaJs(Me.Request("container2"))
                Url &= "&container3=" & CodificaJs(Me.Request("container3"))
            End If

            ' These values rebuild the search results page: paging, ordering, the origin page and
            ' every search filter.
            If IFDettagliRicerca Then
                Url &= "&actualpage=" & CodificaJs(Me.Request("actualpage"))
                Url &= "&totalpage=" & CodificaJs(Me.Request("totalpage"))
                Url &= "&orddettaglio=" & CodificaJs(Me.Request("orddettaglio"))
                Url &= "&ordverso=" & CodificaJs(Me.Request("ordverso"))

                Url &= "&findcausale=" & CodificaJs(Me.Request("findcausale"))
                Url &= "&findintestatario=" & CodificaJs(Me.Request("findintestatario"))
                Url &= "&findclientefatturazione=" & CodificaJs(Me.Request("findclientefatturazione"))
                Url &= "&finddatacreazioneinizio=" & CodificaJs(Me.Request("finddatacreazioneinizio"))
                Url &= "&finddatacreazionefine=" & CodificaJs(Me.Request("finddatacreazionefine"))
                Url &= "&finddataconsegnainizio=" & CodificaJs(Me.Request("finddataconsegnainizio"))
                Url &= "&finddataconsegnafine=" & CodificaJs(Me.Request("finddataconsegnafine"))
                Url &= "&findinviomail=" & CodificaJs(Me.Request("findinviomail"))
                Url &= "&provenienza=" & CodificaJs(Me.Request("provenienza"))

                Url &= "&findnumerofattura=" & CodificaJs(Me.Request("findnumerofattura"))
                Url &= "&cercanumerofattura=" & CodificaJs(Me.Request("cercanumerofattura"))
                Url &= "&findcliefatt=" & CodificaJs(Me.Request("findcliefatt"))
                Url &= "&cercadatafatturada=" & CodificaJs(Me.Request("cercadatafatturada"))
                Url &= "&cercadatafatturaa=" & CodificaJs(Me.Request("cercadatafatturaa"))
                Url &= "&cercanumeroddt=" & CodificaJs(Me.Request("cercanumeroddt"))
                Url &= "&cercacausale=" & CodificaJs(Me.Request("cercacausale"))
                Url &= "&cercaintestatario=" & CodificaJs(Me.Request("cercaintestatario"))
                Url &= "&cercaprodotto=" & CodificaJs(Me.Request("cercaprodotto"))
            End If

            If IFDettagliScheda Then
                ' The current tab and view mode are carried so that a data reload shows the same
                ' tab in the same mode.
                Url &= "&tab=" & CodificaJs(Me.Request("tab"))
                Url &= "&modalitavisualizza=" & CodificaJs(Me.Request("modalitavisualizza"))

                ' Each line filter is validated, then JS-encoded, then wrapped so that the
                ' generated script closes the outer single-quoted literal, calls
                ' encodeURIComponent at runtime and reopens it. Callers that set IFDettagliScheda
                ' must therefore place Url inside a single-quoted JavaScript string.
                Url &= "&findtiporiga='+encodeURIComponent('" & CodificaJs(Utility.ValidateString(Me.Request("findtiporiga") & "", TelnoVan.TelnoVan.MatchType.Generic)) & "')+'"
                Url &= "&findnumeroordine='+encodeURIComponent('" & CodificaJs(Utility.ValidateString(Me.Request("findnumeroordine") & "", TelnoVan.TelnoVan.MatchType.Generic)) & "')+'"
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' codifica un valore da inserire in una stringa javascript
    ''' </summary>
    Private Function CodificaJs(ByVal Valore As String) As String
        ' JavaScriptStringEncode escapes quotes, backslashes and control characters, so the value
        ' can be placed inside a JavaScript string literal; Nothing becomes an empty string.
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

#End Region

End Class
