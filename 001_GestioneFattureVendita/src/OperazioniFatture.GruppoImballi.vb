' Builds and handles the packaging-group dialog for one sales invoice line inside the invoices
' user control: a form to insert a packaging group or edit the quantities of an existing one, plus
' the server actions that save, modify or delete it. The request field "azione" chooses the mode,
' and the same request keys (chiaveriga, chiavecomponenteimballo, chiavegruppoimballi) are carried
' from the form into the confirm call. Each save action logs any error and then always reloads the
' line's packaging window in the browser. Client-side scripts reach the form's controls by
' concatenating Me.ClientID with the control IDs, so renaming an ID means updating those script
' strings too.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.FiltroSelezioneRecord
Imports TelnoVan.TelnoVan.SelectOption
Imports PWKernel
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniCodaDiInvio
Imports PWKernel.FunzioniNumerazioni
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniPromozioni
Imports PWKernel.FunzioniOrdiniDiProduzione
Imports PWKernel.FunzioniEffetti
Imports PWKernel.FunzioniPartite
Imports PWKernel.FunzioniCodiceFiscale
Imports PWKernel.FunzioniInterconnessione
Imports PWReport.PdfDocumento
Imports PWReport.PdfElemento
Imports PWReport.PdfElementDefinition
Imports PWReport.PdfReport
Imports PWKernel.FunzioniEcommerce


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Variables"
#End Region

