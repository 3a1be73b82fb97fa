' Builds the label-printing table for a production order: each VersamentoProduzione is paired with
' each label print configuration, and every pair gets one or more editable rows holding a label
' quantity, a number of copies and, where configured, pallet-ID controls. The window reposts to
' itself. Every row's values are read on the client and joined into one query string, which the
' add buttons and the confirm button send through AjaxExecute. On the next request, the same
' Request keys (stampa_, qtanew_, qtaetich_, azpalletid_, palletid_, numetichtostamp_) refill the
' controls. Default quantities come from the product's packaging only while a pair shows a single
' row. When no versamenti or no configurations are found, a one-cell message table is returned
' instead, and any exception is logged and the function returns Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns the table to place in the print window. DBdata is passed to every lookup, and Url is
    ''' the start of every AjaxExecute query string built here. TrovatoUtilizzaPalletID decides
    ''' whether every row gets two extra pallet columns. Each configuration's own UtilizzaPalletID
    ''' then decides whether those cells hold controls or stay blank, so all rows keep the same
    ''' column count.
    ''' </summary>
    Private Function GeneraWindowStampaEtichetta_DatiVers(ByRef DBdata As Odbc.OdbcConnection, ByVal ObjOrdPrz As FunzioniOrdiniProduzione.OrdineProduzione, ByVal ObjProgramma As FunzioniOrdiniProduzione.ProgrammaProduzione, ByVal ObjVers As FunzioniOrdiniProduzione.VersamentoProduzione, ByRef Url As String, ByVal TrovatoUtilizzaPalletID As Boolean, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Table
        Try
            Dim ButtonBack As HtmlInputButton = Nothing
            Dim ArrayVersamenti As New ArrayList
            ' The print-status filter starts as Tutti, and the Select below changes it only for
            ' the exact texts "-1", "0" and "1" of stampatoetich; a missing or different value
            ' keeps Tutti.
            Dim Stampato As FunzioniStampe.RicercaStampato = FunzioniStampe.RicercaStampato.Tutti

            'recupero i versamenti
            Select Case (Request("stampatoetich") & "").Trim()
                Case "-1" : Stampato = FunzioniStampe.RicercaStampato.Tutti
                Case "0" : Stampato = FunzioniStampe.RicercaStampato.SoloDaStampare
                Case "1" : Stampato = FunzioniStampe.RicercaStampato.SoloGiaStampati
            End Select

            ' With vaia = CaricoSettimanale, every versamento of the programma is loaded through
            ' the print-status filter. Otherwise a positive ObjVers.Chiave selects just that
            ' versamento, without applying the filter, and a zero key loads every versamento of
            ' the order through the filter.
            If (Request("vaia") & "").Trim <> "" AndAlso (Request("vaia") & "").Trim = "CaricoSettimanale" Then
                ArrayVersamenti = FunzioniOrdiniProduzione.RecuperaVersamentiDaKProgrammaStatoStampa(DBdata, ObjProgramma.Chiave, Stampato)
            Else
                If ObjVers.Chiave > 0 Then
                    ArrayVersamenti.Add(ObjVers)
                Else
                    ArrayVersamenti = FunzioniOrdiniProduzione.RecuperaVersamentiDaKOrdineStatoStampa(DBdata, ObjOrdPrz.Chiave, Stampato)
                End If
            End If

            ' Collects each versamento key followed by a comma, for example "10,11,". The trailing
            ' comma is removed just before the key list is added to the confirm button's query
            ' string.
            Dim StrChiaviVers As String = ""

            Dim TableEtichette As Table = Nothing
            Dim TableRowEtich As TableRow = Nothing
            Dim TableCellEtich As TableCell = Nothing
            Dim TextBoxEtich As TextBox = Nothing
            Dim ButtonEtich As HtmlInputButton = Nothing
            Dim DropPalletID As DropDownList = Nothing
            Dim PPRPalletID As PopUpRicerca.PopupRicerca = Nothing
            ' Loads the Etichetta configurations that match the order's product, the element's
            ' nation and code, the logged-in user, and the posted formato and stampante filters.
            ' Every returned configuration yields at least one row for every versamento.
            Dim ArrayConfigurazioniStampe = FunzioniStampe.RecuperaConfigurazioni(DBdata, FunzioniStampe.Tipologia.Etichetta, "", ObjOrdPrz.CodiceProdotto, ObjElemento.Nazione, (ObjElemento.Codice & "").Trim, Login.Utente, (Request("findformato") & "").Trim, (Request("findstampante") & "").Trim)


            ' Both lists must be non-empty; otherwise the Else branch returns the
            ' "versamentinontrovati" message table and no buttons.
            If Not ArrayVersamenti Is Nothing AndAlso ArrayVersamenti IsNot DBNull.Value AndAlso ArrayVersamenti.Count > 0 AndAlso Not ArrayConfigurazioniStampe Is Nothing AndAlso ArrayConfigurazioniStampe IsNot DBNull.Value AndAlso ArrayConfigurazioniStampe.Count > 0 Then
                TableEtichette = New Table
                TableEtichette.CssClass = "CoolGridSmall"
                TableEtichette.ID = "TableEtich"
                TableEtichette.Width = Web.UI.WebControls.Unit.Percentage(100)
                TableEtichette.CellSpacing = 0
                TableEtichette.CellPadding = 0
                'StringButton
                Dim StrButtonAdd As String = ""
                ' Maps a key of the form "versKey_confKey-rowCount" to the add button on the last
                ' row of each pair. Those buttons get their onclick only after all rows are built,
                ' because the click URL needs StrMoreEtich to be complete.
                Dim DctAddButton As New SortedList
                ' Holds one "&numetichtostamp_V_C=n" per pair, where n is the number of rows the
                ' pair now shows. An add button sends it with its own n raised by one, and the
                ' confirm button sends it unchanged.
                Dim StrMoreEtich As String = ""

                ' Grows with fragments of the form "&name='+ expression +'". These close and
                ' reopen the single-quoted JavaScript string that is passed to AjaxExecute, so
                ' each value is read from the page when a button is clicked, not when the table is
                ' rendered.
                StrButtonAdd = Url

                ' These four flags mark whether the product, copy mode, format or printer of the
                ' row being built differs from the previous row. The Last* variables keep those
                ' previous values across all versamenti and configurations, so a repeated mode,
                ' format or printer is shown only on the first row of a run of equal values.
                Dim Codo As Boolean = False
                Dim CodModError As Boolean = False
                Dim CocError As Boolean = False
                Dim CodLineaError As Boolean = False

                ' Key of the versamento whose row was built last; the checkbox test compares it
                ' with the current versamento.
                Dim LastChiaveVersamento As Integer = 0
                Dim LastIdCodiceProdotto As String = ""
                Dim LastIdModalita As String = ""
                Dim LastIdIDFormato As String = ""

                Dim LastIdIDStampante As String = ""

                Dim CodiceImballoRic As String = ""

                ' These carry the packaging split from the calculation block into the default box
                ' texts. RestoQuantita is 1 only when the quantity leaves a part smaller than one
                ' package, which then gets its own extra row.
                Dim NumeroEtichetteToStamp As Integer = 0
                Dim QuantitaEtichetta As Decimal = 0
                Dim RestoQuantita As Integer = 0
                Dim RestoQuantitaDecimal As Decimal = 0

                Dim CapacitaImballoConf As Integer = 0

                ' Filled only in the PerImballo branch, and read there only for its code and
                ' capacity.
                Dim GruppoImballi As New FunzioniAnagrafiche.GruppoImballi

                Dim CheckStampa As HtmlInputCheckBox = Nothing


                For Each VersLoop As FunzioniOrdiniProduzione.VersamentoProduzione In ArrayVersamenti

                    ' Number of rows shown for the pair. It is set to 1 once per versamento and
                    ' overwritten only when the request carries numetichtostamp for the pair, so a
                    ' configuration without that key reuses the value left by the previous
                    ' configuration of the same versamento.
                    Dim MaxRange As Integer = 1
                    For Each ConfiguraStampaLoop As FunzioniStampe.ConfigurazioneStampa In ArrayConfigurazioniStampe

                        ' These are reset for every pair so that a remainder computed for one
                        ' configuration cannot add a second row to the next one.
                        ' NumeroEtichetteToStamp is not reset, but it is read only in the
                        ' PerImballo branch, which always assigns it first.
                        QuantitaEtichetta = 0
                        RestoQuantita = 0
                        RestoQuantitaDecimal = 0
                        CapacitaImballoConf = 0
                        If (Request("numetichtostamp_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave) & "").Trim <> "" Then
                            ' Integer.Parse throws on non-numeric text, which sends control to the
                            ' outer Catch, and the whole function then returns Nothing.
                            MaxRange = Integer.Parse((Request("numetichtostamp_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave) & "").Trim)
                        End If
                        ' The packaging split runs only while the pair shows a single row. With
                        ' more rows, the boxes take their text only from posted values and stay
                        ' empty where nothing was posted.
                        If MaxRange = 1 Then
                            Dim ImballoProd As New PWKernel.FunzioniProdotti.ImballoProdotto
                            ' The packaging is looked up first for the Automatico mode and then,
                            ' if that list is empty, for RiCaricoFinale; only the first item found
                            ' is used. If both lists are empty, ImballoProd stays a new instance,
                            ' whose Chiave is tested below.
                            Dim ArrayImballi As ArrayList = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBdata, ObjOrdPrz.CodiceProdotto, PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.Automatico, ObjElemento.Codice, False)
                            If Not ArrayImballi Is Nothing AndAlso ArrayImballi IsNot DBNull.Value AndAlso ArrayImballi.Count > 0 Then
                                ImballoProd = CType(ArrayImballi.Item(0), FunzioniProdotti.ImballoProdotto)

                            Else 'cerco quelli del produttore
                                ArrayImballi = FunzioniProdotti.RecuperaImballiProdottoDaModUtilizzo(DBdata, ObjOrdPrz.CodiceProdotto, PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.RiCaricoFinale, ObjElemento.Codice, False)
                                If Not ArrayImballi Is Nothing AndAlso ArrayImballi IsNot DBNull.Value AndAlso ArrayImballi.Count > 0 Then
                                    ImballoProd = CType(ArrayImballi.Item(0), FunzioniProdotti.ImballoProdotto)
                                End If
                            End If


                            ' Only PerImballo configurations use the packaging. The capacity is
                            ' taken from the packaging group only when the group code is non-empty
                            ' and its capacity is positive; otherwise it stays 0.
                            If ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then
                                If ImballoProd.Chiave > 0 Then
                                    GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBdata, ImballoProd.GruppoImballo)
                                    If (GruppoImballi.Codice & "").Trim <> "" Then
                                        If GruppoImballi.Capacita > 0 Then CapacitaImballoConf += GruppoImballi.Capacita
                                    End If


                                    ' Worked example with a capacity of 24: a quantity of 120
                                    ' gives Mod 0, so 5 labels of 24. A quantity of 130 gives 5
                                    ' labels of 24 plus an extra row for the remaining 10. A
                                    ' quantity of 20 gives one label of 20.
                                    If CapacitaImballoConf = 0 Then 'gruppo imballi senza capacita, tutta la quantita in un'etichetta
                                        QuantitaEtichetta = VersLoop.Quantita
                                        NumeroEtichetteToStamp = 1
                                        RestoQuantitaDecimal = 0
                                        RestoQuantita = 0
                                    ElseIf ((VersLoop.Quantita) Mod (CapacitaImballoConf)) = 0 Then
                                        QuantitaEtichetta = CapacitaImballoConf
                                        ' The division is exact here because the Mod test was 0;
                                        ' the result is stored in an Integer.
                                        NumeroEtichetteToStamp = VersLoop.Quantita / (CapacitaImballoConf)
                                        RestoQuantitaDecimal = 0
                                        RestoQuantita = 0
                                    Else

                                        If VersLoop.Quantita > CapacitaImballoConf Then
                                            QuantitaEtichetta = CapacitaImballoConf
                                            ' Math.Truncate keeps the whole packages: 130 / 24 =
                                            ' 5.41 gives 5, and the remainder is 130 - 5 * 24 =
                                            ' 10. The remainder is kept as Decimal, so 130.5
                                            ' leaves 10.5.
                                            NumeroEtichetteToStamp = Math.Truncate(VersLoop.Quantita / (CapacitaImballoConf))
                                            RestoQuantitaDecimal = VersLoop.Quantita - (NumeroEtichetteToStamp * QuantitaEtichetta)
                                            RestoQuantita = 1
                                        Else
                                            QuantitaEtichetta = VersLoop.Quantita
                                            NumeroEtichetteToStamp = 1
                                            RestoQuantitaDecimal = 0
                                            RestoQuantita = 0
                                        End If

                                    End If
                                Else 'se non ha imballi allora tutta la quantita sempre in un'etichetta
                                    ' When the product has no packaging at all, the whole quantity
                                    ' goes on one label, the same as for a group without capacity.
                                    QuantitaEtichetta = VersLoop.Quantita
                                    NumeroEtichetteToStamp = 1
                                    RestoQuantitaDecimal = 0
                                    RestoQuantita = 0
                                End If
                            End If
                        End If

                        ' One table row is built for each e. For e above 1 within the same pair,
                        ' none of the change flags is set and the versamento is the same, so those
                        ' rows show no mode, format, printer or checkbox.
                        For e As Integer = 1 To MaxRange

                            Codo = False
                            CodModError = False
                            CocError = False
                            CodLineaError = False

                            ' ObjOrdPrz.CodiceProdotto does not change during the call, so Codo is
                            ' true only for the very first row built, provided the code is not
                            ' empty. That forces a checkbox on the first row.
                            If LastIdCodiceProdotto <> ObjOrdPrz.CodiceProdotto Then
                                Codo = True
                                LastIdCodiceProdotto = ObjOrdPrz.CodiceProdotto
                            End If

                            If LastIdModalita <> ConfiguraStampaLoop.modCopie.ToString Then
                                CodModError = True
                                LastIdModalita = ConfiguraStampaLoop.modCopie.ToString
                            End If

                            If LastIdIDFormato <> ConfiguraStampaLoop.Formato Then
                                CocError = True
                                LastIdIDFormato = ConfiguraStampaLoop.Formato
                            End If

                            If LastIdIDStampante <> ConfiguraStampaLoop.Stampante Then
                                CodLineaError = True
                                LastIdIDStampante = ConfiguraStampaLoop.Stampante
                            End If

                            TableRowEtich = New TableRow
                            TableCellEtich = New TableCell
                            TableCellEtich.Width = Unit.Percentage(10)
                            TableCellEtich.CssClass = "textTruncate"
                            'in ogni caso inserisco la modalita e setto vuota le successive, solo con le copie inserisco la modalita
                            If CodModError = True Then
                                Select Case ConfiguraStampaLoop.modCopie
                                    Case FunzioniStampe.enumModalitaCopie.NelleCopieNonStampareNulla
                                        If Language.ContainsKey("nessuna") Then
                                            TableCellEtich.Text = Language("nessuna")
                                        Else
                                            TableCellEtich.Text = "nessuna"
                                        End If
                                        If Language.ContainsKey("nessuna") Then
                                            TableCellEtich.ToolTip = Language("nessuna")
                                        Else
                                            TableCellEtich.ToolTip = "nessuna"
                                        End If
                                    Case FunzioniStampe.enumModalitaCopie.NelleCopieStampaQtaPerUNO
                                        If Language.ContainsKey("perpezzo") Then
                                            TableCellEtich.Text = Language("perpezzo")
                                        Else
                                            TableCellEtich.Text = "perpezzo"
                                        End If
                                        If Language.ContainsKey("perpezzo") Then
                                            TableCellEtich.ToolTip = Language("perpezzo")
                                        Else
                                            TableCellEtich.ToolTip = "perpezzo"
                                        End If
                                    Case FunzioniStampe.enumModalitaCopie.PerImballo
                                        If Language.ContainsKey("perimballo") Then
                                            TableCellEtich.Text = Language("perimballo")
                                        Else
                                            TableCellEtich.Text = "perimballo"
                                        End If
                                        If Language.ContainsKey("perimballo") Then
                                            TableCellEtich.ToolTip = Language("perimballo")
                                        Else
                                            TableCellEtich.ToolTip = "perimballo"
                                        End If
                                End Select
                            Else
                                TableCellEtich.Text = ""
                                TableCellEtich.ToolTip = ""
                            End If
                            TableRowEtich.Cells.Add(TableCellEtich)

                            TableCellEtich = New TableCell
                            ' The column widths add up to 100 percent in both layouts: without
                            ' pallet columns 10+20+20+10+19+19+2, and with them
                            ' 10+10+15+5+14+14+10+20+2. Any width change must be balanced
                            ' elsewhere.
                            If TrovatoUtilizzaPalletID = False Then
                                TableCellEtich.Width = Unit.Percentage(20)
                            Else : TableCellEtich.Width = Unit.Percentage(10)
                            End If
                            TableCellEtich.CssClass = "textTruncate"
                            If CocError = True Then
                                TableCellEtich.Text = ConfiguraStampaLoop.Formato
                            Else
                                TableCellEtich.Text = ""
                            End If
                            If CocError = True Then
                                TableCellEtich.ToolTip = ConfiguraStampaLoop.Formato
                            Else
                                TableCellEtich.ToolTip = ""
                            End If
                            TableRowEtich.Cells.Add(TableCellEtich)

                            TableCellEtich = New TableCell
                            If TrovatoUtilizzaPalletID = False Then
                                TableCellEtich.Width = Unit.Percentage(20)
                            Else : TableCellEtich.Width = Unit.Percentage(15)
                            End If
                            TableCellEtich.CssClass = "textTruncate"
                            If CodLineaError = True Then
                                TableCellEtich.Text = ConfiguraStampaLoop.Stampante
                            Else
                                TableCellEtich.Text = ""
                            End If
                            If CodLineaError = True Then
                                TableCellEtich.ToolTip = ConfiguraStampaLoop.Stampante
                            Else
                                TableCellEtich.ToolTip = ""
                            End If
                            TableRowEtich.Cells.Add(TableCellEtich)

                            TableCellEtich = New TableCell
                            If TrovatoUtilizzaPalletID = False Then
                                TableCellEtich.Width = Unit.Percentage(10)
                            Else : TableCellEtich.Width = Unit.Percentage(5)
                            End If
                            TableCellEtich.CssClass = "textTruncate"
                            ' A checkbox is placed when any change flag is set or when the
                            ' versamento differs from the previous row's. A configuration whose
                            ' mode, format and printer all equal those of the previous
                            ' configuration for the same versamento therefore gets no checkbox,
                            ' and its stampa_ value is not sent.
                            If Not (Codo = False AndAlso CodModError = False AndAlso CocError = False AndAlso CodLineaError = False) OrElse LastChiaveVersamento <> VersLoop.Chiave Then
                                TableCellEtich.HorizontalAlign = HorizontalAlign.Center
                                CheckStampa = New HtmlInputCheckBox
                                CheckStampa.ID = "CheckStampa_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave
                                ' The posted text comes from the client's .checked, so it is
                                ' "true" or "false", converted by CType. When nothing is posted
                                ' the box starts checked, and any other text makes CType throw
                                ' into the outer Catch.
                                If (Request("stampa_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave) & "").Trim <> "" Then 'se inizia ad arrivare col parametro etichetta allora imposto da codice
                                    CheckStampa.Checked = CType((Request("stampa_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave) & "").Trim, Boolean)
                                Else
                                    CheckStampa.Checked = True
                                End If
                                'devo inviare il check ove è presente la stampante perchè sia possibile per tutti vederla oppure no
                                StrButtonAdd &= "&stampa_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "='+encodeURIComponent(" & ClientID & "_CheckStampa_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & ".checked) +'"

                                ' The fragment just appended reads the checkbox's checked state by
                                ' its client id, so the confirm and add requests carry every
                                ' checkbox that was rendered.
                                TableCellEtich.Controls.Add(CheckStampa)
                            Else
                                TableCellEtich.Text = " "
                            End If
                            TableRowEtich.Cells.Add(TableCellEtich)

                            TableCellEtich = New TableCell
                            If TrovatoUtilizzaPalletID = False Then
                                TableCellEtich.Width = Unit.Percentage(19)
                            Else : TableCellEtich.Width = Unit.Percentage(14)
                            End If
                            TableCellEtich.HorizontalAlign = HorizontalAlign.Right
                            TextBoxEtich = New TextBox
                            TextBoxEtich.Width = Unit.Percentage(60)
                            ' The suffix _e ties this box to the posted key qtanew_V_C_e, so a
                            ' typed value survives each repost of the window.
                            TextBoxEtich.ID = "TextQuantita_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e
                            TextBoxEtich.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                            TextBoxEtich.CssClass = "InputWhiteRight"
                            ' A posted value always wins. Without one, and only for a single-row
                            ' pair, the default depends on the mode: NelleCopieNonStampareNulla
                            ' shows the whole quantity, NelleCopieStampaQtaPerUNO shows 1, and
                            ' PerImballo shows the per-package quantity, each rounded to
                            ' NumeroDecimaliQuantita.
                            If (Request("qtanew_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim <> "" Then
                                TextBoxEtich.Text = Request("qtanew_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e)
                            Else
                                If MaxRange = 1 Then
                                    If ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.NelleCopieNonStampareNulla Then
                                        TextBoxEtich.Text = Math.Round(VersLoop.Quantita, NumeroDecimaliQuantita)
                                    ElseIf ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.NelleCopieStampaQtaPerUNO Then
                                        TextBoxEtich.Text = 1 '(quindi 1 etichetta da 1)
                                    ElseIf ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then 'copie per imballo calcolo della quantita singola per il contenuto
                                        TextBoxEtich.Text = Math.Round(QuantitaEtichetta, NumeroDecimaliQuantita) 'math.round arrotondanento fino alla numero di quantitadeciamlca environment.config
                                    End If
                                End If
                            End If
                            TableCellEtich.Controls.Add(TextBoxEtich)
                            TableRowEtich.Cells.Add(TableCellEtich)

                            TableCellEtich = New TableCell
                            If TrovatoUtilizzaPalletID = False Then
                                TableCellEtich.Width = Unit.Percentage(19)
                            Else : TableCellEtich.Width = Unit.Percentage(14)
                            End If
                            TableCellEtich.HorizontalAlign = HorizontalAlign.Right
                            TextBoxEtich = New TextBox
                            TextBoxEtich.Width = Unit.Percentage(60)
                            TextBoxEtich.ID = "TextQuantitaEtich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e
                            TextBoxEtich.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                            TextBoxEtich.CssClass = "InputWhiteRight"
                            ' NumberStyles.None accepts digits only, so "5" parses, but "-1",
                            ' "1.5" or "1,000" throw FormatException into the outer Catch.
                            ' Defaults: 1 copy for NelleCopieNonStampareNulla, the quantity
                            ' rounded to a whole number for NelleCopieStampaQtaPerUNO (12 pieces
                            ' give 12 labels of 1), and NumeroEtichetteToStamp for PerImballo.
                            If (Request("qtaetich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim <> "" Then
                                TextBoxEtich.Text = Integer.Parse(Trim(Request("qtaetich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e)), Globalization.NumberStyles.None)
                            Else
                                If MaxRange = 1 Then
                                    If ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.NelleCopieNonStampareNulla Then
                                        TextBoxEtich.Text = 1
                                    ElseIf ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.NelleCopieStampaQtaPerUNO Then
                                        TextBoxEtich.Text = Math.Round(VersLoop.Quantita, 0)
                                    ElseIf ConfiguraStampaLoop.modCopie = FunzioniStampe.enumModalitaCopie.PerImballo Then 'copie per imballo numero copie effettivo fra quantita e capacita imballo teorica
                                        TextBoxEtich.Text = Math.Round(NumeroEtichetteToStamp, 0)
                                    End If
                                End If

                            End If
                            TableCellEtich.Controls.Add(TextBoxEtich)
                            TableRowEtich.Cells.Add(TableCellEtich)

                            'in tableceleich metterò pallet id

                            If TrovatoUtilizzaPalletID = True Then

                                TableCellEtich = New TableCell
                                TableCellEtich.Width = Unit.Percentage(10)

                                ' Only configurations that use pallet IDs get the action list and
                                ' the search popup; the others fill both pallet cells with blanks
                                ' to keep the columns aligned.
                                If ConfiguraStampaLoop.UtilizzaPalletID = True Then
                                    'drop paletttid
                                    DropPalletID = New DropDownList
                                    ' The action list offers "ins" and "use" and starts on "ins"
                                    ' unless a value was posted. Its onchange passes
                                    ' AttivaPopUpPalletID the client ids of this list and of the
                                    ' matching popup, built with the same suffix.
                                    DropPalletID.ID = "DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e
                                    DropPalletID.CssClass = "InputWhite"
                                    DropPalletID.Width = Unit.Percentage(50)
                                    Dim ListItem As System.Web.UI.WebControls.ListItem = Nothing
                                    ListItem = New ListItem
                                    ListItem.Value = "ins"
                                    If Language.ContainsKey("ins") Then
                                        ListItem.Text = Language("ins")
                                    Else
                                        ListItem.Text = "ins"
                                    End If
                                    DropPalletID.Items.Add(ListItem)
                                    ListItem = New ListItem
                                    ListItem.Value = "use"
                                    If Language.ContainsKey("use") Then
                                        ListItem.Text = Language("use")
                                    Else
                                        ListItem.Text = "use"
                                    End If
                                    DropPalletID.Items.Add(ListItem)
                                    If (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim <> "" Then
                                        DropPalletID.SelectedValue = (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim
                                    Else
                                        DropPalletID.SelectedValue = "ins"
                                    End If
                                    DropPalletID.Attributes.Add("onchange", "AttivaPopUpPalletID('" & ClientID & "_DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "','" & ClientID & "_RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "');")

                                    TableCellEtich.Controls.Add(DropPalletID)

                                Else
                                    TableCellEtich.Text = " "

                                End If
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                TableCellEtich.Width = Unit.Percentage(20)
                                If ConfiguraStampaLoop.UtilizzaPalletID = True Then
                                    'inserimento popup pallet id
                                    PPRPalletID = New PopUpRicerca.PopupRicerca(Login, "RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e, "dt_label_pallet", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                                    PPRPalletID.Width = Unit.Percentage(90)
                                    PPRPalletID.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                                    PPRPalletID.CodeField = "CHIAVE"
                                    PPRPalletID.DescriptionField = "CONCAT(CODICEPRODOTTO, '-',ROUND(QTA,2),'-',PALLETID)"
                                    If (Request("palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim <> "" Then
                                        PPRPalletID.Value = (Request("palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim
                                    End If
                                    If (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim <> "" AndAlso (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e) & "").Trim = "use" Then
                                        PPRPalletID.Enable = True
                                    Else
                                        PPRPalletID.Enable = False
                                    End If

                                    TableCellEtich.Controls.Add(PPRPalletID)

                                Else
                                    TableCellEtich.Text = ""
                                End If


                                TableRowEtich.Cells.Add(TableCellEtich)

                            End If


                            ' With no remainder, only this row's quantity and copies are sent,
                            ' plus its pallet action and selected pallet when the configuration
                            ' uses pallets. The checkbox fragment was appended earlier, only on
                            ' rows that have one.
                            If (RestoQuantitaDecimal = 0 AndAlso RestoQuantita = 0) Then
                                StrButtonAdd &= "&qtanew_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"
                                StrButtonAdd &= "&qtaetich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"

                                If ConfiguraStampaLoop.UtilizzaPalletID Then
                                    StrButtonAdd &= "&azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"
                                    StrButtonAdd &= "&palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+encodeURIComponent($('" & ClientID & "_RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "_Hidden').value)+'"
                                End If

                                ' Rows before the last close with a spacer cell. The last row of
                                ' the pair gets the add button instead, and its count e is
                                ' recorded in StrMoreEtich.
                                If e <> MaxRange Then

                                    TableCellEtich = New TableCell
                                    TableCellEtich.Width = Unit.Percentage(2)
                                    TableCellEtich.Text = "&nbsp;"
                                    TableRowEtich.Cells.Add(TableCellEtich)

                                    TableEtichette.Rows.Add(TableRowEtich)
                                Else
                                    TableCellEtich = New TableCell
                                    TableCellEtich.Width = Unit.Percentage(2)

                                    ButtonEtich = New HtmlInputButton
                                    ButtonEtich.Attributes.Add("class", "ButtonAdd")
                                    StrMoreEtich &= "&numetichtostamp_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "=" & e

                                    ' The "-" separates the pair from the row count, which the
                                    ' wiring loop below recovers with Split. SortedList.Add throws
                                    ' if the same key is added twice.
                                    DctAddButton.Add(VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "-" & e, ButtonEtich)

                                    TableCellEtich.Controls.Add(ButtonEtich)

                                    TableRowEtich.Cells.Add(TableCellEtich)

                                    TableEtichette.Rows.Add(TableRowEtich)
                                End If

                            Else


                                ' Remainder path, reached only when MaxRange is 1, so e is 1. The
                                ' first row is closed with a spacer, and a second row with index 2
                                ' is built with blank mode, format, printer and checkbox cells.
                                ' For example, 130 with capacity 24 gives a first row of 24 x 5
                                ' and a second row of 10 x 1.
                                TableCellEtich = New TableCell
                                TableCellEtich.Width = Unit.Percentage(2)
                                TableCellEtich.Text = "&nbsp;"
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableEtichette.Rows.Add(TableRowEtich) 'qui la riga si chiude


                                TableRowEtich = New TableRow
                                TableCellEtich = New TableCell
                                TableCellEtich.Width = Unit.Percentage(10)
                                TableCellEtich.CssClass = "textTruncate"
                                TableCellEtich.Text = ""
                                TableCellEtich.ToolTip = ""
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                If TrovatoUtilizzaPalletID = False Then
                                    TableCellEtich.Width = Unit.Percentage(20)
                                Else : TableCellEtich.Width = Unit.Percentage(10)
                                End If
                                TableCellEtich.CssClass = "textTruncate"
                                TableCellEtich.Text = ""
                                TableCellEtich.ToolTip = ""
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                If TrovatoUtilizzaPalletID = False Then
                                    TableCellEtich.Width = Unit.Percentage(20)
                                Else : TableCellEtich.Width = Unit.Percentage(15)
                                End If
                                TableCellEtich.CssClass = "textTruncate"
                                TableCellEtich.Text = ""
                                TableCellEtich.ToolTip = ""
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                If TrovatoUtilizzaPalletID = False Then
                                    TableCellEtich.Width = Unit.Percentage(10)
                                Else : TableCellEtich.Width = Unit.Percentage(5)
                                End If
                                TableCellEtich.CssClass = "textTruncate"
                                TableCellEtich.Text = ""
                                TableCellEtich.ToolTip = ""
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                If TrovatoUtilizzaPalletID = False Then
                                    TableCellEtich.Width = Unit.Percentage(19)
                                Else : TableCellEtich.Width = Unit.Percentage(14)
                                End If
                                TableCellEtich.HorizontalAlign = HorizontalAlign.Right
                                TextBoxEtich = New TextBox
                                TextBoxEtich.Width = Unit.Percentage(60)
                                ' Index e + 1 gives the remainder row its own keys, so the next
                                ' post carries qtanew_V_C_2 and qtaetich_V_C_2.
                                TextBoxEtich.ID = "TextQuantita_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1
                                TextBoxEtich.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                                TextBoxEtich.CssClass = "InputWhiteRight"
                                ' The remainder, such as 10 or 10.5, rounded to the configured
                                ' number of decimals.
                                TextBoxEtich.Text = Math.Round(RestoQuantitaDecimal, NumeroDecimaliQuantita)
                                TableCellEtich.Controls.Add(TextBoxEtich)
                                TableRowEtich.Cells.Add(TableCellEtich)

                                TableCellEtich = New TableCell
                                If TrovatoUtilizzaPalletID = False Then
                                    TableCellEtich.Width = Unit.Percentage(19)
                                Else : TableCellEtich.Width = Unit.Percentage(14)
                                End If
                                TableCellEtich.HorizontalAlign = HorizontalAlign.Right
                                TextBoxEtich = New TextBox
                                TextBoxEtich.Width = Unit.Percentage(60)
                                TextBoxEtich.ID = "TextQuantitaEtich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1
                                TextBoxEtich.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                                TextBoxEtich.CssClass = "InputWhiteRight"
                                ' RestoQuantita is always 1 on this path, so the remainder row
                                ' starts with one copy.
                                TextBoxEtich.Text = Math.Round(CDec(RestoQuantita), NumeroDecimaliQuantita)
                                TableCellEtich.Controls.Add(TextBoxEtich)
                                TableRowEtich.Cells.Add(TableCellEtich)

                                ' Both rows are sent here: row e with its computed split and row e
                                ' + 1 with the remainder. The pallet fields of both rows are added
                                ' when the configuration uses pallets.
                                StrButtonAdd &= "&qtanew_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"
                                StrButtonAdd &= "&qtaetich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"
                                StrButtonAdd &= "&qtanew_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "='+ encodeURIComponent($('" & ClientID & "_TextQuantita_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "').value) +'"
                                StrButtonAdd &= "&qtaetich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "='+ encodeURIComponent($('" & ClientID & "_TextQuantitaEtich_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "').value) +'"
                                If ConfiguraStampaLoop.UtilizzaPalletID Then
                                    StrButtonAdd &= "&azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+ encodeURIComponent($('" & ClientID & "_DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "').value) +'"
                                    StrButtonAdd &= "&palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "='+encodeURIComponent($('" & ClientID & "_RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e & "_Hidden').value)+'"
                                    StrButtonAdd &= "&azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "='+ encodeURIComponent($('" & ClientID & "_DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "').value) +'"
                                    StrButtonAdd &= "&palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "='+encodeURIComponent($('" & ClientID & "_RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "_Hidden').value)+'"
                                End If


                                ' The pallet cells of the remainder row mirror those of the first
                                ' row, using the e + 1 suffix.
                                If TrovatoUtilizzaPalletID = True Then

                                    TableCellEtich = New TableCell
                                    TableCellEtich.Width = Unit.Percentage(10)

                                    If ConfiguraStampaLoop.UtilizzaPalletID = True Then
                                        'drop paletttid
                                        DropPalletID = New DropDownList
                                        DropPalletID.ID = "DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1
                                        DropPalletID.CssClass = "InputWhite"
                                        DropPalletID.Width = Unit.Percentage(50)
                                        Dim ListItem As System.Web.UI.WebControls.ListItem = Nothing
                                        ListItem = New ListItem
                                        ListItem.Value = "ins"
                                        If Language.ContainsKey("ins") Then
                                            ListItem.Text = Language("ins")
                                        Else
                                            ListItem.Text = "ins"
                                        End If
                                        DropPalletID.Items.Add(ListItem)
                                        ListItem = New ListItem
                                        ListItem.Value = "use"
                                        If Language.ContainsKey("use") Then
                                            ListItem.Text = Language("use")
                                        Else
                                            ListItem.Text = "use"
                                        End If
                                        DropPalletID.Items.Add(ListItem)
                                        If (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim <> "" Then
                                            DropPalletID.SelectedValue = (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim
                                        Else
                                            DropPalletID.SelectedValue = "ins"
                                        End If
                                        DropPalletID.Attributes.Add("onchange", "AttivaPopUpPalletID('" & ClientID & "_DropAzPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "','" & ClientID & "_RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1 & "');")

                                        TableCellEtich.Controls.Add(DropPalletID)

                                    Else
                                        TableCellEtich.Text = " "

                                    End If
                                    TableRowEtich.Cells.Add(TableCellEtich)

                                    TableCellEtich = New TableCell
                                    TableCellEtich.Width = Unit.Percentage(20)
                                    If ConfiguraStampaLoop.UtilizzaPalletID = True Then
                                        'inserimento popup pallet id
                                        PPRPalletID = New PopUpRicerca.PopupRicerca(Login, "RicercaPalletID_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1, "dt_label_pallet", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                                        PPRPalletID.Width = Unit.Percentage(90)
                                        PPRPalletID.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                                        PPRPalletID.CodeField = "CHIAVE"
                                        PPRPalletID.DescriptionField = "CONCAT(CODICEPRODOTTO, '-',ROUND(QTA,2),'-',PALLETID)"
                                        If (Request("palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim <> "" Then
                                            PPRPalletID.Value = (Request("palletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim
                                        End If
                                        If (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim <> "" AndAlso (Request("azpalletid_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "_" & e + 1) & "").Trim = "use" Then
                                            PPRPalletID.Enable = True
                                        Else
                                            PPRPalletID.Enable = False
                                        End If

                                        TableCellEtich.Controls.Add(PPRPalletID)

                                    Else
                                        TableCellEtich.Text = " "
                                    End If
                                    TableRowEtich.Cells.Add(TableCellEtich)

                                End If

                                ' The pair's add button sits on the remainder row, and
                                ' StrMoreEtich records 2 rows. The next request therefore reads
                                ' MaxRange 2 and fills both rows from the posted values instead of
                                ' recomputing the split.
                                TableCellEtich = New TableCell
                                TableCellEtich.Width = Unit.Percentage(2)
                                ButtonEtich = New HtmlInputButton
                                ButtonEtich.Attributes.Add("class", "ButtonAdd")
                                StrMoreEtich &= "&numetichtostamp_" & VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "=" & e + 1

                                DctAddButton.Add(VersLoop.Chiave & "_" & ConfiguraStampaLoop.Chiave & "-" & e + 1, ButtonEtich)

                                TableCellEtich.Controls.Add(ButtonEtich)

                                TableRowEtich.Cells.Add(TableCellEtich)
                                TableEtichette.Rows.Add(TableRowEtich)
                            End If

                            ' Updated after every row, so the checkbox test on the next row
                            ' compares against this versamento.
                            LastChiaveVersamento = VersLoop.Chiave

                        Next

                    Next
                    ' Each versamento key is appended once, after all of its configurations have
                    ' been processed.
                    StrChiaviVers &= VersLoop.Chiave & ","
                Next

                ' For the pair "V_C" with n rows, each button's click URL takes StrMoreEtich with
                ' "&numetichtostamp_V_C=n" replaced by n+1. The + between the split text and 1
                ' adds numerically, so "2" + 1 gives 3. For example,
                ' "&numetichtostamp_7_4=1&numetichtostamp_8_4=2" becomes "…_7_4=1…_8_4=3" for the
                ' button keyed "8_4-2".
                Dim oenum As System.Collections.IDictionaryEnumerator = DctAddButton.GetEnumerator()
                While oenum.MoveNext()
                    Dim KeyValueAdd As System.Collections.DictionaryEntry = oenum.Current
                    Dim ButtonAddClick As String = ""
                    Dim ButtonAddLoop As HtmlInputButton = KeyValueAdd.Value

                    ButtonAddClick &= StrMoreEtich.Replace("&numetichtostamp_" & KeyValueAdd.Key.ToString.Split("-")(0) & "=" & KeyValueAdd.Key.ToString.Split("-")(1), "&numetichtostamp_" & KeyValueAdd.Key.ToString.Split("-")(0) & "=" & (KeyValueAdd.Key.ToString.Split("-")(1) + 1))
                    ' The add button uses StrButtonAdd before chiaviversamenti and confermato are
                    ' appended. A click therefore only reloads the window with one more row for
                    ' that pair, carrying every current row value so the boxes refill. The
                    ' container id is escaped for the script string.
                    ButtonAddLoop.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & StrButtonAdd & ButtonAddClick & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")

                End While

                'qui si trova il pulsante conferma
                TableRowEtich = New TableRow

                ' The back button appears only when the window was opened from the stampaetichette
                ' list. Its URL re-sends that list's filters and page=2, so the list reopens with
                ' the same search.
                If (Request("windowprov") & "").Trim = "stampaetichette" Then
                    Dim BackButtonURL As String = "app=" & Request("app")
                    BackButtonURL &= "&page=2"
                    BackButtonURL &= "&azione=stampaetichette"
                    BackButtonURL &= "&modalitastampaetich=" & Request("modalitastampaetich")
                    BackButtonURL &= "&container1=" & Request("container1")
                    BackButtonURL &= "&container2=" & Request("container2")
                    BackButtonURL &= "&container3=" & Request("container3")
                    BackButtonURL &= "&cercalineaprod=" & (Request("cercalineaprod") & "").Trim
                    BackButtonURL &= "&cercasettimana=" & (Request("cercasettimana") & "").Trim
                    BackButtonURL &= "&cercagiorno=" & (Request("cercagiorno") & "").Trim
                    BackButtonURL &= "&stampatoetich=" & (Request("stampatoetich") & "").Trim
                    BackButtonURL &= "&findnumeroordine=" & (Request("findnumeroordine") & "").Trim
                    BackButtonURL &= "&findprodotto=" & (Request("findprodotto") & "").Trim
                    BackButtonURL &= "&findlotto=" & (Request("findlotto") & "").Trim

                    TableCellEtich = New TableCell
                    TableCellEtich.HorizontalAlign = HorizontalAlign.Left
                    ButtonBack = New HtmlInputButton
                    ButtonBack.ID = "ButtonBack"
                    ButtonBack.Attributes.Add("class", "ButtonRed")
                    ButtonBack.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(BackButtonURL) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")
                    If Language.ContainsKey("backward") Then
                        ButtonBack.Value = Language("backward")
                    Else : ButtonBack.Value = "backward"
                    End If
                    TableCellEtich.Controls.Add(ButtonBack)
                    TableRowEtich.Cells.Add(TableCellEtich)
                End If

                TableCellEtich = New TableCell
                If (Request("windowprov") & "").Trim = "stampaetichette" Then
                    ' The confirm cell spans one column more when the back button cell sits before
                    ' it, and two more when pallet columns are present.
                    If TrovatoUtilizzaPalletID Then TableCellEtich.ColumnSpan = 9 Else TableCellEtich.ColumnSpan = 7
                Else
                    If TrovatoUtilizzaPalletID Then
                        TableCellEtich.ColumnSpan = 8
                    Else
                        TableCellEtich.ColumnSpan = 6
                    End If
                End If
                TableCellEtich.HorizontalAlign = HorizontalAlign.Right
                ButtonBack = New HtmlInputButton
                ButtonBack.ID = "ButtonConferma"
                ButtonBack.Attributes.Add("class", "ButtonBlue")
                ' Removes the last comma, so "10,11," becomes "10,11". The string is never empty
                ' here, because the versamento list was non-empty.
                If StrChiaviVers.EndsWith(",") Then StrChiaviVers = StrChiaviVers.Remove(StrChiaviVers.Length - 1, 1)
                StrButtonAdd &= "&chiaviversamenti=" & StrChiaviVers
                ' The confirm button sends every row value and checkbox, the row count of each
                ' pair, the versamento keys and confermato=true. It is the only button that sends
                ' chiaviversamenti.
                ButtonBack.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & StrButtonAdd & StrMoreEtich & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlistastamp');")
                If Language.ContainsKey("conferma") Then
                    ButtonBack.Value = Language("conferma")
                Else : ButtonBack.Value = "conferma"
                End If

                TableCellEtich.Controls.Add(ButtonBack)
                TableRowEtich.Cells.Add(TableCellEtich)

                TableEtichette.Rows.Add(TableRowEtich)


                Return TableEtichette

            Else


                ' This fallback table has no ID, holds a single localized message cell, and has no
                ' buttons.
                TableEtichette = New Table
                TableEtichette.CssClass = "CoolGridSmall"
                TableEtichette.Width = Unit.Percentage(100)
                TableEtichette.CellSpacing = 0
                TableEtichette.CellPadding = 0
                TableRowEtich = New TableRow
                TableCellEtich = New TableCell
                If Language.ContainsKey("versamentinontrovati") Then
                    TableCellEtich.Text = Language("versamentinontrovati")
                Else : TableCellEtich.Text = "versamentinontrovati"
                End If
                TableRowEtich.Cells.Add(TableCellEtich)
                TableEtichette.Rows.Add(TableRowEtich)
                Return TableEtichette

            End If

        Catch ex As Exception
            ' The exception is logged with the current user and execution falls through to Return
            ' Nothing, so callers must handle a missing table.
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return Nothing
    End Function


End Class
