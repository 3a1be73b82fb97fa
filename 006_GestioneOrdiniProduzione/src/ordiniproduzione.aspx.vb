' Code-behind for a user control that edits the packaging components of a production order and
' opens a window for editing the variants of a production phase. Each packaging routine follows
' the same steps. It opens an ODBC connection to the company database and starts one transaction.
' It calls the FunzioniOrdiniProduzione kernel with that transaction, then commits. It reports
' with ok_modificaimballo through VaiSchedaOrdine, or logs, rolls back and reports
' er_modificaimballo. GeneraWindowVariantiFase builds the phase window from the request and
' delegates the header, body and footer to separate builders, passing the phase it looked up.
#Region "Imports"

Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWKernel.BusinessEntities
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel
Imports System.Globalization
Imports Newtonsoft.Json
Imports PWKernel.FunzioniAnagrafiche

#End Region

#Region "Namespace"

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Updates one packaging component from request values: key, quantity, article multiplier,
    ''' unloading mode and component type. The lookup and the update share one transaction, so they
    ''' commit or roll back together.
    ''' </summary>
    Private Sub ModificaImballo()

        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing

        Try

            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction

            ' CInt throws on a missing or non-numeric key, and the catch block then rolls back and
            ' reports er_modificaimballo.
            Dim chiaveComponente As Integer = CInt(Request("chiavecomponente"))

            'Recupero il componente dell'imballo dell'ordine identificato dalla chiavecomponente
            Dim objComponente As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine = FunzioniOrdiniProduzione.RecuperaComponenteImballoOrdine(cn, tr, chiaveComponente)

            ' A key of zero or less from the lookup means no component was found, and the message
            ' carries the requested key for the log.
            If objComponente.Chiave <= 0 Then Throw New Exception("er_RecuperaComponenteImballoOrdine_" & Request("chiavecomponente"))

            'Quantita componente
            Dim qta As Decimal = New Decimal(0)

            ' Appending "" turns a missing parameter into an empty string, so Trim cannot fail. A
            ' blank quantity leaves qta at zero. Otherwise commas become dots before parsing with
            ' FormatoDecimali, so "2,50" is parsed as "2.50", and the Double result is then
            ' converted to Decimal.
            If Not String.IsNullOrEmpty((Request("quantita") & "").Trim) Then

                'N.B la virgola viene rimpiazzata con il punto per trattare correttamente la conversione in decimal

                qta = New Decimal(Double.Parse(Request("quantita").Replace(",", "."), Me.FormatoDecimali))
            End If


            'Se c'è il valore moltiplicatore articoli
            Dim moltiplicatorearticoli As Integer = 0
            ' The multiplier stays 0 when the parameter is absent or blank, and a non-numeric
            ' value makes CInt throw.
            If Not String.IsNullOrEmpty((Request("multiploarr") & "").Trim) Then
                moltiplicatorearticoli = CInt(Request("multiploarr"))
            End If

            'Modalita scarico
            Dim modscarico As PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Nessuno
            ' Codes other than N, S and V, including a missing parameter, leave the Nessuno value
            ' set just above.
            Select Case (Request("scarico") & "")
                Case "N"
                    modscarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Nessuno
                Case "S"
                    modscarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Sempre
                Case "V"
                    modscarico = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Variabile
            End Select

            'Tipo componente
            Dim tipocomponente As PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi
            Select Case (Request("tipocomponente") & "")
                Case "N"
                    tipocomponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonImpostato
                Case "E"
                    tipocomponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esatto
                Case "I"
                    tipocomponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.Incluso
            End Select
            'Modifico il componente dell'imballo dell'ordine
            If Not FunzioniOrdiniProduzione.ModificaComponenteImballoOrdine _
            (cn,
             tr,
             objComponente.Chiave,
             objComponente.Magazzino,
             qta,
             modscarico,
             tipocomponente,
             moltiplicatorearticoli) Then Throw New Exception("er_ModificaComponenteImballoOrdine_" & objComponente.Chiave)

            ' The commit and close happen before reporting, so Finally closes the connection only
            ' on the error path.
            tr.Commit()
            cn.Close()

            Me.VaiSchedaOrdine("ok_modificaimballo")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' tr is still Nothing if the failure came before BeginTransaction (for example while
            ' opening the connection), so the rollback is skipped in that case.
            If tr IsNot Nothing Then tr.Rollback()
            Me.VaiSchedaOrdine("er_modificaimballo")
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the single component named by chiavecomponente inside a transaction. It reports with
    ''' the same ok and er codes as ModificaImballo.
    ''' </summary>
    Private Sub EliminaImballo()

        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing

        Try

            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction

            'Elimino il componente dell'imballo presente nella tabella ordinicompimballi
            'non elimino il record, lo segno come annullato
            Dim chiaveComponente As Integer = CInt(Request("chiavecomponente"))

            ' A False result is turned into an exception so that the rollback path in the catch
            ' block runs.
            If Not FunzioniOrdiniProduzione.EliminaComponenteImballoOrdine(cn, tr, chiaveComponente) Then Throw New Exception("er_EliminaComponenteImballoOrdine_" & Request("chiavecomponente"))

            tr.Commit()
            cn.Close()

            Me.VaiSchedaOrdine("ok_modificaimballo")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tr IsNot Nothing Then tr.Rollback()
            Me.VaiSchedaOrdine("er_modificaimballo")
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes several components in one transaction, so a failure on any key also undoes the
    ''' deletions already made for earlier keys.
    ''' </summary>
    Private Sub EliminaImballi()

        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing

        Try

            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction

            'Elimino il componente dell'imballo presente nella tabella ordinicompimballi
            'non elimino il record, lo segno come annullato

            Dim chiaviComponenti() As String = Request("chiaviimballi").Split(","c)

            ' chiaviimballi is a comma-separated list. For example "12,15," splits into "12", "15"
            ' and "", and the empty entry is skipped by the test below. A missing parameter makes
            ' Split throw, which ends in the error path.
            For Each chiaveIMB As String In chiaviComponenti

                If (chiaveIMB & "").Trim <> "" Then
                    ' A non-numeric entry makes CInt throw, which rolls back every deletion in the
                    ' batch.
                    If Not FunzioniOrdiniProduzione.EliminaComponenteImballoOrdine(cn, tr, CInt(chiaveIMB)) Then Throw New Exception("er_EliminaComponenteImballoOrdine_" & chiaveIMB)
                End If

            Next chiaveIMB

            tr.Commit()
            cn.Close()

            Me.VaiSchedaOrdine("ok_modificaimballo")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tr IsNot Nothing Then tr.Rollback()
            Me.VaiSchedaOrdine("er_modificaimballo")
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Cancels the components of the package identified by chiaveimballo. It reads the list and
    ''' deletes each element under the same transaction.
    ''' </summary>
    Private Sub EliminaGruppoImballo()

        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing

        Try

            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction

            'Elimino tutti i componenti del gruppo presente nella tabella ordinicompimballi
            'non elimino i record, li segno come annullati

            Dim listaComponentiImballo As ArrayList = FunzioniOrdiniProduzione.RecuperaListaComponentiImballoOrdine(cn, tr, CInt(Request("chiaveimballo")))

            ' Nothing from the kernel is treated as a failed lookup. An empty list is not, and it
            ' commits with nothing deleted.
            If listaComponentiImballo Is Nothing Then Throw New Exception("er_RecuperaImballiDaOrdineGruppo_" & Request("chiaveordine") & "_" & Request("codicegruppoimballo"))

            For Each elemento As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine In listaComponentiImballo
                If Not FunzioniOrdiniProduzione.EliminaComponenteImballoOrdine(cn, tr, elemento.Chiave) Then Throw New Exception("er_EliminaComponenteImballoOrdine_" & elemento.Chiave)
            Next

            tr.Commit()
            cn.Close()

            Me.VaiSchedaOrdine("ok_modificaimballo")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If tr IsNot Nothing Then tr.Rollback()
            Me.VaiSchedaOrdine("er_modificaimballo")
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Builds the popup window for a phase's variants. It finds the phase, assembles the query
    ''' string the footer uses to post back the edited rows, and adds the header and a scroll table
    ''' of stored and blank rows. It also adds a hidden row-selection field and keyboard managers.
    ''' Errors are only logged.
    ''' </summary>
    Private Sub GeneraWindowVariantiFase()
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            ' The id windowvarfasi is reused by OnCloseWindow and by the action keyboard manager
            ' below.
            Dim Window As New WebWindow.WebWindow(Login, "windowvarfasi", True, Request("container2"))
            ' Falls back to the key itself when the language dictionary has no translation.
            If Language.ContainsKey("gestiscivariantifase") Then
                Window.Title = Language("gestiscivariantifase")
            Else
                Window.Title = "gestiscivariantifase"
            End If
            Window.Width = 900
            Window.Height = 450
            ' Values known on the server are escaped here with Uri.EscapeDataString. The per-row
            ' parts added later are JavaScript fragments instead.
            Dim url As String = "app=" & Uri.EscapeDataString((Request("app") & "").Trim)
            url = url & "&page=" & Uri.EscapeDataString(Request("page") & "")
            url = url & "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            url = url & "&chiavefase=" & Uri.EscapeDataString((Request("chiavefase") & "").Trim)
            url = url & "&chiaveordine=" & Uri.EscapeDataString((Request("chiaveordine") & "").Trim)

            Dim ObjFase As New PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            Dim ListVarianti As ArrayList = Nothing
            'Recupero della fase
            If Not String.IsNullOrEmpty((Request("chiavefase") & "").Trim) Then
                ObjFase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(cn, CInt((Request("chiavefase") & "").Trim))
            Else
                ' Without chiavefase, the phase comes from the order key through
                ' RecuperaPrimaFasediProdSoggettaARilevazioni, and CInt throws if chiaveordine is
                ' also missing.
                ObjFase = Me.FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(cn, CInt(Request("chiaveordine")))
            End If

            ' A key of zero or less means no phase was found. The message holds chiavefase, which
            ' is empty when the order path was taken.
            If ObjFase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione_" & (Request("chiavefase") & "").Trim)
            End If

            'Recupero delle varianti dalla fase
            ListVarianti = FunzioniOrdiniProduzione.RecuperaVariantiFasediProduzioneDaFase(cn, ObjFase.Chiave)
            ' numerovariantiinserite and numerovarianteivisualizzate both count stored variants
            ' and stay equal in this method. One goes to the body builder and the other numbers
            ' the URL fields.
            Dim numerovariantiinserite As Integer = 0

            Dim numerovarianteivisualizzate As Integer = 0

            Dim nrvarianti As Integer = 0
            ' NUMVARIANTI sets how many blank rows are offered after the stored ones. It is 0 when
            ' absent or blank, and a non-integer value makes Integer.Parse throw into the catch
            ' block.
            If ListaParametri.ContainsKey("NUMVARIANTI") AndAlso (ListaParametri("NUMVARIANTI") & "").Trim <> "" Then
                nrvarianti = Integer.Parse(ListaParametri("NUMVARIANTI"))
            End If

            ' The total row count starts at the blank rows and grows by one per stored variant.
            ' With 3 stored variants and NUMVARIANTI 2 it ends at 5.
            Dim NumeroVarianteElencate As Integer = nrvarianti

            If Not ListVarianti Is Nothing AndAlso ListVarianti.Count > 0 Then
                For Each objvariante As PWKernel.FunzioniOrdiniProduzione.VarianteFaseDiProduzione In ListVarianti
                    numerovarianteivisualizzate = numerovarianteivisualizzate + 1
                    numerovariantiinserite = numerovariantiinserite + 1
                    NumeroVarianteElencate = NumeroVarianteElencate + 1
                    ' The url is meant to sit inside a single-quoted JavaScript string. Each "'+
                    ' encodeURIComponent(...)+'" closes the literal, reads the text box
                    ' ClientID_TextVar_n when the script runs, and reopens the literal, so the
                    ' values come from the browser fields.
                    url = url & "&variante_" & numerovarianteivisualizzate & "='+ encodeURIComponent($('" & Me.ClientID & "_TextVar_" & numerovarianteivisualizzate & "').value)+'"
                    url = url & "&qta_" & numerovarianteivisualizzate & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQta_" & numerovarianteivisualizzate & "').value)+'"
                    url = url & "&qtasc_" & numerovarianteivisualizzate & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaSc_" & numerovarianteivisualizzate & "').value)+'"
                    url = url & "&qtavers_" & numerovarianteivisualizzate & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaVers_" & numerovarianteivisualizzate & "').value)+'"
                Next
            End If
            'aggiunta Hidden per mantenere la scelta delle righe nella finestra di dettaglio delle varianti della fase 18/09/2014
            Dim hdrighe As New HtmlControls.HtmlInputHidden
            ' The field renders as ClientID_HD_<phase key>, the id that both the URL fragment and
            ' the CostruisciHiddenRighe script refer to. Its value echoes the posted hdrighe, so
            ' the row selection survives the round trip.
            hdrighe.ID = "HD_" & ObjFase.Chiave
            hdrighe.Value = (Request("hdrighe") & "").Trim
            Me.Controls.Add(hdrighe)
            url = url & "&hdrighe='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "').value)+'"
            'Ciclo per il numero di varianti aggiuntive
            For i As Integer = 1 To nrvarianti
                ' Blank rows are numbered after the stored ones: with 3 stored variants, i = 1 and
                ' 2 give indices 4 and 5. In VB the + is evaluated before the &.
                url = url & "&variante_" & numerovarianteivisualizzate + i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextVar_" & numerovarianteivisualizzate + i & "').value)+'"
                url = url & "&qta_" & numerovarianteivisualizzate + i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQta_" & numerovarianteivisualizzate + i & "').value)+'"
                url = url & "&qtasc_" & numerovarianteivisualizzate + i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaSc_" & numerovarianteivisualizzate + i & "').value)+'"
                url = url & "&qtavers_" & numerovarianteivisualizzate + i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaVers_" & numerovarianteivisualizzate + i & "').value)+'"
            Next
            ' numvarianti tells the receiving page how many indexed field groups to read.
            url = url & "&numvarianti=" & NumeroVarianteElencate


            GeneraUrl(url, True, False, False)
            ' The header table is added to the window before the scroll table, so it appears above
            ' the variant rows.
            GeneraWindowVariantiFase_Tabella_Intestazione(Window, cn, ObjFase)
            Dim ObjScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollvariantifase", 350, True, 480, True, True)
            Window.Controls.Add(ObjScrollTable)
            ' The body gets the blank-row count and the stored count so it can render matching
            ' TextVar, TextQta, TextQtaSc and TextQtaVers boxes. The footer gets the
            ' JavaScript-ready url.
            ObjScrollTable.Body = GeneraWindowVariantiFase_Tabella_Body(cn, ListVarianti, nrvarianti, ObjFase, numerovariantiinserite)
            ObjScrollTable.Footer = GeneraWindowVariantiFase_Tabella_Footer(url)
            ' Closing the window switches off both keyboard lists registered below under
            ' windowvarfasi and toolwindowvarfasi.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowvarfasi');DeActivateFunctionKeyList('toolwindowvarfasi');"
            Me.Controls.Add(Window)
            ' On first opening, when there is no prior selection and no stored variants, a script
            ' calls CostruisciHiddenRighe for rows '1' and '2' to seed the hidden field.
            If (Request("hdrighe") & "").Trim = "" AndAlso numerovariantiinserite = 0 Then
                Dim script As New HtmlControls.HtmlGenericControl("SCRIPT")
                script.InnerHtml &= "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',true,'1');"
                script.InnerHtml &= "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ObjFase.Chiave & "',true,'2');"
                Me.Controls.Add(script)
            End If

            Dim piastraactionsrighe As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter in the window triggers the control with id ClientID_ButtonConferma.
            piastraactionsrighe.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ListaKeyAction As New ControlliGrafici.KeyboardManager(Login, piastraactionsrighe, "windowvarfasi")
            Me.Controls.Add(ListaKeyAction)
            ' Aggiungo KeyBoarManager per le Scorciatoie 
            Dim ListaKey As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowvarfasi")
            Me.Controls.Add(ListaKey)
            '----------------------------------------------------
            ' Inserisco il container per il menu e toolbar
            '----------------------------------------------------
            Dim NewContainer As HtmlControls.HtmlGenericControl
            NewContainer = New HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container4"
            Me.Controls.Add(NewContainer)

            NewContainer = New HtmlControls.HtmlGenericControl("DIV")
            NewContainer.ID = "Container5"
            Me.Controls.Add(NewContainer)
            cn.Close()
        Catch ex As Exception
            ' Controls added before a failure stay on the page, since the error is only logged.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table: an icon cell, a translated explanation, and, when the phase exists,
    ''' a second row with the phase description. The ByRef parameters are not reassigned here.
    ''' </summary>
    Private Sub GeneraWindowVariantiFase_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByVal ObjFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
        Try
            Dim Table As New System.Web.UI.WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3
            Dim Row As New System.Web.UI.WebControls.TableRow()
            '-----------------------------------------
            ' Colonna icona
            '-----------------------------------------
            Dim Cell As New System.Web.UI.WebControls.TableCell()
            Cell.Width = Unit.Pixel(60)
            If ObjFase.Chiave > 0 Then
                ' The icon cell spans both rows only when the second row is added. It must use the
                ' same test as the block that creates that row, or the table layout shifts.
                Cell.RowSpan = 2
            End If
            Dim ImgContainer As New HtmlControls.HtmlGenericControl("DIV")
            ImgContainer.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            Cell.Controls.Add(ImgContainer)
            Row.Cells.Add(Cell)

            '--------------------------------------------------
            'Variante
            '--------------------------------------------------
            Cell = New System.Web.UI.WebControls.TableCell()
            Cell.CssClass = "BlueCell"
            Cell.Width = Unit.Pixel(300)
            If Language.ContainsKey("spiegazionevariantifase") Then
                Cell.Text = Language("spiegazionevariantifase")
            Else
                Cell.Text = "spiegazionevariantifase"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            '-----------------------------------------------------------------------------------------------------
            'Se la chiave della fase recuperata è maggiore di 0
            '-----------------------------------------------------------------------------------------------------
            If ObjFase.Chiave > 0 Then
                Row = New System.Web.UI.WebControls.TableRow()
                'Modifico cell per nuova riga con la descrizione della variante della fase
                Cell = New System.Web.UI.WebControls.TableCell()
                Cell.CssClass = "BlueCell"
                Cell.Width = Unit.Pixel(300)
                'Costruisco la descrizione della fase e la assegno alla cell.text
                Dim NomeColonnaDescrizione As String
                ' Looks up DESCRIZIONE in an_prz_fasi where CODICE equals the phase code.
                ' Appending "" turns a Nothing result into empty text.
                NomeColonnaDescrizione = Utility.GetCodeValue(DBData, "an_prz_fasi", ObjFase.CodiceFase, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Cell.Text = NomeColonnaDescrizione
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            End If
            Window.Controls.Add(Table)
        Catch ex As Exception
            ' On error the window gets no header table, and rendering of the rest continues in the
            ' caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
#End Region
