' Saves production-phase variants from posted form fields and builds the popup window used to edit
' production versamento variants. GestisciVariantiFase reads the existing rows on a transaction
' connection and deletes them all. It then inserts one row for each non-empty numbered variant
' field, for every selected phase, commits, and navigates to the order search or the order sheet.
' GeneraWindowVariantiVers loads a rilevazione and its variants grouped by key, renders a window
' with a header table and a scrolling table, and assembles a link whose query string is completed
' in the browser from the edit fields. Both methods log failures through Utility.LogRecord instead
' of rethrowing.
Imports System.Web.UI.Page

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione"

#End Region

#Region "Gestione Ordine"

    ''' <summary>
    ''' Inserisce le varianti di fase di produzione dell'ordine senza rilevazione di ore
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GestisciVariantiFase()
        ' ConnRic serves plain lookups outside the transaction, while ConnInsert owns
        ' MyTransaction and carries every read and write that must be undone together on failure.
        Dim ConnRic As New Odbc.OdbcConnection
        Dim ConnInsert As New Odbc.OdbcConnection
        ' MyTransaction stays Nothing until BeginTransaction succeeds, so the Catch block rolls
        ' back only when a transaction was actually started.
        Dim MyTransaction As Odbc.OdbcTransaction = Nothing

        Try
            ConnRic.ConnectionString = Login.DBAziendaString
            ConnRic.Open()

            ConnInsert.ConnectionString = Login.DBAziendaString
            ConnInsert.Open()
            MyTransaction = ConnInsert.BeginTransaction

            'DETERMINO IL NUM MASSIMO DI VARIANTI
            Dim NumMassimoVarianti As Integer = 0
            If ListaParametri.ContainsKey("NUMVARIANTI") AndAlso If(ListaParametri("NUMVARIANTI"), "").Trim <> "" Then
                NumMassimoVarianti = System.Int32.Parse(ListaParametri("NUMVARIANTI"))
            Else
                NumMassimoVarianti = 5
            End If


            Dim ListaFasiDaSalvare As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = Nothing
            Dim ObJFase As New PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            Dim AnagraficaFase As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione

            Dim ArrayVarianti As ArrayList = Nothing


            'PRELEVO L'UNICA FASE DA MODIFICARE
            If If(Request("chiavefase"), "").Trim <> "" Then
                ' With a chiavefase in the request only that phase is rewritten, and a key that
                ' finds no record (Chiave 0 or less) aborts before anything is deleted. Otherwise
                ' chiaveordine selects every phase of the order together with all of its variants.
                ObJFase = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(ConnRic, CInt(If(Request("chiavefase"), "").Trim))
                If ObJFase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & If(Request("chiavefase"), "").Trim)

                'RECUPERO LE VARIANTI RELATIVE ALLE FASI DELL'ORDINE CHE DEVO SALVARE
                ArrayVarianti = Me.FunzioniOrdiniProduzione.RecuperaVariantiFasediProduzioneDaFase(ConnInsert, MyTransaction, ObJFase.Chiave)

                ' The single phase is wrapped in a list so the insert loop below treats the
                ' single-phase and whole-order cases the same way.
                ListaFasiDaSalvare = New List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
                ListaFasiDaSalvare.Add(ObJFase)
            Else
                'RECUPERO LE VARIANTI RELATIVE ALLE FASI DELL'ORDINE CHE DEVO SALVARE
                ArrayVarianti = Me.FunzioniOrdiniProduzione.RecuperaVariantiFasidiProduzioneDaChiaveOrdine(ConnInsert, MyTransaction, CInt(If(Request("chiaveordine"), "").Trim))

                'PRELEVO L'ELENCO DELLE FASI DA MODIFICARE
                ListaFasiDaSalvare = Me.FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(ConnRic, CInt(If(Request("chiaveordine"), "").Trim))
            End If

            'CANCELLO LE VARIANTI GIA' SALVATE
            If ArrayVarianti IsNot Nothing AndAlso ArrayVarianti.Count > 0 Then
                ' Every previously saved variant of the selected phases is removed inside the
                ' transaction, so the posted fields fully replace them. A failed delete throws,
                ' and the rollback restores the deleted rows.
                For Each VariantePrec As PWKernel.FunzioniOrdiniProduzione.VarianteFaseDiProduzione In ArrayVarianti
                    If Not Me.FunzioniOrdiniProduzione.EliminaVarianteFaseDiProduzione(ConnInsert, MyTransaction, VariantePrec.Chiave) Then
                        Throw New Exception("Er_EliminaVarianteFaseDiProduzione_" & VariantePrec.Chiave)
                    End If
                Next
            End If

            'PER OGNI FASE: INSERISCO PER OGNI VARIANTE LA QUANTITA' (0 SE I CAMPI SONO VUOTI)
            Dim qta As Decimal = 0
            Dim qtavers As Decimal = 0
            Dim qtasc As Decimal = 0
            If ListaFasiDaSalvare IsNot Nothing AndAlso ListaFasiDaSalvare.Count > 0 Then
                For Each Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In ListaFasiDaSalvare
                    ' A phase with a code must match an anagrafica record, otherwise the whole
                    ' save aborts. A phase without a code uses an empty anagrafica, whose
                    ' isStoccaggio is then passed to the insert.
                    If If(Fase.CodiceFase, "").Trim <> "" Then
                        AnagraficaFase = Me.FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(ConnRic, If(Fase.CodiceFase, "").Trim)
                        If If(AnagraficaFase.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & If(Fase.CodiceFase, "").Trim)
                        End If
                    Else
                        AnagraficaFase = New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
                    End If
                    'Recupero QTA ed eventuale Variante
                    If If(Request("numvarianti"), "").Trim <> "" Then
                        ' The same numbered fields variante_1 to variante_N are applied to every
                        ' phase in the list, so in the whole-order case each phase receives an
                        ' identical set of variants. Gaps in the numbering are allowed, because
                        ' empty variante fields are skipped.
                        For i As Integer = 1 To Integer.Parse(If(Request("numvarianti"), "").Trim)
                            'varianti elencate in ordine
                            If If(Request("variante_" & i), "").Trim <> "" Then
                                ' The quantities are reset for each variant, so a field left empty
                                ' is stored as 0 instead of carrying the previous variant's value.
                                qta = 0
                                qtavers = 0
                                qtasc = 0
                                'ora recupero le quantita
                                If If(Request("qta_" & i), "").Trim <> "" Then qta = Decimal.Parse(If(Request("qta_" & i), "").Trim.Replace(",", "."), FormatoDecimali)

                                ' Commas are turned into dots before parsing with FormatoDecimali,
                                ' so a value typed as "2,5" is parsed from "2.5". A field that
                                ' still fails to parse throws, and the whole save is rolled back.
                                If If(Request("qtavers_" & i), "").Trim <> "" Then qtavers = Decimal.Parse(If(Request("qtavers_" & i), "").Trim.Replace(",", "."), FormatoDecimali)

                                If If(Request("qtasc_" & i), "").Trim <> "" Then qtasc = Decimal.Parse(If(Request("qtasc_" & i), "").Trim.Replace(",", "."), FormatoDecimali)

                                ' qtasc is passed before qtavers, which differs from the parse
                                ' order above. A return of 0 or less counts as failure and aborts
                                ' with a message naming the variant and the phase key.
                                If Me.FunzioniOrdiniProduzione.InserisciVarianteFaseDiProduzione( _
                                                                ConnInsert, _
                                                                MyTransaction, _
                                                                Fase.ChiaveOrdine, _
                                                                Fase.Chiave, _
                                                                If(Request("variante_" & i), "").Trim, _
                                                                qta, _
                                                                qtasc, _
                                                                qtavers, _
                                                                AnagraficaFase.isStoccaggio _
                                                                ) <= 0 Then
                                    Throw New Exception("er_InserisciVarianteFaseDiProduzione_" & If(Request("variante_" & i), "").Trim & "_KFASE_" & Fase.Chiave)
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' The commit runs only after all deletes and inserts have succeeded.
            MyTransaction.Commit()
            ConnInsert.Close()

            ' provenienza "ricercaordine" returns to the order search, and any other value goes to
            ' the order sheet; both receive the same message key.
            If If(Request("provenienza"), "").Trim = "ricercaordine" Then
                VaiRicercaOrdine("ok_rilasciaordine")
            Else
                VaiSchedaOrdine("ok_rilasciaordine")
            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown, so no navigation happens after a failure.
            ' The rollback undoes the deletions and inserts made so far.
            Utility.LogRecord(ex, Login.Utente)

            If Not MyTransaction Is Nothing Then
                MyTransaction.Rollback()
            End If
        Finally
            ' This block runs on success and on failure, so both connections are released whatever
            ' happened above.
            If ConnInsert.State <> ConnectionState.Closed Then
                ConnInsert.Close()
            End If
            If ConnRic.State <> ConnectionState.Closed Then
                ConnRic.Close()
            End If
        End Try
    End Sub

