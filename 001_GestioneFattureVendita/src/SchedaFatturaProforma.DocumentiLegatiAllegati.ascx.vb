' Builds two parts of the proforma invoice sheet: a grid of the sales offers and sales orders
' linked to the current proforma, and an attachments section.
' StampaTabellaDocumentiLegati_RigheDati reads the links stored in dt_legami for
' TestataFatturaProforma.Chiave, loads each linked header and returns a finished table to its
' caller. StampaTabella_Allegati appends its parts to the control in a fixed order: toolbar,
' filter row, attachment blocks, then a keyboard binding. All of these methods rely on shared
' class members: Login, Language, Request, ModalitaScheda, ListaParametri, ListaFunzioni and
' TestataFatturaProforma. Every row or toolbar action is an AjaxExecute POST whose query string is
' built by concatenation and passed through GeneraUrl. Exceptions are logged with
' Utility.LogRecord and swallowed, so a failing part simply does not appear.
Imports System.Data.Odbc
Imports WebControls = System.Web.UI.WebControls
Imports HtmlControls = System.Web.UI.HtmlControls

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

    '*******************
    '*** VARIABILI *****
    '*******************

    '*****************************************
    '******* FUNZIONI GENERICHE **************
    '*****************************************

    Private Function StampaTabellaDocumentiLegati_RigheDati(ByRef DBData As OdbcConnection) As WebControls.Table
        ' Any exception raised while building the grid is logged against the current user and the
        ' function returns Nothing. Callers must handle a Nothing table, because no partly built
        ' table is ever returned.
        Try
            'Get della lista dei legami
            Dim ListaLegami As New Specialized.StringCollection

            ' Every row, header rows included, has four cells: a 94% text cell and three 2% cells
            ' for the pdf, open and delete buttons. Header rows add three empty cells so the
            ' columns line up with the data rows.
            Dim tableResults As New WebControls.Table
            tableResults.CssClass = "CoolGrid"
            tableResults.Width = WebControls.Unit.Percentage(100)
            tableResults.CellPadding = 3
            tableResults.CellSpacing = 0
            ' These row, cell, button and document variables are reused by both loops. Each cell
            ' and button is a new instance created in the current iteration before it is added, so
            ' no control from a previous row is attached twice.
            Dim trCntrl As WebControls.TableRow = Nothing
            Dim tdCntrl As WebControls.TableCell = Nothing
            Dim Testata As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = Nothing
            Dim ListDocumenti As ArrayList = Nothing
            Dim Documento As PWKernel.FunzioniDocumentale.DocumentProperty = Nothing
            Dim StrScript As String = ""
            Dim ButtonClip As HtmlControls.HtmlInputButton = Nothing
            Dim ButtonInfo As HtmlControls.HtmlInputButton = Nothing
            Dim ButtonInfoTitle As String = ""
            Dim ButtonDelete As HtmlControls.HtmlInputButton = Nothing
            Dim UrlDelete As String = ""

            'Recupero dalla lista dei legami le offerte di vendita e gli ordini
            Dim ListaOfferte As ArrayList = FunzioniLegami.RecuperaLegame(DBData, "dt_legami", TestataFatturaProforma.Chiave, "FATTURAPROFORMA", PWKernel.FunzioniLegami.TipiLegami.Entrambi, PWKernel.FunzioniLegami.FiltroLegame.Uguaglianza, "OFFERTAVENDITA")
            ' The offers section, header included, is emitted only when at least one link exists.
            ' If there are no offers and no orders, the returned table has zero rows but is not
            ' Nothing.
            If ListaOfferte.Count > 0 Then
                Dim FunzioniOfferteVendita As New PWKernel.FunzioniOfferteVendita(Login)
                Dim TestataOffertaVendita As PWKernel.FunzioniOfferteVendita.TestataOffertaVendita

                'Riga di intestazione 
                trCntrl = New WebControls.TableRow
                trCntrl.CssClass = "BlueTitle"

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(94)
                ' Every label in this file follows the same rule: use the Language entry when the
                ' key exists, otherwise show the raw key as text.
                If Language.ContainsKey("offertevendite") = True Then
                    tdCntrl.Text = Language("offertevendite")
                Else
                    tdCntrl.Text = "offertevendite"
                End If
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tableResults.Rows.Add(trCntrl)

                ' There is one row per link. legame.Codice is used as the offer key both to load
                ' the header and later as chiavepadre in the delete request.
                For Each legame As PWKernel.FunzioniLegami.Legame In ListaOfferte
                    TestataOffertaVendita = FunzioniOfferteVendita.RecuperaTestataOffertaVendita(DBData, legame.Codice)
                    trCntrl = New WebControls.TableRow
                    tdCntrl = New WebControls.TableCell
                    tdCntrl.Width = WebControls.Unit.Percentage(94)
                    If Language.ContainsKey("numero") = True Then
                        tdCntrl.Text = Language("numero")
                    Else
                        tdCntrl.Text = "numero"
                    End If
                    tdCntrl.Text &= " "
                    ' The offer number and revision are joined by a slash; for example, number 120
                    ' with revision 2 displays as "120/2".
                    tdCntrl.Text &= TestataOffertaVendita.NumeroOfferta & "/" & TestataOffertaVendita.RevisioneOfferta
                    tdCntrl.Text &= " "
                    If Language.ContainsKey("data") = True Then
                        tdCntrl.Text &= Language("data")
                    Else
                        tdCntrl.Text &= "data"
                    End If
                    tdCntrl.Text &= " "
                    ' Dates are stored as yyyyMMdd strings. When Utility.IsDate rejects the value,
                    ' the date part is left empty but the label and surrounding spaces are still
                    ' written.
                    If Utility.IsDate(TestataOffertaVendita.DataOfferta) Then
                        ' A new DateTimeFormatInfo is culture-independent, so parsing does not
                        ' depend on the server culture. The slashes in the dd/MM/yyyy output,
                        ' however, become the current culture's date separator.
                        tdCntrl.Text &= System.DateTime.ParseExact(TestataOffertaVendita.DataOfferta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    tdCntrl.Text &= " "
                    trCntrl.Cells.Add(tdCntrl)

                    'Apri pdf se stampato
                    tdCntrl = New WebControls.TableCell
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    ' The pdf button appears only when four conditions hold: the offer is marked
                    ' printed, at least one archived document exists for its key with type
                    ' OFFERTAVENDITA, the first document has a file name, and GeneraUrlFilePdf
                    ' returns a non-empty script. Otherwise the empty cell is still added to keep
                    ' four columns.
                    If TestataOffertaVendita.Stampato = True Then
                        ListDocumenti = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, TestataOffertaVendita.Chiave, "OFFERTAVENDITA")
                        If ListDocumenti.Count > 0 Then
                            ' Only the first document returned for the key is considered, even if
                            ' several exist.
                            Documento = CType(ListDocumenti(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If Documento.File <> "" Then
                                StrScript = ""
                                StrScript = GeneraUrlFilePdf(DBData, Documento)
                                If StrScript <> "" Then
                                    ButtonClip = New HtmlControls.HtmlInputButton
                                    ButtonClip.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        ButtonClip.Attributes.Add("title", Language("visualizzapdf"))
                                    Else
                                        ButtonClip.Attributes.Add("title", "Visualizza pdf")
                                    End If
                                    ButtonClip.Attributes.Add("onclick", StrScript)
                                    tdCntrl.Controls.Add(ButtonClip)
                                End If
                            End If
                        End If
                    End If
                    trCntrl.Cells.Add(tdCntrl)

                    'Apri offerta
                    tdCntrl = New WebControls.TableCell()
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    ButtonInfo = New HtmlControls.HtmlInputButton
                    ButtonInfo.Attributes.Add("class", "ButtonInfo")
                    If Language.ContainsKey("apriofferta") Then
                        ButtonInfoTitle = Language("apriofferta")
                    Else
                        ButtonInfoTitle = "apriofferta"
                    End If
                    ButtonInfo.Attributes.Add("title", ButtonInfoTitle)
                    ' The open button switches tab to page 6 of the offer management app in view
                    ' mode, passing the offer key as chiaveofferta.
                    ButtonInfo.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOfferteVendita&page=6&chiaveofferta=" & TestataOffertaVendita.Chiave & "&modalitascheda=visualizza", ""))
                    tdCntrl.Controls.Add(ButtonInfo)
                    trCntrl.Cells.Add(tdCntrl)

                    'Legame manuale
                    tdCntrl = New WebControls.TableCell()
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    ' Only manually created links get a delete button; other links leave this cell
                    ' empty, so they cannot be removed from this grid.
                    If legame.Manuale = True Then
                        ButtonDelete = New HtmlControls.HtmlInputButton
                        ButtonDelete.Attributes.Add("class", "ButtonDelete")
                        ' The delete request identifies the link by both ends: the proforma as
                        ' child (FATTURAPROFORMA) and the offer as parent (OFFERTAVENDITA). The
                        ' current app value is URL-encoded, and page 3 is used here.
                        UrlDelete = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                        UrlDelete &= "&page=3"
                        UrlDelete &= "&azione=eliminalegadocumentomanuale"
                        UrlDelete &= "&chiavefiglio=" & TestataFatturaProforma.Chiave
                        UrlDelete &= "&tipofiglio=FATTURAPROFORMA"
                        UrlDelete &= "&chiavepadre=" & legame.Codice
                        UrlDelete &= "&tipopadre=OFFERTAVENDITA"
                        GeneraUrl(UrlDelete, True, True, True)
                        ' The target container comes from the container2 request value. It is
                        ' JavaScript-encoded because it is placed inside a single-quoted literal
                        ' in the onclick script.
                        ButtonDelete.Attributes.Add("onclick", "AjaxExecute('" & UrlDelete & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        tdCntrl.Controls.Add(ButtonDelete)
                    End If
                    trCntrl.Cells.Add(tdCntrl)

                    tableResults.Rows.Add(trCntrl)
                Next
            End If

            ' The orders section repeats the offers logic for links of type ORDINEVENDITA and is
            ' always placed after the offers rows in the same table.
            Dim ListaOrdini As ArrayList = FunzioniLegami.RecuperaLegame(DBData, "dt_legami", TestataFatturaProforma.Chiave, "FATTURAPROFORMA", PWKernel.FunzioniLegami.TipiLegami.Entrambi, PWKernel.FunzioniLegami.FiltroLegame.Uguaglianza, "ORDINEVENDITA")
            If ListaOrdini.Count > 0 Then
                'Riga di intestazione 
                trCntrl = New WebControls.TableRow
                trCntrl.CssClass = "BlueTitle"

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(94)
                If Language.ContainsKey("ordinivendita") = True Then
                    tdCntrl.Text = Language("ordinivendita")
                Else
                    tdCntrl.Text = "ordinivendita"
                End If
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tdCntrl = New WebControls.TableCell
                tdCntrl.Width = WebControls.Unit.Percentage(2)
                tdCntrl.Text = ""
                trCntrl.Cells.Add(tdCntrl)

                tableResults.Rows.Add(trCntrl)

                For Each legame As PWKernel.FunzioniLegami.Legame In ListaOrdini
                    ' The order header is loaded through the FunzioniOrdiniVendita member, whereas
                    ' the offers loop builds its own FunzioniOfferteVendita instance from Login.
                    Testata = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, legame.Codice)
                    trCntrl = New WebControls.TableRow
                    tdCntrl = New WebControls.TableCell
                    tdCntrl.Width = WebControls.Unit.Percentage(94)
                    If Language.ContainsKey("numero") = True Then
                        tdCntrl.Text = Language("numero")
                    Else
                        tdCntrl.Text = "numero"
                    End If
                    tdCntrl.Text &= " "
                    ' Orders show only their number; unlike offers, no revision is appended.
                    tdCntrl.Text &= Testata.NumeroOrdine
                    tdCntrl.Text &= " "
                    If Language.ContainsKey("data") = True Then
                        tdCntrl.Text &= Language("data")
                    Else
                        tdCntrl.Text &= "data"
                    End If
                    tdCntrl.Text &= " "
                    If Utility.IsDate(Testata.DataOrdine) Then
                        tdCntrl.Text &= System.DateTime.ParseExact(Testata.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    tdCntrl.Text &= " "
                    trCntrl.Cells.Add(tdCntrl)

                    'Apri pdf se stampato
                    tdCntrl = New WebControls.TableCell
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    If Testata.Stampato = True Then
                        ' The same four-step pdf rule as for offers applies, looking up archived
                        ' documents of type ORDINEVENDITA by the order key.
                        ListDocumenti = FunzioniDocumentale.RecuperaListaDocumentoDaChiaveDoc(DBData, Testata.Chiave, "ORDINEVENDITA")
                        If ListDocumenti.Count > 0 Then
                            Documento = CType(ListDocumenti(0), PWKernel.FunzioniDocumentale.DocumentProperty)
                            If Documento.File <> "" Then
                                StrScript = GeneraUrlFilePdf(DBData, Documento)
                                If StrScript <> "" Then
                                    ButtonClip = New HtmlControls.HtmlInputButton
                                    ButtonClip.Attributes.Add("class", "ButtonFilePdf")
                                    If Language.ContainsKey("visualizzapdf") Then
                                        ButtonClip.Attributes.Add("title", Language("visualizzapdf"))
                                    Else
                                        ButtonClip.Attributes.Add("title", "Visualizza pdf")
                                    End If
                                    ButtonClip.Attributes.Add("onclick", StrScript)
                                    tdCntrl.Controls.Add(ButtonClip)
                                End If
                            End If
                        End If
                    End If
                    trCntrl.Cells.Add(tdCntrl)

                    'Apri ordine
                    tdCntrl = New WebControls.TableCell()
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    ButtonInfo = New HtmlControls.HtmlInputButton
                    ButtonInfo.Attributes.Add("class", "ButtonInfo")
                    ButtonInfoTitle = ""
                    If Language.ContainsKey("apriordine") Then
                        ButtonInfoTitle = Language("apriordine")
                    Else
                        ButtonInfoTitle = "apriordine"
                    End If
                    ButtonInfo.Attributes.Add("title", ButtonInfoTitle)
                    ' Opens page 6 of the order management app in view mode, passing the order key
                    ' as chiaveordine.
                    ButtonInfo.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & Testata.Chiave & "&modalitascheda=visualizza", ""))
                    tdCntrl.Controls.Add(ButtonInfo)
                    trCntrl.Cells.Add(tdCntrl)

                    'Legame manuale
                    tdCntrl = New WebControls.TableCell()
                    tdCntrl.Width = WebControls.Unit.Percentage(2)
                    If legame.Manuale = True Then
                        ButtonDelete = New HtmlControls.HtmlInputButton
                        ButtonDelete.Attributes.Add("class", "ButtonDelete")
                        UrlDelete = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                        ' Order link deletion posts to page 10, sending the same parent and child
                        ' parameters as the offers row in a different order.
                        UrlDelete &= "&page=10"
                        UrlDelete &= "&azione=eliminalegadocumentomanuale"
                        UrlDelete &= "&chiavepadre=" & legame.Codice
                        UrlDelete &= "&tipopadre=ORDINEVENDITA"
                        UrlDelete &= "&chiavefiglio=" & TestataFatturaProforma.Chiave
                        UrlDelete &= "&tipofiglio=FATTURAPROFORMA"
                        GeneraUrl(UrlDelete, True, True, True)
                        ButtonDelete.Attributes.Add("onclick", "AjaxExecute('" & UrlDelete & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                        tdCntrl.Controls.Add(ButtonDelete)
                    End If
                    trCntrl.Cells.Add(tdCntrl)

                    tableResults.Rows.Add(trCntrl)
                Next
            End If

            ' Reached only if both sections built without error; the table is not yet attached to
            ' any control, so the caller decides where it goes.
            Return tableResults
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '***************************************************
    '**** GESTIONE DEI RIFERIMENTI DOCUMENTALI *********
    '***************************************************

    Private Sub StampaTabella_Allegati(ByRef DBData As OdbcConnection)
        ' Parts are appended to Me.Controls in call order, which fixes their order on the page. An
        ' exception anywhere here is logged, and the parts already appended remain.
        Try
            Dim GestisciAllegati As Boolean = False
            ' Management is enabled only when both the GESTISCIALLEGATI parameter and the
            ' GESTISCIALLEGATI function parse to True. AndAlso stops at the first false test. For
            ' the function entry, the empty check runs before Boolean.Parse; for the parameter, a
            ' present value that is not "True" or "False" makes Parse throw, which skips the whole
            ' section.
            If ListaParametri.ContainsKey("GESTISCIALLEGATI") AndAlso Boolean.Parse(ListaParametri("GESTISCIALLEGATI") & "") = True AndAlso ListaFunzioni("GESTISCIALLEGATI") & "" <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIALLEGATI") & "") = True Then
                GestisciAllegati = True
            End If
            ' The flag only controls the toolbar buttons and BloccoDoc. The filter row is built
            ' whether or not management is enabled.
            StampaTabella_Allegati_ToolBar(GestisciAllegati)
            StampaTabella_Allegati_Filtri()

            Dim tableResults As New WebControls.Table
            tableResults.Width = WebControls.Unit.Percentage(100)
            tableResults.CssClass = "PadTable"
            Dim tr As New WebControls.TableRow
            Dim td As New WebControls.TableCell
            td.CssClass = "PadCell"

            ' A single BloccoDocumento instance both filters and renders every attachment, so all
            ' blocks share the same mode, language and management flag.
            Dim BloccoDoc As New UIRenderer.BloccoDocumento(Login, Me.ClientID, ModalitaScheda, Language, GestisciAllegati, False, False)
            Dim ListaAllegati As ArrayList = FunzioniFattureProforma.RecuperaAllegatiProforma(DBData, TestataFatturaProforma.Chiave, Nothing)
            For Each AllegatoProforma As PWKernel.FunzioniFattureProforma.AllegatoFatturaProforma In ListaAllegati
                ' Properties are loaded with a separate call for each attachment, using its
                ' CodiceDocumento.
                Dim proprieta As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBData, AllegatoProforma.CodiceDocumento)

                'FILTRO SUL DOCUMENTO ALLEGATO
                If BloccoDoc.FiltraDocumento(proprieta, (Request("findnumerodoc") & "").Trim, (Request("finddescrizionedoc") & "").Trim, (Request("findtipodoc") & "").Trim) = True Then

                    ' Each shown attachment gets three scripts, all posting to page 10 into
                    ' container2. Modify sends the document's number, date, description and type
                    ' so the edit form can show them. Delete sends the attachment key and document
                    ' code. View sends only the attachment key.
                    Dim UrlActionModifica As String
                    UrlActionModifica = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    UrlActionModifica &= "&page=10"
                    UrlActionModifica &= "&azione=modificaallegatoproforma"
                    UrlActionModifica &= "&chiaveallegato=" & AllegatoProforma.Chiave
                    UrlActionModifica &= "&chiavedocumento=" & proprieta.Codice
                    UrlActionModifica &= "&datadocumento=" & proprieta.Data
                    UrlActionModifica &= "&numero=" & proprieta.Numero
                    UrlActionModifica &= "&descrizione=" & proprieta.Descrizione
                    UrlActionModifica &= "&tipodocumento=" & proprieta.TipoDocumento
                    GeneraUrl(UrlActionModifica, True, True, True)
                    UrlActionModifica = "AjaxExecute('" & UrlActionModifica & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    Dim UrlActionElimina As String
                    UrlActionElimina = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    UrlActionElimina &= "&page=10"
                    UrlActionElimina &= "&azione=eliminaallegatoproforma"
                    UrlActionElimina &= "&chiave=" & AllegatoProforma.Chiave
                    UrlActionElimina &= "&codicedocumento=" & proprieta.Codice
                    GeneraUrl(UrlActionElimina, True, True, True)
                    UrlActionElimina = "AjaxExecute('" & UrlActionElimina & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    Dim UrlActionVisualizza As String
                    UrlActionVisualizza = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    UrlActionVisualizza &= "&page=10"
                    UrlActionVisualizza &= "&azione=visualizzaallegatoproforma"
                    UrlActionVisualizza &= "&chiaveallegato=" & AllegatoProforma.Chiave
                    GeneraUrl(UrlActionVisualizza, True, True, True)
                    UrlActionVisualizza = "AjaxExecute('" & UrlActionVisualizza & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    ' All blocks are stacked inside a single cell. GeneraBlocco may return
                    ' Nothing, in which case that attachment adds nothing to the page.
                    Dim Blocco = BloccoDoc.GeneraBlocco(DBData, proprieta, UrlActionModifica, UrlActionElimina, UrlActionVisualizza, "", False, False, Nothing, Nothing, Nothing)
                    If Blocco IsNot Nothing Then td.Controls.Add(Blocco)
                End If
            Next
            tr.Cells.Add(td)
            tableResults.Rows.Add(tr)
            Me.Controls.Add(tableResults)

            ' Enter is bound to the id of the search button that StampaTabella_Allegati_Filtri
            ' creates with ID ButtonCerca. Renaming that button's ID breaks this binding.
            Dim keys As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            keys.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim KeyBindings As New ControlliGrafici.KeyboardManager(Login, keys, "allegati")
            Me.Controls.Add(KeyBindings)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabella_Allegati_Filtri()
        Try
            ' The search URL keeps the current app, page and azione, so the same view reloads with
            ' new filters. The find parameters close the JavaScript string literal and insert
            ' '+encodeURIComponent(...)+', so each value is read from the page when the button is
            ' clicked, not when the page is rendered.
            Dim UrlPulisci As String = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            UrlPulisci &= "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            UrlPulisci &= "&azione=" & System.Web.HttpUtility.UrlEncode(Request("azione"))
            ' For a ClientID of X, the generated script reads $('X_TextNumeroDoc').value. That
            ' element id must match the TextBox ID TextNumeroDoc set further down.
            UrlPulisci &= "&findnumerodoc='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroDoc').value)+'"
            UrlPulisci &= "&finddescrizionedoc='+encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneDoc').value)+'"
            ' The type filter is read from an element named after the popup id FindTipoDoc with a
            ' _Hidden suffix, not from the visible popup text.
            UrlPulisci &= "&findtipodoc='+ encodeURIComponent($('" & Me.ClientID & "_FindTipoDoc_Hidden').value)+'"
            GeneraUrl(UrlPulisci, True, True, True)

            Dim tableFind As New WebControls.Table
            tableFind.Width = WebControls.Unit.Percentage(100)
            tableFind.CssClass = "PadTable"
            Dim trCerca As New WebControls.TableRow
            trCerca.VerticalAlign = WebControls.VerticalAlign.Top

            Dim tcCerca As WebControls.TableCell
            Dim tbCerca As WebControls.TextBox

            'Numero 
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(100)
            tcCerca.CssClass = "BlueCell PadCell"
            If Language.ContainsKey("numero") Then
                tcCerca.Text = Language("numero")
            Else
                tcCerca.Text = "numero"
            End If
            trCerca.Cells.Add(tcCerca)
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(200)
            tcCerca.CssClass = "PadCell"
            tbCerca = New WebControls.TextBox
            tbCerca.Width = WebControls.Unit.Percentage(95)
            ' This ID is referenced by the script in UrlPulisci; changing either one alone breaks
            ' the number filter.
            tbCerca.ID = "TextNumeroDoc"
            tbCerca.CssClass = "InputWhite"
            ' The previous search value is written back so the filter text survives the Ajax
            ' reload that the search triggers.
            If (Request("findnumerodoc") & "").Trim <> "" Then
                tbCerca.Text = Request("findnumerodoc")
            End If
            tcCerca.Controls.Add(tbCerca)
            trCerca.Cells.Add(tcCerca)

            'Descrizione 
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(100)
            tcCerca.CssClass = "BlueCell PadCell"
            If Language.ContainsKey("descrizione") Then
                tcCerca.Text = Language("descrizione")
            Else
                tcCerca.Text = "descrizione"
            End If
            trCerca.Cells.Add(tcCerca)
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(200)
            tcCerca.CssClass = "PadCell"
            tbCerca = New WebControls.TextBox
            tbCerca.Width = WebControls.Unit.Percentage(95)
            tbCerca.ID = "TextDescrizioneDoc"
            tbCerca.CssClass = "InputWhite"
            ' Same round trip as the number filter, using the finddescrizionedoc request value and
            ' the TextDescrizioneDoc id.
            If (Request("finddescrizionedoc") & "").Trim <> "" Then
                tbCerca.Text = Request("finddescrizionedoc")
            End If
            tcCerca.Controls.Add(tbCerca)
            trCerca.Cells.Add(tcCerca)

            'Tipo
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(100)
            tcCerca.CssClass = "BlueCell PadCell"
            If Language.ContainsKey("tipodoc") Then
                tcCerca.Text = Language("tipodoc")
            Else
                tcCerca.Text = "tipodoc"
            End If
            trCerca.Cells.Add(tcCerca)
            tcCerca = New WebControls.TableCell
            tcCerca.Width = WebControls.Unit.Pixel(200)
            tcCerca.CssClass = "PadCell"
            ' The popup searches the an_tipidoc table, and its id FindTipoDoc is the prefix the
            ' search script uses to read the chosen value.
            Dim popUpTipoDoc As New PopUpRicerca.PopupRicerca(Login, "FindTipoDoc", "an_tipidoc", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            ' The type filter is matched on the CODICE field, and FiltraDitta restricts choices to
            ' the current company's rows.
            popUpTipoDoc.CodeField = "CODICE"
            popUpTipoDoc.DescriptionField = "DESCRIZIONE"
            popUpTipoDoc.FiltraDitta = True
            popUpTipoDoc.Width = WebControls.Unit.Percentage(95)
            ' The previously chosen type is restored from the request, just as the text filters
            ' are.
            If Request("findtipodoc") & "" <> "" Then
                popUpTipoDoc.Value = Request("findtipodoc")
            End If
            tcCerca.Controls.Add(popUpTipoDoc)
            trCerca.Cells.Add(tcCerca)

            tcCerca = New WebControls.TableCell
            tcCerca.HorizontalAlign = WebControls.HorizontalAlign.Left
            tcCerca.CssClass = "PadCell"

            Dim ButtonCerca As New HtmlControls.HtmlInputButton
            ButtonCerca.ID = "ButtonCerca"
            ButtonCerca.Attributes.Add("class", "ButtonSearch")
            ' Unlike the row actions, which post into container2, the search posts into
            ' Me.ClientID & "_ContainerTableDati".
            ButtonCerca.Attributes.Add("onclick", "AjaxExecute('" & UrlPulisci & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            tcCerca.Controls.Add(ButtonCerca)
            trCerca.Cells.Add(tcCerca)

            tableFind.Rows.Add(trCerca)
            Me.Controls.Add(tableFind)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' A toolbar is always appended. It gets buttons only when the sheet is in Inserimento mode and
    ''' attachment management is enabled; otherwise it stays empty.
    ''' </summary>
    Private Sub StampaTabella_Allegati_ToolBar(ByVal GestisciAllegati As Boolean)
        Try
            ' The toolbar is created with function-key support active, which is what lets the
            ' buttons below carry the F2 and F3 bindings.
            Dim myToolBar As New ControlliGrafici.ToolBar(Login, "ToolAllegati", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim strscript As String = ""

            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Inserimento Then
                If GestisciAllegati Then
                    strscript = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    strscript &= "&page=10"
                    strscript &= "&azione=inserisciallegatoproforma"
                    GeneraUrl(strscript, True, True, True)

                    Dim labelAzione As String = ""
                    If Language.ContainsKey("inserisciallegato") Then
                        labelAzione = Language("inserisciallegato")
                    Else
                        labelAzione = "inserisciallegato"
                    End If

                    ' The insert-attachment button is bound to F2 and posts
                    ' inserisciallegatoproforma to page 10 into container2.
                    myToolBar.AddButton("AjaxExecute('" & strscript & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", labelAzione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)

                    strscript = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
                    strscript &= "&page=10"
                    strscript &= "&azione=archiviadocfirmato"
                    GeneraUrl(strscript, True, True, True)

                    If Language.ContainsKey("archiviadocfirmato") Then
                        labelAzione = Language("archiviadocfirmato")
                    Else
                        labelAzione = "archiviadocfirmato"
                    End If
                    ' The archive-signed-document button reuses the ButtonAdd style, is bound to
                    ' F3 and posts archiviadocfirmato to the same page and container.
                    myToolBar.AddButton("AjaxExecute('" & strscript & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", labelAzione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)
                End If
            End If
            ' The toolbar is appended before the filter row and attachments, because
            ' StampaTabella_Allegati calls this method first.
            Me.Controls.Add(myToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
