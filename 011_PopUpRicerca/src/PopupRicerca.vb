' Renders a search field as an HTML table and wires it to client scripts. The table holds an
' optional include/exclude drop-down, a text box with autocomplete, a search button that loads a
' popup through AjaxExecute, and a clear button, followed by hidden inputs that carry the chosen
' value. All markup is built in the PreRender handler, which runs these steps in order: open an
' ODBC connection, resolve an optional advanced configuration for the table, optionally auto-fill
' the value when exactly one row matches, load the value's description, then assemble the query
' strings the client sends back. Properties must be set before PreRender. The shared helper
' functions produce client expressions that read this control's hidden fields from other scripts.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports TelnoVan.Extensions

Public Class PopupRicerca
    Inherits System.Web.UI.Control

    ''' <summary>
    ''' Chooses what the text box shows for a single selected code. Also sets the "visualizza" value
    ''' (cod, desc or coddesc) that both query strings carry.
    ''' </summary>
    Public Enum ModalitaVisualizza
        CodiceDescrizione
        Codice
        Descrizione
    End Enum

    ''' <summary>
    ''' Single and Mixed get autocomplete while typing. Multiple only copies typed text into the
    ''' hidden field. Mixed shows the code-plus-description form only while the value has no comma.
    ''' The mode also picks the search button's CSS class and is sent as the "selection" parameter.
    ''' </summary>
    Public Enum SelectionType
        [Single]
        Multiple
        Mixed
    End Enum

    ''' <summary>
    ''' Sotto, the constructor default, passes true and Sopra passes false as the last argument of
    ''' the client PosizioneContainerOpzioni call.
    ''' </summary>
    Public Enum PosizioneContainerAutocompletamento
        Sotto
        Sopra
    End Enum

    ''' <summary>
    ''' Include is 0 and Exclude is 1. These numbers are the option values of the "_Mode" drop-down,
    ''' labelled "=" and a translated "notequal" text.
    ''' </summary>
    Public Enum IncludeMode
        Include
        Exclude
    End Enum

    ''' <summary>
    ''' One row of an_popupricavz_conf: the configuration code, an alternate table, window height
    ''' and width kept as text, and whether auto-fill and autocomplete use the alternate table. A
    ''' default instance, with every string Nothing, stands for "no configuration".
    ''' </summary>
    Private Structure ConfPopUpAvanz
        Dim Codice As String
        Dim TabAvz As String
        Dim AltWin As String
        Dim LargWin As String
        Dim AutocompleteTabAvz As Boolean
    End Structure

    ''' <summary>
    ''' Passed to the Utility helper, GeneraSql and the configuration loader. Also supplies the
    ''' language, the company value bound to the DITTA parameter, and the configuration database
    ''' string.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private Evidenzia As Boolean
    ''' <summary>
    ''' Tabella and Filtro are overwritten with Utility.CryptData output partway through PreRender.
    ''' Only code that runs before that point, such as the description lookup, sees the plain
    ''' values.
    ''' </summary>
    Private Tabella, IDContainerPopUp, IDContainerAutoComplite As String
    Private PadreScrollabile As Boolean
    Private PosizioneAutocompletamento As PosizioneContainerAutocompletamento
    Private Larghezza As Web.UI.WebControls.Unit
    Private Valore As String
    Private Abilitato As Boolean
    Private Selezione As SelectionType
    Private Visualizza As ModalitaVisualizza
    Private CampoCodice As String
    Private CampoDescrizione As String
    Private Filtro As String
    ''' <summary>
    ''' Used for the data queries and sent in both query strings. The configuration lookup uses
    ''' Login.DBString instead.
    ''' </summary>
    Private ConnessioneDB As String
    Private Separatore As String
    Private NumeroMinimoCaratteriXAutocompletamento As Integer
    Private EventoCambioValore As String
    Private AutoCompletamento As Boolean
    Private LimiteDiRighe As Integer
    Private UsaFiltroStato As Boolean
    Private UsaFiltroDitta As Boolean
    Private AbilitaEditTable As Boolean
    ''' <summary>
    ''' AltezzaScroll is kept at AltezzaWindow minus 45 by the constructor and the HeightWindow
    ''' setter, so the default 500 gives 455, which is sent as altezzascroll.
    ''' </summary>
    Private AltezzaWindow, LarghezzaWindow As Integer
    Private AltezzaScroll As Integer
    Private NumeroMaxRigheInWindowSenzaFiltro As Integer
    ''' <summary>
    ''' The constructor never sets this, so it starts at zero, and zero turns off truncation of
    ''' loaded descriptions.
    ''' </summary>
    Private LunghezzaMaxDescrizione As Integer

    Public Property CssClass As String

    Public Property AutoComplete() As Boolean
        Get
            Return AutoCompletamento
        End Get
        Set(ByVal value As Boolean)
            AutoCompletamento = value
        End Set
    End Property

    Public Property Filter() As String
        Get
            Return Filtro
        End Get
        Set(ByVal value As String)
            Filtro = value
        End Set
    End Property

    Public Property CodeField() As String
        Get
            Return CampoCodice
        End Get
        Set(ByVal value As String)
            CampoCodice = value
        End Set
    End Property

    Public Property DescriptionField() As String
        Get
            Return CampoDescrizione
        End Get
        Set(ByVal value As String)
            CampoDescrizione = value
        End Set
    End Property

    Public Property SelectionMode() As SelectionType
        Get
            Return Selezione
        End Get
        Set(ByVal value As SelectionType)
            Selezione = value
        End Set
    End Property

    Public Property EnableEditTable() As Boolean
        Get
            Return AbilitaEditTable
        End Get
        Set(ByVal value As Boolean)
            AbilitaEditTable = value
        End Set
    End Property

    Public Property HighLight() As Boolean
        Get
            Return Evidenzia
        End Get
        Set(ByVal value As Boolean)
            Evidenzia = value
        End Set
    End Property

    Public Property VisualizzaValue() As ModalitaVisualizza
        Get
            Return Visualizza
        End Get
        Set(ByVal value As ModalitaVisualizza)
            Visualizza = value
        End Set
    End Property

    Public Property NumeroMinimoCaratteriXAutocompletamentoValue() As Integer
        Get
            Return NumeroMinimoCaratteriXAutocompletamento
        End Get
        Set(ByVal value As Integer)
            NumeroMinimoCaratteriXAutocompletamento = value
        End Set
    End Property

    Public Property Enable() As Boolean
        Get
            Return Abilitato
        End Get
        Set(ByVal value As Boolean)
            Abilitato = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a single code, or a comma-separated list for Multiple and Mixed. It is copied into the
    ''' "_Hidden" input at render. When it is blank and AutocompleteIfSingleEntry is on, PreRender
    ''' may fill it.
    ''' </summary>
    Public Property Value() As String
        Get
            Return Valore
        End Get
        Set(ByVal value As String)
            Valore = value
        End Set
    End Property

    Public Property Width() As Web.UI.WebControls.Unit
        Get
            Return Larghezza
        End Get
        Set(ByVal value As Web.UI.WebControls.Unit)
            Larghezza = value
        End Set
    End Property

    Public Property OnChangeValue() As String
        Get
            Return EventoCambioValore
        End Get
        Set(ByVal value As String)
            EventoCambioValore = value
        End Set
    End Property

    Public Property WidthWindow() As Integer
        Get
            Return LarghezzaWindow
        End Get
        Set(ByVal value As Integer)
            LarghezzaWindow = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also recomputes AltezzaScroll, so changing the height after construction keeps
    ''' both values in step.
    ''' </summary>
    Public Property HeightWindow() As Integer
        Get
            Return AltezzaWindow
        End Get
        Set(ByVal value As Integer)
            AltezzaWindow = value
            AltezzaScroll = AltezzaWindow - 45
        End Set
    End Property

    Public Property FiltraStato() As Boolean
        Get
            Return UsaFiltroStato
        End Get
        Set(ByVal value As Boolean)
            UsaFiltroStato = value
        End Set
    End Property

    Public Property FiltraDitta() As Boolean
        Get
            Return UsaFiltroDitta
        End Get
        Set(ByVal value As Boolean)
            UsaFiltroDitta = value
        End Set
    End Property

    Public Property LimiteDiRigheContainerOpzioni() As Integer
        Get
            Return LimiteDiRighe
        End Get
        Set(ByVal value As Integer)
            LimiteDiRighe = value
        End Set
    End Property

    Public Property NumeroMassimoRigheInWindowSenzaFiltro() As Integer
        Get
            Return NumeroMaxRigheInWindowSenzaFiltro
        End Get
        Set(ByVal value As Integer)
            NumeroMaxRigheInWindowSenzaFiltro = value
        End Set
    End Property

    Public Property LunghezzaMassimaDescrizione() As Integer
        Get
            Return LunghezzaMaxDescrizione
        End Get
        Set(ByVal value As Integer)
            LunghezzaMaxDescrizione = value
        End Set
    End Property

    Public Property PosizionaContainerAutoComplete() As PosizioneContainerAutocompletamento
        Get
            Return PosizioneAutocompletamento
        End Get
        Set(ByVal value As PosizioneContainerAutocompletamento)
            PosizioneAutocompletamento = value
        End Set
    End Property

    ''' <summary>
    ''' ordinaPer and RaggruppaPer are appended verbatim as ORDER BY and GROUP BY in the description
    ''' query. In the query strings they go through CryptData, with Nothing replaced by "".
    ''' </summary>
    Dim ordinaPer As String
    Dim RaggruppaPer As String
    Dim classiAgg As String
    Dim tabIndexVal As Integer = 0
    Dim textPlaceholder As String
    ''' <summary>
    ''' Because this defaults to True, the configuration table is read on every render unless
    ''' EnableAdv is set to False.
    ''' </summary>
    Dim enAdvPopUp As Boolean = True
    ''' <summary>
    ''' Sent in both query strings and to GeneraSql as the company column name.
    ''' </summary>
    Dim campoDitta As String = "DITTA"
    Dim hiddenValue As Boolean = False
    ''' <summary>
    ''' Each pair is appended as PF_key=value to both query strings. In Autofill the pairs preset
    ''' matching configuration filter inputs, and the keys CODICE and DESCRIZIONE also serve as code
    ''' and description values. The constructor never leaves this Nothing.
    ''' </summary>
    Dim PreFiltri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Assigned only when the configuration enables autocomplete on an alternate table. Autofill
    ''' reads it, so it must be set before Autofill is called, as both PreRender and PrecomputeValue
    ''' do.
    ''' </summary>
    Dim CodConfAvanz As String
    Dim AutocompletamentoSingolo As Boolean
    Property orderBy As String
        Get
            Return ordinaPer
        End Get
        Set(ByVal value As String)
            ordinaPer = value
        End Set
    End Property
    Property GroupBy As String
        Get
            Return RaggruppaPer
        End Get
        Set(ByVal value As String)
            RaggruppaPer = value
        End Set
    End Property
    Property ClassiAggiuntive As String
        Get
            Return classiAgg
        End Get
        Set(ByVal value As String)
            classiAgg = value
        End Set
    End Property
    Property TabIndex As Integer
        Get
            Return tabIndexVal
        End Get
        Set(ByVal value As Integer)
            tabIndexVal = value
        End Set
    End Property
    Property Placeholder As String
        Get
            Return textPlaceholder
        End Get
        Set(ByVal value As String)
            textPlaceholder = value
        End Set
    End Property
    Property EnableAdv As Boolean
        Get
            Return enAdvPopUp
        End Get
        Set(ByVal value As Boolean)
            enAdvPopUp = value
        End Set
    End Property
    Property CompanyField As String
        Get
            Return campoDitta
        End Get
        Set(ByVal value As String)
            campoDitta = value
        End Set
    End Property
    Property Hidden As Boolean
        Get
            Return hiddenValue
        End Get
        Set(ByVal value As Boolean)
            hiddenValue = value
        End Set
    End Property

    Property AutocompleteIfSingleEntry As Boolean
        Get
            Return AutocompletamentoSingolo
        End Get
        Set(ByVal value As Boolean)
            AutocompletamentoSingolo = value
        End Set
    End Property

    ''' <summary>
    ''' When true, the render adds the "_Mode" drop-down cell, and the instance GetRequest also
    ''' emits a "_mode" parameter.
    ''' </summary>
    Dim MostraDropModalitaIncludi As Boolean = False
    Dim DropModalitaIncludi As IncludeMode = IncludeMode.Include

    Public Property ShowDropIncludeMode As Boolean
        Get
            Return MostraDropModalitaIncludi
        End Get
        Set(ByVal value As Boolean)
            MostraDropModalitaIncludi = value
        End Set
    End Property
    Public Property IncludeModeValue As IncludeMode
        Get
            Return DropModalitaIncludi
        End Get
        Set(ByVal value As IncludeMode)
            DropModalitaIncludi = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the defaults: CODICE and DESCRIZIONE fields, single selection, company and status
    ''' filters on, a 500x500 window, at least 2 characters before autocompletion, and 600 rows
    ''' without a filter. ContainerName is the element that receives the popup markup, and
    ''' ContainerOption is the autocomplete list element.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String, ByVal TableName As String,
                   ByVal ContainerName As String, ByVal DBConnection As String, ByVal Application As Web.HttpApplicationState,
                   Optional ByVal ContainerOption As String = Nothing, Optional ByVal PadreScrollabileValue As Boolean = False,
                   Optional ByVal _Prefiltri As Dictionary(Of String, String) = Nothing)
        MyBase.New()
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Tabella = TableName
        IDContainerPopUp = ContainerName
        IDContainerAutoComplite = ContainerOption
        PadreScrollabile = PadreScrollabileValue
        PosizioneAutocompletamento = PosizioneContainerAutocompletamento.Sotto
        Valore = ""
        Abilitato = True
        Selezione = SelectionType.Single
        Filtro = ""
        ConnessioneDB = DBConnection
        CampoCodice = "CODICE"
        CampoDescrizione = "DESCRIZIONE"
        AbilitaEditTable = False
        Separatore = ","
        EventoCambioValore = ""
        AutoCompletamento = True
        UsaFiltroStato = True
        UsaFiltroDitta = True
        AltezzaWindow = 500
        LarghezzaWindow = 500
        AltezzaScroll = AltezzaWindow - 45
        Visualizza = ModalitaVisualizza.CodiceDescrizione
        NumeroMinimoCaratteriXAutocompletamento = 2
        LimiteDiRighe = 4
        NumeroMaxRigheInWindowSenzaFiltro = 600
        ' The caller's dictionary is kept by reference, because Dictionary is a reference type.
        ' Entries the caller adds before PreRender therefore still appear in the output.
        If _Prefiltri Is Nothing Then
            PreFiltri = New Dictionary(Of String, String)
        Else
            PreFiltri = _Prefiltri
        End If
    End Sub


    ''' <summary>
    ''' Builds the whole child control tree on each render. Any exception is logged and swallowed,
    ''' and the Finally block closes the connection on every path.
    ''' </summary>
    Private Sub PopupRicerca_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Dim DBConn As New Odbc.OdbcConnection
        Try
            DBConn.ConnectionString = ConnessioneDB
            DBConn.Open()
            Dim Dictionary As Generic.Dictionary(Of String, String)
            ' Translations for the drop-down label and the button titles are loaded for the login
            ' language from the application's Dictionary folder.
            Dictionary = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications\PopUpRicerca\Dictionary"), "application")

            Dim ObjConfAvanz As New ConfPopUpAvanz
            Dim TabellaAutoFill As String = Tabella

            ' Auto-fill and autocomplete switch to the configured alternate table only when the
            ' configuration row enables it and names a table. Otherwise they use the control's own
            ' table.
            If enAdvPopUp Then
                ObjConfAvanz = RecuperaCodicePopUpRicercaAvanzato(Tabella)
                If ObjConfAvanz.AutocompleteTabAvz AndAlso ObjConfAvanz.TabAvz <> "" Then
                    CodConfAvanz = ObjConfAvanz.Codice
                    TabellaAutoFill = ObjConfAvanz.TabAvz
                End If
            End If

            ' Autofill returns Nothing when no single row matches or when it fails. The (Valore &
            ' "") tests below treat Nothing the same as an empty value.
            If AutocompletamentoSingolo AndAlso (Valore & "").Trim() = "" Then
                Valore = Autofill(DBConn, TabellaAutoFill, Filtro)
            End If

            Dim Descrizione As String = ""
            ' A description is loaded only for a non-blank value that is not just "*". This must
            ' run before Filtro and Tabella are overwritten below, because
            ' CaricaDescrizioneXValore puts both into its SQL text.
            If (Valore & "").Trim() <> "" AndAlso ((Valore & "").Trim() <> "*" OrElse (Valore & "").Trim().Split({","c}).Count() < 1) Then
                Descrizione = CaricaDescrizioneXValore(DBConn, ObjConfAvanz, Valore)
            End If
            ' From here on, Filtro and Tabella hold CryptData output, and the query strings send
            ' them as they are. TabellaAutoFill was captured earlier, so it is passed through
            ' CryptData separately where it is used.
            Filtro = Utility.CryptData(Filtro)
            Tabella = Utility.CryptData(Tabella)
            Dim Table As New WebControls.Table
            Table.ID = ID & "_Table"
            If hiddenValue Then
                Table.Style.Add("display", "none")
            End If
            ' Example: CssClass "big", HighLight on, disabled, ClassiAggiuntive " x " gives "big
            ' popupricercared popupricercadisabled x".
            Table.CssClass = If(CssClass <> "", CssClass & " ", "") & "popupricerca" & If(Evidenzia, "red", "")
            If Not Abilitato Then Table.CssClass &= " popupricercadisabled"
            If (classiAgg & "").Trim() <> "" Then
                Table.CssClass &= " " & (classiAgg & "").Trim()
            End If
            Table.Width = Larghezza
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Dim Tr As New WebControls.TableRow
            Dim Td As WebControls.TableCell = Nothing
            If MostraDropModalitaIncludi Then
                Td = New WebControls.TableCell
                Td.CssClass = "celldrop"
                Dim DropMode As New WebControls.DropDownList
                DropMode.ID = ID & "_Mode"
                DropMode.CssClass = "dropmode"
                DropMode.Width = 35
                ' ListItem takes the enum's integer as a string, so the options carry "0" and "1".
                ' SelectedValue uses the same conversion, so IncludeModeValue picks the matching
                ' option.
                DropMode.Items.Add(New ListItem("=", CInt(IncludeMode.Include)))
                DropMode.Items.Add(New ListItem(Dictionary.Translate("notequal", ""), CInt(IncludeMode.Exclude)))
                DropMode.SelectedValue = CInt(IncludeModeValue)
                DropMode.Enabled = Abilitato
                ' The drop-down runs the same change script as the clear button.
                If (EventoCambioValore).IsNotEmpty Then DropMode.Attributes.Add("onchange", EventoCambioValore)
                Td.Controls.Add(DropMode)
                Tr.Cells.Add(Td)
            End If
            Td = New WebControls.TableCell
            Td.ID = ID & "_CellText"
            Td.CssClass = "celltext"
            Td.HorizontalAlign = HorizontalAlign.Left
            Dim Text As New WebControls.TextBox
            Text.ID = ID & "_Text"
            If (textPlaceholder & "").Trim() <> "" Then
                Text.Attributes.Add("placeholder", (textPlaceholder & "").Trim())
            Else
                Text.Attributes.Add("placeholder", "search..")
            End If
            Text.Attributes.Add("autocomplete", "off")
            ' Example: with Valore "A01" and description "Viti", CodiceDescrizione shows "A01 -
            ' Viti". Under Mixed, "A01,A02" is shown raw because it contains a comma. Multiple
            ' always shows the raw value.
            If (Valore & "").Trim() <> "" Then
                Text.Attributes.Add("class", "texton")
                Select Case Selezione
                    Case SelectionType.Single, SelectionType.Mixed
                        If Selezione = SelectionType.Single OrElse (Selezione = SelectionType.Mixed AndAlso (Valore & "").Trim().IndexOf(",") = -1) Then
                            Select Case Visualizza
                                Case ModalitaVisualizza.Codice
                                    Text.Text = Valore
                                Case ModalitaVisualizza.Descrizione
                                    Text.Text = Descrizione
                                Case ModalitaVisualizza.CodiceDescrizione
                                    Text.Text = Valore & " - " & Descrizione
                            End Select
                        Else
                            Text.Text = Valore
                        End If
                    Case SelectionType.Multiple
                        Text.Text = Valore
                End Select
            End If
            ' A disabled field always gets "texton". An enabled empty field gets "textoff", and
            ' the onkeyup handlers switch it back to "texton" once the user types.
            If Not Abilitato Then
                Text.Attributes.Add("class", "texton")
                Text.Enabled = False
            ElseIf (Valore & "").Trim() = "" Then
                Text.Attributes.Add("class", "textoff")
            End If
            Select Case Selezione
                Case SelectionType.Single, SelectionType.Mixed
                    ' The text is spliced inside a single-quoted JavaScript literal. Each
                    ' "'+encodeURIComponent('...')+'" piece closes the literal, URL-encodes a
                    ' value on the client and reopens it, so values are encoded where the script
                    ' runs.
                    Dim AppName As String = "&idpopup=" & ClientID & "&idcontainer=" & IDContainerAutoComplite
                    AppName &= "&tabella='+encodeURIComponent('" & Utility.ValidateString(Utility.CryptData(TabellaAutoFill), TelnoVan.TelnoVan.MatchType.Ascii) & "')+'"
                    AppName &= "&campcodice=" & Utility.CryptData(CampoCodice)
                    AppName &= "&campdesc=" & Utility.CryptData(CampoDescrizione)
                    AppName &= "&campditta=" & Utility.CryptData(campoDitta)
                    AppName &= "&dbconn=" & Utility.CryptData(ConnessioneDB)
                    AppName &= "&filter='+encodeURIComponent('" & Utility.ValidateString(Filtro, TelnoVan.TelnoVan.MatchType.Ascii) & "')+'"
                    AppName &= "&usafiltroditta=" & UsaFiltroDitta.ToString
                    AppName &= "&usafiltrostato=" & UsaFiltroStato.ToString
                    AppName &= "&onchange=" & Utility.CryptData(EventoCambioValore)
                    AppName &= "&orderby=" & Utility.CryptData(If(ordinaPer, ""))
                    AppName &= "&groupby=" & Utility.CryptData(If(RaggruppaPer, ""))
                    ' A configured window height or width is used when it is greater than zero.
                    ' Otherwise the control's own size is used.
                    If enAdvPopUp Then
                        AppName &= "&popupricercaavanzato=" & (ObjConfAvanz.Codice & "").Trim()
                        AppName &= "&altezzawindow=" & If(ObjConfAvanz.AltWin > 0, ObjConfAvanz.AltWin, AltezzaWindow)
                        AppName &= "&larghezzawindow=" & If(ObjConfAvanz.LargWin > 0, ObjConfAvanz.LargWin, LarghezzaWindow)
                    End If
                    Select Case Visualizza
                        Case ModalitaVisualizza.Codice
                            AppName &= "&visualizza=cod"
                        Case ModalitaVisualizza.Descrizione
                            AppName &= "&visualizza=desc"
                        Case ModalitaVisualizza.CodiceDescrizione
                            AppName &= "&visualizza=coddesc"
                    End Select
                    ' Prefiltri
                    If PreFiltri IsNot Nothing Then
                        For Each Preflt As KeyValuePair(Of String, String) In PreFiltri
                            AppName &= "&PF_" & Utility.ValidateString(Preflt.Key, TelnoVan.TelnoVan.MatchType.Ascii) & "=" & Utility.ValidateString(Preflt.Value, TelnoVan.TelnoVan.MatchType.Ascii)
                        Next
                    End If

                    ' Sotto yields true and Sopra yields false. The value is written in lowercase
                    ' so it is a valid JavaScript literal.
                    Dim VisUp As Boolean = True
                    If PosizioneAutocompletamento = PosizioneContainerAutocompletamento.Sopra Then
                        VisUp = False
                    End If
                    ' Each keystroke calls AutoCompleteText with a 500 ms argument and the minimum
                    ' character count. On blur, the option container is hidden.
                    If AutoCompletamento Then
                        Text.Attributes.Add("onfocus", "PosizioneContainerOpzioni('" & ClientID & "','" & IDContainerAutoComplite & "',false," & VisUp.ToString.ToLower & ");")
                        Text.Attributes.Add("onkeyup", "$('" & ClientID & "_Text').className='texton';AutoCompleteText('" & ClientID & "','" & IDContainerAutoComplite & "','" & AppName & "',500," & NumeroMinimoCaratteriXAutocompletamento & ");")
                        Text.Attributes.Add("onblur", "VisContainerAuto('" & IDContainerAutoComplite & "',false,'');")
                    Else
                        ' Without autocomplete, the typed text itself becomes the submitted value,
                        ' because it is mirrored into "_Hidden".
                        Text.Attributes.Add("onkeyup", "$('" & ClientID & "_Text').className='texton';$('" & ClientID & "_Hidden').value=$('" & ClientID & "_Text').value;")
                    End If
                Case SelectionType.Multiple
                    Text.Attributes.Add("onkeyup", "$('" & ClientID & "_Text').className='texton';$('" & ClientID & "_Hidden').value=$('" & ClientID & "_Text').value;")
            End Select
            ' Only the text box takes part in the tab order. Both buttons are given tabindex -1
            ' below.
            Text.Attributes.Add("tabindex", tabIndexVal)
            Td.Controls.Add(Text)
            Tr.Cells.Add(Td)
            Td = New WebControls.TableCell
            Td.CssClass = "cellbutton"
            Dim Htmbutton As New HtmlControls.HtmlInputButton
            Htmbutton.ID = ID & "_ButtonSearch"
            ' The popup request starts at page 1. The values parameter is read from "_Hidden" when
            ' the button is clicked, not at render, so the popup sees the current selection.
            Dim AppString As String = "app=PopupRicerca"
            AppString &= "&page=1"
            AppString &= "&values='+encodeURIComponent($('" & ClientID & "_Hidden').value)+'"
            AppString &= "&campocodice=" & Utility.CryptData(CampoCodice)
            AppString &= "&campodescrizione=" & Utility.CryptData(CampoDescrizione)
            AppString &= "&campoditta=" & Utility.CryptData(campoDitta)
            AppString &= "&filter='+encodeURIComponent('" & Utility.ValidateString(Filtro, TelnoVan.TelnoVan.MatchType.Ascii) & "')+'"
            AppString &= "&orderby=" & Utility.CryptData(If(ordinaPer, ""))
            AppString &= "&groupby=" & Utility.CryptData(If(RaggruppaPer, ""))
            AppString &= "&usafiltroditta=" & UsaFiltroDitta.ToString
            AppString &= "&usafiltrostato=" & UsaFiltroStato.ToString
            AppString &= "&container='+encodeURIComponent('" & Utility.ValidateString(IDContainerPopUp, TelnoVan.TelnoVan.MatchType.Ascii) & "')+'"

            AppString &= "&dbconn=" & Utility.CryptData(ConnessioneDB)
            AppString &= "&abilitaedittable=" & AbilitaEditTable.ToString.ToLower()
            AppString &= "&selection=" & Selezione.ToString
            AppString &= "&control=" & ClientID
            AppString &= "&idpopupricerca=" & ID
            AppString &= "&onchange=" & Utility.CryptData(EventoCambioValore)
            AppString &= "&altezzascroll=" & AltezzaScroll
            Select Case Visualizza
                Case ModalitaVisualizza.Codice
                    AppString &= "&visualizza=cod"
                Case ModalitaVisualizza.Descrizione
                    AppString &= "&visualizza=desc"
                Case ModalitaVisualizza.CodiceDescrizione
                    AppString &= "&visualizza=coddesc"
            End Select
            ' With the advanced configuration, the table is TabellaAutoFill passed through
            ' CryptData here. Without it, the table is Tabella, which was already passed through
            ' CryptData earlier in this method.
            If enAdvPopUp Then
                AppString &= "&table='+encodeURIComponent('" & Utility.ValidateString(Utility.CryptData(TabellaAutoFill), TelnoVan.TelnoVan.MatchType.Ascii) & "')+'"
                AppString &= "&popupricercaavanzato=" & (ObjConfAvanz.Codice & "").Trim()
                AppString &= "&altezzawindow=" & If(ObjConfAvanz.AltWin > 0, ObjConfAvanz.AltWin, AltezzaWindow)
                AppString &= "&larghezzawindow=" & If(ObjConfAvanz.LargWin > 0, ObjConfAvanz.LargWin, LarghezzaWindow)
            Else
                AppString &= "&table='+encodeURIComponent('" & Tabella & "')+'"
                AppString &= "&altezzawindow=" & AltezzaWindow
                AppString &= "&larghezzawindow=" & LarghezzaWindow
            End If

            AppString &= "&numeromaxrighesenzafiltro=" & NumeroMaxRigheInWindowSenzaFiltro
            AppString &= "&lunghezzamaxdescrizione=" & LunghezzaMaxDescrizione
            If PreFiltri IsNot Nothing Then
                For Each Preflt As KeyValuePair(Of String, String) In PreFiltri
                    AppString &= "&PF_" & Utility.ValidateString(Preflt.Key, TelnoVan.TelnoVan.MatchType.Ascii) & "=" & Utility.ValidateString(Preflt.Value, TelnoVan.TelnoVan.MatchType.Ascii)
                Next
            End If
            ' The popup markup is requested by POST and placed into the container given to the
            ' constructor.
            Htmbutton.Attributes.Add("OnClick", "AjaxExecute('" & AppString & "','" & IDContainerPopUp & "','POST');")
            Select Case Selezione
                Case SelectionType.Single
                    Htmbutton.Attributes.Add("class", "buttonsearchblue" & If(Abilitato, "", " buttonsearchbluedisabled"))
                Case SelectionType.Multiple
                    Htmbutton.Attributes.Add("class", "buttonsearchgreen" & If(Abilitato, "", " buttonsearchgreendisabled"))
                Case SelectionType.Mixed
                    Htmbutton.Attributes.Add("class", "buttonsearchgreenmixed" & If(Abilitato, "", " buttonsearchgreenmixeddisabled"))
            End Select
            ' If the translation is missing, the title falls back to the literal key text.
            If Dictionary.ContainsKey("search") Then
                Htmbutton.Attributes.Add("Title", Dictionary("search"))
            Else
                Htmbutton.Attributes.Add("Title", "search")
            End If
            Htmbutton.Attributes.Add("tabindex", "-1")
            Htmbutton.Disabled = Not Abilitato
            Td.Controls.Add(Htmbutton)
            Tr.Cells.Add(Td)
            Td = New WebControls.TableCell
            Td.CssClass = "cellbutton"
            Htmbutton = New HtmlControls.HtmlInputButton
            Htmbutton.ID = ID & "_ButtonClear"
            If Dictionary.ContainsKey("clean") Then
                Htmbutton.Attributes.Add("Title", Dictionary("clean"))
            Else
                Htmbutton.Attributes.Add("Title", "clean")
            End If
            ' Empties both the visible text and the hidden value, then runs the caller's change
            ' script, if one was set.
            Htmbutton.Attributes.Add("OnClick", "$('" & ClientID & "_Text').value='';$('" & ClientID & "_Hidden').value='';" & EventoCambioValore)
            Htmbutton.Attributes.Add("tabindex", "-1")
            Htmbutton.Attributes.Add("class", "buttonclear" & If(Abilitato, "", " buttoncleardisabled"))
            Htmbutton.Disabled = Not Abilitato
            Td.Controls.Add(Htmbutton)
            Tr.Cells.Add(Td)
            Table.Rows.Add(Tr)
            ' The table joins Controls only here, so a failure earlier in the method leaves the
            ' control with no visible markup.
            Controls.Add(Table)
            ' "_Hidden" holds the submitted value that GetValueRequest reads. "_HiddenDescription"
            ' and "_SetFilter" start empty and are left for the client scripts.
            Dim Hidden As New HtmlControls.HtmlInputHidden
            Hidden.ID = ID & "_Hidden"
            If (Valore & "").Trim() <> "" Then
                Hidden.Value = Valore
            End If
            Controls.Add(Hidden)
            Hidden = New HtmlControls.HtmlInputHidden
            Hidden.ID = ID & "_HiddenDescription"
            Controls.Add(Hidden)
            Hidden = New HtmlControls.HtmlInputHidden
            Hidden.ID = ID & "_SetFilter"
            Controls.Add(Hidden)
            DBConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the code of the only matching row, or Nothing when zero or several rows match or
    ''' when an error occurs. The caller's open connection is reused and is not closed here.
    ''' </summary>
    Private Function Autofill(ByRef DBConn As Odbc.OdbcConnection,
                              ByVal NomeTabella As String,
                              ByVal Filtro As String) As String
        Try
            Dim Gen As New GeneraSql(Login)
            Dim AliasCod As String = ""
            ' When aliasing applies, the generated query names the code and description columns
            ' COD and DESCR, and the result is read back by that alias.
            If CheckUsaAlias((CampoCodice & "").Trim()) Then AliasCod = "COD"
            Dim AliasDesc As String = ""
            If CheckUsaAlias((CampoDescrizione & "").Trim()) Then AliasDesc = "DESCR"

            Dim CampiFiltro As Collections.ArrayList
            Dim TotaleCampiFiltro As New Collections.ArrayList
            ' Filter definitions for the configuration code are loaded. Any definition whose field
            ' name matches a prefilter key receives that key's value as its input before being
            ' passed to GeneraSql.
            If enAdvPopUp Then
                CampiFiltro = PopupGenerico.RecuperaConfigurazionePopUpRicercaAvanzato(CodConfAvanz, Login, Utility)
                For Each FiltroValue As PopupGenerico.ConfigurazioneFiltroPopUpAvanzato In CampiFiltro
                    If PreFiltri.ContainsKey((FiltroValue.Campo & "").Trim()) Then
                        FiltroValue.ValoreInputatoFiltro = PreFiltri((FiltroValue.Campo & "").Trim())
                    End If
                    TotaleCampiFiltro.Add(FiltroValue)
                Next
            End If
            Dim SqlText As String
            Dim CodiceTMP As String = ""
            Dim DescrizioneTMP As String = ""
            ' TryGetValue leaves Nothing for a missing key. The & "" in the calls below turns that
            ' into an empty string.
            PreFiltri.TryGetValue("CODICE", CodiceTMP)
            PreFiltri.TryGetValue("DESCRIZIONE", DescrizioneTMP)
            ' The first query is generated with the flag True. Its scalar result must equal 1
            ' before the row query, generated with False, is built and run.
            SqlText = Gen.GeneraSql(Utility.CryptData(NomeTabella), CampoCodice, AliasCod,
                                                     CampoDescrizione, AliasDesc, UsaFiltroStato, UsaFiltroDitta,
                                                     Utility.CryptData(Filtro), CodiceTMP & "", DescrizioneTMP & "", TotaleCampiFiltro, True, "", GroupBy, campoDitta, False)
            Dim Comando As New Odbc.OdbcCommand(SqlText, DBConn)
            If Comando.ExecuteScalar = 1 Then
                SqlText = Gen.GeneraSql(Utility.CryptData(NomeTabella), CampoCodice, AliasCod,
                                                         CampoDescrizione, AliasDesc, UsaFiltroStato, UsaFiltroDitta,
                                                         Utility.CryptData(Filtro), CodiceTMP & "", DescrizioneTMP & "", TotaleCampiFiltro, False, "", GroupBy, campoDitta, False)
                Comando = New Odbc.OdbcCommand(SqlText, DBConn)
                Dim Da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
                Dim Dt As DataTable = New DataTable
                Da.Fill(Dt)
                ' The row count is checked again, so a second query that returns more than one row
                ' yields Nothing.
                If Dt.Rows.Count = 1 Then
                    Return CStr(Dt.Rows(0).Item(If((AliasCod & "").Trim() <> "", (AliasCod & "").Trim(), CampoCodice)))
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same configuration resolution and auto-fill as PreRender, but returns the code
    ''' instead of storing it in Value. Returns "" when auto-fill does not apply, and Nothing when
    ''' no single row matches or on error.
    ''' </summary>
    Public Function PrecomputeValue() As String
        Dim DBConn As New Odbc.OdbcConnection
        Try
            DBConn.ConnectionString = ConnessioneDB
            DBConn.Open()
            Dim ObjConfAvanz As New ConfPopUpAvanz
            Dim TabellaAutoFill As String = Tabella

            If enAdvPopUp Then
                ObjConfAvanz = RecuperaCodicePopUpRicercaAvanzato(Tabella)
                If ObjConfAvanz.AutocompleteTabAvz AndAlso ObjConfAvanz.TabAvz <> "" Then
                    CodConfAvanz = ObjConfAvanz.Codice
                    TabellaAutoFill = ObjConfAvanz.TabAvz
                End If
            End If

            Dim CodiceAutodetected As String = ""
            If AutocompletamentoSingolo AndAlso (Valore & "").Trim() = "" Then
                CodiceAutodetected = Autofill(DBConn, TabellaAutoFill, Filtro)
            End If

            DBConn.Close()
            Return CodiceAutodetected
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Reads the description of one code from the configured alternate table or from the control's
    ''' table, using the same company, status, filter, grouping and ordering rules.
    ''' </summary>
    Private Function CaricaDescrizioneXValore(ByRef DBConn As Odbc.OdbcConnection,
                                              ByVal ObjConf As ConfPopUpAvanz,
                                              ByVal Valore As String) As String
        Dim Sql As String = ""
        Try
            Dim AliasDescrizione As String = ""
            ' A computed description gets an alias so the reader can find it by name. For example,
            ' "CONCAT(A,B)" becomes "SELECT CODICE,CONCAT(A,B) AS DESCR" and is read as DESCR.
            If CampoDescrizione.Contains("CONCAT") Then AliasDescrizione = "DESCR"
            Dim Descrizione As String = ""
            Dim CampoDescrizioneDb As String = If((AliasDescrizione & "").Trim() <> "", (AliasDescrizione & "").Trim(), CampoDescrizione)
            Sql = "SELECT " & CampoCodice
            ' When the description field equals the code field, only the code column is selected,
            ' and the reader reads the code under that same name.
            If (CampoDescrizione & "").Trim() <> "" AndAlso CampoDescrizione <> CampoCodice Then
                Sql &= "," & CampoDescrizione
                If (AliasDescrizione & "").Trim() <> "" Then Sql &= " AS " & (AliasDescrizione & "").Trim()
            End If

            If (ObjConf.Codice & "").Trim() <> "" AndAlso ObjConf.AutocompleteTabAvz AndAlso (ObjConf.TabAvz & "").Trim() <> "" Then
                Sql &= " FROM " & ObjConf.TabAvz
            Else
                Sql &= " FROM " & Tabella
            End If

            ' ODBC parameters are positional, so AddWithValue must follow the order of the "?"
            ' marks: the code first, then the company when the company filter is on.
            Sql &= " WHERE " & CampoCodice & "=?"
            If UsaFiltroDitta Then Sql &= " AND (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            If UsaFiltroStato Then Sql &= " AND (STATO='' OR STATO IS NULL)"
            If (Filtro & "").Trim() <> "" Then Sql &= " AND (" & Filtro & ")"
            If (RaggruppaPer & "").Trim() <> "" Then Sql &= " GROUP BY " & RaggruppaPer
            If (ordinaPer & "").Trim() <> "" Then Sql &= " ORDER BY " & ordinaPer
            Dim Comando As New Odbc.OdbcCommand(Sql, DBConn)
            Comando.Parameters.AddWithValue("@CODICE", Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.AsciiExtended) & "")
            If UsaFiltroDitta Then Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim RsTemp As Odbc.OdbcDataReader
            RsTemp = Comando.ExecuteReader
            ' Each row overwrites the result, so the last row wins. With
            ' LunghezzaMassimaDescrizione 10, "Bulloneria varia" is cut to "Bulloneria".
            Do While RsTemp.Read
                If LunghezzaMaxDescrizione > 0 AndAlso (RsTemp(CampoDescrizioneDb) & "").ToString.Trim.Length > LunghezzaMaxDescrizione Then
                    Descrizione = (RsTemp(CampoDescrizioneDb) & "").ToString.Trim.Substring(0, LunghezzaMaxDescrizione)
                Else
                    Descrizione = (RsTemp(CampoDescrizioneDb) & "").ToString.Trim
                End If
            Loop
            RsTemp.Close()
            Return Descrizione
        Catch ex As Exception
            ' The failing SQL text is logged before the exception itself.
            Utility.LogRecord(Login.ApplicazioneDelTab & "", Sql, TelnoVan.TelnoVan.LogLevel.Core, "PWNET")
            Utility.LogRecord(ex, "PWNET")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the configuration row whose TABRIF equals the table name, using its own connection on
    ''' the login database string.
    ''' </summary>
    Private Function RecuperaCodicePopUpRicercaAvanzato(ByVal Tab As String) As ConfPopUpAvanz
        Dim DBConn As New Odbc.OdbcConnection
        Try
            DBConn.ConnectionString = Login.DBString
            DBConn.Open()
            Dim ListaValori As New Collections.ArrayList
            Dim SqlCampoTipi As String = "SELECT * FROM an_popupricavz_conf WHERE TABRIF=?"
            Dim Comando As New Odbc.OdbcCommand(SqlCampoTipi, DBConn)
            Comando.Parameters.AddWithValue("@TABRIF", Tab & "")
            Dim Da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim Dt As DataTable = New DataTable
            Da.Fill(Dt)
            Dim cfg As New ConfPopUpAvanz
            ' If several rows match, the last one wins. If none match, the default instance is
            ' returned unchanged.
            For Each Riga As Object In Dt.Rows
                cfg = New ConfPopUpAvanz
                cfg.Codice = (Riga("CODICE") & "").Trim
                cfg.TabAvz = (Riga("TABAVZ") & "").Trim
                cfg.AltWin = (Riga("ALTWIN") & "").Trim
                cfg.LargWin = (Riga("LARGWIN") & "").Trim
                ' A blank AUTOCOMPLETETABAVZ means False. Any other text is converted with CBool.
                cfg.AutocompleteTabAvz = (Riga("AUTOCOMPLETETABAVZ") & "").Trim <> "" AndAlso CBool((Riga("AUTOCOMPLETETABAVZ") & "").Trim)
            Next
            DBConn.Close()
            Return cfg
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' On failure, an empty configuration is returned, so callers fall back to the
            ' control's own table and window sizes.
            Return New ConfPopUpAvanz
        Finally
            If DBConn.State <> ConnectionState.Closed Then
                DBConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Logs and returns "" when ParamName is blank. Otherwise it delegates to the shared overload,
    ''' using this control's ID and drop-mode setting.
    ''' </summary>
    Public Function GetRequest(ByVal ContainerID As String, ByVal ParamName As String) As String
        Try
            If (ParamName & "").Trim() = "" Then Throw New Exception("er_ParamName_Vuoto")
            Return GetRequest(ContainerID, Me.ID, ParamName, MostraDropModalitaIncludi)
        Catch ex As Exception
            Utility.LogRecord(ex, "PopUpRicerca")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a fragment meant for a single-quoted client string. Example: "Main", "Art", "art"
    ''' gives "&amp;art=' + encodeURIComponent($('Main_Art_Hidden').value) +'", and with
    ''' ShowDropMode it also appends "&amp;art_mode=" reading "Main_Art_Mode".
    ''' </summary>
    Public Shared Function GetRequest(ByVal ContainerID As String, ByVal ControllID As String, ByVal ParamName As String, Optional ByVal ShowDropMode As Boolean = False) As String
        Try
            If (ParamName & "").Trim() = "" Then Throw New Exception("er_ParamName_Vuoto")
            Dim str As String = "&" & (ParamName & "").Trim & "=' + " & GetValueRequest(ContainerID, ControllID) & " +'"
            If ShowDropMode Then
                str &= "&" & (ParamName & "_mode").Trim & "=' + " & GetModeValueRequest(ContainerID, ControllID) & " +'"
            End If
            Return str
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetValueRequest(ContainerID As String) As String
        Try
            Return GetValueRequest(ContainerID, Me.ID)
        Catch ex As Exception
            Utility.LogRecord(ex, "PopUpRicerca")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a client expression for the hidden value whose id is ContainerID_ControllID_Hidden.
    ''' This matches ClientID &amp; "_Hidden" when the control's ClientID is ContainerID_ControllID.
    ''' </summary>
    Public Shared Function GetValueRequest(ContainerID As String, ControllID As String) As String
        Try
            Return "encodeURIComponent($('" & ContainerID & "_" & ControllID & "_Hidden').value)"
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetModeValueRequest(ContainerID As String) As String
        Try
            Return GetModeValueRequest(ContainerID, Me.ID)
        Catch ex As Exception
            Utility.LogRecord(ex, "PopUpRicerca")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads the include/exclude drop-down, whose option values are "0" or "1", using the same id
    ''' pattern as GetValueRequest.
    ''' </summary>
    Public Shared Function GetModeValueRequest(ContainerID As String, ControllID As String) As String
        Try
            Return "encodeURIComponent($('" & ContainerID & "_" & ControllID & "_Mode').value)"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function CheckUsaAlias(ByVal Campo As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
