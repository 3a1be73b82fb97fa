' Builds the web table for a label-printing window, with one block of rows for each production
' order and each of its label print configurations, and fills the quantity boxes from the request
' or from a packaging-capacity calculation. Every control's current value is carried in the AJAX
' URL attached to the buttons, so each repost rebuilds the table from its own request parameters.
' The add-row buttons repost with one more copy for their order and configuration. The confirm
' button reposts with confermato=true. Any exception is logged for the current user and the method
' returns Nothing.
Imports System.Net.Mail
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniQualita

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Stampa Etichetta"
    ''' <summary>
    ''' Returns a table of 10 columns, whose widths 10+18+10+10+15+10+10+13+2+2 add up to 100%, or
    ''' Nothing if anything throws. Url is the start of the repost address. It is extended with
    ''' fragments of the form '+encodeURIComponent(...)+', so it only works once placed inside a
    ''' single-quoted script literal. HashOrdineElemento must map every order's Chiave to its
    ''' AnagraficaElementi.
    ''' </summary>
    Private Function GeneraWindowStampaEtichetta_Dati(ByRef DBdata As OdbcConnection, ByRef Url As String, ListaEleToPrint As ArrayList, HashOrdineElemento As Hashtable) As System.Web.UI.WebControls.Table
        Try
            'dichiaro e inizializzo le variabili
            Dim ListaConfigOrdEle As ArrayList = Nothing
            ' One variable reused for the printed tick marks, the back button and the confirm
            ' button. Each use creates a new control first.
            Dim HtmlInputButtonStampato As HtmlControls.HtmlInputButton = Nothing
            Dim HtmlInputChecked As HtmlControls.HtmlInputCheckBox = Nothing
            ' With no orders to print, the table is returned with these settings and no rows at
            ' all, not even the confirm button.
            Dim TableEti As New WebControls.Table
            TableEti.CssClass = "CoolGridSmall"
            TableEti.ID = "TableEtich"
            TableEti.Width = Unit.Percentage(100)
            TableEti.CellSpacing = 0
            TableEti.CellPadding = 0
            Dim TR As TableRow = Nothing
            Dim TC As TableCell = Nothing
            Dim TextQuantita As TextBox = Nothing
            Dim ButtonAdd As HtmlInputButton = Nothing
            ' The list is treated as empty when it is Nothing, DBNull or has no items.
            If Not (ListaEleToPrint Is Nothing OrElse ListaEleToPrint Is DBNull.Value) AndAlso ListaEleToPrint.Count > 0 Then
                ' UrlNext collects the state of every checkbox and quantity box. ListaOnClick maps
                ' "orderKey_configKey-lastIndex" to that block's add button. stringIdAdd collects
                ' the copy count of each block as numetichtostamp parameters.
                Dim UrlNext As String = ""
                Dim ListaOnClick As New SortedList
                Dim stringIdAdd As String = ""

                UrlNext = Url

                'marco booleani => metto una X sulla prima ricorrenza
                Dim findchiaveprodotto As Boolean = False
                Dim findmodcopie As Boolean = False
                Dim findformato As Boolean = False
                Dim findordine As Boolean = False
                Dim finstampante As Boolean = False

                Dim prevcodiceprodotto As String = ""
                Dim prevmodcopie As String = ""
                Dim prevformato As String = ""
                Dim prevnumeroordine As String = ""
                Dim prevstampante As String = ""

                ' Packaging calculation results for the current configuration. The residual pair
                ' describes the extra row for a remainder that does not fill a whole package.
                Dim numeretichette As Integer = 0
                Dim quantitaperetichetta As Decimal = 0
                Dim quantitaresiduapereti As Decimal = 0
                Dim numeroresiduo As Integer = 0
                Dim restoquantitaperetichetta As Integer = 0
                Dim gruppoimballi As GruppoImballi = Nothing
                Dim QtaDaStampare As Integer = 0
                ' Number of rows (copies) shown for a block. It is 1 unless the request carries
                ' numetichtostamp for that order and configuration.
                Dim numerocopie As Integer = 1

                Dim anagraficaprodotto As AnagraficaElementi = Nothing
                For Each OrdineProduzione As OrdineProduzione In ListaEleToPrint
                    'resetto qtaperetichette e resto quantita 
                    QtaDaStampare = 0
                    numerocopie = 1
                    'ricerco anagrafica prodotto
                    anagraficaprodotto = HashOrdineElemento(OrdineProduzione.Chiave)
                    'ricerco configurazioni stampa
                    ListaConfigOrdEle = FunzioniStampe.RecuperaConfigurazioni(DBdata, FunzioniStampe.Tipologia.Etichetta, "", OrdineProduzione.CodiceProdotto, anagraficaprodotto.Nazione, (anagraficaprodotto.Codice & "").Trim, Login.Utente, (Request("findformato") & "").Trim, (Request("findstampante") & "").Trim)

                    'cerco imballo cliente o nazione
                    Dim imballo As New ImballoProdotto
                    Dim listaimballicliente As ArrayList = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBdata, OrdineProduzione.CodiceProdotto, FunzioniProdotti.ModalitaUtilizzoImballo.Cliente, anagraficaprodotto.Codice, False)
                    If Not (listaimballicliente Is Nothing OrElse listaimballicliente Is DBNull.Value) AndAlso listaimballicliente.Count > 0 Then
                        imballo = listaimballicliente(0)
                    Else
                        Dim listaimballinazione As ArrayList = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBdata, OrdineProduzione.CodiceProdotto, FunzioniProdotti.ModalitaUtilizzoImballo.Nazione, anagraficaprodotto.Codice, False)
                        If Not (listaimballinazione Is Nothing OrElse listaimballinazione Is DBNull.Value) AndAlso listaimballinazione.Count > 0 Then
                            imballo = listaimballinazione(0)
                        End If
                    End If
                    'resetto valori precedenti per prodotto
                    prevcodiceprodotto = ""
                    prevmodcopie = ""
                    prevformato = ""
                    prevnumeroordine = ""
                    prevstampante = ""
                    For Each konfig As FunzioniStampe.ConfigurazioneStampa In ListaConfigOrdEle
                        'resetto qtaperetichette e resto quantita 
                        quantitaperetichetta = Decimal.Zero
                        numeroresiduo = 0
                        quantitaresiduapereti = Decimal.Zero
                        restoquantitaperetichetta = 0
                        'CALCOLO ETICHETTE DA STAMPARE SOLO SE modalitacopie = imballo!!!
                        If (Request("numetichtostamp_" & OrdineProduzione.Chiave & "_" & konfig.Chiave) & "").Trim <> "" Then
                            numerocopie = Integer.Parse((Request("numetichtostamp_" & OrdineProduzione.Chiave & "_" & konfig.Chiave) & "").Trim)
                        End If
                        'calcolo e propongo sempre calcolo sensato qtapaeretichetta
                        If numerocopie = 1 Then
                            If konfig.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then 'LA QUANTITA NN celata (NON VIENE PROPOSTA) SOLO se l'imballo è codificato
                                If imballo.Chiave > 0 Then
                                    'PROPONGO numero di etichette valido se esiste gruppo imballi e ha la capacita
                                    'controllo gruppoimballo e capacita
                                    gruppoimballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, imballo.GruppoImballo)
                                    ' A group without a code or with zero capacity leaves
                                    ' restoquantitaperetichetta at 0, which selects the "one label
                                    ' for the whole quantity" case below.
                                    If (gruppoimballi.Codice & "").Trim <> "" AndAlso gruppoimballi.Capacita > 0 Then
                                        restoquantitaperetichetta += gruppoimballi.Capacita
                                    End If
                                    'se il residuo = 0 allora quantitaperetichetta e numeroetichette saranno sensati
                                    If restoquantitaperetichetta = 0 Then 'gruppo imballi senza codice o capacita
                                        quantitaperetichetta = OrdineProduzione.Quantita
                                        numeretichette = 1
                                        quantitaresiduapereti = Decimal.Zero
                                        numeroresiduo = 0
                                    ElseIf OrdineProduzione.Quantita Mod restoquantitaperetichetta = 0 Then
                                        quantitaperetichetta = restoquantitaperetichetta
                                        numeretichette = OrdineProduzione.Quantita / restoquantitaperetichetta
                                        quantitaresiduapereti = 0
                                        numeroresiduo = 0
                                    Else
                                        'qta non è divisibile il prezzo non puo essere proposto
                                        If OrdineProduzione.Quantita > restoquantitaperetichetta Then
                                            quantitaperetichetta = restoquantitaperetichetta
                                            numeretichette = Math.Truncate(OrdineProduzione.Quantita / restoquantitaperetichetta)
                                            ' The value that stands after both assignments is the
                                            ' quantity left after the whole labels, as in the
                                            ' 25/10 example giving 5.
                                            quantitaresiduapereti = OrdineProduzione.Quantita - restoquantitaperetichetta
                                            quantitaresiduapereti = OrdineProduzione.Quantita - (numeretichette * quantitaperetichetta)
                                            numeroresiduo = 1
                                        Else 'se quantita ordine è minore di default per eti allora numetich= 1 e quantitaperet = qtaordine
                                            quantitaperetichetta = OrdineProduzione.Quantita
                                            numeretichette = 1
                                            quantitaresiduapereti = Decimal.Zero
                                            numeroresiduo = 0
                                        End If
                                    End If
                                Else 'se imballo non codificato
                                    quantitaperetichetta = OrdineProduzione.Quantita
                                    numeretichette = 1
                                    quantitaresiduapereti = Decimal.Zero
                                    numeroresiduo = 0
                                End If
                            End If
                        End If
                        'ciclo il numero di etichette da stampare
                        For i As Integer = 1 To numerocopie
                            'se è una nuova config allora stampo riga
                            findchiaveprodotto = False
                            findmodcopie = False
                            findformato = False
                            findordine = False
                            finstampante = False
                            ' The five comparisons run on every row. Changing one updates only its
                            ' own prev value, so a new configuration sharing format, printer and
                            ' copy mode with the previous one gets blank cells and no checkbox.
                            If prevcodiceprodotto <> OrdineProduzione.CodiceProdotto Then
                                findchiaveprodotto = True
                                prevcodiceprodotto = OrdineProduzione.CodiceProdotto
                            End If
                            If prevmodcopie <> konfig.modCopie.ToString Then
                                findmodcopie = True
                                prevmodcopie = konfig.modCopie.ToString
                            End If
                            If prevformato <> konfig.Formato Then
                                findformato = True
                                prevformato = konfig.Formato
                            End If
                            If prevnumeroordine <> OrdineProduzione.NumeroOrdine Then
                                findordine = True
                                prevnumeroordine = OrdineProduzione.NumeroOrdine
                            End If
                            If prevstampante <> konfig.Stampante Then
                                finstampante = True
                                prevstampante = konfig.Stampante
                            End If
                            TR = New TableRow
                            TC = New TableCell
                            TC.Width = Unit.Percentage(10)
                            TC.CssClass = "textTruncate"
                            If findordine Then TC.Text = OrdineProduzione.NumeroOrdine Else TC.Text = ""
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(18)
                            TC.CssClass = "textTruncate"
                            If findchiaveprodotto Then TC.Text = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd Else TC.Text = ""
                            If findchiaveprodotto Then TC.ToolTip = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd Else TC.ToolTip = ""
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(10)
                            TC.CssClass = "textTruncate"
                            If findmodcopie Then
                                'valorizzo con label modcopie
                                Select Case konfig.modCopie
                                    Case FunzioniStampe.enumModalitaCopie.Nessuna
                                        If Language.ContainsKey("nessuna") Then TC.Text = Language("nessuna") Else TC.Text = "nessuna"
                                        If Language.ContainsKey("nessuna") Then TC.ToolTip = Language("nessuna") Else TC.ToolTip = "nessuna"
                                    Case FunzioniStampe.enumModalitaCopie.PerPezzo
                                        If Language.ContainsKey("perpezzo") Then TC.Text = Language("perpezzo") Else TC.Text = "perpezzo"
                                        If Language.ContainsKey("perpezzo") Then TC.ToolTip = Language("perpezzo") Else TC.ToolTip = "perpezzo"
                                    Case FunzioniStampe.enumModalitaCopie.PerImballo
                                        If Language.ContainsKey("perimballo") Then TC.Text = Language("perimballo") Else TC.Text = "perimballo"
                                        If Language.ContainsKey("perimballo") Then TC.ToolTip = Language("perimballo") Else TC.ToolTip = "perimballo"
                                End Select
                            Else
                                TC.Text = "" : TC.ToolTip = ""
                            End If
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(10)
                            TC.CssClass = "textTruncate"
                            If findformato Then TC.Text = konfig.Formato Else TC.Text = ""
                            If findformato Then TC.ToolTip = konfig.Formato Else TC.ToolTip = ""
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(15)
                            TC.CssClass = "textTruncate"
                            If finstampante Then TC.Text = konfig.Stampante Else TC.Text = ""
                            If finstampante Then TC.ToolTip = konfig.Stampante Else TC.ToolTip = ""
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(10)
                            TC.CssClass = "textTruncate"
                            ' The print checkbox appears only on rows where at least one of the
                            ' five values changed. Its ID is unique per order and configuration,
                            ' not per copy.
                            If findchiaveprodotto OrElse findmodcopie OrElse findformato OrElse findordine OrElse finstampante Then
                                TC.HorizontalAlign = HorizontalAlign.Center
                                HtmlInputChecked = New HtmlControls.HtmlInputCheckBox
                                HtmlInputChecked.ID = "CheckStampa_" & OrdineProduzione.Chiave & "_" & konfig.Chiave
                                ' The posted value is the text of the client checkbox's checked
                                ' property ("true" or "false"), converted to Boolean here. Without
                                ' a posted value, the box starts checked.
                                If (Request("stampa_" & OrdineProduzione.Chiave & "_" & konfig.Chiave) & "").Trim <> "" Then
                                    HtmlInputChecked.Checked = (Request("stampa_" & OrdineProduzione.Chiave & "_" & konfig.Chiave) & "").Trim
                                Else
                                    HtmlInputChecked.Checked = True
                                End If
                                ' The fragment closes the quoted URL, appends the checkbox state
                                ' read at click time through its client id, then reopens the
                                ' quote. Example: for order 5 and configuration 3 it adds
                                ' &stampa_5_3='+encodeURIComponent(<clientid>_CheckStampa_5_3.checked)+'.
                                UrlNext += "&stampa_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "='+encodeURIComponent(" & Me.ClientID & "_CheckStampa_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & ".checked) +'"
                                TC.Controls.Add(HtmlInputChecked)
                            Else
                                TC.Text = " "
                            End If
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(10)
                            TC.HorizontalAlign = HorizontalAlign.Right
                            TextQuantita = New TextBox
                            TextQuantita.Width = Unit.Percentage(60)
                            ' The copy index i is part of the ID, so every row of a block has its
                            ' own quantity boxes, and the matching qtanew_/qtaetich_ parameters
                            ' round-trip by the same key.
                            TextQuantita.ID = "TextQuantita_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i
                            TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            TextQuantita.CssClass = "InputWhiteRight"
                            ' A posted value always takes precedence over the computed proposal.
                            ' The decimal comma is turned into a dot before the value is shown
                            ' again.
                            If (Request("qtanew_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i) & "").Trim <> "" Then
                                TextQuantita.Text = Request("qtanew_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i).Replace(",", ".")
                            Else
                                ' Rows of a multi-copy block with no posted value stay empty.
                                ' Nessuna proposes the whole order quantity on one label, PerPezzo
                                ' one unit per label, and PerImballo the quantity per package
                                ' computed above.
                                If numerocopie = 1 Then
                                    If konfig.modCopie = FunzioniStampe.enumModalitaCopie.Nessuna Then
                                        'mostro quantita
                                        TextQuantita.Text = Math.Round(OrdineProduzione.Quantita, NumeroDecimaliQuantita)
                                    ElseIf konfig.modCopie = FunzioniStampe.enumModalitaCopie.PerPezzo Then
                                        TextQuantita.Text = 1
                                    ElseIf konfig.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then
                                        TextQuantita.Text = Math.Round(quantitaperetichetta, NumeroDecimaliQuantita)
                                    End If
                                End If
                            End If
                            TC.Controls.Add(TextQuantita)
                            TR.Cells.Add(TC)

                            TC = New TableCell
                            TC.Width = Unit.Percentage(13)
                            TC.HorizontalAlign = HorizontalAlign.Right
                            TextQuantita = New TextBox
                            TextQuantita.Width = Unit.Percentage(50)
                            TextQuantita.ID = "TextQuantitaEtich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i
                            TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                            TextQuantita.CssClass = "InputWhiteRight"
                            ' NumberStyles.None accepts only digits once the value is trimmed. A
                            ' sign, decimal point or thousands separator throws, and the Catch
                            ' turns that into a Nothing result.
                            If (Request("qtaetich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i) & "").Trim <> "" Then
                                TextQuantita.Text = Integer.Parse(Trim(Request("qtaetich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i)), Globalization.NumberStyles.None)
                            Else
                                ' The label-count proposal mirrors the quantity one. Nessuna gives
                                ' 1 label, PerPezzo one label per unit of the order quantity
                                ' rounded to an integer, and PerImballo the count computed from
                                ' the package capacity.
                                If numerocopie = 1 Then
                                    If konfig.modCopie = FunzioniStampe.enumModalitaCopie.Nessuna Then
                                        TextQuantita.Text = 1
                                    ElseIf konfig.modCopie = FunzioniStampe.enumModalitaCopie.PerPezzo Then
                                        TextQuantita.Text = Math.Round(OrdineProduzione.Quantita, 0)
                                    ElseIf konfig.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then
                                        TextQuantita.Text = Math.Round(numeretichette, 0)
                                    End If
                                End If
                            End If
                            TC.Controls.Add(TextQuantita)
                            TR.Cells.Add(TC)
                            TC = New TableCell
                            TC.Width = Unit.Percentage(2)
                            ' Orders already printed show a tick button in this narrow column, and
                            ' the text comes from the Language dictionary when available.
                            If OrdineProduzione.Stampato Then
                                HtmlInputButtonStampato = New HtmlControls.HtmlInputButton
                                HtmlInputButtonStampato.Attributes.Add("class", "ButtonTick")
                                If Language.ContainsKey("stampato") Then HtmlInputButtonStampato.Attributes.Add("title", Language("stampato")) Else HtmlInputButtonStampato.Attributes.Add("title", "stampato")
                                TC.Controls.Add(HtmlInputButtonStampato)
                            Else
                                TC.Text = " "
                            End If
                            TR.Cells.Add(TC)
                            ' No remainder: this row's two boxes are added to the repost URL. Only
                            ' the last row of the block (i = numerocopie) gets the add button, and
                            ' every other row gets a spacer cell.
                            If quantitaresiduapereti = Decimal.Zero AndAlso numeroresiduo = 0 Then
                                'COSTRUZIONE LINK PARAMETRI DA PASSARE verso aggiornamenti
                                UrlNext += "&qtanew_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "').value) +'"
                                UrlNext += "&qtaetich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "').value) +'"
                                If i <> numerocopie Then
                                    TC = New TableCell
                                    TC.Width = Unit.Percentage(2)
                                    TC.Text = "&nbsp;"
                                    TR.Cells.Add(TC)
                                    TableEti.Rows.Add(TR)
                                Else
                                    'GENERO BOTTONE PER AGGIUNTA RIGA
                                    TC = New TableCell
                                    TC.Width = Unit.Percentage(2)
                                    ButtonAdd = New HtmlInputButton
                                    ButtonAdd.Attributes.Add("class", "ButtonAdd")
                                    ' Records the block's current copy count. The add button's
                                    ' onclick later rewrites this same entry to the count plus
                                    ' one, and the confirm button sends it unchanged.
                                    stringIdAdd += "&numetichtostamp_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "=" & i
                                    ' SortedList.Add throws on a repeated key. The same order and
                                    ' configuration key appearing twice would therefore end in the
                                    ' Catch.
                                    ListaOnClick.Add(OrdineProduzione.Chiave & "_" & konfig.Chiave & "-" & i, ButtonAdd)
                                    TC.Controls.Add(ButtonAdd)
                                    TR.Cells.Add(TC)
                                    TableEti.Rows.Add(TR)
                                End If
                            Else
                                ' Remainder case, reached only with a single copy, so i is 1. The
                                ' first row is closed with a spacer, then a second row (index 2)
                                ' holds the remainder, for example 5 and 1 label in the 25/10
                                ' case.
                                TC = New TableCell
                                TC.Width = Unit.Percentage(2)
                                TC.Text = "&nbsp;"
                                TR.Cells.Add(TC)
                                TableEti.Rows.Add(TR)
                                'devo generare n+1 TR con i restanti valori 
                                TR = New TableRow
                                TC = New TableCell
                                TC.Width = Unit.Percentage(10)
                                TC.CssClass = "textTruncate"
                                TC.Text = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(18)
                                TC.CssClass = "textTruncate"
                                TC.Text = "" : TC.ToolTip = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(10)
                                TC.CssClass = "textTruncate"
                                TC.Text = "" : TC.ToolTip = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(10)
                                TC.CssClass = "textTruncate"
                                TC.Text = "" : TC.ToolTip = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(15)
                                TC.CssClass = "textTruncate"
                                TC.Text = "" : TC.ToolTip = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(10)
                                TC.CssClass = "textTruncate"
                                TC.Text = "" : TC.ToolTip = ""
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(10)
                                TC.HorizontalAlign = HorizontalAlign.Right
                                TextQuantita = New TextBox
                                TextQuantita.Width = Unit.Percentage(60)
                                ' The extra row's IDs use i + 1. The copy count recorded for the
                                ' block is 2, so the next repost treats the block as two copies
                                ' and reads both rows back from the request.
                                TextQuantita.ID = "TextQuantita_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1
                                TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                                TextQuantita.CssClass = "InputWhiteRight"
                                TextQuantita.Text = Math.Round(quantitaresiduapereti, NumeroDecimaliQuantita)
                                TC.Controls.Add(TextQuantita)
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(13)
                                TC.HorizontalAlign = HorizontalAlign.Right
                                TextQuantita = New TextBox
                                TextQuantita.Width = Unit.Percentage(50)
                                TextQuantita.ID = "TextQuantitaEtich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1
                                TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                                TextQuantita.CssClass = "InputWhiteRight"
                                ' numeroresiduo is always 1 here, so this box proposes one extra
                                ' label.
                                TextQuantita.Text = Math.Round(numeroresiduo, NumeroDecimaliQuantita)
                                TC.Controls.Add(TextQuantita)
                                TR.Cells.Add(TC)
                                TC = New TableCell
                                TC.Width = Unit.Percentage(2)
                                If OrdineProduzione.Stampato Then
                                    HtmlInputButtonStampato = New HtmlControls.HtmlInputButton
                                    HtmlInputButtonStampato.Attributes.Add("class", "ButtonTick")
                                    If Language.ContainsKey("stampato") Then HtmlInputButtonStampato.Attributes.Add("title", Language("stampato")) Else HtmlInputButtonStampato.Attributes.Add("title", "stampato")
                                    TC.Controls.Add(HtmlInputButtonStampato)
                                Else
                                    TC.Text = " "
                                End If
                                TR.Cells.Add(TC)
                                'RIGA AGGIUNTIVA
                                UrlNext += "&qtanew_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "').value) +'"
                                UrlNext += "&qtaetich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i & "').value) +'"
                                UrlNext += "&qtanew_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1 & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1 & "').value) +'"
                                UrlNext += "&qtaetich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1 & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "_" & i + 1 & "').value) +'"
                                TC = New TableCell
                                TC.Width = Unit.Percentage(2)
                                ButtonAdd = New HtmlInputButton
                                ButtonAdd.Attributes.Add("class", "ButtonAdd")
                                stringIdAdd += "&numetichtostamp_" & OrdineProduzione.Chiave & "_" & konfig.Chiave & "=" & i + 1
                                ListaOnClick.Add(OrdineProduzione.Chiave & "_" & konfig.Chiave & "-" & i + 1, ButtonAdd)
                                TC.Controls.Add(ButtonAdd)
                                TR.Cells.Add(TC)
                                TableEti.Rows.Add(TR)
                            End If
                        Next
                    Next
                Next
                ' The add buttons are wired only after every row exists, because their URLs need
                ' the complete UrlNext and stringIdAdd.
                For Each ikvp As DictionaryEntry In ListaOnClick
                    Dim onclickstringtostamp As String = ""
                    Dim htmlbuton As HtmlInputButton = CType(ikvp.Value, HtmlInputButton)
                    ' Only this button's own numetichtostamp entry is replaced with the count plus
                    ' one; the string-plus-number addition gives a numeric sum. Example: with
                    ' stringIdAdd "&numetichtostamp_5_3=1&numetichtostamp_6_3=2" and key "5_3-1",
                    ' the result is "&numetichtostamp_5_3=2&numetichtostamp_6_3=2".
                    onclickstringtostamp += stringIdAdd.Replace("&numetichtostamp_" & ikvp.Key.ToString.Split("-")(0) & "=" & ikvp.Key.ToString.Split("-")(1), "&numetichtostamp_" & ikvp.Key.ToString.Split("-")(0) & "=" & ikvp.Key.ToString.Split("-")(1) + 1)
                    ' UrlNext is placed into the single-quoted literal as is, because its
                    ' fragments must close and reopen that literal to run as script. Only the
                    ' container name passes through JavaScriptStringEncode.
                    htmlbuton.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & UrlNext & onclickstringtostamp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")
                Next
                ' Footer row holding the optional back button and the confirm button.
                TR = New TableRow
                'bottone back solo se arrivo da ordini 
                If (Request("windowprov") & "").Trim = "stampaetichette" Then
                    ' Rebuilds the address of the label-printing order list (page 2, azione
                    ' stampaetichette) with its container and search filters. Each value is
                    ' URL-encoded so the list reopens with the same filters.
                    Dim urllback As String = "app=" & System.Web.HttpUtility.UrlEncode(Request("app") & "")
                    urllback += "&page=2"
                    urllback += "&azione=stampaetichette"
                    urllback += "&modalitastampaetich=" & System.Web.HttpUtility.UrlEncode(Request("modalitastampaetich") & "")
                    urllback += "&container1=" & System.Web.HttpUtility.UrlEncode(Request("container1") & "")
                    urllback += "&container2=" & System.Web.HttpUtility.UrlEncode(Request("container2") & "")
                    urllback += "&container3=" & System.Web.HttpUtility.UrlEncode(Request("container3") & "")
                    urllback += "&cercalineaprod=" & System.Web.HttpUtility.UrlEncode((Request("cercalineaprod") & "").Trim)
                    urllback += "&cercasettimana=" & System.Web.HttpUtility.UrlEncode((Request("cercasettimana") & "").Trim)
                    urllback += "&cercagiorno=" & System.Web.HttpUtility.UrlEncode((Request("cercagiorno") & "").Trim)
                    urllback += "&stampatoetich=" & System.Web.HttpUtility.UrlEncode((Request("stampatoetich") & "").Trim)
                    urllback += "&findnumeroordine=" & System.Web.HttpUtility.UrlEncode((Request("findnumeroordine") & "").Trim)
                    urllback += "&findprodotto=" & System.Web.HttpUtility.UrlEncode((Request("findprodotto") & "").Trim)
                    urllback += "&findlotto=" & System.Web.HttpUtility.UrlEncode((Request("findlotto") & "").Trim)
                    TC = New TableCell
                    TC.HorizontalAlign = HorizontalAlign.Left
                    HtmlInputButtonStampato = New HtmlControls.HtmlInputButton
                    HtmlInputButtonStampato.ID = "ButtonBack"
                    HtmlInputButtonStampato.Attributes.Add("class", "ButtonRed")
                    HtmlInputButtonStampato.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(urllback) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")
                    If Language.ContainsKey("backward") Then HtmlInputButtonStampato.Value = Language("backward") Else HtmlInputButtonStampato.Value = "backward"
                    TC.Controls.Add(HtmlInputButtonStampato)
                    TR.Cells.Add(TC)
                End If
                TC = New TableCell
                ' With the back button taking one cell, the confirm cell spans 9 columns; without
                ' it, 10. Either way the footer matches the 10 data columns.
                If (Request("windowprov") & "").Trim = "stampaetichette" Then
                    TC.ColumnSpan = 9
                Else
                    TC.ColumnSpan = 10
                End If
                TC.HorizontalAlign = HorizontalAlign.Right
                HtmlInputButtonStampato = New HtmlControls.HtmlInputButton
                HtmlInputButtonStampato.ID = "ButtonConferma"
                HtmlInputButtonStampato.Attributes.Add("class", "ButtonBlue")
                ' The confirm button posts the state of every checkbox and box plus all current
                ' copy counts, and adds confermato=true to mark this post as the confirmation.
                HtmlInputButtonStampato.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & UrlNext & stringIdAdd & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")
                If Language.ContainsKey("conferma") Then HtmlInputButtonStampato.Value = Language("conferma") Else HtmlInputButtonStampato.Value = "conferma"
                TC.Controls.Add(HtmlInputButtonStampato)
                TR.Cells.Add(TC)
                TableEti.Rows.Add(TR)
            End If
            Return TableEti
        Catch ex As Exception
            ' The error is logged with the current user and Nothing is returned, so callers must
            ' expect a missing table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region


End Class