#Region "Windows Gruppo Imballi"
    ''' <summary>
    ''' Builds the body of the dialog from an open ODBC connection: it loads the invoice line, and
    ''' in edit mode also the packaging component, then adds the header and the form table to
    ''' Window. Any failure is logged, and the table is not added.
    ''' </summary>
    Private Sub GeneraWindowGruppoImballi_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New System.Data.Odbc.OdbcConnection()

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' A line key that cannot be resolved yields Chiave <= 0, and the throw skips the whole
            ' form.
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(Connessione, Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.CreaNota) '--se passo false vuol dire che cerco direttamente nella tabella delle righe fattura invece che nella tabella delle righe sospese
            If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

            Dim CGI As PWKernel.FunzioniFattureVendita.ImballoRigaFattura = Nothing
            ' Only the edit action loads the existing component; in insert mode CGI stays Nothing
            ' and is never read.
            If If(Request("azione"), "").Trim() = "modificagruppoimballi" Then
                CGI = FunzioniFattureVendita.RecuperaComponenteImballoRigaFattura(Connessione, Request("chiavecomponenteimballo"))
                If CGI.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoRigaFattura")
            End If

            GeneraWindowGruppoImballi_Tabella_Intestazione(Window)

            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim TR As TableRow
            Dim TD As TableCell

            Dim TBX As TextBox
            Dim LBL As Label
            Dim RICHK As HtmlInputCheckBox
            Dim BTN As HtmlInputButton

            '--Riga di separazione
            TR = New TableRow
            TD = New TableCell
            TD.ColumnSpan = 4
            TD.Text = "&nbsp;"
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            TR = New TableRow
            TD = New TableCell
            ' Every label looks up its key in Language and falls back to the raw key when no
            ' translation exists.
            If Language.ContainsKey("gruppoimballi") Then TD.Text = Language("gruppoimballi") Else TD.Text = "gruppoimballi"
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.ColumnSpan = 3
            ' In edit mode the group cannot change, so it is shown as "code - description" read
            ' from an_imballi; in insert mode a search popup is offered instead.
            If If(Request("azione"), "").Trim() = "modificagruppoimballi" Then
                TD.Text = CGI.CodiceGruppoImballi & " - " & Utility.GetCodeValue(Connessione, "an_imballi", CGI.CodiceGruppoImballi, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Else
                Dim FiltroImballiCodice As String = ""
                Dim FiltroImballiTipo As String = ""
                ' The two packaging lists for the product, fetched with different type arguments,
                ' are merged so both feed the filter.
                Dim Imballi = FunzioniProdotti.RecuperaImballiProdotto(Connessione, RigaFattura.Prodotto, "0", False)
                Dim ImballiInPromo = FunzioniProdotti.RecuperaImballiProdotto(Connessione, RigaFattura.Prodotto, "4", False)
                Imballi.AddRange(ImballiInPromo)
                For Each ImbProd As PWKernel.FunzioniProdotti.ImballoProdotto In Imballi
                    ' A product packaging with an explicit group code contributes that code; only
                    ' when the code is blank does its group type go into the type list.
                    If If(ImbProd.GruppoImballo, "").Trim() <> "" Then
                        FiltroImballiCodice &= ImbProd.GruppoImballo & ","
                    ElseIf If(ImbProd.TipoGruppoImballo, "").Trim() <> "" Then
                        FiltroImballiTipo &= ImbProd.TipoGruppoImballo & ","
                    End If
                Next
                ' Drops the trailing comma left by the loop, e.g. "A,B," becomes "A,B".
                If FiltroImballiCodice.EndsWith(",") Then FiltroImballiCodice = FiltroImballiCodice.Remove(FiltroImballiCodice.Length - 1, 1)
                If FiltroImballiTipo.EndsWith(",") Then FiltroImballiTipo = FiltroImballiTipo.Remove(FiltroImballiTipo.Length - 1, 1)

                Dim RicercaGruppoImballi As New PopUpRicerca.PopupRicerca(Login, "RicercaGruppoImballi", "an_imballi", Me.ClientID & "_Container6", Login.DBAziendaString, Application, Nothing, False, Nothing)
                RicercaGruppoImballi.Width = Unit.Percentage(90)
                ' The comma lists become SQL IN lists after quotes are doubled, e.g. "A,B" gives
                ' CODICE IN('A','B'). A group row matches either by its own code with an empty
                ' type, or with an empty code by its type.
                RicercaGruppoImballi.Filter = "((CODICE IN('" & FiltroImballiCodice.Replace("'", "''").Replace(",", "','") & "') AND TIPOGRUPPOIMBALLI='') OR (CODICE='' AND TIPOGRUPPOIMBALLI IN('" & FiltroImballiTipo.Replace("'", "''").Replace(",", "','") & "')))"
                TD.Controls.Add(RicercaGruppoImballi)
            End If
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            TR = New TableRow
            TD = New TableCell
            TD.Width = Unit.Pixel(120)
            If Language.ContainsKey("qtaassegnata") Then TD.Text = Language("qtaassegnata") Else TD.Text = "qtaassegnata"
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.Width = Unit.Pixel(120)
            TBX = New TextBox
            TBX.ID = "TextQuantitaAssegnata"
            TBX.CssClass = "InputRedRight"
            If If(Request("azione"), "") = "modificagruppoimballi" Then
                ' Quantities are shown rounded to whole numbers.
                TBX.Text = Math.Round(CGI.QuantitaAssegnata, 0)
            End If
            TD.Controls.Add(TBX)
            TR.Cells.Add(TD)

            TD = New TableCell
            TD.Width = Unit.Pixel(120)
            TD.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("qtaimballi") Then TD.Text = Language("qtaimballi") Else TD.Text = "qtaimballi"
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.Width = Unit.Pixel(120 + 120 + 100)
            TBX = New TextBox
            TBX.ID = "TextQuantitaImballi"
            TBX.CssClass = "InputWhiteRight"
            ' Typing a packaging quantity by hand unticks automatic recalculation, so the manual
            ' value is what gets sent.
            TBX.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');" & "$('" & Me.ClientID & "_CheckRicalcolaQIAuto').checked=false;")
            If If(Request("azione"), "") = "modificagruppoimballi" Then
                TBX.Text = Math.Round(CGI.QuantitaImballi, 0)
            End If
            TD.Controls.Add(TBX)
            LBL = New Label
            LBL.Text = " "
            If Language.ContainsKey("ricalcoloauto") Then LBL.Text &= Language("ricalcoloauto") Else LBL.Text &= "ricalcoloauto"
            LBL.Text &= " "
            TD.Controls.Add(LBL)
            RICHK = New HtmlInputCheckBox
            RICHK.ID = "CheckRicalcolaQIAuto"
            ' Automatic recalculation starts ticked when inserting and unticked when editing, so
            ' existing quantities are kept unless the user asks otherwise.
            If If(Request("azione"), "") <> "modificagruppoimballi" Then RICHK.Checked = True
            ' Ticking or unticking the box clears the manual packaging quantity.
            RICHK.Attributes.Add("onclick", "$('" & Me.ClientID & "_TextQuantitaImballi').value='';")
            TD.Controls.Add(RICHK)
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            '--Riga di separazione
            TR = New TableRow
            TD = New TableCell
            TD.ColumnSpan = 4
            TD.Text = "&nbsp;"
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            Dim AdditionalParam As String

            TR = New TableRow
            TD = New TableCell
            TD.ColumnSpan = 4
            TD.HorizontalAlign = HorizontalAlign.Right
            BTN = New HtmlInputButton
            BTN.ID = "ButtonConferma"
            BTN.Attributes.Add("class", "ButtonBlue")
            ' Builds the query string for the confirm call; the fixed values are URL-encoded here
            ' on the server, and confermato=true marks the request as a submission.
            AdditionalParam = "app=" & HttpUtility.UrlEncode(Request("app"))
            AdditionalParam &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            AdditionalParam &= "&azione=" & HttpUtility.UrlEncode(Request("azione"))
            AdditionalParam &= "&confermato=true"
            AdditionalParam &= "&chiaveriga=" & HttpUtility.UrlEncode(Request("chiaveriga"))
            AdditionalParam &= "&chiavecomponenteimballo=" & HttpUtility.UrlEncode(Request("chiavecomponenteimballo"))
            AdditionalParam &= "&chiavegruppoimballi=" & HttpUtility.UrlEncode(Request("chiavegruppoimballi"))
            ' Only insert mode sends the chosen group, read from the popup's hidden field; edit
            ' mode keeps the group already stored.
            If If(Request("azione"), "").Trim() = "inseriscigruppoimballi" Then AdditionalParam &= "&gruppoimballi='+encodeURIComponent($('" & Me.ClientID & "_RicercaGruppoImballi_Hidden').value)+'"
            ' The text is later placed inside a single-quoted JavaScript literal, so each '+...+'
            ' splices in the field's current value, encoded when the button is clicked.
            AdditionalParam &= "&quantitaimballi='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaImballi').value)+'"
            AdditionalParam &= "&quantitaassegnata='+encodeURIComponent($('" & Me.ClientID & "_TextQuantitaAssegnata').value)+'"
            AdditionalParam &= "&ricalcoloauto='+encodeURIComponent($('" & Me.ClientID & "_CheckRicalcolaQIAuto').checked)+'"
            GeneraUrl(AdditionalParam, False, False, True)
            If Language.ContainsKey("conferma") Then BTN.Value = Language("conferma") Else BTN.Value = "conferma"
            ' Clicking confirm disables this window's key lists and posts the assembled parameters
            ' via AjaxExecute, with the result loaded into Container4.
            BTN.Attributes.Add("onclick", "DeActivateActionKeyList('windowgruppoimballi');" _
                                        & "DeActivateFunctionKeyList('toolwindowgruppoimballi');" _
                                        & "AjaxExecute('" & AdditionalParam & "','" & Me.ClientID & "_Container4','POST','windowgruppoimballi');")
            TD.Controls.Add(BTN)
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            Window.Controls.Add(Tabella)

            ' The Finally block also closes the connection when an exception left it open.
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds the explanatory banner, an icon beside the translated explanation text, above the form.
    ''' Errors are only logged.
    ''' </summary>
    Private Sub GeneraWindowGruppoImballi_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(80)

            Dim ICNDIV As New HtmlGenericControl("DIV")
            ICNDIV.Attributes.Add("Class", "IconDiv Scatolone")

            Cella.Controls.Add(ICNDIV)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegruppoimballi") Then Cella.Text = Language("spiegazionegruppoimballi") Else Cella.Text = "spiegazionegruppoimballi"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the submitted form and returns a message key, with an empty string meaning the data
    ''' is valid. The group is required only when inserting, and the assigned quantity is always
    ''' required. An empty packaging quantity passes, since the save methods treat it as zero.
    ''' </summary>
    Private Function ControllaDatiGruppoImballi() As String
        Try
            If If(Request("azione"), "").Trim() = "inseriscigruppoimballi" Then
                If If(Request("gruppoimballi"), "").Trim() = "" Then
                    Return "at_gruppoimballi"
                End If
            End If
            If If(Request("quantitaassegnata"), "").Trim() = "" Then
                Return "at_quantitaassegnata"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiGruppoImballi"
        End Try
    End Function
    ''' <summary>
    ''' Saves a new packaging group on the invoice line, using the line's invoice number, date and
    ''' holder as extra data.
    ''' </summary>
    Private Sub InserisciGruppoImballi()
        Try
            Dim Riga As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.CreaNota) '--se passo false vuol dire che cerco direttamente nella tabella delle righe fattura invece che nella tabella delle righe sospese
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

            Dim QuantitaAssegnata As Decimal = 0
            If If(Request("quantitaassegnata"), "").Trim() <> "" Then
                ' Commas are turned into dots before parsing with FormatoDecimali, so "12,5" is
                ' read as "12.5". Text that still fails to parse throws and ends in the catch.
                QuantitaAssegnata = Decimal.Parse(Request("quantitaassegnata").Replace(",", "."), FormatoDecimali)
            End If

            Dim QuantitaImballi As Decimal = 0
            If If(Request("quantitaimballi"), "").Trim() <> "" Then
                QuantitaImballi = Decimal.Parse(Request("quantitaimballi").Replace(",", "."), FormatoDecimali)
            End If

            ' A False result from the save routine becomes an exception, so the failure is logged.
            If Not FunzioniFattureVendita.InserisciGruppoImballiRigaFattura(Request("chiaveriga"), Request("chiavefattura"), Request("gruppoimballi"), QuantitaAssegnata, QuantitaImballi, Riga.NumeroFattura, Riga.DataFattura, Riga.CodiceIntestatario, True, True) Then Throw New Exception("er_InserisciGruppoImballiRigaFattura")

            ' The window reloads on success here and again in the catch on failure, so the user
            ' always returns to the packaging list.
            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowImballiRiga()
        End Try
    End Sub
    ''' <summary>
    ''' Updates only the two quantities of the group identified by chiavegruppoimballi, parsing them
    ''' the same way as an insert.
    ''' </summary>
    Private Sub ModificaGruppoImballi()
        Try
            Dim QuantitaAssegnata As Decimal = 0
            If If(Request("quantitaassegnata"), "").Trim() <> "" Then
                QuantitaAssegnata = Decimal.Parse(Request("quantitaassegnata").Replace(",", "."), FormatoDecimali)
            End If

            Dim QuantitaImballi As Decimal = 0
            If If(Request("quantitaimballi"), "").Trim() <> "" Then
                QuantitaImballi = Decimal.Parse(Request("quantitaimballi").Replace(",", "."), FormatoDecimali)
            End If

            If Not FunzioniFattureVendita.ModificaGruppoImballiRigaFattura(Request("chiavegruppoimballi"), QuantitaAssegnata, QuantitaImballi, True, True) Then Throw New Exception("er_ModificaGruppoImballiRigaFattura")

            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowImballiRiga()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the group identified by chiavegruppoimballi, then reloads the packaging window
    ''' whether or not the deletion succeeded.
    ''' </summary>
    Private Sub EliminaGruppoImballi()
        Try
            If Not FunzioniFattureVendita.EliminaGruppoImballiRigaFattura(Request("chiavegruppoimballi"), True, True) Then Throw New Exception("er_EliminaGruppoImballiRigaFattura")

            RicaricaWindowImballiRiga()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaWindowImballiRiga()
        End Try
    End Sub
    ''' <summary>
    ''' Emits an inline script that disables the line packaging window's key lists and reloads it
    ''' with azione=gestisciimballi for the same line. The target container comes from the request
    ''' field container2, encoded for a JavaScript string.
    ''' </summary>
    Private Sub RicaricaWindowImballiRiga()
        Try
            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim AdditionalParam As String = "app=" & HttpUtility.UrlEncode(Request("app"))
            AdditionalParam &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            AdditionalParam &= "&azione=gestisciimballi"
            AdditionalParam &= "&chiaveriga=" & HttpUtility.UrlEncode(Request("chiaveriga"))
            GeneraUrl(AdditionalParam, False, False, True)
            Script.InnerHtml = "DeActivateActionKeyList('windowimballiriga');" _
                            & "DeActivateFunctionKeyList('toolwindowimballiriga');" _
                            & "AjaxExecute('" & AdditionalParam & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowimballiriga');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the packaging component window inside Container4, fills it, and registers its action
    ''' and function key managers under the same names that OnCloseWindow deactivates.
    ''' </summary>
    Private Sub GeneraWindowComponenteImballo()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowcomponenteimballo", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("gruppoimballi") Then Window.Title = Language("gruppoimballi") Else Window.Title = "gruppoimballi"

            Window.Width = 720
            Window.Height = 300
            GeneraWindowComponenteImballo_Tabella(Window)
            Window.OnCloseWindow = "DeActivateActionKeyList('windowcomponenteimballo');DeActivateFunctionKeyList('toolwindowcomponenteimballo');"
            Me.Controls.Add(Window)

            Dim AbdmKL As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowcomponenteimballo")
            Me.Controls.Add(AbdmKL)
            Dim AbdmKLT As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowcomponenteimballo")
            Me.Controls.Add(AbdmKLT)

            Dim DIV As HtmlGenericControl

            ' Container6 is the element the group search popup renders into, matched there as
            ' Me.ClientID & "_Container6".
            DIV = New HtmlGenericControl("DIV")
            DIV.ID = "Container6"
            Me.Controls.Add(DIV)

            DIV = New HtmlGenericControl("DIV")
            DIV.ID = "Container7"
            Me.Controls.Add(DIV)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
