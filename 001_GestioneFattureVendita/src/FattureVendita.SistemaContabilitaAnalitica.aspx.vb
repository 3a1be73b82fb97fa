' Lets a user reassign the standard account, cost centre and cost item on each line of a sales
' invoice, and builds the popup window used to manage the invoice's analytic accounting entries.
' ControllaDatiSistContabilita and SistemaDatiContabilita read the same invoice lines and the same
' posted fields, named by a prefix plus the line key. The first returns a message key for the
' first missing required field. The second writes every line and then the invoice header inside
' one ODBC transaction. GeneraWindowSistemaContabilitaAnalitica assembles the window from the
' intro, header, body and footer builders, and it wires client-side total checks that run when the
' window opens.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports ControlliGrafici
Imports PopUpRicerca
Imports SelezionaData
Imports Siberix.ReportWriter
Imports PWReport
Imports System.Data.Odbc
Imports WebWindow
Imports System.Globalization
Imports FileUpload
Imports UIRenderer
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Contabilita Analitica"

    ''' <summary>
    ''' Returns "" when every line passes, otherwise the key of the first missing field. Lines are
    ''' checked in order, and within a line the order is standard account, then cost centre, then
    ''' cost item. Any exception returns "er_ControllaDatiSistContabilita", including a
    ''' "chiavefattura" that CInt cannot parse or a parameter value that Boolean.Parse rejects.
    ''' </summary>
    Private Function ControllaDatiSistContabilita() As String
        Try
            ' The same column list "1,5,2,3" is used in SistemaDatiContabilita, so validation and
            ' saving read the lines the same way.
            Dim ColonneChiamate As String = CStr(1) & "," & CStr(5) & "," & CStr(2) & "," & CStr(3)
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In FunzioniFattureVendita.RecuperaRigheFatturaVendita(CInt((Request("chiavefattura") & "").Trim), "", False, 0, ColonneChiamate, "")
                ' A parameter key that is absent disables its check. The parameter is read again
                ' for every line.
                If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                    ' Appending "" turns a field missing from the request into an empty string, so
                    ' Trim cannot fail. For line key 42 the field read is "sitcontostd_42".
                    If (Request("sitcontostd_" & RigaFattura.Chiave) & "").Trim = "" Then
                        Return "at_contostandard"
                    End If
                End If
                If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                    If (Request("sistccost_" & RigaFattura.Chiave) & "").Trim = "" Then
                        Return "at_centrodicosto"
                    End If
                    ' A line missing both values reports at_centrodicosto, because the cost centre
                    ' is tested first.
                    If (Request("sistvcost_" & RigaFattura.Chiave) & "").Trim = "" Then
                        Return "at_vocedicosto"
                    End If
                End If
            Next

            ' This is also the result when the invoice has no lines.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiSistContabilita"
        End Try
    End Function

    ''' <summary>
    ''' Each line starts from its stored, trimmed codes, and only non-empty posted values replace
    ''' them, so a blank field keeps the existing code. All line updates and the header update share
    ''' one transaction. Any failure rolls back everything and calls VaiSchedaFattura with
    ''' "er_modificadaticont".
    ''' </summary>
    Private Sub SistemaDatiContabilita()
        Dim DB As New OdbcConnection
        Dim MyTrans As OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim ColonneChiamate As String = CStr(1) & "," & CStr(5) & "," & CStr(2) & "," & CStr(3)
            ' The lines are read on the same connection before the transaction begins.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DB, CInt((Request("chiavefattura") & "").Trim), "", False, 0, ColonneChiamate, "")

            Dim CodiceContoD, CodiceContoV, CodiceContoC As String
            CodiceContoD = ""
            CodiceContoV = ""
            CodiceContoC = ""

            ' The transaction starts only after the read, and from here on every write passes
            ' MyTrans.
            MyTrans = DB.BeginTransaction

            Dim FatturaChanged As Boolean = False
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                CodiceContoD = (RigaFattura.ContoProdotto & "").Trim
                CodiceContoV = (RigaFattura.VoceDiCosto & "").Trim
                CodiceContoC = (RigaFattura.CentroDiCosto & "").Trim
                ' When a parameter is disabled, its codes are rewritten with the stored values,
                ' trimmed.
                If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                    If (Request("sitcontostd_" & RigaFattura.Chiave) & "").Trim <> "" Then
                        CodiceContoD = (Request("sitcontostd_" & RigaFattura.Chiave) & "").Trim
                    End If
                End If

                If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                    If (Request("sistccost_" & RigaFattura.Chiave) & "").Trim <> "" Then
                        CodiceContoC = (Request("sistccost_" & RigaFattura.Chiave) & "").Trim
                    End If
                    If (Request("sistvcost_" & RigaFattura.Chiave) & "").Trim <> "" Then
                        CodiceContoV = (Request("sistvcost_" & RigaFattura.Chiave) & "").Trim
                    End If
                End If
                ' Once set, the flag stays True. The comparison uses the untrimmed stored values,
                ' so a stored "C01 " posted back as "C01" counts as a change, because "C01 " <>
                ' "C01".
                If Not FatturaChanged Then
                    If RigaFattura.ContoProdotto <> CodiceContoD OrElse RigaFattura.CentroDiCosto <> CodiceContoC OrElse RigaFattura.VoceDiCosto <> CodiceContoV Then
                        FatturaChanged = True
                    End If
                End If
                ' A False result is turned into an exception carrying the line key, so the catch
                ' block rolls back every line already written.
                If Not FunzioniFattureVendita.ModificaRigaFatturaVenditaDatiCoge(DB, MyTrans, RigaFattura.Chiave, CodiceContoD, CodiceContoC, CodiceContoV, False) Then
                    Throw New Exception("er_ModificaRigaFatturaVenditaCoge_" & RigaFattura.Chiave)
                End If
            Next

            ' The header is updated only after all lines, and it receives FatturaChanged, which is
            ' True if any line's codes differ.
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DB, MyTrans, CInt((Request("chiavefattura") & "").Trim), False, "modificariga", True, False, False, FatturaChanged) Then
                Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            ' VaiSchedaFattura receives the success key before Commit. If Commit throws, the catch
            ' block also calls it with the error key.
            VaiSchedaFattura("ok_modificadaticont")
            MyTrans.Commit()
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' MyTrans is still Nothing when the failure happens before BeginTransaction, for
            ' example while opening the connection or reading the lines.
            If MyTrans IsNot Nothing Then MyTrans.Rollback()
            VaiSchedaFattura("er_modificadaticont")
        Finally
            ' Runs on every path and closes the connection only if it is still open.
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are only logged, so a failure part way leaves the window with whatever controls
    ''' were already added. The window id "windowsistcontaanal" and "toolwindowsistcontaanal" must
    ''' match the keyboard managers, OnCloseWindow and the header button.
    ''' </summary>
    Private Sub GeneraWindowSistemaContabilitaAnalitica()
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim NewWindow As New WebWindow.WebWindow(Login, "windowsistcontaanal", True, Request("container2"))
            NewWindow.Title = Language.Translate("gestiscicontabilitaanalitica", "")
            NewWindow.Width = 800
            NewWindow.Height = 450

            GeneraWindowSistemaContabilitaAnalitica_Tabella_Intestazione(NewWindow)

            ' StartCoan is added to each account's entry count, both in the URL parameter
            ' n_popupconto_<key> and in ControllaTotaleCombinazione. For example, an account with
            ' 2 entries gives 5.
            Dim StartCoan As Integer = 3
            Dim SecurityCheck As String = ""
            Dim SecurityCall As String = ""
            Dim UrlSist As String = "app=" & Uri.EscapeDataString((Request("app") & "").Trim)
            UrlSist &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            UrlSist &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            ' These two fragments close the quoted string and splice in encodeURIComponent calls
            ' on the hidden popup fields. UrlSist is therefore valid only when embedded inside a
            ' single-quoted JavaScript literal, as in the header button's onclick.
            UrlSist &= "&sistcentrodicosto='+ encodeURIComponent($('" & Me.ClientID & "_GestCentroDiCosto_Hidden').value)+'"
            UrlSist &= "&sistvocedicosto='+ encodeURIComponent($('" & Me.ClientID & "_GestVoceDiCosto_Hidden').value)+'"
            Me.GeneraUrl(UrlSist, False, False, True)

            ' Sums Importo per trimmed Contropartita across all accounts. Entries of 100 and 50
            ' with Contropartita "A" give ElencoTotali("A") = 150.
            Dim ElencoTotali As New Dictionary(Of String, Decimal)
            Dim ListaCoanFattura As Dictionary(Of String, ArrayList) = FunzioniFattureVendita.RecuperaListaCoAnFatturaRaggrConto(DB, Request("chiavefattura"), True)
            If ListaCoanFattura IsNot Nothing AndAlso ListaCoanFattura.Count > 0 Then
                For Each Riga As KeyValuePair(Of String, ArrayList) In ListaCoanFattura
                    ' Builds a comma-separated list of hidden-field ids, one per account, in the
                    ' form <ClientID>_HDC_<key>.
                    SecurityCheck &= Me.ClientID & "_HDC_" & (Riga.Key & "").Trim & ","
                    For Each CoanFattura As PWKernel.FunzioniFattureVendita.CoAnFattura In Riga.Value
                        If Not ElencoTotali.ContainsKey((CoanFattura.Contropartita & "").Trim) Then
                            ElencoTotali.Add((CoanFattura.Contropartita & "").Trim, CoanFattura.Importo)
                        Else
                            ElencoTotali((CoanFattura.Contropartita & "").Trim) += CoanFattura.Importo
                        End If
                    Next
                    UrlSist &= "&n_popupconto_" & (Riga.Key & "").Trim & "=" & (Riga.Value.Count + StartCoan)
                Next
            End If
            If (SecurityCheck & "").Trim.EndsWith(",") Then SecurityCheck = (SecurityCheck & "").Trim.TrimEnd(","c)
            ' This second pass is needed because ElencoTotali is complete only after the first
            ' loop. Each account key is looked up as a Contropartita, and a key with no match uses
            ' 0 as its total.
            If ListaCoanFattura IsNot Nothing AndAlso ListaCoanFattura.Count > 0 Then
                For Each Riga As KeyValuePair(Of String, ArrayList) In ListaCoanFattura
                    Dim TotaleAggiornato As Decimal = 0
                    If ElencoTotali.ContainsKey((Riga.Key & "").Trim) Then
                        TotaleAggiornato = ElencoTotali((Riga.Key & "").Trim)
                    End If
                    SecurityCall &= "ControllaTotaleCombinazione('" & Me.ClientID & "'," & (Riga.Value.Count + StartCoan) & ",'" & Me.ClientID & "_HDC_" & (Riga.Key & "").Trim & "','TextVal_" & (Riga.Key & "").Trim & "','Totale_" & (Riga.Key & "").Trim & "'," & TotaleAggiornato.ToString("N", JSFormat) & ");"
                Next
            End If
            ' When the window opens, the per-account total checks run first and the combination
            ' check runs last.
            NewWindow.OnShowWindow = SecurityCall & "ControllaCombinazioni('" & Me.ClientID & "','" & SecurityCheck & "');"

            Dim Tabella As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollsistemacontabilitaanal", 300, True, 750, True, True)
            NewWindow.Controls.Add(Tabella)

            ' The body receives UrlSist after the per-account counts have been appended to it, and
            ' it also receives the totals and the id list.
            Tabella.Body = GeneraWindowSistemaContabilitaAnalitica_Tabella_Body(DB, ListaCoanFattura, UrlSist, ElencoTotali, StartCoan, SecurityCheck)
            Tabella.Header = GeneraWindowSistemaContabilitaAnalitica_Tabella_Header(UrlSist)
            ' The footer is added only for the "gestiscicontabilitaanalitica" action.
            If (Request("azione") & "").Trim = "gestiscicontabilitaanalitica" Then
                Tabella.Footer = GeneraWindowSistemaContabilitaAnalitica_Tabella_Footer(UrlSist)
            End If

            ' Deactivates the two key lists registered below, using the same names.
            NewWindow.OnCloseWindow = "DeActivateActionKeyList('windowsistcontaanal');DeActivateFunctionKeyList('toolwindowsistcontaanal');"
            Me.Controls.Add(NewWindow)

            ' Enter is bound to the control id <ClientID>_ButtonConferma.
            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction With {.EnterKey = Me.ClientID & "_ButtonConferma"}
            Dim ManagerAction As New ControlliGrafici.KeyboardManager(Login, ActionList, "windowsistcontaanal")
            Me.Controls.Add(ManagerAction)

            Dim Manager As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowsistcontaanal")
            Me.Controls.Add(Manager)

            ' The lookup popups in the header refer to these containers as <ClientID>_Container4
            ' and <ClientID>_Container5.
            Dim LayerContainer As New HtmlControls.HtmlGenericControl("DIV")
            LayerContainer.ID = "Container4"
            Me.Controls.Add(LayerContainer)

            Dim LayerContainer2 As New HtmlControls.HtmlGenericControl("DIV")
            LayerContainer2.ID = "Container5"
            Me.Controls.Add(LayerContainer2)

            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a full-width table holding the invoice icon and the translated explanation. On error it
    ''' only logs, and nothing is added to the window.
    ''' </summary>
    Private Sub GeneraWindowSistemaContabilitaAnalitica_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table With {.CssClass = "WhiteTable", .Width = Unit.Percentage(100), .CellPadding = 3, .CellSpacing = 3}

            Dim Riga As New TableRow
            Dim Cella As New TableCell With {.Width = Unit.Pixel(60)}
            Dim Icona As New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium FattureVendita")
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)
            Cella = New TableCell With {.CssClass = "BlueCell", .Width = Unit.Pixel(300), .Text = Language.Translate("spiegazionesistemacontabilitaanal", "")}
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns two header rows. The first row holds the column titles. The second row holds
    ''' cost-centre and cost-item lookups, prefilled from the request, and a bulk-edit button. It
    ''' returns Nothing if any step throws.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilitaAnalitica_Tabella_Header(ByRef Url As String) As Table
        Try
            Dim GestioneCampoCC As PopUpRicerca.PopupRicerca = Nothing
            Dim ButtonCC As HtmlControls.HtmlInputButton = Nothing

            Dim Tabella As New Table With {.CssClass = "CoolGrid"}
            Dim Riga As New TableRow With {.CssClass = "HeaderRow"}
            Dim Cella As New TableHeaderCell With {.Width = Unit.Percentage(33), .Text = Language.Translate("centrodicosto", "")}
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell With {.Width = Unit.Percentage(33), .Text = Language.Translate("vocedicosto", "")}
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell With {.Width = Unit.Percentage(30), .Text = Language.Translate("valore", "")}
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell With {.Width = Unit.Percentage(4), .Text = " "}
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Riga.CssClass = "HeaderRow"
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(33)
            ' The id "GestCentroDiCosto" produces the <ClientID>_GestCentroDiCosto_Hidden field
            ' that UrlSist reads. The value comes back as "sistcentrodicosto", so a reloaded
            ' window keeps the selection.
            GestioneCampoCC = New PopUpRicerca.PopupRicerca(Login, "GestCentroDiCosto", "an_coan_ccost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            GestioneCampoCC.CodeField = "CODICE"
            GestioneCampoCC.DescriptionField = "DESCRIZIONE"
            GestioneCampoCC.Width = Unit.Percentage(90)
            If (Request("sistcentrodicosto") & "").Trim <> "" Then
                GestioneCampoCC.Value = (Request("sistcentrodicosto") & "").Trim
            End If
            Cella.Controls.Add(GestioneCampoCC)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(33)
            ' The same pattern applies for the cost item, through "GestVoceDiCosto" and
            ' "sistvocedicosto".
            GestioneCampoCC = New PopUpRicerca.PopupRicerca(Login, "GestVoceDiCosto", "an_coan_vcost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            GestioneCampoCC.CodeField = "CODICE"
            GestioneCampoCC.DescriptionField = "DESCRIZIONE"
            GestioneCampoCC.Width = Unit.Percentage(90)
            If (Request("sistvocedicosto") & "").Trim <> "" Then
                GestioneCampoCC.Value = (Request("sistvocedicosto") & "").Trim
            End If
            Cella.Controls.Add(GestioneCampoCC)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell With {.Width = Unit.Percentage(28), .Text = " "}
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(6)
            ButtonCC = New HtmlControls.HtmlInputButton
            ' Url goes in without escaping because it already carries JavaScript fragments. Only
            ' container2 is JavaScript-encoded. The request is posted with blocco=true after the
            ' window's key lists are deactivated.
            ButtonCC.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistcontaanal');DeActivateFunctionKeyList('toolwindowsistcontaanal');AjaxExecute('" & Url & "&blocco=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','" & "POST" & "','windowsistcontaanal');")
            ButtonCC.Attributes.Add("title", Language.Translate("modificadatiinblocco", ""))
            ButtonCC.Attributes.Add("class", "ButtonTableEdit")
            Cella.Controls.Add(ButtonCC)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
End Class
