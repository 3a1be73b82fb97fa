' Renders the additional parameters configured for a document type as an ASP.NET table of
' label/value cell pairs, which it adds to a cell the caller supplies. Two convenience overloads
' supply a database connection and forward to the full overload. The full overload reads the
' parameter configuration, the captions for the language and, for an existing document, its stored
' values. A first pass decides which parameters are visible and appends one query-string fragment
' per visible parameter to the ByRef UrlControlli. A second pass builds the controls, so each AJAX
' change handler it emits embeds the complete URL. Each control takes its value from the request
' field pa_<Campo>_<Ordine> first, then from the document's stored row.
Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' UI element built from a login and a container ID through the base class; the inherited
''' ContainerID prefixes every client-side element ID that the generated script looks up.
''' </summary>
Public Class DatiAggiuntiviDocumenti
    Inherits UIElement

    Public Sub New(ByVal _Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal _ContainerID As String)
        MyBase.New(_Login, _ContainerID)

    End Sub

    ''' <summary>
    ''' Opens its own ODBC connection on Login.DBAziendaString and runs the full overload with no
    ''' transaction. Any failure, including one while opening, is logged with the current user and
    ''' swallowed, so the caller gets neither a table nor an exception.
    ''' </summary>
    Public Sub GeneraHTMLDatiAggDoc(ByRef cellOrig As TableCell, ByVal ChiaveDoc As Integer, ByVal TipoDoc As String, _
                                            ByVal Lingua As String, ByRef UrlControlli As String, _
                                            ByVal Application As HttpApplicationState, ByVal Request As HttpRequest, ByVal Container As String, _
                                            ByVal ContainerPopUp1 As String, ByVal ContainerPopUp2 As String, ByRef cellW_Label As Decimal, _
                                            Optional ByVal TableClass As String = "WhiteTable", Optional ByVal ParametriPerRiga As Integer = 2, _
                                            Optional ByVal UrlBase As String = "", Optional ByVal WindowId As String = "", _
                                            Optional ByVal DeActivateJS As String = "", Optional ByVal DisableControls As Boolean = False)

        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            GeneraHTMLDatiAggDoc(DBData, Nothing, cellOrig, ChiaveDoc, TipoDoc, Lingua, UrlControlli, Application, Request, Container, _
                                 ContainerPopUp1, ContainerPopUp2, cellW_Label, TableClass, ParametriPerRiga, UrlBase, WindowId, DeActivateJS, DisableControls)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the normal Close; after a successful
            ' run the state is already Closed and this does nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Uses a connection the caller has already opened and still owns; it is neither opened nor
    ''' closed here. It forwards with no transaction, and because the full overload catches its own
    ''' errors, this Catch only logs what escapes the call itself.
    ''' </summary>
    Public Sub GeneraHTMLDatiAggDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef cellOrig As TableCell, ByVal ChiaveDoc As Integer, ByVal TipoDoc As String, _
                                            ByVal Lingua As String, ByRef UrlControlli As String, _
                                            ByVal Application As HttpApplicationState, ByVal Request As HttpRequest, ByVal Container As String, _
                                            ByVal ContainerPopUp1 As String, ByVal ContainerPopUp2 As String, ByRef cellW_Label As Decimal, _
                                            Optional ByVal TableClass As String = "WhiteTable", Optional ByVal ParametriPerRiga As Integer = 2, _
                                            Optional ByVal UrlBase As String = "", Optional ByVal WindowId As String = "", _
                                            Optional ByVal DeActivateJS As String = "", Optional ByVal DisableControls As Boolean = False)

        Try

            GeneraHTMLDatiAggDoc(DBData, Nothing, cellOrig, ChiaveDoc, TipoDoc, Lingua, UrlControlli, Application, Request, Container, _
                                 ContainerPopUp1, ContainerPopUp2, cellW_Label, TableClass, ParametriPerRiga, UrlBase, WindowId, DeActivateJS, DisableControls)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Full implementation. Three results go back through ByRef: cellOrig receives the table,
    ''' UrlControlli accumulates the AJAX query string and cellW_Label returns the label width
    ''' percentage. When the document type has no parameter configuration it returns without
    ''' touching cellOrig or cellW_Label. Any exception is logged and swallowed, so a failure midway
    ''' leaves cellOrig without the table.
    ''' </summary>
    Public Sub GeneraHTMLDatiAggDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByRef cellOrig As TableCell, ByVal ChiaveDoc As Integer, ByVal TipoDoc As String, _
                                           ByVal Lingua As String, ByRef UrlControlli As String, _
                                           ByVal Application As HttpApplicationState, ByVal Request As HttpRequest, ByVal Container As String, _
                                           ByVal ContainerPopUp1 As String, ByVal ContainerPopUp2 As String, ByRef cellW_Label As Decimal, _
                                           Optional ByVal TableClass As String = "WhiteTable", Optional ByVal ParametriPerRiga As Integer = 2, _
                                           Optional ByVal UrlBase As String = "", Optional ByVal WindowId As String = "", _
                                           Optional ByVal DeActivateJS As String = "", Optional ByVal DisableControls As Boolean = False)
        Try
            ' A zero or negative column count would divide by zero in the width calculation and
            ' break the modulo row logic, so it falls back to two parameters per row.
            If ParametriPerRiga <= 0 Then ParametriPerRiga = 2

            Dim _ModuloDoc As New PWKernel.FunzioniDocumentale(Login)

            Dim _DatiDocumento As DataTable = Nothing
            ' Only an existing document (key above zero) has stored values; for a new one
            ' _DatiDocumento stays Nothing. Every later read of it tests ChiaveDoc > 0 first, so
            ' the short-circuit AndAlso never touches the missing table.
            If ChiaveDoc > 0 Then
                _DatiDocumento = _ModuloDoc.RecuperaDBTableFiltriRicercaDocumento(DBData, DBDataTran, ChiaveDoc)
                If _DatiDocumento Is Nothing Then Throw New Exception("er_RecuperaDBTableFiltriRicercaDocumento_" & ChiaveDoc)
            End If

            ' Maps a field name, or <Campo>_<value> for list entries, to its caption in the
            ' requested language; a Nothing result aborts the whole render through the Catch.
            Dim HashDescrizioniPAgg As Hashtable = _ModuloDoc.RecuperaListaDescrizioniParametriAgg(DBData, DBDataTran, TipoDoc, Lingua)
            If HashDescrizioniPAgg Is Nothing Then Throw New Exception("er_RecuperaListaDescrizioniParametriAgg" & "_" & TipoDoc & "_" & Lingua)

            ' Cache of the configurations that other parameters depend on, keyed by the trimmed
            ' dependency field name. Besides saving repeated RecuperaConfPAggDoc lookups, its keys
            ' mark which fields must trigger an AJAX refresh when changed, so the first pass must
            ' fill it before any control is built.
            Dim HashOtherCPAgg_All As New Hashtable

            Dim ListaConfPAggDoc As ArrayList = _ModuloDoc.RecuperaListaConfPAggDoc(DBData, DBDataTran, TipoDoc, False)
            If ListaConfPAggDoc Is Nothing Then Throw New Exception("er_RecuperaListaConfPAggDoc" & "_" & TipoDoc)

            ' An empty configuration list ends the render with nothing appended to cellOrig and
            ' UrlControlli unchanged.
            If ListaConfPAggDoc.Count = 0 Then Exit Sub

            Dim _Table As New Table
            _Table.Width = Unit.Percentage(100)
            _Table.CssClass = TableClass
            _Table.CellPadding = 0
            _Table.CellSpacing = 0

            Dim _TableRow As TableRow = Nothing
            Dim _TableCell As TableCell = Nothing

            ' Number of parameter slots already used in the current table row.
            Dim cont As Integer = 0
            Dim _DropDownList As DropDownList = Nothing
            Dim _ListItem As ListItem = Nothing
            Dim _CKPAgg As CheckBox = Nothing
            Dim _TextBoxPAgg As TextBox = Nothing
            Dim _SelezionaData As SelezionaData.SelezionaData = Nothing
            Dim _PopupRicerca As PopUpRicerca.PopupRicerca = Nothing

            ' Only receives Boolean.TryParse output; the parsed result is discarded and the text
            ' is parsed again where the value is needed.
            Dim boolParam As Boolean = False
            Dim DBStringPar As String = ""

            Dim _ParamAggDoc As New PWKernel.FunzioniDocumentale.ConfigPAggDoc
            Dim _DipParamAggDoc As New PWKernel.FunzioniDocumentale.ConfigPAggDoc

            Dim DataDipAgg As String = ""

            Dim AddParam As Boolean = True

            ' First pass: it only builds the AJAX query string. It must finish before the second
            ' pass, because each change handler there concatenates UrlControlli as a whole and so
            ' reads the inputs of all visible parameters, including ones rendered later in the
            ' table.
            For Each _ParamAggDoc In ListaConfPAggDoc

                AddParam = True

                ' A parameter with a dependency is shown only when the field it depends on already
                ' has a value, either posted as pa_<Campo>_<Ordine> or stored in the document row.
                ' The Then branches below are deliberately empty: a matching condition keeps
                ' AddParam True, and only the Else hides the parameter.
                If (_ParamAggDoc.DipendenzaCampo & "").Trim <> "" Then
                    If HashOtherCPAgg_All.ContainsKey((_ParamAggDoc.DipendenzaCampo & "").Trim) Then
                        _DipParamAggDoc = HashOtherCPAgg_All((_ParamAggDoc.DipendenzaCampo & "").Trim)
                    Else
                        ' Fetched once per dependency name; an empty Campo in the result means the
                        ' referenced field has no configuration, and the render aborts.
                        _DipParamAggDoc = _ModuloDoc.RecuperaConfPAggDoc(DBData, DBDataTran, _ParamAggDoc.TipoDoc, _ParamAggDoc.DipendenzaCampo)
                        If (_DipParamAggDoc.Campo & "").Trim = "" Then Throw New Exception("er_RecuperaConfPAggDoc_" & _ParamAggDoc.TipoDoc & "_" & _ParamAggDoc.DipendenzaCampo)
                        HashOtherCPAgg_All.Add((_ParamAggDoc.DipendenzaCampo & "").Trim, _DipParamAggDoc)
                    End If

                    Select Case _DipParamAggDoc.TipologiaCampo

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean

                            ' A boolean dependency counts as set only when the posted text parses
                            ' as True or False; a stored value only has to be non-empty.
                            If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") AndAlso _
                                (Boolean.TryParse((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim, boolParam)) Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                            Else
                                AddParam = False
                            End If

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoData

                            ' A date dependency needs a posted value that Utility.IsDate accepts,
                            ' or a non-empty stored value that also passes Utility.IsDate.
                            If (Utility.IsDate((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim)) Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                    _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" AndAlso _
                                    (Utility.IsDate(_DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo))) Then
                            Else
                                AddParam = False
                            End If

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoIntero, TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale, _
                        TelnoVan.TelnoVan.TipologiaCampo.CampoList, TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey, _
                        TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga

                            ' For every other type, any non-blank posted text or any non-empty
                            ' stored value is enough.
                            If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                            Else
                                AddParam = False
                            End If

                    End Select
                End If

                ' Each fragment is meant to sit inside a single-quoted JavaScript string: the
                ' leading quote closes the literal, the client value is joined with +, and the
                ' trailing quote reopens the literal. For a text field NOTE with Ordine 3 the
                ' fragment is &pa_NOTE_3='+
                ' encodeURIComponent($('<ContainerID>_pa_TB_NOTE_3').value)+'. The browser
                ' therefore sends the current text under the same pa_ name that the server reads
                ' back.
                If AddParam Then
                    'Aggiorna Url per Chiamata AJAX
                    Select Case _ParamAggDoc.TipologiaCampo

                        ' A checkbox sends its checked state as true or false, text that
                        ' Boolean.TryParse accepts regardless of case on the next request.
                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean
                            UrlControlli &= "&pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "='" & _
                            "+ encodeURIComponent($('" & ContainerID & "_pa_CK_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "').checked)+'"
                        ' Date and popup controls supply their own client expression through their
                        ' GetValueRequest helpers, so no encodeURIComponent is added for them
                        ' here.
                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoData
                            UrlControlli &= "&pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "=" & _
                               "'+ " & SelezionaData.SelezionaData.GetValueRequest(ContainerID, "pa_SD_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & " +'"
                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoIntero, TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale, TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga
                            UrlControlli &= "&pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "='" & _
                            "+ encodeURIComponent($('" & ContainerID & "_pa_TB_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "').value)+'"

                        ' The pa_PR_ name must match the ID given to the popup control in the
                        ' second pass, or the client expression reads the wrong element.
                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey
                            UrlControlli &= "&pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "=" & _
                                "'+ " & PopUpRicerca.PopupRicerca.GetValueRequest(ContainerID, "pa_PR_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "+'"

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoList
                            UrlControlli &= "&pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "='" & _
                            "+ encodeURIComponent($('" & ContainerID & "_pa_DD_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine & "').value)+'"

                    End Select
                End If

            Next

            '' Width celle
            Dim W100ParaAggDoc As Decimal = 100 / ParametriPerRiga
            ' Each parameter gets an equal share of the width, split 35% label and 65% value. With
            ' two per row, 100 / 2 = 50 gives a label of 17.5% and a value of 32.5%; with three,
            ' about 33.33 gives roughly 11.67% and 21.67%.
            cellW_Label = CDec(CDbl(W100ParaAggDoc) * 0.35)
            Dim cellW_Value As Decimal = W100ParaAggDoc - cellW_Label

            ' Second pass: it lays out the visible parameters in rows of ParametriPerRiga
            ' label/value pairs. A parameter that turns out hidden is skipped before cont is
            ' incremented, so it leaves no gap in the grid.
            For Each _ParamAggDoc In ListaConfPAggDoc

                AddParam = True

                ' A full row, or the first parameter when no row exists yet, starts a new row. The
                ' previous row is added to the table only at this point, which is why the last row
                ' has to be added after the loop.
                If cont Mod ParametriPerRiga = 0 Then
                    If _TableRow IsNot Nothing Then
                        _Table.Rows.Add(_TableRow)
                    End If
                    _TableRow = New TableRow
                    cont = 0
                End If

                ' A multiline text area always starts its own row. When the current row is partly
                ' filled, one blank cell spanning the unused label/value columns closes it; with
                ' two per row and cont = 1 the filler spans 2 * (2 - 1) = 2 columns. This break
                ' happens before the visibility check below.
                If _ParamAggDoc.TipologiaCampo = TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga AndAlso cont > 0 Then
                    _TableCell = New TableCell
                    _TableCell.ColumnSpan = (2 * (ParametriPerRiga - cont))
                    _TableCell.Text = "&nbsp;"
                    _TableRow.Cells.Add(_TableCell)
                    _Table.Rows.Add(_TableRow)
                    _TableRow = New TableRow
                    cont = 0
                End If

                ' Same visibility rule as the first pass, so a parameter gets a control exactly
                ' when its fragment was added to UrlControlli.
                If (_ParamAggDoc.DipendenzaCampo & "").Trim <> "" Then
                    If HashOtherCPAgg_All.ContainsKey((_ParamAggDoc.DipendenzaCampo & "").Trim) Then
                        _DipParamAggDoc = HashOtherCPAgg_All((_ParamAggDoc.DipendenzaCampo & "").Trim)
                    Else
                        _DipParamAggDoc = _ModuloDoc.RecuperaConfPAggDoc(DBData, DBDataTran, _ParamAggDoc.TipoDoc, _ParamAggDoc.DipendenzaCampo)
                        If (_DipParamAggDoc.Campo & "").Trim = "" Then Throw New Exception("er_RecuperaConfPAggDoc_" & _ParamAggDoc.TipoDoc & "_" & _ParamAggDoc.DipendenzaCampo)
                        HashOtherCPAgg_All.Add((_ParamAggDoc.DipendenzaCampo & "").Trim, _DipParamAggDoc)
                    End If

                    Select Case _DipParamAggDoc.TipologiaCampo

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean

                            If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") AndAlso _
                                (Boolean.TryParse((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim, boolParam)) Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                            Else
                                AddParam = False
                            End If

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoData

                            If (Utility.IsDate((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim)) Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                    _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" AndAlso _
                                    (Utility.IsDate(_DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo))) Then
                            Else
                                AddParam = False
                            End If

                        Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoIntero, TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale, _
                        TelnoVan.TelnoVan.TipologiaCampo.CampoList, TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca, _
                        TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga, TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey

                            If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") Then
                            ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                            Else
                                AddParam = False
                            End If

                    End Select
                End If

                If Not AddParam Then Continue For

                ' Label cell. It shows the caption in the requested language, or the raw field
                ' name when there is none, and repeats that text as the tooltip so a label
                ' shortened by the textTruncate style can still be read.
                _TableCell = New TableCell
                _TableCell.Width = Unit.Percentage(cellW_Label)
                _TableCell.CssClass = "BlueCell textTruncate"

                If _ParamAggDoc.TipologiaCampo = TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga Then
                    _TableCell.VerticalAlign = VerticalAlign.Top
                End If

                If HashDescrizioniPAgg.ContainsKey(_ParamAggDoc.Campo) Then
                    _TableCell.Text = HashDescrizioniPAgg(_ParamAggDoc.Campo)
                Else
                    _TableCell.Text = _ParamAggDoc.Campo
                End If
                _TableCell.ToolTip = _TableCell.Text

                _TableRow.Cells.Add(_TableCell)

                ' Value cell; its content depends on the field type, and a type not listed below
                ' leaves it empty while still taking a slot.
                _TableCell = New TableCell
                _TableCell.Width = Unit.Percentage(cellW_Value)

                Select Case _ParamAggDoc.TipologiaCampo

                    Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean

                        _CKPAgg = New CheckBox
                        _CKPAgg.ID = "pa_CK_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine

                        ' The posted value wins over the stored one, and with neither the box
                        ' stays unchecked. The stored value is assigned straight to Checked
                        ' through Visual Basic's implicit conversion of the column value.
                        If ((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim <> "") AndAlso _
                            (Boolean.TryParse((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim, boolParam)) Then
                            _CKPAgg.Checked = Boolean.Parse((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim)
                        ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                            _DatiDocumento.Columns.Contains(_ParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "" <> "" Then
                            _CKPAgg.Checked = _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo)
                        End If

                        ' Only a field that another parameter depends on gets a change handler.
                        ' The handler runs DeActivateJS and then posts the first-pass URL, with
                        ' the current values of all visible inputs, to Container. WindowId is
                        ' added as a fourth argument when present, and without UrlBase no handler
                        ' is attached.
                        If HashOtherCPAgg_All.ContainsKey(_ParamAggDoc.Campo) Then
                            If ((UrlBase & "").Trim <> "") Then
                                _CKPAgg.Attributes.Add("onchange", DeActivateJS & "AjaxExecute('" & UrlBase & UrlControlli & "', '" & Container & "', 'POST'" & If((WindowId & "").Trim <> "", ",'" & WindowId & "'", "") & ");")
                            End If
                        End If

                        ' Controls are always built and only disabled on request, so their values
                        ' still display when editing is turned off.
                        _CKPAgg.Enabled = Not DisableControls
                        _TableCell.Controls.Add(_CKPAgg)


                    Case TelnoVan.TelnoVan.TipologiaCampo.CampoData

                        ' The picker's ID matches the pa_SD_ name used for its GetValueRequest
                        ' fragment; ContainerID_ContainerPopUp1 is passed as its popup container.
                        _SelezionaData = New SelezionaData.SelezionaData(Login, "pa_SD_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine, ContainerID & "_" & ContainerPopUp1, False)

                        ' A posted date is used only if Utility.IsDate accepts it; a stored value
                        ' must also pass Utility.IsDate before Parse is called, otherwise the
                        ' picker starts empty.
                        If (Utility.IsDate((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim)) Then
                            _SelezionaData.Parse((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim)
                        ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                _DatiDocumento.Columns.Contains(_ParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "" <> "" AndAlso _
                                (Utility.IsDate(_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo))) Then
                            _SelezionaData.Parse(_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo))
                        End If

                        ' Mandatory fields are highlighted; text, integer and decimal inputs show
                        ' the same state through their Red CSS classes.
                        _SelezionaData.HighLight = _ParamAggDoc.Obbligatorio

                        If HashOtherCPAgg_All.ContainsKey(_ParamAggDoc.Campo) Then
                            If ((UrlBase & "").Trim <> "") Then
                                _SelezionaData.OnChange = DeActivateJS & "AjaxExecute('" & UrlBase & UrlControlli & "', '" & Container & "', 'POST'" & If((WindowId & "").Trim <> "", ",'" & WindowId & "'", "") & ");"
                            End If
                        End If

                        _SelezionaData.Enable = Not DisableControls
                        _TableCell.Controls.Add(_SelezionaData)

                    Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoIntero, TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale, TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga

                        ' One TextBox serves string, integer, decimal and multiline fields; its
                        ' pa_TB_ ID prefix must stay in step with the first-pass fragment.
                        _TextBoxPAgg = New TextBox()
                        _TextBoxPAgg.ID = "pa_TB_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine
                        _TextBoxPAgg.Width = Unit.Percentage(90)

                        Select Case _ParamAggDoc.TipologiaCampo

                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga
                                _TextBoxPAgg.CssClass = If(_ParamAggDoc.Obbligatorio, "InputRed", "InputWhite")

                                Dim lung As Integer = 0
                                ' Lunghezza is configured text; MaxLength is applied only when it
                                ' parses to a positive integer, and otherwise the length is
                                ' unlimited.
                                If (_ParamAggDoc.Lunghezza & "").Trim <> "" AndAlso Integer.TryParse((_ParamAggDoc.Lunghezza & "").Trim, lung) AndAlso lung > 0 Then
                                    _TextBoxPAgg.MaxLength = lung
                                End If

                                ' The value cell spans all remaining columns: with two per row, 2
                                ' * 2 - 1 = 3 columns plus the label fill a row of four. Setting
                                ' cont to ParametriPerRiga - 1 lets the increment after the Select
                                ' bring it to ParametriPerRiga, so the next parameter starts a new
                                ' row.
                                If _ParamAggDoc.TipologiaCampo = TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga Then
                                    _TableCell.ColumnSpan = (ParametriPerRiga * 2 - 1)
                                    _TextBoxPAgg.Width = Unit.Percentage(100)
                                    _TextBoxPAgg.TextMode = TextBoxMode.MultiLine
                                    _TextBoxPAgg.Rows = 2
                                    cont = ParametriPerRiga - 1
                                End If

                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoIntero

                                _TextBoxPAgg.CssClass = If(_ParamAggDoc.Obbligatorio, "InputRedRight", "InputWhiteRight")
                                ' Integer fields are checked on every key press. When Condizioni
                                ' is set, it is passed through Utility.ValidateString and used for
                                ' a second check on blur.
                                _TextBoxPAgg.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                                If (_ParamAggDoc.Condizioni & "").Trim <> "" Then
                                    _TextBoxPAgg.Attributes.Add("onblur", "CheckTextBoxValue(this,'" & Utility.ValidateString((_ParamAggDoc.Condizioni & "").Trim, TelnoVan.TelnoVan.MatchType.DigitSenzaZeroNonObbl_2) & "');")
                                End If

                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale

                                _TextBoxPAgg.CssClass = If(_ParamAggDoc.Obbligatorio, "InputRedRight", "InputWhiteRight")
                                _TextBoxPAgg.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean
                                '' CASO ERRORE

                        End Select

                        ' Posted text wins, then the stored value. Stored multiline text goes
                        ' through Utility.ValidateString with MatchType.ANY before display; other
                        ' types show the stored value trimmed.
                        If ((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim <> "") Then
                            _TextBoxPAgg.Text = (Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim
                        ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                            _DatiDocumento.Columns.Contains(_ParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "" <> "" Then
                            If _ParamAggDoc.TipologiaCampo = TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga Then
                                _TextBoxPAgg.Text = Utility.ValidateString((_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "").Trim, TelnoVan.TelnoVan.MatchType.ANY)
                            Else
                                _TextBoxPAgg.Text = (_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "").Trim
                            End If
                        End If

                        If HashOtherCPAgg_All.ContainsKey(_ParamAggDoc.Campo) Then
                            If ((UrlBase & "").Trim <> "") Then
                                _TextBoxPAgg.Attributes.Add("onchange", DeActivateJS & "AjaxExecute('" & UrlBase & UrlControlli & "', '" & Container & "', 'POST'" & If((WindowId & "").Trim <> "", ",'" & WindowId & "'", "") & ");")
                            End If
                        End If

                        _TextBoxPAgg.Enabled = Not DisableControls
                        _TableCell.Controls.Add(_TextBoxPAgg)

                    Case TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey

                        ' DBRif chooses which connection string the popup searches; any other
                        ' value leaves DBStringPar empty.
                        DBStringPar = ""
                        Select Case _ParamAggDoc.DBRif
                            Case "PWDB"
                                DBStringPar = Login.DBString
                            Case "PWDBFACTORY"
                                DBStringPar = Login.DBAziendaString
                            Case "PWGLOBAL"
                                DBStringPar = Login.DBGlobalString
                        End Select

                        ' The popup's ID matches the pa_PR_ name of its GetValueRequest fragment.
                        ' It is given two containers, ContainerID_ContainerPopUp1 and
                        ' ContainerID_ContainerPopUp2.
                        _PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "pa_PR_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine, _ParamAggDoc.TabRif, ContainerID & "_" & ContainerPopUp1, DBStringPar, Application, _
                                                                      ContainerID & "_" & ContainerPopUp2, False, Nothing)
                        _PopupRicerca.Width = Unit.Percentage(90)

                        ' The code and description field names are overridden only when
                        ' configured.
                        If (_ParamAggDoc.CodRif & "").Trim <> "" Then _PopupRicerca.CodeField = (_ParamAggDoc.CodRif & "").Trim
                        If (_ParamAggDoc.DescRif & "").Trim <> "" Then _PopupRicerca.DescriptionField = (_ParamAggDoc.DescRif & "").Trim
                        _PopupRicerca.FiltraDitta = _ParamAggDoc.FiltraDitta
                        _PopupRicerca.FiltraStato = _ParamAggDoc.FiltraStato
                        ' Condizioni becomes the popup filter; any %VALOREDIP% placeholder in it
                        ' is replaced below with the value of the field this parameter depends on.
                        _PopupRicerca.Filter = (_ParamAggDoc.Condizioni & "").Trim
                        ' The dependency is resolved again here to obtain its value, with one more
                        ' fallback than the visibility check: posted value, then stored value,
                        ' then the dependency's ValorDefault.
                        If (_ParamAggDoc.DipendenzaCampo & "").Trim <> "" Then

                            If HashOtherCPAgg_All.ContainsKey((_ParamAggDoc.DipendenzaCampo & "").Trim) Then
                                _DipParamAggDoc = HashOtherCPAgg_All((_ParamAggDoc.DipendenzaCampo & "").Trim)
                            Else
                                _DipParamAggDoc = _ModuloDoc.RecuperaConfPAggDoc(DBData, DBDataTran, _ParamAggDoc.TipoDoc, _ParamAggDoc.DipendenzaCampo)
                                If (_DipParamAggDoc.Campo & "").Trim = "" Then Throw New Exception("er_RecuperaConfPAggDoc_" & _ParamAggDoc.TipoDoc & "_" & _ParamAggDoc.DipendenzaCampo)
                                HashOtherCPAgg_All.Add((_ParamAggDoc.DipendenzaCampo & "").Trim, _DipParamAggDoc)
                            End If

                            Select Case _DipParamAggDoc.TipologiaCampo

                                Case TelnoVan.TelnoVan.TipologiaCampo.CampoBoolean

                                    If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") AndAlso _
                                        (Boolean.TryParse((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim, boolParam)) Then
                                        DataDipAgg = Boolean.Parse((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim)
                                    ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                        _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                                        DataDipAgg = _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo)
                                    Else
                                        If (_DipParamAggDoc.ValorDefault & "").Trim <> "" AndAlso Boolean.TryParse((_DipParamAggDoc.ValorDefault & "").Trim, boolParam) Then
                                            DataDipAgg = Boolean.Parse((_DipParamAggDoc.ValorDefault & "").Trim)
                                        End If
                                    End If
                                    ' DataDipAgg holds the dependency's True/False text here. It
                                    ' is parsed again and turned into an integer by
                                    ' Utility.Convert_BooleanToInt before being substituted.
                                    _PopupRicerca.Filter = _PopupRicerca.Filter.Replace("%VALOREDIP%", Utility.Convert_BooleanToInt(Boolean.Parse(DataDipAgg)))

                                Case TelnoVan.TelnoVan.TipologiaCampo.CampoData
                                    If (Utility.IsDate((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim)) Then
                                        DataDipAgg = (Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim
                                    ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                            _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" AndAlso _
                                            (Utility.IsDate(_DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo))) Then
                                        DataDipAgg = _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo)
                                    ElseIf Utility.IsDate((_DipParamAggDoc.ValorDefault & "").Trim) Then
                                        DataDipAgg = (_DipParamAggDoc.ValorDefault & "").Trim
                                    End If
                                    ' A date dependency is substituted as the posted or default
                                    ' text, or as the stored value converted to a string.
                                    _PopupRicerca.Filter = _PopupRicerca.Filter.Replace("%VALOREDIP%", DataDipAgg)

                                Case TelnoVan.TelnoVan.TipologiaCampo.CampoStringa, TelnoVan.TelnoVan.TipologiaCampo.CampoIntero, TelnoVan.TelnoVan.TipologiaCampo.CampoDecimale, _
                                TelnoVan.TelnoVan.TipologiaCampo.CampoList, TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey, _
                                TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca, TelnoVan.TelnoVan.TipologiaCampo.CampoTextAreaMultiriga
                                    If ((Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim <> "") Then
                                        DataDipAgg = (Request("pa_" & _DipParamAggDoc.Campo & "_" & _DipParamAggDoc.Ordine) & "").Trim
                                    ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                                        _DatiDocumento.Columns.Contains(_DipParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "" <> "" Then
                                        DataDipAgg = (_DatiDocumento.Rows(0).Item(_DipParamAggDoc.Campo) & "").Trim
                                    ElseIf (_DipParamAggDoc.ValorDefault & "").Trim <> "" Then
                                        DataDipAgg = (_DipParamAggDoc.ValorDefault & "").Trim
                                    End If
                                    ' Single quotes are doubled before substitution, so it's
                                    ' becomes it''s and stays inside a quoted literal in the
                                    ' filter.
                                    _PopupRicerca.Filter = _PopupRicerca.Filter.Replace("%VALOREDIP%", (DataDipAgg & "").Replace("'", "''"))

                            End Select
                        End If

                        ' The popup and primary-key types select one value, while the multi-popup
                        ' type allows several.
                        Select Case _ParamAggDoc.TipologiaCampo
                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoPopUpRicerca
                                _PopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Single
                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoMultiPopUpRicerca
                                _PopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
                            Case TelnoVan.TelnoVan.TipologiaCampo.CampoPkBindinkey
                                _PopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Single
                        End Select

                        ' Posted value first, then the stored value, as for the other controls;
                        ' with neither, the popup starts empty.
                        If ((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim <> "") Then
                            _PopupRicerca.Value = (Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim
                        ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                            _DatiDocumento.Columns.Contains(_ParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "" <> "" Then
                            _PopupRicerca.Value = (_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "").Trim
                        End If

                        _PopupRicerca.HighLight = _ParamAggDoc.Obbligatorio

                        If HashOtherCPAgg_All.ContainsKey(_ParamAggDoc.Campo) Then
                            If ((UrlBase & "").Trim <> "") Then
                                _PopupRicerca.OnChangeValue = DeActivateJS & "AjaxExecute('" & UrlBase & UrlControlli & "', '" & Container & "', 'POST'" & If((WindowId & "").Trim <> "", ",'" & WindowId & "'", "") & ");"
                            End If
                        End If

                        _PopupRicerca.Enable = Not DisableControls
                        _TableCell.Controls.Add(_PopupRicerca)


                    ' Drop-down list for a fixed set of values; its pa_DD_ ID must match the
                    ' first-pass fragment.
                    Case TelnoVan.TelnoVan.TipologiaCampo.CampoList

                        _DropDownList = New DropDownList
                        _DropDownList.ID = "pa_DD_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine
                        _DropDownList.CssClass = If(_ParamAggDoc.Obbligatorio, "InputRed", "InputWhite")
                        _DropDownList.Width = Unit.Percentage(90)

                        ' Optional lists start with a blank entry. Mandatory lists have none, so
                        ' the browser shows the first configured value as selected.
                        If _ParamAggDoc.Obbligatorio = False Then
                            _ListItem = New ListItem("", "")
                            _DropDownList.Items.Add(_ListItem)
                        End If

                        ' ListaValori is comma separated. Item values are trimmed, the lookup key is not. Item text
                        ' is looked up under "<Campo>_<Elemento>" and falls back to the raw value.
                        ' An empty list yields one item with an empty value.
                        For Each Elemento As String In _ParamAggDoc.ListaValori.Split(",")
                            _ListItem = New ListItem
                            _ListItem.Text = If(HashDescrizioniPAgg.Contains(_ParamAggDoc.Campo & "_" & Elemento), HashDescrizioniPAgg(_ParamAggDoc.Campo & "_" & Elemento), Elemento)
                            _ListItem.Value = Elemento.Trim
                            _DropDownList.Items.Add(_ListItem)
                        Next

                        ' The posted or stored value must equal one of the trimmed item values;
                        ' ASP.NET rejects any other value for SelectedValue, and that exception
                        ' aborts the whole render through the Catch.
                        If ((Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim <> "") Then
                            _DropDownList.SelectedValue = (Request("pa_" & _ParamAggDoc.Campo & "_" & _ParamAggDoc.Ordine) & "").Trim
                        ElseIf ChiaveDoc > 0 AndAlso _DatiDocumento.Rows IsNot Nothing AndAlso _DatiDocumento.Rows.Count > 0 AndAlso _
                            _DatiDocumento.Columns.Contains(_ParamAggDoc.Campo) AndAlso _DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "" <> "" Then
                            _DropDownList.SelectedValue = (_DatiDocumento.Rows(0).Item(_ParamAggDoc.Campo) & "").Trim
                        End If

                        If HashOtherCPAgg_All.ContainsKey(_ParamAggDoc.Campo) Then
                            If ((UrlBase & "").Trim <> "") Then
                                _DropDownList.Attributes.Add("onchange", DeActivateJS & "AjaxExecute('" & UrlBase & UrlControlli & "', '" & Container & "', 'POST'" & If((WindowId & "").Trim <> "", ",'" & WindowId & "'", "") & ");")
                            End If
                        End If

                        _DropDownList.Enabled = Not DisableControls
                        _TableCell.Controls.Add(_DropDownList)

                End Select

                ' The value cell closes the slot, and cont now counts this parameter.
                _TableRow.Cells.Add(_TableCell)
                cont += 1

            Next


            ' Pads a partly filled last row with blank label/value pairs so its columns line up;
            ' with three per row and cont = 1, j runs from 1 to 2 and adds two pairs. A full row
            ' (cont = ParametriPerRiga) gets no padding, and a row left at cont 0 is never added.
            If cont > 0 AndAlso _TableRow IsNot Nothing Then
                For j As Integer = cont To ParametriPerRiga - 1
                    _TableCell = New TableCell
                    _TableCell.Width = Unit.Percentage(cellW_Label)
                    _TableCell.Text += "&nbsp;"
                    _TableRow.Cells.Add(_TableCell)
                    _TableCell = New TableCell
                    _TableCell.Width = Unit.Percentage(cellW_Value)
                    _TableCell.Text += "&nbsp;"
                    _TableRow.Cells.Add(_TableCell)
                Next

                _Table.Rows.Add(_TableRow)
            End If

            ' The table is added even when every parameter was hidden; in that case it has no
            ' rows.
            cellOrig.Controls.Add(_Table)

        Catch ex As Exception
            ' Errors from any step, including a lookup that returned Nothing, are logged with the
            ' current user and not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
