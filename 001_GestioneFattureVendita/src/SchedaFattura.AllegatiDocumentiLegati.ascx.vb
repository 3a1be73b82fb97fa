' Renders three parts of the sales invoice card: the insert button for an order row, the
' attachments section and the linked-documents section. Each part is built from server controls
' added to Me.Controls in the order the methods run. Every action button or handler is an
' AjaxExecute call built from a query string. That string starts from the current app, adds a page
' and an azione value, and is passed to GeneraUrl before it is placed in client-side script. Which
' buttons appear depends on shared card state: AbilitaModifica, ModalitaScheda, ListaParametri,
' ListaFunzioni, ListaFunzioniDocumentale and the invoice header's payment outcome. Each method
' catches any exception, logs it with the current user and does not rethrow it, so a failure
' leaves only that part partly rendered.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Imports PWKernel
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniOrdiniVendita
Imports TelnoVan.TelnoVan

Partial Public Class SchedaFattura
    Inherits UserControl



#Region "Tabella Righe - Dati"

#Region "Righe Ordine"

#Region "Menu - CascadeMenu"

    ''' <summary>
    ''' Adds to the given cell a button that posts this order row's key with azione=inseriscirighe.
    ''' When AbilitaModifica is not OK nothing is added and the cell stays empty. The cell is passed
    ''' ByRef, but only its Controls collection is changed.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_RigaOrdine_CascadeMenu( _
                ByRef Cell As TableCell, _
                ByVal RigaOrdine As RigaOrdine _
            )
        Try
            ' AbilitaModifica is compared with the stResult.OK enumeration value, not tested as a
            ' Boolean.
            If AbilitaModifica = TelnoVan.TelnoVan.stResult.OK Then

                ' INSERISCI RIGHE ORDINE IN FATTURA
                Dim InputButtonInserisci As New HtmlInputButton
                InputButtonInserisci.Attributes.Add("class", "ButtonAdd")

                ' The app value is copied from the current request, so the action goes back to the
                ' same application; page=3 together with azione names the requested action.
                Dim QueryStringInserisci As String = "app=" & Request("app")
                QueryStringInserisci &= "&page=3"
                QueryStringInserisci &= "&azione=inseriscirighe"
                ' A single order-row key is sent, even though the parameter name is plural.
                QueryStringInserisci &= "&chiavirigheordine=" & CStr(RigaOrdine.Chiave)
                ' The result of GeneraUrl is not assigned to anything, so any change it makes to
                ' the query string can only reach the onclick text through the argument itself.
                GeneraUrl(QueryStringInserisci, True, True, True, True)
                ' A localized tooltip is looked up by key, and the key itself is used when no
                ' translation exists. The same fallback pattern is used for every label in this
                ' class.
                If Language.ContainsKey("inserisciriga") Then
                    InputButtonInserisci.Attributes.Add("title", Language.Item("inserisciriga"))
                Else
                    InputButtonInserisci.Attributes.Add("title", "inserisciriga")
                End If
                ' The query string's GeneraUrl fragments run in the browser; the container id is
                ' JavaScript-string-encoded because it sits inside a single-quoted literal.
                InputButtonInserisci.Attributes.Add("onclick", "AjaxExecute('" & QueryStringInserisci & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                ' The button is appended after whatever the caller has already put in the cell.
                Cell.Controls.Add(InputButtonInserisci)

            End If

        Catch ex As Exception
            ' The error is logged and swallowed; the row then renders without its insert button.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#End Region


#End Region

#Region "Tabella Allegati"

    ''' <summary>
    ''' Builds the attachments section in a fixed order. It first decides whether attachments can be
    ''' edited, then renders the toolbar and the filter row. It then adds one block per attachment
    ''' that passes the request's filters, all inside a single table cell. Last, it adds a keyboard
    ''' manager that binds Enter to the search button.
    ''' </summary>
    Private Sub StampaTabella_Allegati(ByRef DBData As Odbc.OdbcConnection)
        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' VERIFICA LE ABILITAZIONI
            Dim AbilitaModificaAllegati As Boolean = False
            ' All three conditions must hold: the card is in Modifica mode, the GESTISCIALLEGATI
            ' parameter exists and is true, and the GESTISCIALLEGATI function value is non-empty
            ' and true. AndAlso stops at the first failing test. For the function value, the
            ' empty-string check runs before CBool is reached.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica AndAlso _
                (ListaParametri.ContainsKey("GESTISCIALLEGATI") AndAlso CBool(ListaParametri.Item("GESTISCIALLEGATI") & "")) AndAlso _
                (ListaFunzioni.Item("GESTISCIALLEGATI") & "" <> "" AndAlso CBool(ListaFunzioni.Item("GESTISCIALLEGATI") & "")) Then
                AbilitaModificaAllegati = True
            End If
            ' This override applies whatever the mode or settings are. An invoice whose payment
            ' outcome is NoPresaInCaricoDocumentoFirmato or NoPresaInCaricoFileAllegato always
            ' gets editable attachments, even on a read-only card.
            If TestataFatturaVendita.EsitoPagamento = EsitoPagamentoFattura.NoPresaInCaricoDocumentoFirmato OrElse _
                TestataFatturaVendita.EsitoPagamento = EsitoPagamentoFattura.NoPresaInCaricoFileAllegato Then
                AbilitaModificaAllegati = True
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Barra Strumenti
            StampaTabella_Allegati_ToolBar(DBData, AbilitaModificaAllegati)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' STAMPA LA TABELLA RICERCA
            StampaTabella_Allegati_Filtri()


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' STAMPA LA TABELLA DATI
            Dim TabellaDati As New Table
            ' Every block is placed in one cell of a one-row, full-width table, so the blocks flow
            ' together inside that single cell.
            TabellaDati.Width = Unit.Percentage(100)
            TabellaDati.CssClass = "PadTable"

            ' Crea Riga
            Dim RigaTabellaDati As New TableRow

            ' Crea Cella Dati
            Dim CellaTabellaDati As New TableCell
            CellaTabellaDati.CssClass = "PadCell"

            ' Crea Blocco
            Dim BloccoDati As New UIRenderer.BloccoDocumento(Login, Me.ClientID, ModalitaScheda, Language, AbilitaModificaAllegati)

            ' RECUPERO ALLEGATI E FILTRO I DATI A VIDEO
            Dim ListaAllegati As ArrayList = FunzioniFattureVendita.RecuperaAllegati(DBData, TestataFatturaVendita.Chiave)
            ' Attachments come back as an untyped ArrayList, and each element is cast to
            ' AllegatoFattura. An element of any other type raises an exception: the loop stops,
            ' the blocks added so far stay in the detached cell, and the table is never attached.
            For Each OAllegato In ListaAllegati

                ' SPECIFICO L'OGGETTO
                Dim Allegato As AllegatoFattura = CType(OAllegato, AllegatoFattura)

                ' RECUPERO LE PROPRIETA DEL DOCUMENTO
                Dim DocumentProperty As DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBData, Allegato.CodiceDocumento)

                ' VERIFICA SE IL DOCUMENTO DEVE ESSERE STAMPATO TRAMITE FILTRO DATI
                If BloccoDati.FiltraDocumento( _
                    DocumentProperty, _
                    CStr(Request("findnumerodoc") & "").Trim, _
                    CStr(Request("finddescrizionedoc") & "").Trim, _
                    CStr(Request("findtipodoc") & "").Trim _
                 ) Then

                    ''''''''''''''''''''''''''''''''''''''''''''''
                    ' MODIFICA
                    Dim QueryStringModifica As String = "app=" & Request("app")
                    ' The edit action carries the attachment key and the document's current code,
                    ' date, number, description and type. The values are appended as they are, one
                    ' parameter each.
                    QueryStringModifica &= "&page=3"
                    QueryStringModifica &= "&azione=modificaallegato"
                    QueryStringModifica &= "&chiaveallegato=" & CStr(Allegato.Chiave)
                    QueryStringModifica &= "&chiavedocumento=" & CStr(DocumentProperty.Codice)
                    QueryStringModifica &= "&datadocumento=" & CStr(DocumentProperty.Data)
                    QueryStringModifica &= "&numero=" & DocumentProperty.Numero
                    QueryStringModifica &= "&descrizione=" & DocumentProperty.Descrizione
                    QueryStringModifica &= "&tipodocumento=" & DocumentProperty.TipoDocumento
                    GeneraUrl(QueryStringModifica, True, True, True, True)
                    ' The edit, delete and view actions all post into container2, the same target
                    ' used by the toolbars and the order-row button. The id is JavaScript-encoded
                    ' because it sits inside a quoted literal.
                    Dim QueryStringModifica2 As String = "AjaxExecute('" & QueryStringModifica & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    ''''''''''''''''''''''''''''''''''''''''''''''
                    ' ELIMINA
                    Dim QueryStringElimina As String = "app=" & Request("app")
                    QueryStringElimina &= "&page=3"
                    QueryStringElimina &= "&azione=eliminaallegato"
                    ' Delete names its parameters chiave and codicedocumento. Edit uses
                    ' chiaveallegato and chiavedocumento instead, so each handler has to read its
                    ' own names.
                    QueryStringElimina &= "&chiave=" & CStr(Allegato.Chiave)
                    QueryStringElimina &= "&codicedocumento=" & CStr(DocumentProperty.Codice)
                    GeneraUrl(QueryStringElimina, True, True, True, True)
                    Dim QueryStringElimina2 As String = "AjaxExecute('" & QueryStringElimina & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    ''''''''''''''''''''''''''''''''''''''''''''''
                    ' VISUALIZZA
                    Dim QueryStringVisualizza As String = "app=" & Request("app")
                    QueryStringVisualizza &= "&page=3"
                    QueryStringVisualizza &= "&azione=visualizzaallegato"
                    QueryStringVisualizza &= "&chiaveallegato=" & CStr(Allegato.Chiave)
                    ' View is the only call here that passes False as the third GeneraUrl flag;
                    ' the other three flags match the other actions.
                    GeneraUrl(QueryStringVisualizza, True, True, False, True)
                    Dim QueryStringVisualizza2 As String = "AjaxExecute('" & QueryStringVisualizza & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');"

                    ' GENERA BLOCCO
                    Dim Blocco = _
                        BloccoDati.GeneraBlocco( _
                            DBData, _
                            DocumentProperty, _
                            QueryStringModifica2, _
                            QueryStringElimina2, _
                            QueryStringVisualizza2, _
                            "" _
                        )
                    ' GeneraBlocco can return Nothing, and such a document is silently left out
                    ' even though it passed the filter.
                    If Blocco IsNot Nothing Then CellaTabellaDati.Controls.Add(Blocco)

                End If

            Next

            ' AGGIUNGO LA CELLA ALLA RIGA
            RigaTabellaDati.Cells.Add(CellaTabellaDati)

            ' AGGIUNGO LA RIGA ALLA TABELLA
            TabellaDati.Rows.Add(RigaTabellaDati)

            ' AGGIUNGO LA TABELLA DATI SULLA PAGINA
            Me.Controls.Add(TabellaDati)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' AGGIUNGO IL KEYBOARD MANAGER PER AUTOMATIZZARE LE CHIAMATE
            Dim KeyboardButtonsListAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key is mapped by client id. This only works while the search button keeps
            ' the ID ButtonCerca given in StampaTabella_Allegati_Filtri and renders as this
            ' control's ClientID followed by "_ButtonCerca".
            KeyboardButtonsListAction.EnterKey = Me.ClientID & "_ButtonCerca"

            ' The keyboard manager is added after the data table, so it is the last control in
            ' this section.
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListAction, "allegati")
            Me.Controls.Add(KeyboardManager)

        Catch ex As Exception
            ' On failure, every control added to Me.Controls before the exception stays on the
            ' page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Renders the filter row: number and description text boxes, a document-type lookup popup and
    ''' a search button. The inputs are prefilled from findnumerodoc, finddescrizionedoc and
    ''' findtipodoc, the same request keys that StampaTabella_Allegati reads to filter the
    ''' attachments. The shown values therefore match the filter that is in effect.
    ''' </summary>
    Private Sub StampaTabella_Allegati_Filtri()
        Try
            ' The action buttons are fixed to page=3, but search reuses the current page and
            ' azione, so it repeats the current request.
            Dim QueryString As String = "app=" & Request("app")
            QueryString &= "&page=" & Request("page")
            QueryString &= "&azione=" & Request("azione")
            GeneraUrl(QueryString, True, True, True, True)


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' INFORMAZIONI PER LA RICERCA

            ' Creo Tabella 
            Dim TabInfoMsg As New Table
            TabInfoMsg.Width = Unit.Percentage(100)
            TabInfoMsg.CssClass = "PadTable"

            ' Creo Riga
            Dim RigaInfoMsg As New TableRow
            RigaInfoMsg.VerticalAlign = VerticalAlign.Top

            ' Numero
            Dim CelInfoMsgNumero As New TableCell
            With CelInfoMsgNumero
                .Width = Unit.Pixel(100)
                .CssClass = "BlueCell PadCell"
                If Language.ContainsKey("numero") Then
                    .Text = Language.Item("numero")
                Else
                    .Text = "numero"
                End If
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgNumero)

            ' Filtro Numero
            Dim CelInfoMsgNumeroDato As New TableCell
            With CelInfoMsgNumeroDato
                .Width = Unit.Pixel(200)
                .CssClass = "PadCell"
                Dim InputText As New TextBox
                InputText.Width = Unit.Percentage(95)
                ' The text box IDs are not used in the search query string built above; this
                ' method only writes values into them.
                InputText.ID = "TextNumeroDoc"
                InputText.CssClass = "InputWhite"

                ' A value is prefilled only when it is non-blank after trimming, but the untrimmed
                ' request value is the one assigned.
                If CStr(Request("findnumerodoc") & "").Trim <> "" Then
                    InputText.Text = Request("findnumerodoc")
                End If

                .Controls.Add(InputText)
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgNumeroDato)

            ' Descrizione
            Dim CelInfoMsgDescrizione As New TableCell
            With CelInfoMsgDescrizione
                .Width = Unit.Pixel(100)
                .CssClass = "BlueCell PadCell"
                If Language.ContainsKey("descrizione") Then
                    .Text = Language.Item("descrizione")
                Else
                    .Text = "descrizione"
                End If
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgDescrizione)

            ' Filtro Descrizione
            Dim CelInfoMsgDescrizioneDato As New TableCell
            With CelInfoMsgDescrizioneDato
                .Width = Unit.Pixel(200)
                .CssClass = "PadCell"
                Dim InputText As New TextBox
                InputText.Width = Unit.Percentage(95)
                InputText.ID = "TextDescrizioneDoc"
                InputText.CssClass = "InputWhite"

                If CStr(Request("finddescrizionedoc") & "").Trim <> "" Then
                    InputText.Text = Request("finddescrizionedoc")
                End If

                .Controls.Add(InputText)
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgDescrizioneDato)

            ' Tipo Documento
            Dim CelInfoMsgTipo As New TableCell
            With CelInfoMsgTipo
                .Width = Unit.Pixel(100)
                .CssClass = "BlueCell PadCell"
                If Language.ContainsKey("tipodoc") Then
                    .Text = Language.Item("tipodoc")
                Else
                    .Text = "tipodoc"
                End If
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgTipo)

            ' Filtro Tipo
            Dim CelInfoMsgTipoDato As New TableCell
            With CelInfoMsgTipoDato
                .Width = Unit.Pixel(200)
                .CssClass = "PadCell"

                ' POPUP PER LA RICERCA HTML
                Dim PopUpHTML As New PopUpRicerca.PopupRicerca(Login, _
                                                      "FindTipoDoc", _
                                                      "an_tipidoc", _
                                                      Request("container2"), _
                                                      Login.DBAziendaString, _
                                                      Application, _
                                                      Request("container3"), _
                                                      False)
                ' The popup looks up the an_tipidoc table on the company database, uses CODICE as
                ' the stored value and DESCRIZIONE as the shown text, and filters by company.
                PopUpHTML.CodeField = "CODICE"
                PopUpHTML.DescriptionField = "DESCRIZIONE"
                PopUpHTML.FiltraDitta = True
                PopUpHTML.Width = Unit.Percentage(95)

                ' Unlike the two text boxes, this check does not trim, so a whitespace-only value
                ' is still copied into the popup.
                If (CStr((Request("findtipodoc") & "")) <> "") Then
                    PopUpHTML.Value = Request("findtipodoc")
                End If

                .Controls.Add(PopUpHTML)

            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgTipoDato)

            ' BOTTONI
            Dim CelInfoMsgBottoni As New TableCell
            With CelInfoMsgBottoni
                .HorizontalAlign = HorizontalAlign.Left
                .CssClass = "PadCell"

                ' Pulsante Cerca
                Dim InputbutTonCerca As New HtmlInputButton
                ' This ID is what the keyboard manager in StampaTabella_Allegati targets for the
                ' Enter key, so renaming it breaks that binding.
                InputbutTonCerca.ID = "ButtonCerca"
                InputbutTonCerca.Attributes.Add("class", "ButtonSearch")
                ' Search posts into this control's own ContainerTableDati element, not into
                ' container2, so only the data area is reloaded and the dialog target is left
                ' alone. Me.ClientID is not JavaScript-encoded here.
                InputbutTonCerca.Attributes.Add("onclick", "AjaxExecute('" & QueryString & "','" & Me.ClientID & "_ContainerTableDati','POST');")
                .Controls.Add(InputbutTonCerca)
            End With
            RigaInfoMsg.Cells.Add(CelInfoMsgBottoni)


            ' Aggiungo Riga
            TabInfoMsg.Rows.Add(RigaInfoMsg)

            ' Aggiungo alla pagina
            Me.Controls.Add(TabInfoMsg)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the attachments toolbar. The toolbar is always added, but its two buttons exist only
    ''' when GestisciAllegati is true, so a read-only card shows an empty toolbar.
    ''' </summary>
    Private Sub StampaTabella_Allegati_ToolBar( _
                ByRef DBData As Odbc.OdbcConnection, _
                ByVal GestisciAllegati As Boolean _
            )
        Try
            ' DICHIARO LA TOOLABR
            Dim ToolBarAllegati As New ControlliGrafici.ToolBar( _
                Login, _
                "ToolAllegati", _
                False, _
                ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva _
            )

            ' QueryString is reused for both buttons and reset at the start of each one.
            Dim QueryString As String = ""
            If GestisciAllegati Then

                ' NUOVO ALLEGATO
                QueryString = "app=" & Request("app")
                QueryString &= "&page=3"
                QueryString &= "&azione=inserisciallegato"
                GeneraUrl(QueryString, True, True, True, True)
                Dim ToolTipInserisci As String = ""
                If Language.ContainsKey("inserisciallegato") Then
                    ToolTipInserisci = Language.Item("inserisciallegato")
                Else
                    ToolTipInserisci = "inserisciallegato"
                End If
                ' The new-attachment button has no function-key binding.
                ToolBarAllegati.AddButton("AjaxExecute('" & QueryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", ToolTipInserisci)

                ' ARCHIVIA DOCUMENTO DELEGATO FIRMATO
                QueryString = "app=" & Request("app")
                ' Archiving the signed document uses the same ButtonAdd style as insert and is
                ' also bound to F2. ToolTipInserisci is reused for its tooltip.
                QueryString &= "&page=3"
                QueryString &= "&azione=archiviadocfirmato"
                GeneraUrl(QueryString, True, True, True, True)
                If Language.ContainsKey("archiviadocfirmato") Then
                    ToolTipInserisci = Language.Item("archiviadocfirmato")
                Else
                    ToolTipInserisci = "archiviadocfirmato"
                End If
                ToolBarAllegati.AddButton("AjaxExecute('" & QueryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", ToolTipInserisci, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)

            End If

            ' AGGIUNGI AREA TOOLBAR
            Me.Controls.Add(ToolBarAllegati)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Tabella Documenti Legati"

    ''' <summary>
    ''' Returns client script that opens fileviewer.aspx with the encrypted file path and MIME type.
    ''' It returns an empty string when the file is missing, when TipoPercorso matches no case, or
    ''' when any error occurs. Generic and PWStandard documents are first materialized on disk;
    ''' Assoluto and Relativo are only checked for existence.
    ''' </summary>
    Private Function GeneraUrlFilePdf( _
                ByRef DBData As Odbc.OdbcConnection, _
                ByRef Doc As DocumentProperty _
            ) As String

        Try
            Dim Risultato As String = ""
            ' A TipoPercorso value not listed below leaves Risultato empty.
            Select Case Doc.TipoPercorso

                Case TipoPercorso.Assoluto
                    ' Assoluto uses the stored path as it is. Because Risultato starts empty, &=
                    ' behaves the same as = here.
                    If Doc.File <> "" AndAlso IO.File.Exists(Doc.File) Then
                        Risultato &= "window.open('fileviewer.aspx?file=" & Utility.CryptData(Doc.File.ToString.Trim) & "&mime=" & Doc.Mime & "')"
                    End If

                Case TipoPercorso.Relativo
                    ' Relativo joins Login.RootPath and the stored name with "/", both for the
                    ' existence check and for the encrypted path.
                    If Doc.File <> "" AndAlso IO.File.Exists(Login.RootPath & "/" & Doc.File) Then
                        Risultato = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "/" & Doc.File.ToString.Trim) & "&mime=" & Doc.Mime & "')"
                    End If

                Case TipoPercorso.Generic

                    Dim FileName As String = Doc.File
                    ' Generic documents are written out from the database to a file under the
                    ' generic path. Any existing file with the same name is deleted first, so the
                    ' viewer never sees stale content. If the write fails, an exception is thrown
                    ' and the method returns an empty string.
                    Dim NuovoPercorsoFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic) & FileName

                    If IO.File.Exists(NuovoPercorsoFile) Then IO.File.Delete(NuovoPercorsoFile)
                    If Not FunzioniDocumentale.RecuperaFileFromDatabase(Doc.Codice, NuovoPercorsoFile) Then Throw New Exception("er_RecuperaFileFromDatabase")

                    ' This branch is the only one that ends the script with a semicolon.
                    Risultato = "window.open('fileviewer.aspx?file=" & Utility.CryptData(NuovoPercorsoFile) & "&mime=" & Doc.Mime & "');"

                Case TipoPercorso.PWStandard

                    ' PWStandard asks the archive for a file path. A blank result counts as not
                    ' found and throws with the document code in the message, which ends as an
                    ' empty return.
                    Dim FilePWArchivio As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(DBData, Doc.Codice)
                    If CStr(FilePWArchivio & "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    Risultato = "window.open('fileviewer.aspx?file=" & Utility.CryptData(FilePWArchivio) & "&mime=" & Doc.Mime & "')"

            End Select

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must treat an empty string as "nothing to open".
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Renders the linked-documents section: always the toolbar first, then one of two views chosen
    ''' by modalitavisualizza. The value "grafico" selects the graphic view; any other value,
    ''' including none, selects the classic scroll table.
    ''' </summary>
    Private Sub StampaTabellaDocumentiLegati(ByRef DBData As Odbc.OdbcConnection)
        Try
            ' TOOLBAR
            StampaTabellaDocumentiLegati_ToolBar()

            ' CONTENUTO
            If CStr(Request("modalitavisualizza") & "").Trim <> "" AndAlso _
                CStr(Request("modalitavisualizza") & "").Trim = "grafico" Then

                ' Div Interno Blocco Dati
                Dim DivBlockDati As New HtmlGenericControl("DIV")
                ' The script below targets Me.ClientID & "_ContainerTableDatiGrafico", so it
                ' relies on this div rendering with the control's ClientID prefix.
                DivBlockDati.ID = "ContainerTableDatiGrafico"
                Me.Controls.Add(DivBlockDati)

                ' Script Avvio Blocco Dati
                Dim ScriptAvvioBloccoDati As New HtmlGenericControl("SCRIPT")
                ' The graphic view is loaded from the GestioneDocumentale app, page 4, filtered to
                ' type FATTURAVENDITA and this invoice's number. It also carries the origin app,
                ' the tab and the container ids, including this div as container1.
                Dim ParametriPassaggioPagina As String = "app=GestioneDocumentale"
                ParametriPassaggioPagina &= "&page=4"
                ParametriPassaggioPagina &= "&findtipodocumento=FATTURAVENDITA"
                ParametriPassaggioPagina &= "&findnumerodocumento=" & TestataFatturaVendita.NumeroFattura
                ParametriPassaggioPagina &= "&azione=caricatabella"
                ParametriPassaggioPagina &= "&origine=" & Request("app")
                ParametriPassaggioPagina &= "&tab=" & Request("tab")
                ParametriPassaggioPagina &= "&container1=" & Me.ClientID & "_ContainerTableDatiGrafico"
                ParametriPassaggioPagina &= "&container2=" & Request("container2")
                ParametriPassaggioPagina &= "&container3=" & Request("container3")
                ' The whole parameter string is JavaScript-encoded because it sits inside a
                ' single-quoted literal. The script body is just this call, so loading starts when
                ' the script executes.
                ScriptAvvioBloccoDati.InnerHtml = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(ParametriPassaggioPagina) & "','" & Me.ClientID & "_ContainerTableDatiGrafico','POST');"
                Me.Controls.Add(ScriptAvvioBloccoDati)

            Else
                ' SCROLL TABA
                Dim ControlScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScrollDocumentiLegati", 100, False, 0, True, True)
                ' The scroll table is put into the control tree first, and its Body is then filled
                ' from StampaTabellaDocumentiLegati_RigheDati.
                Me.Controls.Add(ControlScrollTable)
                ControlScrollTable.Body = StampaTabellaDocumentiLegati_RigheDati(DBData)
            End If

        Catch ex As Exception
            ' If the rows fail to build, the toolbar and the empty scroll table stay on the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the linked-documents toolbar. The manual-link button appears only in Modifica mode;
    ''' the recompute-links button is always present. A view-mode dropdown set as the toolbar
    ''' caption reloads the section in the chosen mode.
    ''' </summary>
    Private Sub StampaTabellaDocumentiLegati_ToolBar()
        Try
            Dim QueryString As String = ""
            Dim ToolTipInserisci As String = ""

            ' Toolbar Associa o Calcola
            Dim ToolBarTastiAssociaCalcola As New ControlliGrafici.ToolBar( _
                Login, _
                "ToolDocumentiLegati", _
                False, _
                ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva _
            )

            ' VERIFICA LE ABILITAZIONI DI MODIFICA
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then

                ' Associa
                QueryString = "app=" & Request("app")
                QueryString &= "&page=3"
                QueryString &= "&azione=legadocumentomanuale"
                GeneraUrl(QueryString, True, True, True, True)
                If Language.ContainsKey("aggiungilegamemanuale") Then
                    ToolTipInserisci = Language.Item("aggiungilegamemanuale")
                Else
                    ToolTipInserisci = "aggiungilegamemanuale"
                End If
                ToolBarTastiAssociaCalcola.AddButton("AjaxExecute('" & QueryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", ToolTipInserisci)

            End If

            ' Calcola
            QueryString = "app=" & Request("app")
            QueryString &= "&page=3"
            QueryString &= "&azione=calcolalegami"
            GeneraUrl(QueryString, True, True, True, True)
            If Language.ContainsKey("calcolalegami") Then
                ToolTipInserisci = Language.Item("calcolalegami")
            Else
                ToolTipInserisci = "calcolalegami"
            End If
            ToolBarTastiAssociaCalcola.AddButton("AjaxExecute('" & QueryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRefresh", ToolTipInserisci, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)


            ' Cambio Modalità Visualizzazione
            Dim DropModalita As New DropDownList
            DropModalita.ID = "DropModalita"
            DropModalita.CssClass = "InputWhite"

            ' ITEM 1 - CLASSICA
            Dim ModalitaItem1 As New ListItem
            ModalitaItem1.Value = "classica"
            If Language.ContainsKey("visualclassica") Then
                ModalitaItem1.Text = Language.Item("visualclassica")
            Else
                ModalitaItem1.Text = "visualclassica"
            End If
            DropModalita.Items.Add(ModalitaItem1)

            ' ITEM 2 - GRAFICA
            If ListaFunzioniDocumentale.ContainsKey("RIGHEPERPAGINA") Then
                Dim ModalitaItem2 As New ListItem
                ModalitaItem2.Value = "grafico"
                If Language.ContainsKey("modalitagrafica") Then
                    ModalitaItem2.Text = Language.Item("modalitagrafica")
                Else
                    ModalitaItem2.Text = "modalitagrafica"
                End If
                DropModalita.Items.Add(ModalitaItem2)
            End If
            ' The requested mode must match an item already in the list, or the SelectedValue
            ' setter throws. In that case the toolbar is not added and the error is logged. With
            ' no mode requested, classica is selected.
            If CStr(Request("modalitavisualizza") & "").Trim <> "" Then
                DropModalita.SelectedValue = Request("modalitavisualizza")
            Else
                DropModalita.SelectedValue = "classica"
            End If

            ' Caricamento Pagina
            QueryString = "app=" & Request("app")
            QueryString &= "&page=" & Request("page")
            QueryString &= "&azione=caricatabelladocumentilegati"
            QueryString &= "&tab=" & Request("tab")
            GeneraUrl(QueryString, True, True, True, True)
            ' The selected mode is read in the browser at change time and appended after the
            ' URL, whose GeneraUrl fragments run there too. The lookup uses Me.ClientID plus "_DropModalita", so it depends on
            ' the ID set on the dropdown above.
            DropModalita.Attributes.Add("onchange", "AjaxExecute('" & QueryString & "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value,'" & Me.ClientID & "_ContainerTableDati','POST');")

            ' Cambiamento Stato 
            ToolBarTastiAssociaCalcola.Caption = DropModalita

            ' AGGIUNGI AREA TOOLBAR
            Me.Controls.Add(ToolBarTastiAssociaCalcola)

        Catch ex As Exception
            ' Because the toolbar is added only at the end, any failure here means the section
            ' renders without a toolbar.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


End Class
