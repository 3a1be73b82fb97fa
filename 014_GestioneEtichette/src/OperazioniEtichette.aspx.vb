' Builds the form inside the label-printing window for one production deposit, as an ASP.NET Table
' that the caller places in the page. A base query string is built from the current request. Each
' print configuration found for the product, nation, element and user gets one or more rows, each
' with a quantity box and a label-count box. The rows are prefilled from the posted values or from
' the packaging capacity. The add and confirm buttons post everything back through AjaxExecute, so
' the window is rebuilt from the request each time, and the posted counts decide how many rows
' each configuration gets.
Imports TelnoVan
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Globalization
Imports PWKernel
Imports System.Web
Imports System.Math

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Informazioni Ordine Produzione"

    ''' <summary>
    ''' Restituisce la tabella contenente le Informazioni dei Dati Di Copia per il dato versamento
    ''' </summary>
    ''' <param name="ObjVersProd">Oggetto che rappresenta Il Versamento produzione</param>
    ''' <returns></returns>
    ''' <remarks>Tabella Generata. In Caso di errore restituisce un valore NO Dato (Funzione Utlizzata Per le Informazioni)</remarks>
    Private Function GeneraWindowStampaEtichette_Esterne_Dati_OrdPrzVers(ByRef DBData As OdbcConnection, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione,
                                                                         ByVal ObjVersProd As FunzioniOrdiniProduzione.VersamentoProduzione,
                                                                         ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Table
        ' Any exception raised below, including a failed parse of a posted value, is logged and
        ' turns the whole result into Nothing instead of a partial table.
        Try


            Dim ConfigurazioneStampa_lst As ArrayList = Nothing
            Dim ConfigurazioneSingolaStampa As FunzioniStampe.ConfigurazioneStampa = Nothing

            Dim NumeroEtichette_int As Integer = Nothing

            Dim ElementoGrid As TableRow = Nothing
            Dim CellaGrid As TableCell = Nothing
            Dim TextBoxInserimento As TextBox = Nothing

            Dim ColumnHeader_str As String = String.Empty

            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            ' Str collects the base query string plus the client-side expressions that read each
            ' textbox. S collects the per-configuration row counts. Dynamicids maps
            ' "depositKey_configKey-index" to the add button of that configuration's last row.
            Dim Str As String = ""
            Dim S As String = ""
            Dim ButtonAdd As HtmlInputButton = Nothing
            Dim Dynamicids As New SortedList

            ' Each value is passed through ValoreParametroScript so it can be placed inside the
            ' single-quoted JavaScript literals of the onclick handlers built further down.
            Str = "app=" & ValoreParametroScript("app")
            Str &= "&page=" & ValoreParametroScript("page")
            Str &= "&azione=" & ValoreParametroScript("azione")
            Str &= "&chiaveriga=" & ValoreParametroScript("chiaveriga")
            Str &= "&chiaveordine=" & ValoreParametroScript("chiaveordine")
            Str &= "&programma=" & ValoreParametroScript("programma")
            Str &= "&modalita=" & ValoreParametroScript("modalita")

            ' Str is handed to GeneraUrl before any per-row fields are appended to it.
            GeneraUrl(Str, True, True, True, False)

            ' Configurations of the label reference-data type are filtered by product, element
            ' nation, trimmed element code and logged-in user. Their order sets the order of the
            ' rows.
            ConfigurazioneStampa_lst = FunzioniStampe.RecuperaConfigurazioni(DBData, FunzioniStampe.Tipologia.DatiRiferimentoEtich, "", ObjOrdPrz.CodiceProdotto, ObjElemento.Nazione, Trim(ObjElemento.Codice), Login.Utente, "", "")


            ' Starts at 1 and is never reset inside the loop, so a configuration with no posted
            ' count of its own uses the count left by the previous configuration.
            NumeroEtichette_int = 1
            Dim NewCopie_bl As Boolean = False
            Dim NewFormato_bl As Boolean = False
            Dim FormatoCorrente As String = String.Empty
            Dim ModalitaCorrente As String = String.Empty

            ' Piece split for the packaging mode. NumeroPezzi full pieces of QuantitaPerPezzo
            ' each, plus NumeroPezzi_Resto pieces (0 or 1) holding QuantitaPerPezzo_Resto.
            Dim NumeroPezzi As Integer = 0
            Dim QuantitaPerPezzo As Decimal = 0
            Dim NumeroPezzi_Resto As Integer = 0
            Dim QuantitaPerPezzo_Resto As Decimal = 0

            Dim CapacitaImballo As Integer = 0

            Dim ImballoProdotto As FunzioniProdotti.ImballoProdotto = Nothing
            ' Primary packaging is preferred, and only the first match is used.
            Dim ImballiPrima = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBData, ObjOrdPrz.CodiceProdotto, FunzioniProdotti.ModalitaUtilizzoImballo.ImballoPrimario, ObjElemento.Codice, False)

            If ImballiPrima IsNot Nothing AndAlso Not ImballiPrima Is DBNull.Value AndAlso ImballiPrima.Count > 0 Then

                ImballoProdotto = ImballiPrima.Item(0)

            Else

                ' Falls back to single packaging when there is no primary one. If neither exists,
                ' ImballoProdotto stays Nothing.
                Dim ImballoSingolo_lst = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBData, ObjOrdPrz.CodiceProdotto, FunzioniProdotti.ModalitaUtilizzoImballo.ImballoSingolo, ObjElemento.Codice, False)

                If ImballoSingolo_lst IsNot Nothing AndAlso Not ImballoSingolo_lst Is DBNull.Value AndAlso ImballoSingolo_lst.Count > 0 Then

                    ImballoProdotto = ImballoSingolo_lst.Item(0)

                End If

            End If

            For Each ConfigurazioneSingolaStampa In ConfigurazioneStampa_lst


                ' Remainder values are cleared for each configuration, so a split row only appears
                ' for the configuration that computed it in this pass. NumeroPezzi is not cleared
                ' here.
                QuantitaPerPezzo = Nothing
                NumeroPezzi_Resto = Nothing
                QuantitaPerPezzo_Resto = Nothing
                CapacitaImballo = Nothing

                ' The posted row count for this deposit/configuration pair is the value that the
                ' add buttons increase by one on each click.
                If Not Trim(Request("numetichtostamp_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave)) = "" Then
                    NumeroEtichette_int = Integer.Parse(Trim(Request("numetichtostamp_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave)))
                End If

                ' The split is computed only on the first display of a configuration (a single
                ' row). With more rows, the boxes are filled only from posted values.
                If NumeroEtichette_int = 1 Then
                    If ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.perImballo Then

                        ' Capacity comes from the packaging group. It counts only when the group
                        ' has a non-blank code and a positive capacity, otherwise it stays 0.
                        If ImballoProdotto.Chiave > 0 Then
                            Dim ImballoInfo As FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, ImballoProdotto.GruppoImballo)


                            If (ImballoInfo.Codice & "").Trim <> "" AndAlso ImballoInfo.Capacita > 0 Then
                                CapacitaImballo += ImballoInfo.Capacita
                            End If

                            ' Example with deposit quantity 25. Capacity 0 gives one piece of 25.
                            ' Capacity 5 divides evenly into 5 pieces of 5. Capacity 10 gives 2
                            ' pieces of 10 plus a remainder piece of 5. Capacity 30 gives one
                            ' piece of 25.
                            If CapacitaImballo = 0 Then

                                QuantitaPerPezzo = ObjVersProd.Quantita

                                NumeroPezzi = 1

                                QuantitaPerPezzo_Resto = Nothing
                                NumeroPezzi_Resto = 0

                            ElseIf ObjVersProd.Quantita Mod CapacitaImballo = 0 Then

                                QuantitaPerPezzo = CapacitaImballo

                                NumeroPezzi = ObjVersProd.Quantita / CapacitaImballo

                                QuantitaPerPezzo_Resto = Nothing
                                NumeroPezzi_Resto = 0

                            Else

                                ' Quantity above capacity with a leftover: Truncate keeps the
                                ' whole pieces and the leftover becomes one extra piece. For
                                ' example, 25 and 10 give 2×10 plus 1×5.
                                If ObjVersProd.Quantita > CapacitaImballo Then


                                    QuantitaPerPezzo = CapacitaImballo

                                    NumeroPezzi = Truncate(ObjVersProd.Quantita / CapacitaImballo)

                                    QuantitaPerPezzo_Resto = ObjVersProd.Quantita - (NumeroPezzi * QuantitaPerPezzo)
                                    NumeroPezzi_Resto = 1

                                Else

                                    QuantitaPerPezzo = ObjVersProd.Quantita

                                    NumeroPezzi = 1

                                    QuantitaPerPezzo_Resto = Nothing
                                    NumeroPezzi_Resto = 0

                                End If

                            End If

                        Else

                            ' With no packaging key, the whole quantity is treated as a single
                            ' piece.
                            QuantitaPerPezzo = ObjVersProd.Quantita

                            NumeroPezzi = 1

                            QuantitaPerPezzo_Resto = Nothing
                            NumeroPezzi_Resto = 0

                        End If

                    End If
                End If
                'Ciclo FOR
                For index As Integer = 1 To NumeroEtichette_int

                    ' ModalitaCorrente and FormatoCorrente persist across rows and configurations.
                    ' The mode and format cells are filled only when the value changes from the
                    ' previous row, so consecutive rows with the same value appear grouped.
                    NewCopie_bl = False
                    NewFormato_bl = False

                    If Not ModalitaCorrente = ConfigurazioneSingolaStampa.modCopie.ToString Then
                        NewCopie_bl = True

                        ModalitaCorrente = ConfigurazioneSingolaStampa.modCopie.ToString

                    End If

                    If Not FormatoCorrente = ConfigurazioneSingolaStampa.Formato Then
                        NewFormato_bl = True

                        FormatoCorrente = ConfigurazioneSingolaStampa.Formato

                    End If

                    ElementoGrid = New TableRow
                    CellaGrid = New TableCell
                    CellaGrid.Width = Unit.Percentage(25)
                    CellaGrid.CssClass = "textTruncate"

                    ' Mode captions come from the Language dictionary when the key exists,
                    ' otherwise the key itself is shown.
                    If NewCopie_bl Then
                        Select Case ConfigurazioneSingolaStampa.modCopie
                            Case FunzioniStampe.enumModalitaCopie.nessunaCopia

                                If Language.ContainsKey("nessuna") Then
                                    CellaGrid.Text = Language("nessuna")
                                Else
                                    CellaGrid.Text = "nessuna"
                                End If


                                If Language.ContainsKey("nessuna") Then
                                    CellaGrid.ToolTip = Language("nessuna")
                                Else
                                    CellaGrid.ToolTip = "nessuna"
                                End If

                            Case FunzioniStampe.enumModalitaCopie.perPezzo

                                If Language.ContainsKey("perpezzo") Then
                                    CellaGrid.Text = Language("perpezzo")
                                Else
                                    CellaGrid.Text = "perpezzo"
                                End If

                                If Language.ContainsKey("perpezzo") Then
                                    CellaGrid.ToolTip = Language("perpezzo")
                                Else
                                    CellaGrid.ToolTip = "perpezzo"
                                End If


                            Case FunzioniStampe.enumModalitaCopie.perImballo

                                If Language.ContainsKey("perimballo") Then
                                    CellaGrid.Text = Language("perimballo")
                                Else
                                    CellaGrid.Text = "perimballo"
                                End If

                                If Language.ContainsKey("perimballo") Then
                                    CellaGrid.ToolTip = Language("perimballo")
                                Else
                                    CellaGrid.ToolTip = "perimballo"
                                End If

                        End Select

                    Else

                        CellaGrid.Text = ""

                    End If

                    ElementoGrid.Cells.Add(CellaGrid)

                    ' A row that repeats the previous format gets a blank cell, which keeps the
                    ' column count at five.
                    If NewFormato_bl Then
                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(25)
                        CellaGrid.CssClass = "textTruncate"
                        CellaGrid.Text = ConfigurazioneSingolaStampa.Formato
                        CellaGrid.ToolTip = ConfigurazioneSingolaStampa.Formato

                        ElementoGrid.Cells.Add(CellaGrid)
                    Else
                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(25)
                        CellaGrid.Text = " "

                        ElementoGrid.Cells.Add(CellaGrid)
                    End If

                    CellaGrid = New TableCell
                    CellaGrid.Width = Unit.Percentage(25)
                    TextBoxInserimento = New TextBox
                    TextBoxInserimento.Width = Unit.Percentage(60)

                    ' IDs end with the deposit key, configuration key and row index. The query
                    ' fragments built below rely on these exact IDs, prefixed with the control's
                    ' ClientID.
                    TextBoxInserimento.ID = "TextQuantita_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index
                    TextBoxInserimento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TextBoxInserimento.CssClass = "InputWhiteRight"

                    ' A posted value wins over any default. Commas are turned into dots before
                    ' parsing, so "2,5" is read as 2.5, and then rounded to NumeroDecimaliQuantita
                    ' places.
                    If Not Trim(Request.Item("qtanew_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index)) = "" Then
                        TextBoxInserimento.Text = Math.Round(Decimal.Parse(Request.Item("qtanew_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index).Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
                    Else
                        ' Defaults by mode when nothing was posted and there is one row: no copy
                        ' shows the whole deposit quantity, per piece shows 1, per packaging shows
                        ' the quantity per piece.
                        If NumeroEtichette_int = 1 Then
                            If ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.nessunaCopia Then
                                TextBoxInserimento.Text = Math.Round(ObjVersProd.Quantita, NumeroDecimaliQuantita)

                            ElseIf ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.perPezzo Then

                                TextBoxInserimento.Text = 1

                            ElseIf ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.perImballo Then

                                TextBoxInserimento.Text = Math.Round(QuantitaPerPezzo, NumeroDecimaliQuantita)

                            End If
                        End If
                    End If

                    CellaGrid.Controls.Add(TextBoxInserimento)
                    ElementoGrid.Cells.Add(CellaGrid)

                    'Inserimento number di inserimento della quantità di etichette
                    CellaGrid = New TableCell
                    CellaGrid.Width = Unit.Percentage(18)
                    TextBoxInserimento = New TextBox
                    TextBoxInserimento.Width = Unit.Percentage(60)

                    TextBoxInserimento.ID = "TextQuantitaEtich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index
                    TextBoxInserimento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TextBoxInserimento.CssClass = "InputWhiteRight"

                    If Not Trim(Request.Item("qtaetich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index)) = "" Then
                        ' NumberStyles.None accepts only digits after the trim, so a sign,
                        ' separator or decimal point makes the parse throw and the Catch returns
                        ' Nothing.
                        TextBoxInserimento.Text = Integer.Parse(Trim(Request.Item("qtaetich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index)), NumberStyles.None)
                    Else
                        ' Default label counts: 1 for no copy, the deposit quantity rounded to an
                        ' integer for per piece, and the number of full pieces for per packaging
                        ' (2 in the 25/10 example).
                        If NumeroEtichette_int = 1 Then
                            If ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.nessunaCopia Then
                                TextBoxInserimento.Text = 1

                            ElseIf ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.perPezzo Then

                                TextBoxInserimento.Text = Math.Round(ObjVersProd.Quantita, 0)

                            ElseIf ConfigurazioneSingolaStampa.modCopie = FunzioniStampe.enumModalitaCopie.perImballo Then

                                TextBoxInserimento.Text = Math.Round(NumeroPezzi, 0)

                            End If
                        End If
                    End If

                    CellaGrid.Controls.Add(TextBoxInserimento)
                    ElementoGrid.Cells.Add(CellaGrid)

                    ' No remainder, so this row is the only one for the index. Its two boxes are
                    ' added to Str as fragments that close the JavaScript string, append the live
                    ' encoded textbox value, and reopen the string.
                    If QuantitaPerPezzo_Resto = Nothing AndAlso NumeroPezzi_Resto = 0 Then
                        Str &= "&qtanew_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "').value) +'"
                        Str &= "&qtaetich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "').value) +'"
                        ' Only the last row of a configuration gets an add button. Earlier rows
                        ' get a narrow spacer cell, so every row has five cells.
                        If index <> NumeroEtichette_int Then

                            CellaGrid = New TableCell
                            CellaGrid.Width = Unit.Percentage(2)
                            CellaGrid.Text = "&nbsp;"
                            ElementoGrid.Cells.Add(CellaGrid)

                            Tabella.Rows.Add(ElementoGrid)
                        Else


                            CellaGrid = New TableCell
                            CellaGrid.Width = Unit.Percentage(2)

                            ButtonAdd = New HtmlInputButton
                            ButtonAdd.Attributes.Add("class", "ButtonAdd")

                            ' S records how many rows this configuration currently shows. The
                            ' confirm button sends it as is, and each add button sends it with its
                            ' own entry increased by one.
                            S &= "&numetichtostamp_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "=" & index

                            ' SortedList.Add throws on a repeated key, for example the same
                            ' configuration appearing twice with the same count. The Catch would
                            ' then return Nothing.
                            Dynamicids.Add(ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "-" & index, ButtonAdd)

                            CellaGrid.Controls.Add(ButtonAdd)
                            ElementoGrid.Cells.Add(CellaGrid)
                            Tabella.Rows.Add(ElementoGrid)

                        End If
                    Else


                        ' Remainder case, reached only on a single-row first display. The
                        ' full-pieces row is closed with a spacer, and a second row with index + 1
                        ' carries the remainder.
                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(2)
                        CellaGrid.Text = "&nbsp;"
                        ElementoGrid.Cells.Add(CellaGrid)
                        Tabella.Rows.Add(ElementoGrid)

                        '----------------------------------------------------------------------------------------------------------------

                        ElementoGrid = New TableRow
                        ' The mode and format cells of the remainder row stay blank, because it
                        ' belongs to the same configuration as the row above.
                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(25)
                        CellaGrid.CssClass = "textTruncate"
                        CellaGrid.Text = ""

                        ElementoGrid.Cells.Add(CellaGrid)

                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(25)
                        CellaGrid.Text = " "
                        ElementoGrid.Cells.Add(CellaGrid)


                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(25)
                        TextBoxInserimento = New TextBox
                        TextBoxInserimento.Width = Unit.Percentage(60)

                        TextBoxInserimento.ID = "TextQuantita_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1
                        TextBoxInserimento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                        TextBoxInserimento.CssClass = "InputWhiteRight"

                        ' The remainder row is always filled from the computed values, never from
                        ' the request. In the 25/10 example it shows quantity 5.
                        TextBoxInserimento.Text = Math.Round(QuantitaPerPezzo_Resto, NumeroDecimaliQuantita)

                        CellaGrid.Controls.Add(TextBoxInserimento)
                        ElementoGrid.Cells.Add(CellaGrid)

                        'Inserimento number di inserimento della quantità di etichette
                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(18)
                        TextBoxInserimento = New TextBox
                        TextBoxInserimento.Width = Unit.Percentage(60)

                        TextBoxInserimento.ID = "TextQuantitaEtich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1
                        TextBoxInserimento.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                        TextBoxInserimento.CssClass = "InputWhiteRight"

                        ' NumeroPezzi_Resto is always 1 here, so the remainder row shows one
                        ' label.
                        TextBoxInserimento.Text = Math.Round(NumeroPezzi_Resto, NumeroDecimaliQuantita)

                        CellaGrid.Controls.Add(TextBoxInserimento)
                        ElementoGrid.Cells.Add(CellaGrid)

                        ' Both rows are added to Str, so the next request posts qtanew/qtaetich
                        ' values for index and index + 1 and rebuilds the two rows from them.
                        Str &= "&qtanew_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "').value) +'"
                        Str &= "&qtaetich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index & "').value) +'"

                        Str &= "&qtanew_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1 & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1 & "').value) +'"
                        Str &= "&qtaetich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1 & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "_" & index + 1 & "').value) +'"

                        CellaGrid = New TableCell
                        CellaGrid.Width = Unit.Percentage(2)

                        ButtonAdd = New HtmlInputButton
                        ButtonAdd.Attributes.Add("class", "ButtonAdd")

                        ' The recorded count becomes index + 1 (2), matching the two rows now
                        ' shown, and the add button belongs to the second row.
                        S &= "&numetichtostamp_" & ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "=" & index + 1

                        Dynamicids.Add(ObjVersProd.Chiave & "_" & ConfigurazioneSingolaStampa.Chiave & "-" & index + 1, ButtonAdd)

                        CellaGrid.Controls.Add(ButtonAdd)
                        ElementoGrid.Cells.Add(CellaGrid)
                        Tabella.Rows.Add(ElementoGrid)

                    End If

                Next

            Next
            ' Buttons are wired only after every configuration is done, because each handler needs
            ' the complete Str and S.
            For Each ButtonAdd_obj As DictionaryEntry In Dynamicids
                Dim ButtonAdd_itm As System.Web.UI.HtmlControls.HtmlInputButton = ButtonAdd_obj.Value
                ' The key is split at its last '-' into "depositKey_configKey" and the row count.
                ' For example, "7_3-2" gives Chiave "7_3" and Indice "2".
                Dim Chiave As String = ButtonAdd_obj.Key.ToString.Remove(ButtonAdd_obj.Key.ToString.LastIndexOf("-")), Indice As String = ButtonAdd_obj.Key.ToString.Substring(ButtonAdd_obj.Key.ToString.LastIndexOf("-") + 1)
                ' Only this configuration's count is raised. With S containing
                ' "&numetichtostamp_7_3=2", its button sends "=3", while other configurations keep
                ' their counts.
                Dim Action As String = S.Replace("&numetichtostamp_" & Chiave & "=" & Indice, "&numetichtostamp_" & Chiave & "=" & CDbl(Indice) + 1)
                ' The click disables the window's key lists and posts the current textbox values
                ' plus the new counts. The rebuilt window goes into the container named by the
                ' posted container2 value.
                ButtonAdd_itm.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & Str & Action & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlistastamp');")

            Next

            ' The confirm row spans the five columns used by the data rows.
            ElementoGrid = New TableRow
            CellaGrid = New TableCell
            CellaGrid.ColumnSpan = 5
            CellaGrid.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"

            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Confirm sends the same fields and counts as the last render, unchanged, plus
            ' confermato=true.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & Str & S & "&confermato=true" & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlistastamp');")

            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            CellaGrid.Controls.Add(ButtonConferma)

            ElementoGrid.Cells.Add(CellaGrid)
            Tabella.Rows.Add(ElementoGrid)

            Return Tabella


        Catch ex As Exception
            ' The error is logged with the current user, and Nothing tells the caller no table was
            ' built.
            Utility.LogRecord(ex, Login.Utente)


            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Request values are URL-encoded first and then escaped for a JavaScript string, so they stay
    ''' valid inside the query string that is embedded in the single-quoted AjaxExecute arguments.
    ''' </summary>
    Private Function ValoreParametroScript(ByVal Nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Request(Nome)))
    End Function

#End Region

End Class
