' Builds and runs two row actions on sales invoice lines inside the OperazioniFatture user
' control: editing a line's product description and deleting lines, each for stored invoice lines
' and for lines held in the transit area. Each action is a two-step round trip. A Genera method
' adds a popup whose button posts back through AjaxExecute with the same app, page and azione plus
' confermato. The matching execute method then reads the request, writes to the company database
' inside an ODBC transaction when there is something to change, and navigates with an ok_ or er_
' message key. The azione value picks the normal or in-transit variant, and chiaveriga or
' chiavirighefatturavendita carry the line keys. Every method catches its own exceptions and logs
' them with Utility.LogRecord and the current user.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"
#End Region

#Region "Finestre"
    ''' <summary>
    ''' Assembles the description-edit popup: a window created with the container2 request value,
    ''' the header and form from GeneraWindowModificaDescrizione_Tabella, and two keyboard managers.
    ''' The managers are registered under the names that OnCloseWindow and the confirm button later
    ''' deactivate, so those names must stay in step.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizioneRigaFattureVendita()
        Try
            Dim MyWindow As New WebWindow.WebWindow(Me.Login, "windowmodificadescrizione", True, Request("container2"))
            If Me.Language.ContainsKey("titolomodificadescrizione") Then
                ' Language lookups fall back to showing the key itself when no translation exists,
                ' here and throughout the file.
                MyWindow.Title = Me.Language("titolomodificadescrizione")
            Else
                MyWindow.Title = "titolomodificadescrizione"
            End If
            MyWindow.Width = 400
            MyWindow.Height = 200
            GeneraWindowModificaDescrizione_Tabella(MyWindow)
            ' Closing the window turns off the same two keyboard lists that the confirm button
            ' deactivates before posting.
            MyWindow.OnCloseWindow = "DeActivateActionKeyList('windowmodificadescrizione');DeActivateFunctionKeyList('toolwindowmodificadescrizione');"
            Me.Controls.Add(MyWindow)

            Dim ActionKeysList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' Enter triggers the confirm button; the id is this control's ClientID joined to the
            ' ButtonConferma ID given to the button in the form table.
            ActionKeysList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KASelezioneRighe As New ControlliGrafici.KeyboardManager(Me.Login, ActionKeysList, "windowmodificadescrizione")
            Me.Controls.Add(KASelezioneRighe)

            Dim KA As New ControlliGrafici.KeyboardManager(Me.Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction(), "toolwindowmodificadescrizione")
            Me.Controls.Add(KA)

            ' Two empty DIVs with fixed IDs are added to the control after the window and its
            ' keyboard managers.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table, then a form with one description textbox and a confirm button. The
    ''' initial text depends on azione: modificadescrizioneriga loads a stored invoice line,
    ''' modificadescrizionerigaintransito loads a transit line, and any other value leaves it empty.
    ''' A key of zero or less, or a chiaveriga that CInt cannot convert, ends the method in the
    ''' Catch after the header is already in the window, so the window appears without its form.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizione_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowModificaDescrizione_Tabella_Intestazione(Window)

            Dim descProdotto As String = ""
            Dim riga As PWKernel.FunzioniFattureVendita.RigaFattura

            Dim riga_InTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito
            If (Request("azione") & "").Trim = "modificadescrizioneriga" Then
                riga = Me.FunzioniFattureVendita.RecuperaRigaFatturaVendita(CInt(Request("chiaveriga")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                If riga.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaVendita_" & Request("chiaveriga"))
                End If
                descProdotto = riga.DescrizioneProdotto
            Else
                If (Request("azione") & "").Trim = "modificadescrizionerigaintransito" Then
                    riga_InTransito = Me.FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(CInt(Request("chiaveriga")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                    If riga_InTransito.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & Request("chiaveriga"))
                    End If
                    descProdotto = riga_InTransito.DescrizioneProdotto
                End If
            End If


            Dim TextDescProdotto As TextBox = Nothing
            'tabella Principale
            Dim MainTable As New Table
            MainTable.CssClass = "PadTable"
            MainTable.Width = Unit.Percentage(100)

            Dim MainRow As New TableRow
            Dim MainCell As New TableCell
            MainCell.CssClass = "PadCell"

            'tabella figlia
            Dim Table1 As New Table
            Table1.CssClass = "WhiteTable"
            Table1.Width = Unit.Percentage(100)
            Table1.CellPadding = 1
            Table1.CellSpacing = 0

            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            Cell1.Width = Unit.Percentage(30)
            Cell1.CssClass = "BlueCell"
            If Language.ContainsKey("descrizione") Then
                Cell1.Text = Language("descrizione")
            Else
                Cell1.Text = "descrizione"
            End If
            Row1.Cells.Add(Cell1)

            Cell1 = New TableCell
            Cell1.Width = Unit.Percentage(70)
            TextDescProdotto = New TextBox
            TextDescProdotto.ID = "TextDescProdotto"
            TextDescProdotto.Width = Unit.Percentage(90)
            TextDescProdotto.CssClass = "InputWhite"
            TextDescProdotto.MaxLength = 255
            ' A non-blank descprodotto in the request takes precedence over the stored
            ' description; a blank or whitespace-only one, as on the rebuild after an empty
            ' submission, falls back to the stored text.
            If (Request("descprodotto") & "").Trim <> "" Then
                TextDescProdotto.Text = Request("descprodotto")
            Else
                TextDescProdotto.Text = descProdotto
            End If
            Cell1.Controls.Add(TextDescProdotto)
            Row1.Cells.Add(Cell1)

            Table1.Rows.Add(Row1)

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.HorizontalAlign = HorizontalAlign.Right
            Cell1.ColumnSpan = 2
            Cell1.Text = "&nbsp;"
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.HorizontalAlign = HorizontalAlign.Right
            Cell1.ColumnSpan = 2
            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ' US ends up inside a single-quoted JavaScript literal in AjaxExecute('...'), so each
            ' server value is passed through JavaScriptStringEncode first.
            Dim US As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            US += "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            US += "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            US += "&confermato=true"
            ' This piece closes the literal, concatenates the textbox's current value URL-encoded
            ' at click time, and reopens it; typing A&B posts descprodotto=A%26B.
            US += "&descprodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextDescProdotto').value) +'"
            US += "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga") & "")
            ' The GeneraUrl flags differ between the two actions; with any other azione GeneraUrl
            ' is not called on US.
            If (Request("azione") & "").Trim = "modificadescrizioneriga" Then
                GeneraUrl(US, True, False, True)
            Else
                If (Request("azione") & "").Trim = "modificadescrizionerigaintransito" Then
                    GeneraUrl(US, True, True, False)
                End If
            End If
            ' The click deactivates both keyboard lists, then posts US with POST, passing
            ' container2 and the window name windowmodificadescrizione to AjaxExecute.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificadescrizione');DeActivateFunctionKeyList('toolwindowmodificadescrizione');AjaxExecute('" & US & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowmodificadescrizione');")
            Cell1.Controls.Add(ButtonConferma)
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            MainCell.Controls.Add(Table1)
            MainRow.Cells.Add(MainCell)
            MainTable.Rows.Add(MainRow)
            Window.Controls.Add(MainTable)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header row with an icon DIV (classes IconDiv FattureVendita) in a 60-pixel cell
    ''' beside the translated heading text.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'GESTIONE INTESTAZIONE
            Dim Table1 As New Table
            Table1.CssClass = "WhiteTable"
            Table1.Width = Unit.Percentage(100)
            Table1.CellPadding = 3
            Table1.CellSpacing = 0
            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            Cell1.Width = Unit.Pixel(60)
            Dim div1 As New HtmlControls.HtmlGenericControl("DIV")
            div1.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell1.Controls.Add(div1)
            Row1.Cells.Add(Cell1)
            Cell1 = New TableCell
            Cell1.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionemodificadescrizione") Then
                Cell1.Text = Language("intestazionemodificadescrizione")
            Else
                Cell1.Text = "intestazionemodificadescrizione"
            End If
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            Table1.Rows.Add(Row1)
            Window.Controls.Add(Table1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Esegui"
    ''' <summary>
    ''' Runs on confirmation for a stored invoice line. A blank or whitespace-only description
    ''' rebuilds the edit window and adds a message window for the at_descrizione key instead of
    ''' writing. Otherwise the line and its invoice header are read on d. A transaction is opened
    ''' and ModificaRigaFatturaVendita called only if the trimmed texts differ. Input ' Vite M6'
    ''' against a stored 'Vite M6 ' therefore commits nothing, yet still ends with
    ''' ok_modificadescrizione.
    ''' </summary>
    Private Sub ModificaDescrizioneRigaFattureVendita()
        ' Connections are created before the Try so Finally can test State even when they were
        ' never opened.
        Dim d As New OdbcConnection
        Dim t As OdbcTransaction = Nothing
        Dim dAz As New OdbcConnection
        Try
            Dim descProdotto As String = (Request("descprodotto") & "").Trim
            If descProdotto <> "" Then
                d.ConnectionString = Login.DBAziendaString
                d.Open()
                ' dAz is a second connection on the same DBAziendaString, passed to
                ' ModificaRigaFatturaVendita ahead of d and its transaction.
                dAz.ConnectionString = Login.DBAziendaString
                dAz.Open()
                Dim riga As PWKernel.FunzioniFattureVendita.RigaFattura = Me.FunzioniFattureVendita.RecuperaRigaFatturaVendita(d, CInt(Request("chiaveriga")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                If riga.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaVendita_" & Request("chiaveriga"))
                End If


                If riga.DescrizioneProdotto.Trim <> descProdotto.Trim Then
                    Dim fatturaIntestazione As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Me.FunzioniFattureVendita.RecuperaTestataFatturaVendita(d, CInt(riga.ChiaveFattura))
                    If fatturaIntestazione.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & riga.ChiaveFattura)
                    End If
                    ' The transaction starts only after both reads, so the line and header are
                    ' read outside it.
                    t = d.BeginTransaction
                    Dim distintaBaseMellalia As Boolean = False
                    ' Boolean.Parse accepts only True or False, case-insensitively. Any other
                    ' DISTINTABASEELOS value throws here after BeginTransaction, and the Catch
                    ' rolls that transaction back.
                    If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) = True Then
                        distintaBaseMellalia = True
                    End If
                    ' The stored row and invoice header values are passed back unchanged, and
                    ' descProdotto is the only value taken from the request. distintaBaseMellalia
                    ' fills two argument positions.
                    If Not Me.FunzioniFattureVendita.ModificaRigaFatturaVendita(dAz, d, t, riga.Chiave, riga.Prodotto, riga.Quantita, riga.Prezzo, riga.Sconto1, riga.Sconto2, riga.Sconto3, riga.Sconto4, riga.Sconto5, riga.Sconto6, riga.Sconto7, riga.Sconto8, riga.Sconto9, riga.ScontoNC, riga.CodiceIva, riga.Capozona, riga.ProvvigioneCapozona, riga.Agente, riga.ProvvigioneAgente, riga.Negozio, riga.ProvvigioneNegozio, riga.Riferimenti, riga.DataRiferimenti, riga.ContoProdotto, riga.Omaggio, distintaBaseMellalia, distintaBaseMellalia, True, descProdotto, riga.Promozione, True, fatturaIntestazione.ScontoPagamento, fatturaIntestazione.tipoScontoPag, riga.CentroDiCosto, riga.VoceDiCosto, fatturaIntestazione.Valuta, fatturaIntestazione.Cambio, riga.UMVendita, riga.QuantitaVendita, riga.PrezzoVendita, riga.Commessa, riga.Magazzino) Then
                        Throw New Exception("er_ModificaRigaFatturaVendita_" & Request("chiaveriga"))
                    End If
                    t.Commit()
                End If
                d.Close()
                dAz.Close()
                VaiSchedaFattura("ok_modificadescrizione")
            Else
                GeneraWindowModificaDescrizioneRigaFattureVendita()
                Dim messaggio As New WebWindow.PWWindow(Me.Login, Me.Language, Me.ListaFunzioni, CObj("at_descrizione"), Me.Request, "", "", "", "", "", "")
                Me.Controls.Add(messaggio)
            End If
        Catch ex As Exception
            ' t is assigned only once a transaction has begun, so failures before that point, such
            ' as a non-numeric chiaveriga, skip the rollback and go straight to logging and the
            ' er_modificadescrizione message.
            If t IsNot Nothing Then t.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificadescrizione")
        Finally
            If d.State <> ConnectionState.Closed Then d.Close()
            If dAz.State <> ConnectionState.Closed Then dAz.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ModificaDescrizioneRigaFattureVendita for a transit-area line. It uses a single
    ''' connection, reads no invoice header, and lets ModificaRigaFatturaVenditaInTransito do the
    ''' write; both outcomes navigate through VaiAreaTransitoRigheFattura.
    ''' </summary>
    Private Sub ModificaDescrizioneRigaFattureVenditaInTransito()
        Dim d As New OdbcConnection
        Dim t As OdbcTransaction = Nothing
        Try
            Dim descProdotto As String = (Request("descprodotto") & "").Trim
            If descProdotto <> "" Then
                d.ConnectionString = Login.DBAziendaString
                d.Open()

                Dim riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = Me.FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(d, CInt(Request("chiaveriga")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                If riga.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito_" & Request("chiaveriga"))
                End If

                If riga.DescrizioneProdotto.Trim <> descProdotto.Trim Then
                    t = d.BeginTransaction
                    If Not Me.FunzioniFattureVendita.ModificaRigaFatturaVenditaInTransito(d, t, riga.Chiave, riga.Prodotto, riga.Quantita, riga.Prezzo, riga.Sconto1, riga.Sconto2, riga.Sconto3, riga.Sconto4, riga.Sconto5, riga.Sconto6, riga.Sconto7, riga.Sconto8, riga.Sconto9, riga.ScontoNC, riga.CodiceIva, riga.Capozona, riga.ProvvigioneCapozona, riga.Agente, riga.ProvvigioneAgente, riga.Negozio, riga.ProvvigioneNegozio, riga.Riferimenti, riga.DataRiferimenti, riga.Omaggio, descProdotto, riga.Promozione, riga.CentroDiCosto, riga.VoceDiCosto, riga.ContoStandard, riga.UMVendita, riga.QuantitaVendita, riga.PrezzoVendita, riga.Commessa) Then
                        Throw New Exception("er_ModificaRigaFatturaVenditaInTransito_" & Request("chiaveriga"))
                    End If

                    t.Commit()
                End If
                d.Close()
                VaiAreaTransitoRigheFattura("ok_modificadescrizione")
            Else
                ' An empty description reuses the shared window builder, which reads azione again
                ' to load the transit line's stored text.
                GeneraWindowModificaDescrizioneRigaFattureVendita()
                Dim messaggio As New WebWindow.PWWindow(Me.Login, Me.Language, Me.ListaFunzioni, CObj("at_descrizione"), Me.Request, "", "", "", "", "", "")
                Me.Controls.Add(messaggio)
            End If
        Catch ex As Exception
            If t IsNot Nothing Then t.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_modificadescrizione")
        Finally
            If d.State <> ConnectionState.Closed Then d.Close()

        End Try
    End Sub

#End Region

#Region "Elimina"
    ''' <summary>
    ''' Asks for confirmation before deleting lines. The keys from chiavirighefatturavendita and
    ''' chiavirighefatturasolovalori are carried into the yes and no actions, which post the same US
    ''' and differ only in confermato=true or confermato=false.
    ''' </summary>
    Private Sub GeneraWindowEliminaRigheFattura()
        Try
            Dim MyWindow As New WebWindow.QuestionWindow(Me.Login, "windoweliminarighefattura")
            MyWindow.Width = 300
            MyWindow.Height = 100
            If Language.ContainsKey("eliminarighefattura") Then
                MyWindow.Title = Language("eliminarighefattura")
            Else
                MyWindow.Title = "eliminarighefattura"
            End If
            If Language.ContainsKey("domandaeliminarighefattura") Then
                MyWindow.Message &= Language("domandaeliminarighefattura")
            Else
                MyWindow.Message &= "domandaeliminarighefattura"
            End If

            Dim US As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            US += "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            US += "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            ' Each key list goes through Utility.ValidateString with the Primitive match type
            ' before being placed inside encodeURIComponent('...'), so the browser URL-encodes the
            ' comma-separated list when an answer is clicked.
            US += "&chiavirighefatturavendita='+ encodeURIComponent('" & Utility.ValidateString(Request("chiavirighefatturavendita") & "", TelnoVan.TelnoVan.MatchType.Primitive) & "')+'"
            US += "&chiavirighefatturasolovalori='+ encodeURIComponent('" & Utility.ValidateString(Request("chiavirighefatturasolovalori") & "", TelnoVan.TelnoVan.MatchType.Primitive) & "')+'"
            GeneraUrl(US, True, True, True)

            MyWindow.ActionOnYes = "AjaxExecute('" & US & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            MyWindow.ActionOnNo = "AjaxExecute('" & US & "&confermato=false','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            Me.Controls.Add(MyWindow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes each stored invoice line whose key is listed in chiavirighefatturavendita. All
    ''' deletions share one transaction opened before the loop, so a single failed deletion rolls
    ''' back the ones already made.
    ''' </summary>
    Private Sub EliminaRigheFattura()
        Dim d As New OdbcConnection
        Dim t As OdbcTransaction = Nothing
        Dim dAz As New OdbcConnection
        Try
            d.ConnectionString = Login.DBAziendaString
            d.Open()
            t = d.BeginTransaction
            dAz.ConnectionString = Login.DBAziendaString
            dAz.Open()
            Dim vettorechiavirigafattura As String() = (Request("chiavirighefatturavendita") & "").ToString.Trim.Split(","c)
            For Each chiave As String In vettorechiavirigafattura
                If (chiave & "").ToString.Trim <> "" Then
                    If Not Me.FunzioniFattureVendita.EliminaRigaFatturaVendita(dAz, d, t, CInt(chiave), True, True, True, True) Then
                        Throw New Exception("er_EliminaRigaFatturaVendita")
                    End If
                End If
            Next
            t.Commit()
            d.Close()
            dAz.Close()

            ' Both outcomes here navigate to the transit-area view, carrying either
            ' ok_eliminarighefattura or er_eliminarighefattura.
            VaiAreaTransitoRigheFattura("ok_eliminarighefattura")
        Catch ex As Exception
            If t IsNot Nothing Then t.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_eliminarighefattura")
        Finally
            If d.State <> ConnectionState.Closed Then d.Close()
            If dAz.State <> ConnectionState.Closed Then dAz.Close()

        End Try
    End Sub


    ''' <summary>
    ''' Same batch deletion for transit-area lines: one connection and one transaction, with
    ''' EliminaRigaFatturaVenditaInTransito called once per non-blank key and any failure rolling
    ''' back the whole list.
    ''' </summary>
    Private Sub EliminaRigheInTransito()
        Dim d As New OdbcConnection
        Dim t As OdbcTransaction = Nothing

        Try
            d.ConnectionString = Login.DBAziendaString
            d.Open()
            t = d.BeginTransaction
            Dim vettorechiavirigafattura As String() = (Request("chiavirighefatturavendita") & "").ToString.Trim.Split(","c)
            For Each chiave As String In vettorechiavirigafattura
                If (chiave & "").ToString.Trim <> "" Then
                    If Not Me.FunzioniFattureVendita.EliminaRigaFatturaVenditaInTransito(d, t, CInt(chiave)) Then
                        Throw New Exception("er_EliminaRigaFatturaVenditaInTransito")
                    End If
                End If
            Next
            t.Commit()
            d.Close()
            VaiAreaTransitoRigheFattura("ok_eliminarighefattura")
        Catch ex As Exception
            If t IsNot Nothing Then t.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_eliminarighefattura")
        Finally
            If d.State <> ConnectionState.Closed Then d.Close()

        End Try
    End Sub

#End Region

End Class
