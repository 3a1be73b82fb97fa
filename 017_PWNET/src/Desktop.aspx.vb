' Builds a dashboard desktop for the selected tab. It writes the tab strip, reads the grid size
' and the placed widgets and applications over ODBC, and renders them as an HTML table of tiles.
' All the work happens in CreazioneDesktopTab, which uses one connection opened at its start and
' closed in its Finally block. Two column-by-row arrays carry the state: InfoCella entries say
' what occupies each cell, and Booleans mark the cells highlighted for a placement in progress. In
' "modifica" mode, free cells become click targets and placed items get a delete button, each
' posting back through AjaxExecute with the control's state as query parameters; otherwise widgets
' load their content by script and applications show as launch icons.
Imports System.Web.UI
Imports TelnoVan.TelnoVan

Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Escapes a value so it can sit inside a single-quoted JavaScript string literal in the
    ''' generated onclick and script text; Convert.ToString turns Nothing into an empty string, so
    ''' unset properties become empty arguments.
    ''' </summary>
    Private Shared Function JsArg(ByVal valore As Object) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(valore))
    End Function

    ''' <summary>
    ''' Rebuilds the whole desktop into Me.Controls: the tab strip first, then the detail DIV and
    ''' the grid DIV. Any exception, including non-numeric coordinate strings or coordinates beyond
    ''' the grid, is logged and ends the build with whatever controls were already added; the
    ''' connection is closed in Finally either way.
    ''' </summary>
    Private Sub CreazioneDesktopTab()
        ' Column-by-row array of InfoCella; every cell gets an empty entry before the stored
        ' layout is read, so the render loop never finds Nothing.
        Dim VectorCelleSelezionate As System.Array
        Dim myCn As New System.Data.Odbc.OdbcConnection
        Try

            myCn.ConnectionString = Me.Login.DBString
            myCn.Open()
            'devo prima scrivere i TAB
            Me.Controls.Add(CreazioneTab(myCn))

            '''''''''''''''''''''''''''''''
            ' Trovo il numero di righe e colonne dalla configurazions del tab 
            '''''''''''''''''''''''''''''''

            Dim DivGriglia As New HtmlControls.HtmlGenericControl("DIV")

            ' These defaults of 10 columns by 4 rows apply when no tab is selected or the tab has
            ' no configuration row; if several rows match, the last one read wins.
            Dim colonne As Integer = 10
            Dim righe As Integer = 4
            Dim sql As String = ""
            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim dr As System.Data.Odbc.OdbcDataReader = Nothing

            ' Concatenating "" turns a Nothing tab key into an empty string, so Trim does not
            ' fail.
            If (TabSelezionato & "").Trim <> "" Then
                sql = "SELECT COLONNE,RIGHE FROM pw_dashboard_tab WHERE CHIAVE=?"
                sql = sql & ";"
                cmd = New Odbc.OdbcCommand(sql, myCn)
                cmd.Parameters.AddWithValue("CHIAVE", TabSelezionato & "")
                dr = cmd.ExecuteReader

                While dr.Read
                    colonne = dr.Item("COLONNE")
                    righe = dr.Item("RIGHE")
                End While
                dr.Close()
            End If


            ''''''''''''''''''''''''
            'SELECT MULTIPLA
            ''''''''''''''''''''''''

            Dim CelleSelezionate As System.Array = Nothing

            If PartenzaSelezionata <> "" AndAlso FineSelezionata <> "" Then

                'ADEGUAMENTO NEL CASO METTO UNA APPLICAZIONE ALL'ULTIMA RIGA 
                If TipoOggetto = "link" Then
                    ' A link always takes two columns, because free-cell clicks below send the
                    ' next column as its end. With 10 columns, a start at column 9 exceeds 8 and
                    ' the whole selection is cleared, while a start at column 8 (ending at 9) is
                    ' kept.
                    Dim xPartenza As Integer = PartenzaSelezionata.ToString.Split(",")(0)
                    If xPartenza > colonne - 2 Then
                        PartenzaSelezionata = ""
                        FineSelezionata = ""
                    End If
                End If


            End If


            ' There are three outcomes. A valid range marks a rectangle; a reversed or one-cell
            ' range keeps only the start cell, or nothing for a link; a lone start marks that cell
            ' unless the object is a link.
            If PartenzaSelezionata <> "" AndAlso FineSelezionata <> "" Then
                ' The values are "col,row" strings and they are compared as numbers. Only when the
                ' start differs from the end and neither its column nor its row exceeds the end's
                ' is a range highlighted.
                If CInt(PartenzaSelezionata.ToString.Split(",")(0)) <= CInt(FineSelezionata.ToString.Split(",")(0)) AndAlso CInt(PartenzaSelezionata.ToString.Split(",")(1)) <= CInt(FineSelezionata.ToString.Split(",")(1)) AndAlso PartenzaSelezionata <> FineSelezionata Then
                    Dim intColAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(0)
                    Dim intRigaAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(1)
                    Dim intFineColAppSelezionata As Integer = FineSelezionata.ToString.Split(",")(0)
                    Dim intFineRigaAppSelezionata As Integer = FineSelezionata.ToString.Split(",")(1)
                    ' CelleSelezionate is indexed (column, row) like the layout array. Example:
                    ' start "1,0" and end "2,1" mark the four cells (1,0), (2,0), (1,1) and (2,1).
                    ' An end beyond the colonne by righe bounds throws and is logged by the outer
                    ' Catch.
                    CelleSelezionate = Array.CreateInstance(GetType(Boolean), colonne, righe)
                    For xRighe As Integer = 0 To righe - 1
                        For xColonne As Integer = 0 To colonne - 1
                            CelleSelezionate(xColonne, xRighe) = False
                        Next
                    Next
                    For xRighe As Integer = intRigaAppSelezionata To intFineRigaAppSelezionata
                        For xColonne As Integer = intColAppSelezionata To intFineColAppSelezionata
                            CelleSelezionate(xColonne, xRighe) = True
                        Next
                    Next


                Else
                    ' In a reversed or single-cell range the end is dropped. A link loses its
                    ' start too and gets no highlight, while other types keep just the start cell
                    ' highlighted.
                    FineSelezionata = ""
                    If TipoOggetto = "link" Then
                        PartenzaSelezionata = ""
                    Else
                        Dim intColAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(0)
                        Dim intRigaAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(1)
                        CelleSelezionate = Array.CreateInstance(GetType(Boolean), colonne, righe)
                        For xRighe As Integer = 0 To righe - 1
                            For xColonne As Integer = 0 To colonne - 1
                                CelleSelezionate(xColonne, xRighe) = False
                            Next
                        Next
                        CelleSelezionate(intColAppSelezionata, intRigaAppSelezionata) = True
                    End If
                End If


            Else
                ' With only a start, non-link objects highlight that one cell; a link leaves
                ' CelleSelezionate as Nothing, which the free-cell rendering checks for.
                If PartenzaSelezionata & "" <> "" Then
                    If TipoOggetto <> "link" Then
                        Dim intColAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(0)
                        Dim intRigaAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(1)
                        CelleSelezionate = Array.CreateInstance(GetType(Boolean), colonne, righe)
                        For xRighe As Integer = 0 To righe - 1
                            For xColonne As Integer = 0 To colonne - 1
                                CelleSelezionate(xColonne, xRighe) = False
                            Next
                        Next
                        CelleSelezionate(intColAppSelezionata, intRigaAppSelezionata) = True
                    End If

                End If

            End If

            ''''''''''''''''''''''''
            'POPOLO IL VECTOR
            ''''''''''''''''''''''''

            VectorCelleSelezionate = Array.CreateInstance(GetType(InfoCella), colonne, righe)
            For xRighe As Integer = 0 To righe - 1
                For xColonne As Integer = 0 To colonne - 1
                    Dim bbb As New InfoCella
                    bbb.Occupata = False
                    bbb.Dimensioni = ""
                    bbb.TipoOggetto = ""
                    bbb.Widget = ""
                    bbb.Applicazione = ""
                    bbb.PaginaApplicazione = ""
                    VectorCelleSelezionate(xColonne, xRighe) = bbb
                Next
            Next

            ' Each row of pw_dashboard_gri for the tab replaces the empty InfoCella at its
            ' COORDINATA ("col,row"). A widget keeps OGGETTO as its code plus KWIDGET; anything
            ' else keeps OGGETTO as the application and PAGINAAPPLICAZIONE. DIMENSIONE is
            ' "width,height" in cells.
            sql = "SELECT * FROM pw_dashboard_gri WHERE CHIAVETAB=?"
            sql = sql & ";"
            cmd = New Odbc.OdbcCommand(sql, myCn)
            cmd.Parameters.AddWithValue("CHIAVETAB", TabSelezionato & "")
            dr = cmd.ExecuteReader

            While dr.Read
                Dim aaa As New InfoCella
                aaa.Occupata = True
                aaa.TipoOggetto = dr.Item("TIPOOGGETTO")
                ' Only the exact lowercase value "widget" counts as a widget; every other
                ' TIPOOGGETTO is handled as an application.
                If dr.Item("TIPOOGGETTO") = "widget" Then
                    aaa.Widget = dr.Item("OGGETTO")
                    aaa.KWidget = dr.Item("KWIDGET")
                Else
                    aaa.Applicazione = dr.Item("OGGETTO").ToString.Trim
                    aaa.PaginaApplicazione = dr.Item("PAGINAAPPLICAZIONE").ToString.Trim
                End If
                aaa.Dimensioni = dr.Item("DIMENSIONE").ToString.Trim
                ' The split parts are strings that VB converts to Integer indexes; a coordinate
                ' outside the grid throws and ends the build through the Catch.
                VectorCelleSelezionate(dr.Item("COORDINATA").ToString.Trim.Split(",")(0), dr.Item("COORDINATA").ToString.Trim.Split(",")(1)) = aaa

                ' If a stored item sits on a highlighted cell, the selection collapses: the array
                ' is rebuilt with only the start cell marked, or no cell for a link. Later rows
                ' are checked against this reduced array.
                If Not CelleSelezionate Is Nothing Then
                    If CelleSelezionate(dr.Item("COORDINATA").ToString.Trim.Split(",")(0), dr.Item("COORDINATA").ToString.Trim.Split(",")(1)) Then
                        Dim intColAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(0)
                        Dim intRigaAppSelezionata As Integer = PartenzaSelezionata.ToString.Split(",")(1)
                        CelleSelezionate = Array.CreateInstance(GetType(Boolean), colonne, righe)
                        For xRighe As Integer = 0 To righe - 1
                            For xColonne As Integer = 0 To colonne - 1
                                CelleSelezionate(xColonne, xRighe) = False
                            Next
                        Next
                        If TipoOggetto <> "link" Then
                            CelleSelezionate(intColAppSelezionata, intRigaAppSelezionata) = True
                        End If
                    End If

                End If
            End While

            dr.Close()

            ''''''''''''''''''''''''
            'POPOLO LA GRIGLIA
            ''''''''''''''''''''''''

            If TabSelezionato <> "" Then


                ''''''''''''''''''
                ' CREO DIV CONTENENTE I DETTAGLI DELLE APPLICAZIONI
                '''''''''''''''''

                Dim DivDettagliApplicazioni As New HtmlControls.HtmlGenericControl("DIV")
                ' Widget scripts pass this DIV's client id, built as this control's ClientID, "_"
                ' and this ID, as containerdettaglio.
                DivDettagliApplicazioni.ID = "DivDettaglio"
                Me.Controls.Add(DivDettagliApplicazioni)


                DivGriglia.Attributes.Add("class", "DivDesktop")
                Dim TableGriglia As New WebControls.Table
                ' A ModalitaDesktop value other than "" or "modifica" leaves the table without a
                ' CSS class and still renders in view mode below, since only "modifica" selects
                ' the editing branch.
                If ModalitaDesktop = "" Then
                    TableGriglia.CssClass = "NoGriglia"
                ElseIf ModalitaDesktop = "modifica" Then
                    TableGriglia.CssClass = "Griglia"
                End If
                TableGriglia.CellSpacing = 0
                TableGriglia.CellPadding = 0

                ' Created once per render and used only to translate widget titles into the login
                ' language.
                Dim funzioniLingue As New PWKernel.FunzioniLingue(Me.Login)

                For xRighe As Integer = 0 To righe - 1
                    Dim riga As New WebControls.TableRow
                    For xColonne As Integer = 0 To colonne - 1
                        Dim cella As New WebControls.TableCell
                        If ModalitaDesktop = "" Then
                            cella.CssClass = "CellaNoGriglia"
                        End If
                        ' Every cell starts as a 105-pixel square; span cells below are sized in
                        ' multiples of 105.
                        cella.Width = WebControls.Unit.Pixel(105)
                        cella.Height = WebControls.Unit.Pixel(105)
                        Dim datiCella As InfoCella = VectorCelleSelezionate(xColonne, xRighe)
                        ' Occupied cells with a blank DIMENSIONE add no TableCell at all, which
                        ' leaves room in the row for a neighbouring cell's ColumnSpan or RowSpan.
                        ' Only cells that have a size are rendered.
                        If datiCella.Occupata = True Then
                            If datiCella.Dimensioni <> "" Then
                                If ModalitaDesktop = "modifica" Then
                                    cella.CssClass = "Grigia"
                                    ' This is true unless both an Applicazione and a Widget are
                                    ' pending on the control, so each placed item normally gets
                                    ' the edit frame with its delete button and title.
                                    If Applicazione = "" OrElse Widget = "" Then
                                        Dim TableContenitoreWidget As New WebControls.Table
                                        TableContenitoreWidget.CssClass = "TableModificaWidget"
                                        ' The frame matches the item's span; for example,
                                        ' DIMENSIONE "2,1" gives 210 by 105 pixels.
                                        TableContenitoreWidget.Width = WebControls.Unit.Pixel(105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)))
                                        TableContenitoreWidget.Height = WebControls.Unit.Pixel(105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)))
                                        Dim RigaContenitoreWidget As New WebControls.TableRow
                                        Dim CellaRigaContenitoreWidget As New WebControls.TableCell
                                        CellaRigaContenitoreWidget.Height = WebControls.Unit.Pixel(20)
                                        Dim BtnEliminaWidget As New HtmlControls.HtmlInputButton
                                        BtnEliminaWidget.Attributes.Add("class", "ButtonClose")

                                        CellaRigaContenitoreWidget.HorizontalAlign = WebControls.HorizontalAlign.Right
                                        ' The delete button posts eliminawidget with the tab and
                                        ' the item's type, application, widget code and KWIDGET.
                                        ' ContainerDesktop is both a parameter and the AjaxExecute
                                        ' target for the reload.
                                        Dim ScriptElimina As String = "AjaxExecute('app=pwnetdesktop&azione=eliminawidget"
                                        GeneraUrl(ScriptElimina)
                                        ScriptElimina = ScriptElimina & "&container&tabselezionato=" & JsArg(TabSelezionato)
                                        ScriptElimina = ScriptElimina & "&containerwindowaggiungiicona=" & JsArg(ContainerWindowAggiungiIcona)
                                        ScriptElimina = ScriptElimina & "&applicazione=" & JsArg(datiCella.Applicazione)
                                        ScriptElimina = ScriptElimina & "&tipooggetto=" & JsArg(datiCella.TipoOggetto)
                                        ScriptElimina = ScriptElimina & "&widget=" & JsArg(datiCella.Widget)
                                        ScriptElimina = ScriptElimina & "&kwidget=" & JsArg(datiCella.KWidget)
                                        ScriptElimina = ScriptElimina & "&containerdesktop=" & JsArg(ContainerDesktop) & "','" & JsArg(ContainerDesktop) & "','POST');"
                                        BtnEliminaWidget.Attributes.Add("onclick", ScriptElimina)


                                        CellaRigaContenitoreWidget.Controls.Add(BtnEliminaWidget)
                                        RigaContenitoreWidget.Cells.Add(CellaRigaContenitoreWidget)
                                        TableContenitoreWidget.Rows.Add(RigaContenitoreWidget)

                                        RigaContenitoreWidget = New WebControls.TableRow
                                        CellaRigaContenitoreWidget = New WebControls.TableCell

                                        Dim TitoloWidget As String = ""
                                        If datiCella.TipoOggetto = "widget" Then
                                            ' Only the part before the first underscore is looked
                                            ' up in an_widget; for example, "SALES_2" gives
                                            ' "SALES".
                                            Dim CodiceWidget As String = CStr(datiCella.Widget & "").Trim
                                            If CStr(CodiceWidget & "").Trim.IndexOf("_") <> -1 Then
                                                CodiceWidget = CStr(CodiceWidget & "").Trim.Split("_")(0).Trim
                                            End If
                                            TitoloWidget = funzioniLingue.CalcolaDescrizioneInLingua( _
                                        myCn, _
                                        "an_widget", _
                                        CodiceWidget, _
                                        Me.Login.Lingua, _
                                        False)
                                        Else
                                            ' Applications take their title from the "title"
                                            ' dictionary under Applications\<app>\Dictionary, or
                                            ' under the mobile\ folder for mobile modules, keyed
                                            ' by the module's Descrizione. A missing dictionary or
                                            ' key leaves the title empty.
                                            Dim bbb As TelnoVan.TelnoVan.ModuloApplicazione = Utility.RecuperaModuloApplicazione(myCn, Nothing, datiCella.Applicazione, "")
                                            Dim TitlePagine As New Dictionary(Of String, String)
                                            If bbb.Mobile = True Then
                                                TitlePagine = Utility.GetDictionary(Me.Login.Lingua, Me.Page.Server.MapPath("mobile\Applications\" & datiCella.Applicazione & "\Dictionary"), "title")
                                            Else
                                                TitlePagine = Utility.GetDictionary(Me.Login.Lingua, Me.Page.Server.MapPath("Applications\" & datiCella.Applicazione & "\Dictionary"), "title")
                                            End If
                                            If Not TitlePagine Is Nothing Then
                                                If TitlePagine.ContainsKey(bbb.Descrizione) Then
                                                    TitoloWidget = TitlePagine(bbb.Descrizione)
                                                End If
                                            End If
                                        End If
                                        CellaRigaContenitoreWidget.HorizontalAlign = WebControls.HorizontalAlign.Center
                                        CellaRigaContenitoreWidget.Text = TitoloWidget
                                        RigaContenitoreWidget.Cells.Add(CellaRigaContenitoreWidget)
                                        TableContenitoreWidget.Rows.Add(RigaContenitoreWidget)
                                        cella.Controls.Add(TableContenitoreWidget)
                                    End If
                                Else
                                    'parte senza pare in modalità modifica
                                    If datiCella.TipoOggetto = "widget" Then
                                        'instanzio il controllo e il container del controllo.

                                        Dim DIVWidget As New HtmlControls.HtmlGenericControl("DIV")
                                        ' The id joins the column and row digits. The same client
                                        ' id, ClientID & "_" & this ID, is passed as
                                        ' containerwidget and as the AjaxExecute target of the
                                        ' loading script.
                                        DIVWidget.ID = "DivWidget" & xColonne & xRighe
                                        cella.Controls.Add(DIVWidget)
                                        Dim ContainerEvent As New HtmlControls.HtmlGenericControl("SCRIPT")

                                        ' Only PAGINA and TIPO are used; with several matching
                                        ' rows the last one wins, and with none the SCRIPT element
                                        ' is still added, but empty.
                                        sql = "SELECT * FROM an_widget WHERE CODICE=?"
                                        sql = sql & ";"
                                        cmd = New Odbc.OdbcCommand(sql, myCn)
                                        cmd.Parameters.AddWithValue("CODICE", datiCella.Widget & "")
                                        dr = cmd.ExecuteReader
                                        Dim paginawidget As String = ""
                                        Dim tipowidget As String = ""
                                        While dr.Read
                                            paginawidget = dr.Item("PAGINA")
                                            tipowidget = dr.Item("TIPO")
                                        End While
                                        dr.Close()
                                        If paginawidget <> "" Then
                                            ' TIPO chooses the stile parameter: istogramma, linee
                                            ' and torta pass through unchanged, and any other type
                                            ' is sent as linee. Sizes leave a 10-pixel margin: for
                                            ' DIMENSIONE "2,1", altezza is 105*1-10 = 95 and
                                            ' larghezza is 105*2-10 = 200, since the arithmetic
                                            ' binds before the & concatenation.
                                            Select Case tipowidget
                                                Case "istogramma"
                                                    ContainerEvent.InnerHtml = "AjaxExecute('app=GestioneWidget&page=" & _
                                         JsArg(paginawidget) & _
                                         "&codwidget=" & JsArg(datiCella.Widget) & _
                                         "&idcontrollo=Widget" & xColonne & xRighe & _
                                         "&stile=istogramma&altezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)) - 10 & _
                                         "&larghezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)) - 10 & _
                                         "&containerdettaglio=" & Me.ClientID & "_" & DivDettagliApplicazioni.ID & _
                                         "&containerwidget=" & Me.ClientID & "_" & DIVWidget.ID & _
                                         "&kwidget=" & JsArg(datiCella.KWidget) & _
                                         "','" & Me.ClientID & "_" & DIVWidget.ID & "','POST');"
                                                Case "linee"
                                                    ContainerEvent.InnerHtml = "AjaxExecute('app=GestioneWidget&page=" & _
                                                                             JsArg(paginawidget) & _
                                                                             "&codwidget=" & JsArg(datiCella.Widget) & _
                                                                             "&idcontrollo=Widget" & xColonne & xRighe & _
                                                                             "&stile=linee&altezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)) - 10 & _
                                                                             "&larghezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)) - 10 & _
                                                                             "&containerdettaglio=" & Me.ClientID & "_" & DivDettagliApplicazioni.ID & _
                                                                             "&containerwidget=" & Me.ClientID & "_" & DIVWidget.ID & _
                                                                             "&kwidget=" & JsArg(datiCella.KWidget) & _
                                                                             "','" & Me.ClientID & "_" & DIVWidget.ID & "','POST');"
                                                Case "torta"
                                                    ContainerEvent.InnerHtml = "AjaxExecute('app=GestioneWidget&page=" & _
                                                                             JsArg(paginawidget) & _
                                                                             "&codwidget=" & JsArg(datiCella.Widget) & _
                                                                             "&idcontrollo=Widget" & xColonne & xRighe & _
                                                                             "&stile=torta&altezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)) - 10 & _
                                                                             "&larghezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)) - 10 & _
                                                                             "&containerdettaglio=" & Me.ClientID & "_" & DivDettagliApplicazioni.ID & _
                                                                             "&containerwidget=" & Me.ClientID & "_" & DIVWidget.ID & _
                                                                             "&kwidget=" & JsArg(datiCella.KWidget) & _
                                                                             "','" & Me.ClientID & "_" & DIVWidget.ID & "','POST');"

                                                Case Else
                                                    ContainerEvent.InnerHtml = "AjaxExecute('app=GestioneWidget&page=" & _
                                                                             JsArg(paginawidget) & _
                                                                             "&codwidget=" & JsArg(datiCella.Widget) & _
                                                                             "&idcontrollo=Widget" & xColonne & xRighe & _
                                                                             "&stile=linee&altezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)) - 10 & _
                                                                             "&larghezza=" & 105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)) - 10 & _
                                                                             "&containerdettaglio=" & Me.ClientID & "_" & DivDettagliApplicazioni.ID & _
                                                                             "&containerwidget=" & Me.ClientID & "_" & DIVWidget.ID & _
                                                                             "&kwidget=" & JsArg(datiCella.KWidget) & _
                                                                             "','" & Me.ClientID & "_" & DIVWidget.ID & "','POST');"
                                            End Select

                                        End If

                                        ' The script goes into the same cell, right after the DIV
                                        ' it targets.
                                        cella.Controls.Add(ContainerEvent)
                                    Else

                                        ' How an application tile opens depends on the module. Old
                                        ' modules open the legacy address in the named window
                                        ' PWNETOLD, mobile modules switch the tab to the mobile
                                        ' path, and all others switch the tab to the module Url.
                                        Dim M_Applicazione As TelnoVan.TelnoVan.ModuloApplicazione = Utility.RecuperaModuloApplicazione(myCn, Nothing, datiCella.Applicazione, "")


                                        Dim ScriptJS As String
                                        If M_Applicazione.Vecchia = True Then
                                            Dim Par As String = ""
                                            ' The login identity is passed as inherited company
                                            ' group, company, group and user, together with
                                            ' bypassalogin; the module Url goes through
                                            ' Utility.CryptData.
                                            Par = "?bypassalogin=true"
                                            Par = Par & "&gruppoaziendaereditata=" & Me.Login.GruppoAzienda
                                            Par = Par & "&aziendaereditata=" & Me.Login.Azienda
                                            Par = Par & "&gruppoereditato=" & Me.Login.Gruppo
                                            Par = Par & "&utenteereditato=" & Me.Login.Utente
                                            Par = Par & "&applicazionedaaprire=" & Utility.CryptData(M_Applicazione.Url)
                                            ScriptJS = "window.open('" & Me.Login.IndirizzoVecchiaPWNET & Par & "','PWNETOLD');"

                                        ElseIf M_Applicazione.Mobile = True Then
                                            Dim utente As String = Utility.GetCodeValue(myCn, "an_utenti", Me.Login.Utente, "CODICE", "UTENTE", False, Nothing, "") & ""  ' quando vado dal vecchio al mobile manco uso bypassalogin
                                            ' The "default.aspx?" or "Default.aspx?" prefix is
                                            ' removed so the module's query follows directly; for
                                            ' example, "Default.aspx?app=X" becomes
                                            ' "mobile/?bypasa=true&app=X".
                                            ScriptJS = Utility.CreaScriptCambioTab("mobile/?bypasa=true&" & M_Applicazione.Url.Replace("default.aspx?", "").Replace("Default.aspx?", ""), "")

                                        Else
                                            ScriptJS = Utility.CreaScriptCambioTab(M_Applicazione.Url, "")

                                        End If


                                        ' An empty icon name falls back to "PWNET".
                                        Dim Icon As String = M_Applicazione.Icona
                                        If Icon = "" Then
                                            Icon = "PWNET"
                                        End If
                                        Dim TitoloPagine As String = ""
                                        Dim TitlePagine As New Dictionary(Of String, String)
                                        If M_Applicazione.Mobile = True Then
                                            TitlePagine = Utility.GetDictionary(Me.Login.Lingua, Me.Page.Server.MapPath("mobile\Applications\" & datiCella.Applicazione & "\Dictionary"), "title")
                                        Else
                                            TitlePagine = Utility.GetDictionary(Me.Login.Lingua, Me.Page.Server.MapPath("Applications\" & datiCella.Applicazione & "\Dictionary"), "title")
                                        End If
                                        If Not TitlePagine Is Nothing Then
                                            If TitlePagine.ContainsKey(M_Applicazione.Descrizione) Then
                                                TitoloPagine = TitlePagine(M_Applicazione.Descrizione)
                                            End If
                                        End If
                                        ' The icon control receives the translated title, the
                                        ' opening script and the icon name.
                                        Dim objIcon As New ControlliGrafici.Icon(Me.Login, TitoloPagine, ScriptJS, Icon)

                                        cella.Controls.Add(objIcon)
                                    End If

                                End If

                                ' This applies in both modes: DIMENSIONE "2,3" gives ColumnSpan 2,
                                ' RowSpan 3 and a 210 by 315 pixel cell. A non-numeric part makes
                                ' Int32.Parse throw into the Catch.
                                cella.ColumnSpan = Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0))
                                cella.RowSpan = Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1))
                                cella.Width = WebControls.Unit.Pixel(105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(0)))
                                cella.Height = WebControls.Unit.Pixel(105 * Int32.Parse(datiCella.Dimensioni.ToString.Split(",")(1)))
                                riga.Cells.Add(cella)
                            End If
                        Else
                            ' A free cell becomes a click target only while editing with an
                            ' application or widget pending; otherwise it is added empty.
                            If ModalitaDesktop = "modifica" AndAlso (Applicazione <> "" OrElse Widget <> "") Then
                                Dim DIV100 As New HtmlControls.HtmlGenericControl("div")
                                Dim ScriptJS As String = "AjaxExecute('app=pwnetdesktop&azione=mostradesktop&modalitadesktop=modifica"
                                GeneraUrl(ScriptJS)
                                ScriptJS = ScriptJS & "&container&tabselezionato=" & JsArg(TabSelezionato)
                                ScriptJS = ScriptJS & "&containerwindowaggiungiicona=" & JsArg(ContainerWindowAggiungiIcona)
                                ScriptJS = ScriptJS & "&applicazione=" & JsArg(Applicazione)
                                ScriptJS = ScriptJS & "&tipooggetto=" & JsArg(TipoOggetto)
                                ScriptJS = ScriptJS & "&widget=" & JsArg(Widget)
                                ScriptJS = ScriptJS & "&paginaapplicazione=" & JsArg(PaginaApplicazione)
                                ' A non-widget click always proposes this cell plus the next
                                ' column as a two-cell slot. For a widget, the first click sends
                                ' only the start, and the second keeps that start and sends this
                                ' cell as the end, so the next render can highlight the rectangle
                                ' between them.
                                If PartenzaSelezionata <> "" Then
                                    If TipoOggetto <> "widget" Then
                                        ScriptJS = ScriptJS & "&partenzaselezionata=" & xColonne & "," & xRighe
                                        ScriptJS = ScriptJS & "&fineselezionata=" & xColonne + 1 & "," & xRighe
                                    Else
                                        ScriptJS = ScriptJS & "&fineselezionata=" & xColonne & "," & xRighe
                                        ScriptJS = ScriptJS & "&partenzaselezionata=" & JsArg(PartenzaSelezionata)
                                    End If
                                Else
                                    ScriptJS = ScriptJS & "&partenzaselezionata=" & xColonne & "," & xRighe
                                    If TipoOggetto <> "widget" Then
                                        ScriptJS = ScriptJS & "&fineselezionata=" & xColonne + 1 & "," & xRighe
                                    End If
                                End If
                                ScriptJS = ScriptJS & "&containerdesktop=" & JsArg(ContainerDesktop) & "','" & JsArg(ContainerDesktop) & "','POST');"
                                DIV100.Attributes.Add("onclick", ScriptJS)
                                ' Cells inside the current selection get div100rosa.
                                ' CelleSelezionate can be Nothing here (a link with only a start),
                                ' so it is tested first.
                                If PartenzaSelezionata <> "" Then
                                    If Not CelleSelezionate Is Nothing AndAlso CelleSelezionate(xColonne, xRighe) Then
                                        DIV100.Attributes.Add("class", "div100rosa")
                                    Else
                                        DIV100.Attributes.Add("class", "div100")
                                    End If
                                Else
                                    DIV100.Attributes.Add("class", "div100")
                                End If
                                cella.Controls.Add(DIV100)
                                riga.Cells.Add(cella)
                            Else
                                riga.Cells.Add(cella)
                            End If

                        End If
                    Next
                    TableGriglia.Rows.Add(riga)
                Next
                DivGriglia.Controls.Add(TableGriglia)
            End If

            ' The grid DIV is added even when it holds no table. The Finally block closes the
            ' connection again only if it is still open.
            Me.Controls.Add(DivGriglia)
            myCn.Close()
        Catch ex As Exception
            ' The exception is logged with the login user and not rethrown, so the page renders
            ' whatever was added before the failure.
            Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            If myCn.State <> ConnectionState.Closed Then
                myCn.Close()
            End If
        End Try
    End Sub

End Class
