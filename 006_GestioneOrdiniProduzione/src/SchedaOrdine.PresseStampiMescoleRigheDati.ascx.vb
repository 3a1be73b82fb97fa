' Renders the press, mold and compound combination attached to the current production order as
' ASP.NET tables. The summary method looks up the combination from the order's key and writes that
' key back to its caller through a ByRef argument. When the key is positive, it appends a
' read-only table to this control. The header and row-data methods build two separate
' CoolGridSmall tables whose seven columns share the same widths. The second of these lists each
' technical parameter of the combination, using the key the summary returned, with delete and
' modify buttons that post AjaxExecute requests. Every method catches its own exceptions and logs
' them with Login.Utente, and the two functions then return Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniProdotti

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' CombinazioneSuOrdine is an output: the combination key found for Ordine.Chiave is stored in
    ''' it, and StampaTabellaPresseStampiMescole_RigheDati takes that key to load the parameter
    ''' rows. The summary table is added to Me.Controls only when the key is positive.
    ''' </summary>
    Private Sub StampaTabellaPresseStampiMescole_Riassunto(ByRef DBData As Odbc.OdbcConnection, ByRef CombinazioneSuOrdine As Integer)
        Try
            Dim Valore As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, Ordine.Chiave)
            ' The key is written back before the positive check, so the caller receives it even
            ' when it is zero or negative and no table is drawn.
            CombinazioneSuOrdine = Valore.Chiave

            ' A non-positive key means there is nothing to render, so the control is left
            ' unchanged. The caller's key still holds that value.
            If Valore.Chiave > 0 Then
                ' The table is laid out as a spacer row, then a row of four 25% cells for the
                ' selection, compound, press and mold. Next comes a row of mold details and
                ' warnings, then three full-width yes/no rows and a closing spacer.
                Dim Tabella As New Table
                Tabella.CssClass = "WhiteTable"
                Tabella.Width = Unit.Percentage(100)
                Tabella.CellPadding = 3
                Tabella.CellSpacing = 0

                Dim Riga As New TableRow
                Dim Cella As New TableCell
                Cella.ColumnSpan = 4
                Cella.Text = "&nbsp;"
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                Riga = New TableRow
                Riga.CssClass = "WhiteRow"

                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                Cella.Width = Unit.Percentage(25)
                ' Each label is looked up in the Language dictionary, and the key itself is shown
                ' when no translation exists. For example, a missing "mescola" entry displays the
                ' literal text mescola.
                If Language.ContainsKey("combinazioneselezionata") Then Cella.Text = Language.Item("combinazioneselezionata") Else Cella.Text = "combinazioneselezionata"
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(25)
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("mescola") Then Cella.Text = Language.Item("mescola") Else Cella.Text = "mescola"
                ' The cell shows "label : code - description". The description comes from
                ' Utility.GetCodeValue looking the code up in an_prod, which the mold cell below
                ' also uses, while the press is looked up in an_prz_impianti.
                Cella.Text &= " : " & Valore.Mescola & " - " & Utility.GetCodeValue(DBData, "an_prod", Valore.Mescola, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(25)
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("pressa") Then Cella.Text = Language.Item("pressa") Else Cella.Text = "pressa"
                Cella.Text &= " : " & Valore.Pressa & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", Valore.Pressa, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(25)
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("stampo") Then Cella.Text = Language.Item("stampo") Else Cella.Text = "stampo"
                Cella.Text &= " : " & Valore.Stampo & " - " & Utility.GetCodeValue(DBData, "an_prod", Valore.Stampo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)


                Riga = New TableRow
                Riga.CssClass = "WhiteRow"

                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                ' The mold detail is fetched by converting ChiaveDettaglioStampo with CInt. A
                ' value CInt cannot convert throws, and the Catch below then logs it without
                ' adding the table.
                Dim DettaglioStampo As PWKernel.FunzioniProdotti.DettStampo = FunzioniProdotti.RecuperaDettagliStampo(DBData, CInt(Valore.ChiaveDettaglioStampo))
                ' The "stampo" label is reused here, but the value shown is the mold type
                ' description from an_tipostampo, not the mold code shown in the row above.
                If Language.ContainsKey("stampo") Then Cella.Text = Language.Item("stampo") Else Cella.Text = "stampo"
                Cella.Text &= " : " & Utility.GetCodeValue(DBData, "an_tipostampo", DettaglioStampo.TipoStampo, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("numerostampo") Then Cella.Text = Language.Item("numerostampo") Else Cella.Text = "numerostampo"
                Cella.Text &= " : " & DettaglioStampo.NumeroStampo
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("numeroposizioni") Then Cella.Text = Language.Item("numeroposizioni") Else Cella.Text = "numeroposizioni"
                Cella.Text &= " : " & DettaglioStampo.NumeroPosizioni
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                ' When warnings are active, the cell is built by appending to its empty text: the
                ' active-warnings label, ". ", the negative-outcomes label, ": ", then the count.
                ' Otherwise it holds a non-breaking space so the cell keeps its height.
                If Valore.AttivaSegnalazione = True Then
                    Cella.CssClass = "OrangeCell"
                    If Language.ContainsKey("segnalazioniattive") Then Cella.Text &= Language.Item("segnalazioniattive") Else Cella.Text &= "segnalazioniattive"
                    Cella.Text &= ". "
                    If Language.ContainsKey("numeroesitinegativi") Then Cella.Text &= Language.Item("numeroesitinegativi") Else Cella.Text &= "numeroesitinegativi"
                    Cella.Text &= ": " & Valore.NumeroEsitiNegativi
                Else
                    Cella.Text = "&nbsp;"
                End If
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)

                Riga = New TableRow
                Riga.CssClass = "WhiteRow"
                Cella = New TableCell
                Cella.ColumnSpan = 4
                Cella.CssClass = "BlueCell"
                ' The three yes/no rows use fixed Italian text rather than the Language
                ' dictionary. Each shows SI when its Domanda flag is True and NO otherwise.
                If Valore.Domanda1 = True Then
                    Cella.Text = "Piasta intermedia : SI"
                Else
                    Cella.Text = "Piasta intermedia : NO"
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                Riga = New TableRow
                Riga.CssClass = "WhiteRow"
                Cella = New TableCell
                Cella.ColumnSpan = 4
                Cella.CssClass = "BlueCell"
                If Valore.Domanda2 = True Then
                    Cella.Text = "Impostazione blocchi e parametri macchina inizio produzione : SI"
                Else
                    Cella.Text = "Impostazione blocchi e parametri macchina inizio produzione : NO"
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                Riga = New TableRow
                Riga.CssClass = "WhiteRow"
                Cella = New TableCell
                Cella.ColumnSpan = 4
                Cella.CssClass = "BlueCell"
                If Valore.Domanda3 = True Then
                    Cella.Text = "Pulizia inziale area stampaggio : SI"
                Else
                    Cella.Text = "Pulizia inziale area stampaggio : NO"
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                Riga = New TableRow
                Riga.CssClass = "WhiteRow"
                Cella = New TableCell
                Cella.ColumnSpan = 4
                Cella.Text = "&nbsp;"
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
                ' The table is attached only after every row has been built. An exception anywhere
                ' above therefore leaves the control without a partial table.
                Me.Controls.Add(Tabella)
            End If
        Catch ex As Exception
            ' The error is logged with the current user and swallowed, so the caller is not told
            ' that the summary failed. CombinazioneSuOrdine may already hold the key if the
            ' failure came after it was assigned.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a one-row header table whose seven column widths (20, 20, 16, 20, 20, 2 and 2
    ''' percent, totalling 100) match the cells of each row built by
    ''' StampaTabellaPresseStampiMescole_RigheDati. The header is a separate Table, so the caller
    ''' decides where to place it. It returns Nothing if building fails.
    ''' </summary>
    Private Function StampaTabellaPresseStampiMescole_RigheDati_Header() As Table
        Try
            Dim Tabella As New Table
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Tabella.CssClass = "CoolGridSmall"

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            Dim Cella As New TableHeaderCell

            If Language.ContainsKey("parametro") Then Cella.Text = Language.Item("parametro") Else Cella.Text = "parametro"
            Cella.Width = Unit.Percentage(20)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            If Language.ContainsKey("tipo") Then Cella.Text = Language.Item("tipo") Else Cella.Text = "tipo"
            Cella.Width = Unit.Percentage(20)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            If Language.ContainsKey("um") Then Cella.Text = Language.Item("um") Else Cella.Text = "um"
            Cella.Width = Unit.Percentage(16)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            If Language.ContainsKey("valore") Then Cella.Text = Language.Item("valore") Else Cella.Text = "valore"
            Cella.Width = Unit.Percentage(20)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            If Language.ContainsKey("tolleranza") Then Cella.Text = Language.Item("tolleranza") Else Cella.Text = "tolleranza"
            Cella.Width = Unit.Percentage(20)
            Riga.Cells.Add(Cella)

            ' The two narrow unlabeled columns sit above the delete and modify buttons of the data
            ' rows.
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Private Function StampaTabellaPresseStampiMescole_RigheDati(ByRef DBData As Odbc.OdbcConnection, ByRef CombinazioneSuOrdine As Integer) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            ' The returned table takes the same CoolGridSmall class and zero padding and spacing
            ' as the header table, so the columns of the two tables line up.
            Tabella = New Table
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Tabella.CssClass = "CoolGridSmall"
            ' Parameters are loaded by the combination key that the summary method produced. An
            ' empty list yields a table with no rows rather than Nothing.
            Dim Parametri As List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBData, CombinazioneSuOrdine)
            For Each Parametro In Parametri
                Dim Riga As New TableRow
                ' Highlights the parameter currently being edited. The modify button below sends
                ' azione2=modificaparametro and the parameter's key, so on the following render
                ' the matching row gets OrangeRow.
                If Request.Item("azione2") = "modificaparametro" AndAlso Parametro.Chiave = Request.Item("chiave") Then
                    Riga.CssClass = "OrangeRow"
                End If

                Dim Cella As New TableCell
                Cella.Text = Parametro.DescrizioneParametro
                Cella.Width = Unit.Percentage(20)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                ' Type values not listed here leave the type cell empty.
                Select Case Parametro.TipoSpecificaTecnica
                    Case TipoSpecificaTecnica.Descrittivo
                        If Language.ContainsKey("descrittivo") Then Cella.Text = Language.Item("descrittivo") Else Cella.Text = "descrittivo"
                    Case TipoSpecificaTecnica.Booleana
                        If Language.ContainsKey("booleana") Then Cella.Text = Language.Item("booleana") Else Cella.Text = "booleana"
                    Case TipoSpecificaTecnica.ValorePredefinito
                        If Language.ContainsKey("valorepredefinito") Then Cella.Text = Language.Item("valorepredefinito") Else Cella.Text = "valorepredefinito"
                    Case TipoSpecificaTecnica.Numerica
                        If Language.ContainsKey("numerico") Then Cella.Text = Language.Item("numerico") Else Cella.Text = "numerico"
                    Case TipoSpecificaTecnica.Tabellato
                        If Language.ContainsKey("tabellato") Then Cella.Text = Language.Item("tabellato") Else Cella.Text = "tabellato"
                End Select
                Cella.Width = Unit.Percentage(20)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                ' A unit of measure is shown only for numeric parameters that have a non-empty UM
                ' code, resolved to its description through an_unitmisura. Every other row gets an
                ' empty 16% cell.
                If Parametro.TipoSpecificaTecnica = TipoSpecificaTecnica.Numerica Then
                    If Parametro.UM <> "" Then
                        Cella.Text = Utility.GetCodeValue(DBData, "an_unitmisura", Parametro.UM, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                    End If
                End If
                Cella.Width = Unit.Percentage(16)
                Riga.Cells.Add(Cella)

                'Se sono descrittivo o tabellato metto ValoreTestuale            
                'Se sono booleana metto un immagine
                'Se sono numerico metto in base al confronto selezionato. Es ">=9.30 e <=10.30"           
                Cella = New TableCell
                ' For Booleana, Boolean.Parse accepts only "True" or "False" in any letter case.
                ' Any other text, including an empty string, throws a FormatException that aborts
                ' the whole table, and the function returns Nothing.
                Select Case Parametro.TipoSpecificaTecnica
                    Case TipoSpecificaTecnica.Descrittivo
                        Cella.Text = Parametro.ValoreTestuale
                    Case TipoSpecificaTecnica.Booleana
                        Dim Bottone As New HtmlControls.HtmlInputButton
                        Bottone.Attributes.Add("class", If(Boolean.Parse(Parametro.ValoreTestuale), "ButtonTick", "ButtonClose"))
                        Cella.Controls.Add(Bottone)
                        Cella.HorizontalAlign = HorizontalAlign.Center
                        Cella.ToolTip = Parametro.ValoreTestuale
                    Case TipoSpecificaTecnica.ValorePredefinito
                        Cella.Text = Parametro.ValoreTestuale
                    Case TipoSpecificaTecnica.Numerica
                        Select Case Parametro.TipoConfrontoParametro
                            Case TipoConfronto.Uguale
                                ' Numeric values use the "N" format with Decimali digits, so
                                ' Decimali 2 and 9.3 give "9.30", with group separators from the
                                ' current culture. For CompresoTra, 9.3 and 10.3 produce the
                                ' translated "compresotra : 9.30 e 10.30". Comparison kinds not
                                ' listed leave the cell empty.
                                Cella.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "uguale", "") & " : " & Parametro.ValoreNumerico1.ToString("N" & Parametro.Decimali)
                            Case TipoConfronto.Minore
                                Cella.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "minore", "") & " : " & Parametro.ValoreNumerico1.ToString("N" & Parametro.Decimali)
                            Case TipoConfronto.Maggiore
                                Cella.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "maggiore", "") & " : " & Parametro.ValoreNumerico1.ToString("N" & Parametro.Decimali)
                            Case TipoConfronto.CompresoTra
                                Cella.Text = TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "compresotra", "") & " : " & Parametro.ValoreNumerico1.ToString("N" & Parametro.Decimali) & " " & TelnoVan.Extensions.DictionaryExtensions.Translate(Language, "e", "") & " " & Parametro.ValoreNumerico2.ToString("N" & Parametro.Decimali)
                        End Select
                    Case TipoSpecificaTecnica.Tabellato
                        Cella.Text = Parametro.ValoreTestuale
                End Select
                Cella.Width = Unit.Percentage(20)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                If Parametro.TipoSpecificaTecnica = TipoSpecificaTecnica.Numerica Then
                    ' Only numeric parameters show a tolerance. The sign is " - " for Esclusiva
                    ' and " + " for Inclusiva, while Simmetrica and any other kind get " ± ". The
                    ' amount uses the same decimals, so Simmetrica with 0.5 and Decimali 2 gives "
                    ' ± 0.50".
                    Select Case Parametro.TipoTolleranza
                        Case TipoTolleranza.Esclusiva
                            Cella.Text = " - "
                        Case TipoTolleranza.Inclusiva
                            Cella.Text = " + "
                        Case TipoTolleranza.Simmetrica
                            Cella.Text = " ± "
                        Case Else
                            Cella.Text = " ± "
                    End Select
                    Cella.Text &= Parametro.Tolleranza.ToString("N" & Parametro.Decimali)
                End If
                Cella.Width = Unit.Percentage(20)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Dim BottoneElimina As New HtmlControls.HtmlInputButton
                BottoneElimina.Attributes.Add("class", "ButtonDelete")
                ' The delete request repeats the current app, page and azione values from the
                ' query, so the response is produced in the same page context. It then adds
                ' azione2=eliminaparametro, the combination key and this parameter's key, for
                ' example chiavecombinazione=12&chiave=34.
                Dim UrlElimina As String = "app=" & Request.Item("app")
                UrlElimina &= "&page=" & Request.Item("page")
                UrlElimina &= "&azione=" & Request.Item("azione")
                UrlElimina &= "&azione2=eliminaparametro"
                UrlElimina &= "&chiavecombinazione=" & CombinazioneSuOrdine
                UrlElimina &= "&chiave=" & Parametro.Chiave
                GeneraUrl(UrlElimina, True, True, True, True)
                ' The query goes as it is into the single-quoted script literal, where its GeneraUrl
                ' fragments run. The request targets the element whose id is this control's ClientID
                ' plus "_ContainerTableDati", so that element must exist on the page.
                BottoneElimina.Attributes.Add("onclick", "AjaxExecute('" & UrlElimina & "','" & Me.ClientID & "_ContainerTableDati','POST');")
                Cella.Controls.Add(BottoneElimina)
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Dim BottoneModifica As New HtmlControls.HtmlInputButton
                BottoneModifica.Attributes.Add("class", "ButtonModify")
                ' The modify query matches the delete query except for azione2=modificaparametro.
                ' That is the value the row-highlight check above compares against.
                Dim UrlModifica As String = "app=" & Request.Item("app")
                UrlModifica &= "&page=" & Request.Item("page")
                UrlModifica &= "&azione=" & Request.Item("azione")
                UrlModifica &= "&azione2=modificaparametro"
                UrlModifica &= "&chiavecombinazione=" & CombinazioneSuOrdine
                UrlModifica &= "&chiave=" & Parametro.Chiave

                GeneraUrl(UrlModifica, True, True, True, True)
                BottoneModifica.Attributes.Add("onclick", "AjaxExecute('" & UrlModifica & "','" & Me.ClientID & "_ContainerTableDati','POST');")
                ' Double-clicking anywhere on the row sends the same request as the modify button,
                ' targeting the same _ContainerTableDati element.
                Riga.Attributes.Add("ondblclick", "AjaxExecute('" & UrlModifica & "','" & Me.ClientID & "_ContainerTableDati','POST');")
                Cella.Controls.Add(BottoneModifica)
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)
            Next

            Return Tabella
        Catch ex As Exception
            ' Callers receive Nothing on any failure, including a Boolean.Parse error, so they
            ' must check the result before adding it to the page.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