#End Region

#Region "Window Varianti Versamenti"

    ''' <summary>
    ''' Genera la window per la gestione delle varianti versamenti (produzione)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowVariantiVers()
        ' Only a read connection is opened because this method renders the window and never
        ' writes.
        Dim ConnRic As New Odbc.OdbcConnection

        Try
            ConnRic.ConnectionString = Login.DBAziendaString
            ConnRic.Open()

            ' The window id windowvarvers is the same name used for its keyboard manager and in
            ' OnCloseWindow below.
            Dim Window As New WebWindow.WebWindow(Login, "windowvarvers", True, Request("container2"))
            ' A missing translation falls back to the key itself as the text, a pattern repeated
            ' for every label in this region.
            If Language.ContainsKey("gestiscivariantivers") Then
                Window.Title = Language("gestiscivariantivers")
            Else
                Window.Title = "gestiscivariantivers"
            End If
            Window.Width = 800
            Window.Height = 450

            ' The link starts with the routing parameters and the rilevazione key, and grows below
            ' with client-side expressions for every edit field.
            Dim StringaLink As String = "app=" & If(Request("app"), "").Trim
            StringaLink = StringaLink & "&page=" & Request("page")
            StringaLink = StringaLink & "&azione=" & Request("azione")

            StringaLink = StringaLink + "&chiaverilevazione=" & If(Request("chiaverilevazione"), "").Trim

            ' A rilevazione key that finds no record throws, which skips rendering entirely; the
            ' exception is only logged.
            Dim ObjRilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = Me.FunzioniOrdiniProduzione.RecuperaRilevazioneOre(ConnRic, CInt(If(Request("chiaverilevazione"), "").Trim))
            If ObjRilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & If(Request("chiaverilevazione"), "").Trim)

            ' Each entry's Value is read below as an ArrayList of VarianteVersProduzione already
            ' saved for this rilevazione.
            Dim ElencoVarianti As Hashtable = Me.FunzioniOrdiniProduzione.RecuperaVariantiVersProdDaRilevazione(ConnRic, ObjRilevazione.Chiave)

            Dim j As Integer = 0
            Dim RecordVisualizzati As Integer = 0


            ' Unlike GestisciVariantiFase, this method sets no default, so without the NUMVARIANTI
            ' parameter no blank rows are added.
            Dim NumMassimoVarianti As Integer = 0
            If ListaParametri.ContainsKey("NUMVARIANTI") AndAlso If(ListaParametri("NUMVARIANTI"), "").Trim <> "" Then
                NumMassimoVarianti = System.Int32.Parse(ListaParametri("NUMVARIANTI"))
            End If

            Dim RecordTotali As Integer = NumMassimoVarianti

            Dim DicRecordVisualizzati As New Hashtable
            Dim ArrayVarianti As ArrayList = Nothing

            For Each coppie As DictionaryEntry In ElencoVarianti
                ArrayVarianti = coppie.Value
                ' The counters restart for each entry, so row numbering starts at 1 for every key.
                j = 0
                RecordVisualizzati = 0
                RecordTotali = NumMassimoVarianti

                If ArrayVarianti IsNot Nothing AndAlso ArrayVarianti.Count > 0 Then
                    For Each Variante As PWKernel.FunzioniOrdiniProduzione.VarianteVersProduzione In ArrayVarianti
                        j += 1
                        RecordVisualizzati += 1
                        ' RecordTotali ends as saved rows plus blank rows. For example, 2 saved
                        ' variants with NUMVARIANTI 5 give j=2, blank rows 3 to 7 and
                        ' numvarianti_key=7.
                        RecordTotali += 1

                        'aggiungo la coppia KPROD_KVERS al link
                        StringaLink = StringaLink & "&variante_" & Variante.KVersamento & "_" & j & "='+ encodeURIComponent($('" & Me.ClientID & "_TextVar_" & Variante.KVersamento & "_" & j & "').value)+'"

                        ' Each fragment closes a JavaScript string literal, inserts
                        ' encodeURIComponent of the matching text box value (looked up by a
                        ' ClientID-prefixed id), and reopens the literal. StringaLink is therefore
                        ' a script expression whose values are read when it runs in the browser.
                        ' Saved rows use the variant's KVersamento in the field names.
                        StringaLink = StringaLink & "&qtasc_" & Variante.KVersamento & "_" & j & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaSc_" & Variante.KVersamento & "_" & j & "').value)+'"

                        StringaLink = StringaLink & "&qtavers_" & Variante.KVersamento & "_" & j & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaVers_" & Variante.KVersamento & "_" & j & "').value)+'"

                    Next
                    ' A key is recorded here only when it has at least one saved variant; the
                    ' later lookup relies on a missing key reading back as 0.
                    DicRecordVisualizzati.Add(coppie.Key, RecordVisualizzati)
                End If

                'ora salvo i tutti hidden delle varianti visualizzati (pag prec e pag attuale) per quella produzione
                Dim hd As New Web.UI.HtmlControls.HtmlInputHidden
                ' The hidden field keeps this key's row list across requests by echoing the posted
                ' hdrighe_ value, and the link sends it back under the same name.
                hd.ID = "HD_" & coppie.Key
                hd.Value = If(Request("hdrighe_" & coppie.Key), "").Trim
                Me.Controls.Add(hd)

                StringaLink = StringaLink & "&hdrighe_" & coppie.Key & "='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & coppie.Key & "').value)+'"

                'aggiungo tutte le coppie var_KPROD_KVERS e qta_KPROD_KVERS dalla seconda pagina in poi
                For i As Integer = 1 To NumMassimoVarianti
                    ' Blank rows continue the numbering after the saved ones, from j+1 to
                    ' j+NUMVARIANTI, and use the entry key rather than KVersamento in the field
                    ' names.
                    StringaLink = StringaLink & "&variante_" & coppie.Key & "_" & (j + i) & "='+ encodeURIComponent($('" & Me.ClientID & "_TextVar_" & coppie.Key & "_" & (j + i) & "').value)+'"

                    StringaLink = StringaLink & "&qtasc_" & coppie.Key & "_" & (j + i) & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaSc_" & coppie.Key & "_" & (j + i) & "').value)+'"

                    StringaLink = StringaLink & "&qtavers_" & coppie.Key & "_" & (j + i) & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaVers_" & coppie.Key & "_" & (j + i) & "').value)+'"

                Next
                StringaLink = StringaLink & "&numvarianti_" & coppie.Key & "=" & RecordTotali
            Next

            Dim ScriptOpenC2 As Web.UI.HtmlControls.HtmlGenericControl = Nothing

            For Each ProdNotPresent As DictionaryEntry In ElencoVarianti
                ' se nella chiamata/postback non ho chiavi delle produzioni, annullo le relative hidden

                RecordVisualizzati = CInt(DicRecordVisualizzati(ProdNotPresent.Key))
                ' CInt of a missing Hashtable entry gives 0, so this branch runs for a key with no
                ' saved variants and no posted hdrighe_ value. It emits a script that calls
                ' CostruisciHiddenRighe on that key's hidden field with '1' and then '2'.
                If If(Request("hdrighe_" & ProdNotPresent.Key), "").Trim = "" AndAlso RecordVisualizzati = 0 Then
                    ScriptOpenC2 = New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    With ScriptOpenC2
                        .InnerHtml &= "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ProdNotPresent.Key & "',true,'1');"
                        .InnerHtml &= "CostruisciHiddenRighe('" & Me.ClientID & "_HD_" & ProdNotPresent.Key & "',true,'2');"
                    End With
                    Me.Controls.Add(ScriptOpenC2)
                End If
            Next

            'Creo Link per il Body,link diviso perchè cambia pag
            GeneraUrl(StringaLink, True, False, False)

            'Creo Title e Head Table
            GeneraWindowVariantiVers_Tabella_Intestazione(Window, ObjRilevazione)

            ' The footer receives the finished StringaLink, so all link building must be complete
            ' before this point.
            Dim Tabella As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollvariantivers", 350, True, 780, True, True)
            Window.Controls.Add(Tabella)

            ' The body receives the same NumMassimoVarianti and DicRecordVisualizzati used to
            ' build the link, which keeps the rendered fields in line with the field names the
            ' link reads.
            Tabella.Body = GeneraWindowVariantiVers_Tabella_Body(ConnRic, ElencoVarianti, NumMassimoVarianti, DicRecordVisualizzati)

            'Creo Footer(Other Buttons) e accodo il link
            Tabella.Footer = GeneraWindowVariantiVers_Tabella_Footer(StringaLink)

            ' Closing the window deactivates both keyboard lists created below under the names
            ' windowvarvers and toolwindowvarvers.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowvarvers');DeActivateFunctionKeyList('toolwindowvarvers');"
            Me.Controls.Add(Window)

            Dim ButtonsListAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter inside the window is bound to the control with id
            ' ClientID_ButtonConferma.
            ButtonsListAction.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim ListaShortcutWindowback As New ControlliGrafici.KeyboardManager(Login, ButtonsListAction, "windowvarvers")
            Me.Controls.Add(ListaShortcutWindowback)

            Dim ListaShortcutToolbarWindow As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowvarvers")
            Me.Controls.Add(ListaShortcutToolbarWindow)

            Dim controlName As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            controlName.ID = "Container4"
            Me.Controls.Add(controlName)

            Dim controlName2 As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            controlName2.ID = "Container5"
            Me.Controls.Add(controlName2)


            ConnRic.Close()
        Catch ex As Exception
            ' The failure is only logged. Controls added before it stay on the page, and the
            ' window itself appears only if execution reached the line that adds it.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnRic.State <> ConnectionState.Closed Then
                ConnRic.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table from an icon cell and an explanation cell, plus a second row with
    ''' the rilevazione quantity when ObJRilevazione has a positive key. Errors are logged, and the
    ''' window is then left without a header.
    ''' </summary>
    Private Sub GeneraWindowVariantiVers_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal ObJRilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre)
        Try
            'Creo Tabella Head 
            Dim MyTable As New System.Web.UI.WebControls.Table
            MyTable.CssClass = "WhiteTable"
            MyTable.Width = Web.UI.WebControls.Unit.Percentage(100)
            MyTable.CellPadding = 3
            MyTable.CellSpacing = 3

            'Visualizzo in alto a sx l'icona
            Dim myrow As New System.Web.UI.WebControls.TableRow

            Dim mycell As New System.Web.UI.WebControls.TableCell
            mycell.Width = System.Web.UI.WebControls.Unit.Pixel(60)
            ' The icon spans two rows only when the quantity row is added below, so the icon sits
            ' beside both rows.
            If ObJRilevazione.Chiave > 0 Then mycell.RowSpan = 2
            Dim ImgGruppo As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ImgGruppo.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            mycell.Controls.Add(ImgGruppo)
            myrow.Cells.Add(mycell)

            mycell = New System.Web.UI.WebControls.TableCell
            mycell.CssClass = "BlueCell"
            mycell.Width = System.Web.UI.WebControls.Unit.Pixel(300)
            If Language.ContainsKey("spiegazionevariantivers") Then
                mycell.Text = Language("spiegazionevariantivers")
            Else
                mycell.Text = "spiegazionevariantivers"
            End If
            myrow.Cells.Add(mycell)

            MyTable.Rows.Add(myrow)

            If ObJRilevazione.Chiave > 0 Then
                'stampo la quantita' della rilevazione
                myrow = New System.Web.UI.WebControls.TableRow

                mycell = New System.Web.UI.WebControls.TableCell
                mycell.CssClass = "BlueCell"
                mycell.Width = System.Web.UI.WebControls.Unit.Pixel(300)
                If Language.ContainsKey("quantitaprodotta") Then
                    mycell.Text = Language("quantitaprodotta")
                Else
                    mycell.Text = "quantitaprodotta"
                End If
                ' N0 rounds the quantity to a whole number and adds the current culture's group
                ' separators.
                mycell.Text &= " " & ObJRilevazione.Quantita.ToString("N0")
                myrow.Cells.Add(mycell)
                MyTable.Rows.Add(myrow)
            End If

            Window.Controls.Add(MyTable)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

End Class
