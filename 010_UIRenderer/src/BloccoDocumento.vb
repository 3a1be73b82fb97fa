' Renders document cards as server-side web controls for two sources: documents held by the
' application's own document functions and files held in SharePoint drives. Each card is a wrapper
' div holding a preview or type icon, an action menu shown on hover, and a small three-column
' table of description, number, type and date, plus any rows the caller adds. The filter functions
' decide which items get a card. GeneraAllegatiSharepoint resolves the configured SharePoint
' folder and hands each item to StampaItemSharepoint, which recurses through folders and calls
' GeneraBloccoSharepoint for each file that passes the filters. Actions are emitted as client
' script calls that send query strings to a shared operations panel. Rendering errors are logged
' and become a missing card or an error message rather than an exception, and instances read the
' current HTTP session when built.
Imports System.Net
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici.CascadeMenu
Imports ControlliGrafici.ToolBar
Imports FileManager
Imports PWKernel
Imports PWKernel.FunzioniDocumentale
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

''' <summary>
''' Holds the rendering settings fixed at construction (view mode, label dictionaries, edit
''' permission, web-attachment flag) and reuses them for every card it generates, so one instance
''' renders a whole list with consistent permissions and labels.
''' </summary>
Public Class BloccoDocumento
    Inherits UIElement

#Region "Properties"
    ''' <summary>
    ''' Only ModalitaScheda.Modifica enables editing buttons; every other mode renders read-only
    ''' cards, whatever EnableEditDelete says.
    ''' </summary>
    Private Property ViewMode As ModalitaScheda
    ''' <summary>
    ''' Caller-supplied labels, read with ContainsKey on every lookup without a null check, so this
    ''' must not be Nothing; a missing key falls back to the key itself or to a fixed text.
    ''' </summary>
    Private Property Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Labels of the document-management application, loaded in the constructor; the archive
    ''' tooltips check it for Nothing before use and then fall back to Language when a label is
    ''' blank.
    ''' </summary>
    Private Property LanguageDoc As Dictionary(Of String, String)
    Private Property InWindow As Boolean
    ''' <summary>
    ''' Caller switch combined with ViewMode: edit, delete and extra actions appear only when both
    ''' allow them.
    ''' </summary>
    Private Property EnableEditDelete As Boolean
    ''' <summary>
    ''' When True, GeneraBlocco adds a full-width row saying whether the document is shown on the
    ''' web, coloured from its AllegatoWeb argument.
    ''' </summary>
    Private Property WebAttachments As Boolean
    ''' <summary>
    ''' Captured from HttpContext.Current at construction; its SessionID is passed to FileManager to
    ''' build the preview and open links.
    ''' </summary>
    Dim Session As Web.SessionState.HttpSessionState
    ''' <summary>
    ''' Backing field for LanguageSP; stays Nothing until the first SharePoint label is needed.
    ''' </summary>
    Private _LanguageSP As Dictionary(Of String, String)
    ''' <summary>
    ''' Loads the SharePoint label dictionary on first read and caches it for the life of the
    ''' instance, so the non-SharePoint card path never loads it. Every SharePoint label goes
    ''' through Translate on this dictionary.
    ''' </summary>
    Private ReadOnly Property LanguageSP As Dictionary(Of String, String)
        Get
            'Scarico la lingua per sharepoint solo al primo utilizzo
            If _LanguageSP Is Nothing Then _LanguageSP = Utility.GetDictionary(Me.Login.Lingua.ToLower, Me.Login.RootPath & "\PWNET\Applications\FileUpload\Dictionary", "sharepoint")
            Return _LanguageSP
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The optional flags default to an editable, non-windowed card without the web-attachment row.
    ''' The dictionary path and language below come from Me.Login, so the base constructor call must
    ''' stay first.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal ContainerPadreID As String, ByVal ModalitaScheda As ModalitaScheda,
                   ByVal LanguageValue As Dictionary(Of String, String), Optional AbiltaEditDelete As Boolean = True,
                   Optional InWindowValue As Boolean = False, Optional GestioneAllegatiWeb As Boolean = False)
        ' The base constructor receives the login and container ID; Me.Login is read right below
        ' and ContainerID later forms every client-side element name.
        MyBase.New(LoginValue, ContainerPadreID)
        Me.ViewMode = ModalitaScheda
        Me.Language = LanguageValue
        Me.EnableEditDelete = AbiltaEditDelete
        Me.InWindow = InWindowValue
        Me.WebAttachments = GestioneAllegatiWeb
        ' Fails when there is no current HTTP context, so the class cannot be built outside a web
        ' request.
        Me.Session = Web.HttpContext.Current.Session
        'Scarico la lingua per i documenti
        Me.LanguageDoc = Utility.GetDictionary(Me.Login.Lingua.ToLower, Me.Login.RootPath & "\PWNET\Applications\GestioneDocumentale\Dictionary", "application")
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Adapts an application document to the shared filter, matching its Descrizione against the
    ''' description filter.
    ''' </summary>
    Public Function FiltraDocumento(ByVal ObjDoc As PWKernel.FunzioniDocumentale.DocumentProperty, ByVal FiltraNumero As String, ByVal FiltraDescrizione As String,
                                    ByVal FiltraTipo As String) As Boolean
        Return FiltraDocumentoGenerico(ObjDoc.Numero, ObjDoc.Descrizione, ObjDoc.TipoDocumento, FiltraNumero, FiltraDescrizione, FiltraTipo)
    End Function
    ''' <summary>
    ''' Adapts a SharePoint file to the shared filter; here the file name, not a description, is
    ''' what the description filter searches.
    ''' </summary>
    Public Function FiltraDocumentoSharePoint(ByVal ObjDoc As PWKernel.FunzioniMicrosoft.DriveItemFile, ByVal FiltraNumero As String, ByVal FiltraDescrizione As String,
                                              ByVal FiltraTipo As String) As Boolean
        Return FiltraDocumentoGenerico(ObjDoc.Numero, ObjDoc.Nome, ObjDoc.TipoDocumento, FiltraNumero, FiltraDescrizione, FiltraTipo)
    End Function
    ''' <summary>
    ''' Returns True only when the document passes every non-blank filter; a blank or Nothing filter
    ''' is ignored. Number and description are case-insensitive substring tests on the trimmed
    ''' filter, type is a case-insensitive whole-value match. Example: filters "12", "" and "fat"
    ''' against number "A-120" and type "FAT" give True; type "FATT" gives False. A Nothing document
    ''' field with an active filter throws, which is caught, logged and counted as no match.
    ''' </summary>
    Public Function FiltraDocumentoGenerico(ByVal NumeroDocumento As String, DescrizioneDocumento As String, TipoDocumento As String, ByVal FiltraNumero As String,
                                            ByVal FiltraDescrizione As String, ByVal FiltraTipo As String) As Boolean
        ' The type test compares FiltraTipo as given, not trimmed, so surrounding spaces make it
        ' match no type; StampaItemSharepoint trims all three filters before calling.
        Try
            'Filtro sul numero
            If Not If(FiltraNumero, "").Trim() = "" AndAlso
                NumeroDocumento.IndexOf(If(FiltraNumero, "").Trim(), StringComparison.InvariantCultureIgnoreCase) = -1 Then Return False
            'Filtro sulla descrizione
            If Not If(FiltraDescrizione, "").Trim() = "" AndAlso
                DescrizioneDocumento.IndexOf(If(FiltraDescrizione, "").Trim(), StringComparison.InvariantCultureIgnoreCase) = -1 Then Return False
            'Filtro sul tipo
            If Not If(FiltraTipo, "").Trim() = "" AndAlso
                Not TipoDocumento.Equals(FiltraTipo, StringComparison.InvariantCultureIgnoreCase) Then Return False

            ' Reached only when no active filter rejected the document, including when all three
            ' filters are blank.
            Return True
        Catch ex As Exception
            ' Any exception is logged under the login user and hides the document instead of
            ' breaking the list being rendered.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds one card for an application document. The caller supplies the edit and delete scripts
    ''' (blank means no button), the image type code, flags for the default and web badges, extra
    ''' menu items and rows, and an optional row placed first in the table. DBData is used to read
    ''' the ArchiviazioneSostitutiva status and to turn type codes into descriptions. Returns
    ''' Nothing after logging if anything throws, so callers must check the result before adding it.
    ''' </summary>
    Public Function GeneraBlocco(ByRef DBData As Odbc.OdbcConnection, ByVal Documento As PWKernel.FunzioniDocumentale.DocumentProperty, ByVal EditUrl As String, ByVal DeleteUrl As String, ByVal OpenDocUrl As String,
                                 Optional ByVal TipoImmagine As String = "", Optional AllegatoPredefinito As Boolean = False,
                                 Optional AllegatoWeb As Boolean = False, Optional AzioniAggiuntive As List(Of ControlliGrafici.CascadeMenu.MenuItem) = Nothing, Optional RowPrjFigli As TableRow = Nothing,
                                 Optional DatiAggiuntivi As List(Of TableRow) = Nothing) As HtmlControls.HtmlGenericControl
        Try
            ' Helper bound to the current login, used here to read the latest
            ' ArchiviazioneSostitutiva record for this document.
            Dim OggettoExtDoc As New PWKernel.FunzioniDocumentale(Me.Login)

            'Creo il mio contenitore
            Dim Wrapper As New HtmlControls.HtmlGenericControl("div")
            ' The outer wrapper and the inner content div carry the classes the card layout relies
            ' on; the hover handlers are attached to the inner div.
            Wrapper.Attributes.Add("class", "bloccodocumento_wrapper")

            'Creo il mio content
            Dim Content As New HtmlControls.HtmlGenericControl("div")
            Content.Attributes.Add("class", "bloccodocumento")

            'Immagine contenitore
            Dim ImgWrapper As New HtmlControls.HtmlGenericControl("div")
            ' Holds either a background-image preview or a type icon, never both.
            ImgWrapper.Attributes.Add("class", "bloccodocumento_img")

            ' Preview only for image MIME types that are not Criptato; encrypted images fall
            ' through to the generic icon. An unencrypted image whose file no longer Exists gets
            ' neither preview nor icon, leaving the box empty.
            If IsImage(Documento.Mime) AndAlso Not Documento.Criptato Then

                If Documento.Exists(Login) Then
                    ' Appended to the existing class so the inline script added at the end of the
                    ' card finds this element through the lazy class.
                    ImgWrapper.Attributes("class") &= " lazy LinkCell"
                    ImgWrapper.Style.Add("background-size", "contain")
                    ImgWrapper.Style.Add("background-position", "center")
                    ImgWrapper.Style.Add("background-repeat", "no-repeat")
                    ' Background URL and double-click script both come from FileManager with the
                    ' same login, session ID and code, so preview and opening refer to the same
                    ' document.
                    ImgWrapper.Style.Add("background-image", "url('" & FileManager.FileManager.GetDocumentOpenUrl(Me.Login, Session.SessionID, Documento.Codice) & "')")
                    ImgWrapper.Attributes.Add("ondblclick", FileManager.FileManager.GetDocumentOpenScript(Me.Login, Session.SessionID, Documento.Codice))
                End If
            Else
                Dim IconaFile As New HtmlControls.HtmlGenericControl("div")
                ' The icon class is derived from the MIME type and lower-cased before use.
                IconaFile.Attributes.Add("class", Utility.CalcolaCssIconaDocumento(Documento.Mime).ToString.ToLower)

                ImgWrapper.Controls.Add(IconaFile)
            End If

            Content.Controls.Add(ImgWrapper)

            'Dati
            Dim DivDati As New HtmlControls.HtmlGenericControl("div")
            DivDati.Attributes.Add("class", "bloccodocumento_content")

            ' The table is laid out on three columns: label cells take one and value cells span
            ' two, while badge rows use one cell spanning three. Rows passed in RowPrjFigli or
            ' DatiAggiuntivi are added as given, so they should follow the same layout to line up.
            Dim tblDati As New Table
            tblDati.CellPadding = 0
            tblDati.CellSpacing = 0
            tblDati.CssClass = "SmallTable"
            tblDati.Width = Unit.Percentage(100)

            ' The optional caller row goes above everything else, even the description.
            If RowPrjFigli IsNot Nothing Then
                tblDati.Rows.Add(RowPrjFigli)
            End If

            Dim rowDescTop As New TableRow()
            Dim cellDescTop As New TableCell()
            cellDescTop.CssClass = "textTruncate"
            cellDescTop.ColumnSpan = 2
            cellDescTop.Height = Unit.Pixel(20)
            ' The cell text is HTML-encoded; the tooltip keeps the full raw description for
            ' hovering.
            cellDescTop.Text = HttpUtility.HtmlEncode(Documento.Descrizione)
            cellDescTop.ToolTip = Documento.Descrizione
            rowDescTop.Cells.Add(cellDescTop)

            ' Right-aligned holder for the archive status badge and the menu trigger, kept on one
            ' line by nowrap.
            Dim cellCriptatografia As New TableCell()
            cellCriptatografia.HorizontalAlign = HorizontalAlign.Right
            cellCriptatografia.Width = Unit.Percentage(15)
            cellCriptatografia.Style.Add("white-space", "nowrap")

            ' Reused for two buttons: first the archive badge, then the menu trigger; the badge
            ' stays in the cell once added, so reassigning the variable does not remove it.
            Dim CriptografDiv As HtmlControls.HtmlInputButton = Nothing
            ' A Chiave greater than zero means a record was found; otherwise no badge is shown and
            ' the document counts as not sent.
            Dim ArchSost As ArchiviazioneSostitutiva = OggettoExtDoc.RecuperaUltimaArchiviazioneSostitutivaDaDocumento(DBData, Documento.Codice)
            Dim archSostInviato = False
            ' The branches pick the badge colour: Archiviato gives green, HTTPStatus 200 or 202
            ' gives cyan, any other positive status gives red, and zero or below gives orange.
            ' Only green and cyan set archSostInviato, which later removes editing actions.
            ' Example: status 500 shows red and editing stays available; status 202 shows cyan and
            ' editing is hidden.
            If ArchSost.Chiave > 0 Then
                CriptografDiv = New HtmlControls.HtmlInputButton()
                Dim ArchSostClass As String = ""
                Dim Tooltip As String = ""
                If ArchSost.Archiviato Then
                    ArchSostClass = "ButtonArchSostGreen"

                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        ' Each label here is looked up first in LanguageDoc, then in Language if
                        ' still blank, then as a fixed Italian text; the same order repeats for
                        ' every status and date line below.
                        Tooltip = If(LanguageDoc.ContainsKey("inviatoarchsost"), LanguageDoc("inviatoarchsost"), "")
                    End If
                    If If(Tooltip, "").Trim = "" Then
                        Tooltip = If(Language.ContainsKey("inviatoarchsost"), Language("inviatoarchsost"), "Inviato in archiviazione sostitutiva")
                    End If
                    archSostInviato = True
                ElseIf ArchSost.HTTPStatus = HttpStatusCode.OK OrElse
                    ArchSost.HTTPStatus = HttpStatusCode.Accepted Then
                    ArchSostClass = "ButtonArchSostCyan"
                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        Tooltip = If(LanguageDoc.ContainsKey("prontoperarchsost"), LanguageDoc("prontoperarchsost"), "")
                    End If
                    If If(Tooltip, "").Trim = "" Then
                        Tooltip = If(Language.ContainsKey("prontoperarchsost"), Language("prontoperarchsost"), "Inviato in archiviazione sostitutiva")
                    End If
                    archSostInviato = True
                ElseIf ArchSost.HTTPStatus > 0 Then
                    ArchSostClass = "ButtonArchSostRed"
                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        Tooltip = If(LanguageDoc.ContainsKey("erroreinvioarchsost"), LanguageDoc("erroreinvioarchsost"), "")
                    End If
                    If If(Tooltip, "").Trim = "" Then
                        Tooltip = If(Language.ContainsKey("erroreinvioarchsost"), Language("erroreinvioarchsost"), "Errore durante l'invio in archiviazione sostitutiva")
                    End If
                Else
                    ArchSostClass = "ButtonArchSostOrange"
                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        Tooltip = If(LanguageDoc.ContainsKey("validazionedatiarchsost"), LanguageDoc("validazionedatiarchsost"), "")
                    End If
                    If If(Tooltip, "").Trim = "" Then
                        Tooltip = If(Language.ContainsKey("validazionedatiarchsost"), Language("validazionedatiarchsost"), "Errore durante l'invio in archiviazione sostitutiva")
                    End If
                End If
                ' A DateTime equals Nothing only at its default value, so the date line is added
                ' only when the record carries a real timestamp.
                If Not ArchSost.DataOraArchivio = Nothing Then
                    Tooltip &= Environment.NewLine
                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        Tooltip &= If(LanguageDoc.ContainsKey("dataoraarchivio"), LanguageDoc("dataoraarchivio"), "")
                    End If
                    ' After the newline, the text still ends with it only when LanguageDoc gave no
                    ' label, which triggers the Language fallback. The result reads as the status
                    ' label, a new line, then the date label, a colon and the time in dd/MM/yyyy
                    ' HH:mm.
                    If Tooltip.EndsWith(Environment.NewLine) Then
                        Tooltip &= If(Language.ContainsKey("dataoraarchivio"), Language("dataoraarchivio"), "Data ora archiviazione")
                    End If
                    Tooltip &= ": " & ArchSost.DataOraArchivio.ToString("dd/MM/yyyy HH:mm")
                End If
                ' Same pattern for the send time, appended after the archive time when both are
                ' set.
                If Not ArchSost.DataOraInvio = Nothing Then
                    Tooltip &= Environment.NewLine
                    'scarico l'etichetta
                    If LanguageDoc IsNot Nothing Then
                        Tooltip &= If(LanguageDoc.ContainsKey("dataorainvio"), LanguageDoc("dataorainvio"), "")
                    End If
                    If Tooltip.EndsWith(Environment.NewLine) Then
                        Tooltip &= If(Language.ContainsKey("dataorainvio"), Language("dataorainvio"), "Data Data ora invio")
                    End If
                    Tooltip &= ": " & ArchSost.DataOraInvio.ToString("dd/MM/yyyy HH:mm")
                End If

                ' The badge has no click handler; it informs only through its colour class and
                ' title.
                CriptografDiv.Attributes.Add("class", ArchSostClass & " ButtonNoHover")
                CriptografDiv.Attributes.Add("title", Tooltip)

                cellCriptatografia.Controls.Add(CriptografDiv)
            End If

            ' Becomes True as soon as any menu action is added; if it stays False, the menu, its
            ' trigger and the hover handlers are all left out.
            Dim Abilitato As Boolean = False

            'Aggiungo il bottone scarica
            CriptografDiv = New HtmlControls.HtmlInputButton()
            ' Hidden until hovered; the hover handlers further down refer to this ID with the
            ' ContainerID prefix, so both patterns must change together.
            CriptografDiv.ID = "Download_" & Documento.Codice
            CriptografDiv.Attributes.Add("class", "ButtonDownload")
            CriptografDiv.Attributes.Add("style", "display:none")

            'Cascade Menu
            Dim Tootltip2 As String = If(Language.ContainsKey("azioni"), Language("azioni"), "azioni")
            ' The name "MenuAll_" plus the document code must match the name rebuilt in the
            ' trigger's onclick below.
            Dim Menu As New ControlliGrafici.CascadeMenu(Me.Login, "MenuAll_" & Documento.Codice, ContainerID, True, False, Tootltip2, 0)
            Tootltip2 = If(Language.ContainsKey("anteprima"), Language("anteprima"), "anteprima")
            ' Opening the document is offered in every view mode, but only when the file Exists.
            If Documento.Exists(Me.Login) Then
                Abilitato = True
                Menu.AddButton(FileManager.FileManager.GetDocumentOpenScript(Me.Login, Session.SessionID, Documento.Codice), "ButtonDownload", Tootltip2, Direzione.Sinistra)
            End If

            'Controllo se è in modifica per determinare se aggiungere i pulsanti di modifica ed elimina e cestino
            If Me.ViewMode = ModalitaScheda.Modifica AndAlso Me.EnableEditDelete AndAlso Not archSostInviato Then

                'Bottone Modifica (solo se ho passato un url di Modifica)
                If Not If(EditUrl, "").Trim = "" Then
                    ' Edit and delete need non-blank scripts and are skipped in read mode, when
                    ' EnableEditDelete is False, or once the document has been sent to archiving
                    ' (green or cyan badge).
                    Abilitato = True
                    Tootltip2 = If(Language.ContainsKey("modificaallegato"), Language("modificaallegato"), "modificaallegato")
                    Menu.AddButton(EditUrl, "ButtonModify", Tootltip2, Direzione.Destra)
                End If

                If Not If(DeleteUrl, "").Trim = "" Then
                    Abilitato = True
                    Tootltip2 = If(Language.ContainsKey("eliminaallegato"), Language("eliminaallegato"), "eliminaallegato")
                    Menu.AddButton(DeleteUrl, "ButtonDelete", Tootltip2, Direzione.Sinistra)
                End If

                ' Extra menu items are added only under the same edit conditions; an empty list
                ' counts as none.
                If Not AzioniAggiuntive Is Nothing AndAlso AzioniAggiuntive.Count > 0 Then
                    Abilitato = True

                    Menu.AddButton(AzioniAggiuntive)
                End If
            End If

            ' Set up even when the trigger will not be shown; it opens the menu by the same
            ' ContainerID-prefixed name the menu was created with.
            CriptografDiv.Attributes.Item("onclick") = "VisualizzaMenuMouse('" & ContainerID & "_" & "MenuAll_" & Documento.Codice & "', event, 'SX');"


            If Abilitato Then
                'Aggiungo menu solo se ci sono azioni abilitate
                Content.Controls.Add(Menu)

                'Comportamento show/hide pulsante menu
                Content.Attributes.Add("onmouseover", "$('" & ContainerID & "_" & "Download_" & Documento.Codice & "').show();")
                Content.Attributes.Add("onmouseout", "$('" & ContainerID & "_" & "Download_" & Documento.Codice & "').hide();")
                ' The trigger joins the archive badge in the same cell, placed after it.
                cellCriptatografia.Controls.Add(CriptografDiv)
            End If

            rowDescTop.Cells.Add(cellCriptatografia)
            tblDati.Rows.Add(rowDescTop)

            'Numero
            Dim RowNum As New TableRow
            Dim CellLabelNumeroDoc As New TableCell
            CellLabelNumeroDoc.Width = Unit.Percentage(30)
            CellLabelNumeroDoc.CssClass = "BlueCell"
            ' Label lookups fall back to the key itself, so a missing dictionary entry shows the
            ' raw key.
            CellLabelNumeroDoc.Text = If(Language.ContainsKey("numero"), Language("numero"), "numero")

            Dim CellNumeroDoc As New TableCell
            CellNumeroDoc.ColumnSpan = 2
            CellNumeroDoc.Width = Unit.Percentage(70)
            CellNumeroDoc.Text = HttpUtility.HtmlEncode(Documento.Numero)
            RowNum.Cells.Add(CellLabelNumeroDoc)
            RowNum.Cells.Add(CellNumeroDoc)

            tblDati.Rows.Add(RowNum)

            'Tipo
            Dim RowType As New TableRow
            Dim CellLabelTypeDoc As New TableCell
            CellLabelTypeDoc.CssClass = "BlueCell"
            CellLabelTypeDoc.Text = If(Language.ContainsKey("tipodoc"), Language("tipodoc"), "tipodoc")

            Dim CellTypeDoc As New TableCell
            CellTypeDoc.ColumnSpan = 2
            ' The type code is described through the an_tipidoc code table; concatenating an empty
            ' string turns a Nothing result into an empty cell.
            CellTypeDoc.Text = Utility.GetCodeValue(DBData, "an_tipidoc", Documento.TipoDocumento) & ""
            RowType.Cells.Add(CellLabelTypeDoc)
            RowType.Cells.Add(CellTypeDoc)

            tblDati.Rows.Add(RowType)

            'Tipologia immagine
            If Documento.TipoDocumento = "IMMAGINE" Then
                ' The image-type row exists only for documents of type IMMAGINE; with a blank
                ' TipoImmagine the row still appears with an empty value.
                RowType = New TableRow
                CellLabelTypeDoc = New TableCell
                CellLabelTypeDoc.CssClass = "BlueCell"
                CellLabelTypeDoc.Text = If(Language.ContainsKey("tipoimmagine"), Language("tipoimmagine"), "tipoimmagine")

                CellTypeDoc = New TableCell
                CellTypeDoc.ColumnSpan = 2
                If Not If(TipoImmagine, "").Trim = "" Then
                    CellTypeDoc.Text = Utility.GetCodeValue(DBData, "an_tipiimg", TipoImmagine) & ""
                End If
                RowType.Cells.Add(CellLabelTypeDoc)
                RowType.Cells.Add(CellTypeDoc)

                tblDati.Rows.Add(RowType)
            End If

            'Data Documento
            Dim rowData As New TableRow
            Dim CellLabelData As New TableCell
            CellLabelData.CssClass = "BlueCell"
            CellLabelData.Text = If(Language.ContainsKey("data"), Language("data"), "data")

            Dim CellData As New TableCell
            CellData.ColumnSpan = 2
            ' Data holds year, month and day digits; only values Utility.IsDate accepts are
            ' parsed, otherwise the cell stays empty. Parsing with a new DateTimeFormatInfo keeps
            ' it independent of the server culture, and the output is reordered to day/month/year.
            If Utility.IsDate(Documento.Data) Then
                CellData.Text = DateTime.ParseExact(Documento.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            rowData.Cells.Add(CellLabelData)
            rowData.Cells.Add(CellData)

            tblDati.Rows.Add(rowData)

            ' Comparing a Boolean with Nothing compares it with False, so this badge appears only
            ' for IMMAGINE documents passed with AllegatoPredefinito set to True.
            If Documento.TipoDocumento = "IMMAGINE" AndAlso Not AllegatoPredefinito = Nothing Then
                RowType = New TableRow
                CellLabelTypeDoc = New TableCell
                CellLabelTypeDoc.CssClass = "GreenCell"
                CellLabelTypeDoc.ColumnSpan = 3
                CellLabelTypeDoc.Text = If(Language.ContainsKey("predefinito"), Language("predefinito"), "predefinito")
                RowType.Cells.Add(CellLabelTypeDoc)
                tblDati.Rows.Add(RowType)
            End If

            If Me.WebAttachments Then
                Dim rowWebAttachments As New TableRow
                Dim cellWebAttachments As New TableCell
                cellWebAttachments.ColumnSpan = 3
                ' Green and red badges are exclusive; the row exists only when the instance was
                ' built with WebAttachments on.
                If AllegatoWeb = True Then
                    cellWebAttachments.CssClass = "GreenCell"
                    cellWebAttachments.Text = If(Language.ContainsKey("visualizzaweb"), Language("visualizzaweb"), "visualizzaweb")
                Else
                    cellWebAttachments.CssClass = "RedCell"
                    cellWebAttachments.Text = If(Language.ContainsKey("novisualizzaweb"), Language("novisualizzaweb"), "novisualizzaweb")
                End If
                rowWebAttachments.Cells.Add(cellWebAttachments)
                tblDati.Rows.Add(rowWebAttachments)
            End If

            If Not DatiAggiuntivi Is Nothing AndAlso DatiAggiuntivi.Count > 0 Then
                ' Caller rows are appended last, after all built-in rows.
                tblDati.Rows.AddRange(DatiAggiuntivi.ToArray)
            End If

            DivDati.Controls.Add(tblDati)

            Content.Controls.Add(DivDati)

            Dim script As New HtmlControls.HtmlGenericControl("script")
            ' Each card emits its own inline script, so a page with many cards runs it once per
            ' card over every element with the lazy class.
            script.InnerHtml = "j('.lazy').lazy();"
            Content.Controls.Add(script)

            Wrapper.Controls.Add(Content)

            'Restituisco il mio Controllo
            Return Wrapper
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            ' Nothing signals failure; the exception has already been logged.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one card for a SharePoint file, or for a pending upload when given a
    ''' DriveItemFileTemp. DriveID and the item ID address the file in operations; ClientID plus
    ''' IDContOperazioni name the panel every operation is sent to. AzioneRicaricaOk is the script
    ''' run after a successful operation, and the two type arguments are forwarded to the edit
    ''' options. DBData is used only to describe the type code. Returns Nothing after logging on
    ''' failure.
    ''' </summary>
    Public Function GeneraBloccoSharepoint(ByRef DBData As Odbc.OdbcConnection, ByVal Documento As PWKernel.FunzioniMicrosoft.DriveItemFile, ByVal DriveID As String, ClientID As String, IDContOperazioni As String,
                                 ByVal AzioneRicaricaOk As String, FiltroPopUpTipoDoc As String, TipoDocDefault As String,
                                 Optional AzioniAggiuntive As List(Of ControlliGrafici.CascadeMenu.MenuItem) = Nothing,
                                 Optional DatiAggiuntivi As List(Of TableRow) = Nothing) As HtmlControls.HtmlGenericControl
        Try
            Dim OggettoExtDoc As New PWKernel.FunzioniDocumentale(Me.Login)

            'Creo il mio contenitore
            Dim Wrapper As New HtmlControls.HtmlGenericControl("div")
            Wrapper.Attributes.Add("class", "bloccodocumento_wrapper")

            'Creo il mio content
            Dim Content As New HtmlControls.HtmlGenericControl("div")
            Content.Attributes.Add("class", "bloccodocumento")

            'Immagine contenitore
            Dim ImgWrapper As New HtmlControls.HtmlGenericControl("div")
            ImgWrapper.Attributes.Add("class", "bloccodocumento_img")

            ' The exact runtime type is compared, so only DriveItemFileTemp itself, not a
            ' subclass, counts as a pending upload; such items get a fixed upload icon instead of
            ' a preview.
            If Documento.GetType = GetType(PWKernel.FunzioniMicrosoft.DriveItemFileTemp) Then
                ImgWrapper.Controls.Add(New WebControls.Panel With {.CssClass = "IconDiv Upload"})
            ElseIf IsImage(If(Documento.Mime, "")) Then
                ImgWrapper.Attributes("class") &= " lazy LinkCell"
                ImgWrapper.Style.Add("background-size", "contain")
                ImgWrapper.Style.Add("background-position", "center")
                ImgWrapper.Style.Add("background-repeat", "no-repeat")
                ImgWrapper.Style.Add("padding", "10px")
                ImgWrapper.Style.Add("background-origin", "content-box")
                ' The URL is CSS-encoded because it sits inside url('...') in a style value.
                ImgWrapper.Style.Add("background-image", "url('" & System.Web.Security.AntiXss.AntiXssEncoder.CssEncode(Documento.Url) & "')")
            Else
                Dim IconaFile As New HtmlControls.HtmlGenericControl("div")
                IconaFile.Attributes.Add("class", Utility.CalcolaCssIconaDocumento(If(Documento.Mime, "")).ToString.ToLower)

                ImgWrapper.Controls.Add(IconaFile)
            End If

            If Documento.Url.IsNotEmpty Then
                ' Double-clicking opens the file's Url in a new window; JavaScript string encoding
                ' keeps quotes in the URL from ending the script literal. Items with an empty Url
                ' get no handler.
                ImgWrapper.Attributes.Add("ondblclick", "window.open('" & System.Web.HttpUtility.JavaScriptStringEncode(Documento.Url) & "');")
            End If

            Content.Controls.Add(ImgWrapper)

            'Dati
            Dim DivDati As New HtmlControls.HtmlGenericControl("div")
            DivDati.Attributes.Add("class", "bloccodocumento_content")

            Dim tblDati As New Table
            tblDati.CellPadding = 0
            tblDati.CellSpacing = 0
            tblDati.CssClass = "SmallTable"
            tblDati.Width = Unit.Percentage(100)

            Dim rowDescTop As New TableRow()
            Dim cellDescTop As New TableCell()
            cellDescTop.CssClass = "textTruncate"
            cellDescTop.ColumnSpan = 2
            cellDescTop.Height = Unit.Pixel(20)
            cellDescTop.Text = HttpUtility.HtmlEncode(Documento.Nome)
            cellDescTop.ToolTip = Documento.Nome
            rowDescTop.Cells.Add(cellDescTop)

            Dim cellCriptatografia As New TableCell()

            cellCriptatografia.HorizontalAlign = HorizontalAlign.Right
            cellCriptatografia.Width = Unit.Percentage(15)
            cellCriptatografia.Style.Add("white-space", "nowrap")

            Dim Abilitato As Boolean = False

            'Aggiungo il bottone scarica
            Dim CriptografDiv As New HtmlControls.HtmlInputButton()
            ' Unlike GeneraBlocco, element IDs here use the item ID, which for pending uploads is
            ' the upload GUID set in StampaItemSharepoint.
            CriptografDiv.ID = "Download_" & Documento.ID
            CriptografDiv.Attributes.Add("class", "ButtonDownload")
            CriptografDiv.Attributes.Add("style", "display:none")

            'Cascade Menu
            Dim Tootltip2 As String = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "azioni")
            Dim Menu As New ControlliGrafici.CascadeMenu(Me.Login, "MenuAll_" & Documento.ID, ContainerID, True, False, Tootltip2, 0)

            If Documento.GetType = GetType(PWKernel.FunzioniMicrosoft.DriveItemFileTemp) Then
                Dim doc As PWKernel.FunzioniMicrosoft.DriveItemFileTemp = Documento
                ' A pending upload offers only cancelling, and only once its status reports an
                ' error; while in progress it has no actions and therefore no menu.
                If doc.Status.IsError Then
                    ' Each action is a query string sent through AjaxExecute with POST to the
                    ' panel ClientID_IDContOperazioni; the windowid value is URL-encoded and the
                    ' operation name is appended as azione when the button script is built. A
                    ' cancel carries app, itemguid, windowid, an optional actionok, then
                    ' azione=annullauploadfileSP.
                    Dim UrlAnnulla As String = "app=fileupload"
                    UrlAnnulla &= "&itemguid=" & doc.ID
                    UrlAnnulla &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & IDContOperazioni)
                    If AzioneRicaricaOk.IsNotEmpty Then
                        ' The reload script is not added as given: it passes through
                        ' AES_CryptB64String with FunzioniMicrosoft.Password before becoming
                        ' actionok.
                        UrlAnnulla &= "&actionok=" & TelnoVan.TelnoVan.AES_CryptB64String(AzioneRicaricaOk, PWKernel.FunzioniMicrosoft.Password, True)
                    End If
                    Abilitato = True
                    Tootltip2 = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "annullaupload")
                    Menu.AddButton("AjaxExecute('" & UrlAnnulla & "&azione=annullauploadfileSP','" & ClientID & "_" & IDContOperazioni & "','POST');", "ButtonDelete", Tootltip2, Direzione.Sinistra)
                End If
            Else
                ' Download is offered only when the file reports a download URL, and viewing on
                ' SharePoint only when it has a Url.
                If Documento.HasDownloadUrl Then
                    Dim UrlDownload As String = "app=fileupload"
                    UrlDownload &= "&driveid=" & DriveID
                    UrlDownload &= "&itemid=" & Documento.ID
                    UrlDownload &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & IDContOperazioni)
                    Abilitato = True
                    Tootltip2 = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "scarica")
                    Menu.AddButton("AjaxExecute('" & UrlDownload & "&azione=downloadfileSP','" & ClientID & "_" & IDContOperazioni & "','POST');", "ButtonDownload", Tootltip2, Direzione.Sinistra)
                End If

                If Documento.Url.IsNotEmpty Then
                    'Bottone visualizza documento su sharepoint
                    Abilitato = True
                    Tootltip2 = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "visualizzasharepoint")
                    Menu.AddButton("window.open('" & System.Web.HttpUtility.JavaScriptStringEncode(Documento.Url) & "','_blank','noopener');", "ButtonRelease", Tootltip2, Direzione.Sinistra)
                End If

                'Controllo se è in modifica per determinare se aggiungere i pulsanti di modifica ed elimina
                If Me.ViewMode = ModalitaScheda.Modifica AndAlso Me.EnableEditDelete Then

                    'Pulsante di modifica
                    Dim UrlModifica As String = "app=fileupload"
                    UrlModifica &= "&driveid=" & DriveID
                    UrlModifica &= "&itemid=" & Documento.ID
                    UrlModifica &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & IDContOperazioni)
                    ' The edit options carry the drive and parent folder, the item, its current
                    ' name, date, number and type, the caller's type filter and default, and the
                    ' reload script; their Crypted form is appended as the single options value,
                    ' so no separate actionok is sent.
                    Dim Tmp1 = New FunzioniMicrosoft.SharepointDocumentModifyOptions With {
                        .SessionID = Me.Login.SessionID,
                        .IDPercorso = New FunzioniMicrosoft.DocumentPathIDs With {
                            .DriveID = DriveID,
                            .FolderID = Documento.IDPadre
                        },
                        .OnSuccessScript = AzioneRicaricaOk,
                        .ItemID = Documento.ID,
                        .NomeFile = Documento.Nome,
                        .DataDocOrignale = Documento.DataDocumento,
                        .NumDocOrignale = Documento.Numero,
                        .TipoDocOrignale = Documento.TipoDocumento,
                        .FiltroPopUpTipoDoc = FiltroPopUpTipoDoc,
                        .TipoDocDefault = TipoDocDefault
                    }
                    UrlModifica &= "&options=" & Tmp1.Crypted

                    ' Edit and delete are added together whenever edit mode and EnableEditDelete
                    ' hold; unlike GeneraBlocco there is no archiving check and no caller-supplied
                    ' script.
                    Abilitato = True
                    Tootltip2 = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "modificaallegato")
                    Menu.AddButton("AjaxExecute('" & UrlModifica & "&azione=modifyfileSP','" & ClientID & "_" & IDContOperazioni & "','POST');", "ButtonModify", Tootltip2, Direzione.Sinistra)

                    'Pulsante di eliminazione
                    Dim UrlElimina As String = "app=fileupload"
                    UrlElimina &= "&driveid=" & DriveID
                    UrlElimina &= "&itemid=" & Documento.ID
                    UrlElimina &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & IDContOperazioni)
                    If AzioneRicaricaOk.IsNotEmpty Then
                        UrlElimina &= "&actionok=" & TelnoVan.TelnoVan.AES_CryptB64String(AzioneRicaricaOk, PWKernel.FunzioniMicrosoft.Password, True)
                    End If
                    Abilitato = True
                    Tootltip2 = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "eliminaallegato")
                    Menu.AddButton("AjaxExecute('" & UrlElimina & "&azione=eliminafileSP','" & ClientID & "_" & IDContOperazioni & "','POST');", "ButtonDelete", Tootltip2, Direzione.Sinistra)

                    ' Extra items appear only in edit mode and never for pending uploads.
                    If Not AzioniAggiuntive Is Nothing AndAlso AzioniAggiuntive.Count > 0 Then
                        Abilitato = True

                        Menu.AddButton(AzioniAggiuntive)
                    End If
                End If

            End If


            ' Same name pairing as in GeneraBlocco, with the item ID in place of the document
            ' code.
            CriptografDiv.Attributes.Item("onclick") = "VisualizzaMenuMouse('" & ContainerID & "_" & "MenuAll_" & Documento.ID & "', event, 'SX');"

            If Abilitato Then
                'Aggiungo menu solo se ci sono azioni abilitate
                Content.Controls.Add(Menu)

                'Comportamento show/hide pulsante menu
                Content.Attributes.Add("onmouseover", "$('" & ContainerID & "_" & "Download_" & Documento.ID & "').show();")
                Content.Attributes.Add("onmouseout", "$('" & ContainerID & "_" & "Download_" & Documento.ID & "').hide();")
                cellCriptatografia.Controls.Add(CriptografDiv)
            End If

            rowDescTop.Cells.Add(cellCriptatografia)
            tblDati.Rows.Add(rowDescTop)

            'Numero
            Dim RowNum As New TableRow
            Dim CellLabelNumeroDoc As New TableCell
            CellLabelNumeroDoc.Width = Unit.Percentage(30)
            CellLabelNumeroDoc.CssClass = "BlueCell"
            CellLabelNumeroDoc.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "numero")

            Dim CellNumeroDoc As New TableCell
            CellNumeroDoc.ColumnSpan = 2
            CellNumeroDoc.Width = Unit.Percentage(70)
            CellNumeroDoc.Text = HttpUtility.HtmlEncode(Documento.Numero)
            RowNum.Cells.Add(CellLabelNumeroDoc)
            RowNum.Cells.Add(CellNumeroDoc)

            tblDati.Rows.Add(RowNum)

            'Tipo
            Dim RowType As New TableRow
            Dim CellLabelTypeDoc As New TableCell
            CellLabelTypeDoc.CssClass = "BlueCell"
            CellLabelTypeDoc.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "tipodoc")

            Dim CellTypeDoc As New TableCell
            CellTypeDoc.ColumnSpan = 2
            ' A blank type code leaves the cell empty instead of querying the code table.
            If Documento.TipoDocumento.IsNotEmpty Then
                CellTypeDoc.Text = Utility.GetCodeValue(DBData, "an_tipidoc", Documento.TipoDocumento) & ""
            End If
            RowType.Cells.Add(CellLabelTypeDoc)
            RowType.Cells.Add(CellTypeDoc)

            tblDati.Rows.Add(RowType)

            'Data Documento
            Dim rowData As New TableRow
            Dim CellLabelData As New TableCell
            CellLabelData.CssClass = "BlueCell"
            CellLabelData.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "data")

            Dim CellData As New TableCell
            CellData.ColumnSpan = 2
            ' DataDocumento uses the same year-month-day digits as application documents and is
            ' reordered the same way.
            If Utility.IsDate(Documento.DataDocumento) Then
                CellData.Text = DateTime.ParseExact(Documento.DataDocumento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            rowData.Cells.Add(CellLabelData)
            rowData.Cells.Add(CellData)

            tblDati.Rows.Add(rowData)

            ' Pending uploads get an extra progress row below the date.
            If Documento.GetType = GetType(PWKernel.FunzioniMicrosoft.DriveItemFileTemp) Then
                Dim doc As PWKernel.FunzioniMicrosoft.DriveItemFileTemp = Documento
                rowData = New TableRow
                CellLabelData = New TableCell
                CellLabelData.CssClass = "BlueCell"
                CellLabelData.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "avanzamento")

                CellData = New TableCell
                CellData.ColumnSpan = 2
                ' Completed with an error shows the HTML-encoded description in red with the raw
                ' text as tooltip; completed without error shows Completed in green; otherwise
                ' UploadPercentage is formatted with P2, which multiplies by 100 in the current
                ' culture, so 0.375 shows as 37.50 with a percent sign.
                If doc.Status.Completed Then
                    If doc.Status.IsError Then
                        CellData.Text = "Error (" & HttpUtility.HtmlEncode(doc.Status.ErrorDescription) & ")"
                        CellData.ToolTip = doc.Status.ErrorDescription & ""
                        CellData.CssClass = "RedCell textTruncate"
                    ElseIf doc.Status.Completed Then
                        CellData.Text = "Completed"
                        CellData.CssClass = "GreenCell"
                    End If
                Else
                    CellData.Text = doc.Status.UploadPercentage.ToString("P2")
                End If
                rowData.Cells.Add(CellLabelData)
                rowData.Cells.Add(CellData)

                tblDati.Rows.Add(rowData)
            End If

            If Not DatiAggiuntivi Is Nothing AndAlso DatiAggiuntivi.Count > 0 Then
                tblDati.Rows.AddRange(DatiAggiuntivi.ToArray)
            End If

            DivDati.Controls.Add(tblDati)

            Content.Controls.Add(DivDati)

            Dim script As New HtmlControls.HtmlGenericControl("script")
            script.InnerHtml = "j('.lazy').lazy();"
            Content.Controls.Add(script)

            Wrapper.Controls.Add(Content)

            'Restituisco il mio Controllo
            Return Wrapper
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the SharePoint attachments section of one record into Container: a bold title, then
    ''' a login link, a missing-folder notice or the folder tree. Applicazione selects the documents
    ''' configuration and, with Codice, the folder path. Nothing at all is rendered when SharePoint
    ''' is not configured or the application has no configuration. The Login parameter is used for
    ''' path lookup and logging, while labels and operation options come from Me.Login.
    ''' </summary>
    Public Sub GeneraAllegatiSharepoint(DBSys As Odbc.OdbcConnection, DBSysTran As Odbc.OdbcTransaction,
       DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction, Login As StrutturaLogin, ClientID As String,
       ByRef Container As Control,
       Applicazione As String, Codice As String, FiltroNumeroDoc As String, FiltroDescrizione As String, FiltroTipoDoc As String,
       ByVal AzioneRicaricaOk As String, ByVal AzioneRicaricaEr As String, FiltroPopUpTipoDocWindow As String, TipoDocDefaultWindow As String)

        If Not PWKernel.FunzioniMicrosoft.MSConfigured OrElse
            Not FunzioniMicrosoft.MSHelper.GetDocumentsConfiguration.ContainsKey(Applicazione) Then Exit Sub

        Try

            ' Panel with a fresh GUID ID, appended after the section; its ID is passed down as
            ' IDContOperazioni, so every operation from this section targets it, and the ID
            ' changes on each render.
            Dim PanelCont As New WebControls.Panel With {.ID = "CW_" & System.Guid.NewGuid.ToString}

            Dim DivAlleatiSharepoint As New HtmlControls.HtmlGenericControl("div")
            DivAlleatiSharepoint.InnerText = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "allegatisharepoint")
            DivAlleatiSharepoint.Style("font-weight") = "bold"
            DivAlleatiSharepoint.Style("font-size") = "1.5em"
            Container.Controls.Add(DivAlleatiSharepoint)

            ' The first callback runs AzioneRicaricaOk and the other two run AzioneRicaricaEr; the
            ' doubled braces in the interpolated string become literal braces, so each script ends
            ' up as the body of an arrow function.
            If Not PWKernel.FunzioniMicrosoft.IsCurrentlyLoggedIn Then
                Container.Controls.Add(New WebControls.LinkButton With {
                    .Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "txtaccediMS"),
                    .ForeColor = Drawing.Color.DarkRed,
                    .OnClientClick = $"ApriWindowLoginMS(
                        () => {{{AzioneRicaricaOk}}},
                        (errore) => {{{AzioneRicaricaEr}}},
                        () => {{{AzioneRicaricaEr}}}
                    )"
                    })
            Else

                ' Any exception raised while resolving the path, the drive or the folder is
                ' handled by the Catch blocks below, which replace the whole section.
                Dim perc = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBData, DBDataTran, Login,
                                                                        Applicazione, Codice)

                Dim driveID = FunzioniMicrosoft.MSHelper.GetDriveIdFromSite(perc.SiteName, perc.DriveName)
                Dim PercID = FunzioniMicrosoft.MSHelper.DoesPathExist(driveID, perc.Path)

                ' PercID is Nothing when the configured path is not found on the drive; in edit
                ' mode a link sends a creapercorso request with the path passed through
                ' AES_CryptB64String.
                If PercID Is Nothing Then
                    Container.Controls.Add(New WebControls.Label With {.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "cartellanonesiste") & " "})
                    If Me.ViewMode = ModalitaScheda.Modifica AndAlso Me.EnableEditDelete Then
                        Dim UrlApertura As String = "app=fileupload"
                        UrlApertura &= "&azione=creapercorso"
                        UrlApertura &= "&driveid=" & driveID
                        UrlApertura &= "&folderpath=" & TelnoVan.TelnoVan.AES_CryptB64String(perc.Path, PWKernel.FunzioniMicrosoft.Password, True)
                        UrlApertura &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & PanelCont.ID)

                        If AzioneRicaricaOk.IsNotEmpty Then
                            UrlApertura &= "&actionok=" & TelnoVan.TelnoVan.AES_CryptB64String(AzioneRicaricaOk, PWKernel.FunzioniMicrosoft.Password, True)
                        End If

                        Container.Controls.Add(New WebControls.LinkButton With {
                            .Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "creacartella"),
                            .OnClientClick = "AjaxExecute('" & UrlApertura & "','" & ClientID & "_" & PanelCont.ID & "','POST');"
                        })
                    End If
                Else

                    'Recupero i documenti in sharepoint
                    Dim ItemLista = FunzioniMicrosoft.RecuperaFileDaSharePoint(PercID.DriveID, perc.Path)

                    ' Each top-level item is rendered straight into Container, with filters,
                    ' target panel and scripts passed down unchanged through the recursion.
                    For Each Doc In ItemLista
                        StampaItemSharepoint(DBData, PercID.DriveID, Doc, Container, FiltroNumeroDoc, FiltroDescrizione, FiltroTipoDoc, ClientID, PanelCont.ID, AzioneRicaricaOk, FiltroPopUpTipoDocWindow, TipoDocDefaultWindow)

                    Next
                End If
            End If

            ' Added last so it follows the rendered tree; it is also added in the missing-folder
            ' case, because the create link targets it.
            Container.Controls.Add(PanelCont)
        Catch ex As PWKernel.FunzioniMicrosoft.MSAuthRequiredException
            ' Everything already in Container is cleared, including content the caller placed
            ' there, and the title and login link are rebuilt as in the logged-out case.
            Container.Controls.Clear()
            Dim DivAlleatiSharepoint As New HtmlControls.HtmlGenericControl("div")
            DivAlleatiSharepoint.InnerText = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "allegatisharepoint")
            DivAlleatiSharepoint.Style("font-weight") = "bold"
            DivAlleatiSharepoint.Style("font-size") = "1.5em"
            Container.Controls.Add(DivAlleatiSharepoint)
            Container.Controls.Add(New WebControls.LinkButton With {
                .Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "txtaccediMS"),
                .ForeColor = Drawing.Color.DarkRed,
                .OnClientClick = $"ApriWindowLoginMS(
                        () => {{{AzioneRicaricaOk}}},
                        (errore) => {{{AzioneRicaricaEr}}},
                        () => {{{AzioneRicaricaEr}}}
                    )"
                })
        Catch ex As PWKernel.FunzioniMicrosoft.MSForbiddenException
            ' Same reset, with a not-authorized message and no login link.
            Container.Controls.Clear()
            Dim DivAlleatiSharepoint As New HtmlControls.HtmlGenericControl("div")
            DivAlleatiSharepoint.InnerText = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "allegatisharepoint")
            DivAlleatiSharepoint.Style("font-weight") = "bold"
            DivAlleatiSharepoint.Style("font-size") = "1.5em"
            Container.Controls.Add(DivAlleatiSharepoint)
            Container.Controls.Add(New WebControls.Label With {
                .Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "noautorizzms"),
                .ForeColor = Drawing.Color.DarkRed
                })
        Catch ex As Exception
            ' Any other error is logged with the Login parameter's user and replaces the section
            ' with a fixed English message; catch clauses are tried in order, so the two specific
            ' ones must stay before this general one.
            Utility.LogRecord(ex, Login.Utente)
            Container.Controls.Clear()
            Dim DivAlleatiSharepoint As New HtmlControls.HtmlGenericControl("div")
            DivAlleatiSharepoint.InnerText = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "allegatisharepoint")
            DivAlleatiSharepoint.Style("font-weight") = "bold"
            DivAlleatiSharepoint.Style("font-size") = "1.5em"
            Container.Controls.Add(DivAlleatiSharepoint)
            Container.Controls.Add(New WebControls.Label With {
                .Text = "Error loading sharepoint data",
                .ForeColor = Drawing.Color.DarkRed
                })
        End Try
    End Sub
    ''' <summary>
    ''' Renders one drive item into Cell and recurses into folders. Files are filtered and turned
    ''' into cards; folders get a header with toggle, name and, in edit mode, add-file and
    ''' add-folder buttons, followed by sibling panels for pending uploads and files, then one
    ''' nested panel per subfolder. Empty folders with no pending uploads get an empty-folder
    ''' notice.
    ''' </summary>
    Private Sub StampaItemSharepoint(DBData As Odbc.OdbcConnection, DriveID As String, Item As FunzioniMicrosoft.DriveItem, Cell As Control,
                             FiltroNumeroDoc As String, FiltroDescrizione As String, FiltroTipoDoc As String,
                             ClientID As String, IDContOperazioni As String, AzioneRicaricaOk As String, FiltroPopUpTipoDocWindow As String, TipoDocDefaultWindow As String)
        If Item.IsFile Then
            ' Filters are trimmed here so spaces cannot defeat the exact type match in
            ' FiltraDocumentoGenerico; a Nothing card from a failed render is skipped.
            If FiltraDocumentoSharePoint(DirectCast(Item, FunzioniMicrosoft.DriveItemFile), If(FiltroNumeroDoc, "").Trim(), If(FiltroDescrizione, "").Trim(), If(FiltroTipoDoc, "").Trim()) Then
                Dim Blocco = GeneraBloccoSharepoint(DBData, DirectCast(Item, FunzioniMicrosoft.DriveItemFile), DriveID,
                                                         ClientID, IDContOperazioni, AzioneRicaricaOk, FiltroPopUpTipoDocWindow, TipoDocDefaultWindow)
                If Blocco IsNot Nothing Then Cell.Controls.Add(Blocco)
            End If
        ElseIf Item.IsFolder Then
            'Div Cartella
            Dim DivCart As New WebControls.Panel With {.CssClass = "CartellaSharepoint", .ID = "F_" & Item.ID}
            DivCart.Font.Bold = True
            'Bottone per apri o chiudi sottocartelle
            Dim btnAzionaCartella As New HtmlControls.HtmlInputButton With {.ID = "ButtonToggleDesc_" & Item.ID}
            ' Starts expanded with ButtonMinus; the click script swaps between ButtonMinus and
            ' ButtonPlus.
            btnAzionaCartella.Attributes.Add("class", "ButtonMinus")
            btnAzionaCartella.Style.Add("vertical-align", "bottom")
            ' The script hides or shows every later sibling with the FigliCartellaSharepoint
            ' class, found by the general-sibling selector from this header's ClientID-prefixed
            ' ID; that is why files and subfolders are added as siblings of the header and not
            ' inside it.
            btnAzionaCartella.Attributes.Add("onclick", "javascript:if(this.classList.contains('ButtonMinus')){" & vbTab & "document.querySelectorAll('#" & ClientID & "_F_" & Item.ID & " ~ .FigliCartellaSharepoint').forEach(e=>e.hide());" & vbTab & "this.classList.remove('ButtonMinus');" & vbTab & "this.classList.add('ButtonPlus');} else {" & vbTab & "document.querySelectorAll('#" & ClientID & "_F_" & Item.ID & " ~ .FigliCartellaSharepoint').forEach(e=>e.show());" & vbTab & "this.classList.remove('ButtonPlus');" & vbTab & "this.classList.add('ButtonMinus');}")
            DivCart.Controls.Add(btnAzionaCartella)
            'Bottone per aprire in finestra sharepoint
            Dim LblNomecartella As New WebControls.Label With {.Text = HttpUtility.HtmlEncode(Item.Nome), .CssClass = "LinkCell"}
            'chiamata javascript per gestire la finestra
            LblNomecartella.Attributes("ondblclick") = "window.open('" & System.Web.HttpUtility.JavaScriptStringEncode(Item.Url) & "');"
            DivCart.Controls.Add(LblNomecartella)

            'Bottone per aggiungere un nuovo file
            If Me.ViewMode = ModalitaScheda.Modifica AndAlso Me.EnableEditDelete Then
                ' Add-file sends Crypted options naming the drive and this folder, with the reload
                ' script carried inside them.
                Dim btnAggiungiFile As New HtmlControls.HtmlInputButton With {.ID = "ButtonAddFile_" & Item.ID}
                btnAggiungiFile.Attributes.Add("class", "ButtonAttach ShowOnHoverSP")
                btnAggiungiFile.Style.Add("vertical-align", "bottom")

                Dim opzioni = New PWKernel.FunzioniMicrosoft.SharepointDocumentUlpoadOptions With {
                        .SessionID = Me.Login.SessionID,
                        .IDPercorso = New PWKernel.FunzioniMicrosoft.DocumentPathIDs With {
                            .DriveID = DriveID,
                            .FolderID = Item.ID
                        },
                        .OnSuccessScript = AzioneRicaricaOk
                    }
                Dim sopzione = "&options=" & opzioni.Crypted
                Dim UrlApertura As String = "app=fileupload"
                UrlApertura &= "&azione=uploadfileSP"
                UrlApertura &= sopzione
                btnAggiungiFile.Attributes("onclick") = ("AjaxExecute('" & UrlApertura & "','" & ClientID & "_" & IDContOperazioni & "','POST');")
                btnAggiungiFile.Attributes("title") = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "inserisciallegatoSP")
                DivCart.Controls.Add(btnAggiungiFile)

                ' Add-folder sends drive and item IDs as plain values and the reload script
                ' through AES_CryptB64String as actionok, to the same operations panel.
                Dim btnAggiungiCartella As New HtmlControls.HtmlInputButton With {.ID = "ButtonAddFolder_" & Item.ID}
                btnAggiungiCartella.Attributes.Add("class", "Icona AggiungiCartella ShowOnHoverSP")
                btnAggiungiCartella.Style.Add("vertical-align", "bottom")
                UrlApertura = "app=fileupload"
                UrlApertura &= "&azione=creacartellaSP"
                UrlApertura &= "&driveid=" & DriveID
                UrlApertura &= "&itemid=" & Item.ID
                UrlApertura &= "&windowid=" & HttpUtility.UrlEncode(ClientID & "_" & IDContOperazioni)
                If AzioneRicaricaOk.IsNotEmpty Then
                    UrlApertura &= "&actionok=" & TelnoVan.TelnoVan.AES_CryptB64String(AzioneRicaricaOk, PWKernel.FunzioniMicrosoft.Password, True)
                End If
                btnAggiungiCartella.Attributes("onclick") = ("AjaxExecute('" & UrlApertura & "','" & ClientID & "_" & IDContOperazioni & "','POST');")
                btnAggiungiCartella.Attributes("title") = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "nuovacartellaSP")
                DivCart.Controls.Add(btnAggiungiCartella)
            End If

            ' The header goes into Cell before any children, so the sibling selector finds them
            ' after it.
            Cell.Controls.Add(DivCart)

            'Creo un div che conterrà tutti i miei sottocontenuti dentro di lui
            Dim SottoCont As WebControls.Panel = Nothing

            ' Uploads still in progress for this folder are listed first, each as a
            ' DriveItemFileTemp card whose ID is the upload GUID.
            Dim ListaFileCaricamento = FunzioniMicrosoft.MSHelper.GetUploadingItemsToSharePointFolder(DriveID, Item.ID)

            'Stampo i file in uplaod
            For Each DaSalvare In ListaFileCaricamento
                'Se il panel non è stato ancora creato lo creo
                If SottoCont Is Nothing Then
                    ' Created on first need by whichever loop gets there first, so it appears
                    ' once, indented 30 pixels, and only if the folder has pending uploads or
                    ' files; it is created before filtering, so a folder whose files are all
                    ' filtered out still shows the Files heading.
                    SottoCont = New WebControls.Panel With {.CssClass = "FigliCartellaSharepoint"}
                    SottoCont.Style("margin-left") = Unit.Pixel(30).ToString
                    DivCart = New WebControls.Panel With {.CssClass = "CartellaSharepoint"}
                    DivCart.Font.Bold = True
                    LblNomecartella = New WebControls.Label With {.Text = "Files"}
                    DivCart.Controls.Add(LblNomecartella)
                    SottoCont.Controls.Add(DivCart)
                End If

                ' The recursive call takes the file branch, so pending uploads pass through the
                ' same filters as real files; parent, owner and insertion time come from this
                ' folder, the login and the current time.
                StampaItemSharepoint(DBData, DriveID, New FunzioniMicrosoft.DriveItemFileTemp With {
                                     .ID = DaSalvare.Guid.ToString,
                                     .Nome = DaSalvare.FileName,
                                     .DataInserimento = Date.Now,
                                     .Url = "",
                                     .SharepointID = "",
                                     .UtenteCreazione = Me.Login.DescrizioneUtente,
                                     .IDPadre = Item.ID,
                                     .DataDocumento = DaSalvare.DataDocumento,
                                     .Descrizione = DaSalvare.FileName,
                                     .Numero = DaSalvare.Numero,
                                     .TipoDocumento = DaSalvare.TipoDocumento,
                                     .Status = DaSalvare.Status
                                     },
                                     SottoCont, FiltroNumeroDoc, FiltroDescrizione, FiltroTipoDoc,
                                     ClientID, IDContOperazioni, AzioneRicaricaOk, FiltroPopUpTipoDocWindow, TipoDocDefaultWindow)

            Next
            'Stampo i file
            For Each DaSalvare In DirectCast(Item, FunzioniMicrosoft.DriveItemFolder).Figli
                ' Only exact DriveItemFile children are printed here; folders are handled in the
                ' next loop.
                If Not (DaSalvare.GetType = GetType(FunzioniMicrosoft.DriveItemFile)) Then Continue For
                ' A file already linked to an upload in progress, by its final or temporary ID, is
                ' skipped so it does not appear twice.
                If ListaFileCaricamento.Any(Function(U) U.Status.ItemdID = DaSalvare.ID OrElse U.Status.TempItemdID = DaSalvare.ID) Then
                    Continue For
                End If
                'Se il panel non è stato ancora creato lo creo
                If SottoCont Is Nothing Then
                    SottoCont = New WebControls.Panel With {.CssClass = "FigliCartellaSharepoint"}
                    SottoCont.Style("margin-left") = Unit.Pixel(30).ToString
                    DivCart = New WebControls.Panel With {.CssClass = "CartellaSharepoint"}
                    DivCart.Font.Bold = True
                    LblNomecartella = New WebControls.Label With {.Text = "Files"}
                    DivCart.Controls.Add(LblNomecartella)
                    SottoCont.Controls.Add(DivCart)
                End If

                StampaItemSharepoint(DBData, DriveID, DaSalvare, SottoCont, FiltroNumeroDoc, FiltroDescrizione, FiltroTipoDoc,
                                     ClientID, IDContOperazioni, AzioneRicaricaOk, FiltroPopUpTipoDocWindow, TipoDocDefaultWindow)
            Next

            'Se è stato creato il contenitore
            'Lo aggiungo alla Container
            If Not SottoCont Is Nothing Then
                ' Files come before subfolders in the output.
                Cell.Controls.Add(SottoCont)
            End If

            'Stampo le cartelle
            For Each DaSalvare In DirectCast(Item, FunzioniMicrosoft.DriveItemFolder).Figli
                ' Each subfolder gets its own indented panel that becomes the Cell of the
                ' recursive call, so indentation grows by 30 pixels per folder level.
                If Not (DaSalvare.GetType = GetType(FunzioniMicrosoft.DriveItemFolder)) Then Continue For
                Dim DivCartTmp = New WebControls.Panel With {.CssClass = "FigliCartellaSharepoint"}
                DivCartTmp.Style("margin-left") = Unit.Pixel(30).ToString
                StampaItemSharepoint(DBData, DriveID, DaSalvare, DivCartTmp, FiltroNumeroDoc, FiltroDescrizione, FiltroTipoDoc,
                                     ClientID, IDContOperazioni, AzioneRicaricaOk, FiltroPopUpTipoDocWindow, TipoDocDefaultWindow)
                Cell.Controls.Add(DivCartTmp)
            Next
            ' The notice needs no children of any kind and no pending uploads; a folder whose only
            ' files are filtered out shows the Files heading with no cards instead.
            If DirectCast(Item, FunzioniMicrosoft.DriveItemFolder).Figli.Count = 0 AndAlso
               ListaFileCaricamento.Count = 0 Then
                Dim DivCartTmp = New WebControls.Panel With {.CssClass = "FigliCartellaSharepoint"}
                DivCartTmp.Style("margin-left") = Unit.Pixel(30).ToString
                DivCart = New WebControls.Panel With {.CssClass = "CartellaSharepoint"}
                DivCart.Font.Bold = True
                LblNomecartella = New WebControls.Label With {.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Me.LanguageSP, "vuotaSP")}
                DivCart.Controls.Add(LblNomecartella)
                DivCartTmp.Controls.Add(DivCart)
                Cell.Controls.Add(DivCartTmp)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shared helper for a toolbar item that starts the SharePoint upload for the record's
    ''' configured folder. Returns Nothing when SharePoint is not configured, the application has no
    ''' documents configuration, the user is not logged in, or any step throws.
    ''' </summary>
    Public Shared Function GeneraTastoToolbarAllegatoSharepoint(Login As TelnoVan.TelnoVan.StrutturaLogin, DBSys As Odbc.OdbcConnection, DBSysTran As Odbc.OdbcTransaction,
       DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction,
       Applicazione As String, Codice As String, IDContainerOperazioni As String, AzioneOK As String,
       Optional TipoDefaultAllegato As String = "") As ToolItem

        ' Created before the Try so the Catch can log through it.
        Dim CtrUI As New TelnoVan.TelnoVan(Login)
        Try


            If PWKernel.FunzioniMicrosoft.MSConfigured AndAlso
               FunzioniMicrosoft.MSHelper.GetDocumentsConfiguration.ContainsKey(Applicazione) AndAlso
               PWKernel.FunzioniMicrosoft.IsCurrentlyLoggedIn Then

                Dim perc = FunzioniMicrosoft.RecuperaPercorsoDaConfApp(DBSys, DBSysTran, DBData, DBDataTran, Login,
                                                                        Applicazione, Codice)

                ' Unlike the folder buttons, these options carry the resolved path configuration
                ' instead of drive and folder IDs, plus the default attachment type and the script
                ' to run afterwards.
                Dim opzioni = New FunzioniMicrosoft.SharepointDocumentUlpoadOptions With {
                    .SessionID = Login.SessionID,
                    .Percorso = perc,
                    .TipoDocDefault = TipoDefaultAllegato,
                    .OnSuccessScript = AzioneOK
                }
                Dim sopzione = "&options=" & opzioni.Crypted
                Dim UrlApertura As String = "app=fileupload"
                UrlApertura &= "&azione=uploadfileSP"
                UrlApertura &= sopzione

                ' The item only sends the upload request to the caller's operations container.
                Return New ControlliGrafici.ToolBar.ToolItem() With {.JavaScripts = $"AjaxExecute('{UrlApertura}','{IDContainerOperazioni}','POST');"}

            End If

            Return Nothing

        Catch ex As Exception
            ' Failures are logged through CtrUI with the fixed tag and leave the toolbar without
            ' the item.
            CtrUI.LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function


#End Region

End Class
