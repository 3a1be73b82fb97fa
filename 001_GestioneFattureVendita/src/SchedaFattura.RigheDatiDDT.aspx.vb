' Builds the header row that comes before a delivery note's lines in the invoice line table, or a
' righelibere caption row when the key is not positive. The method loads the delivery-note header
' and, through its rows, the numbers of the linked orders. It then applies the two text filters to
' decide whether the row is shown. A shown row gets a first cell with the header summary and an
' open button, and a second cell whose add or delete actions depend on the scheda mode, the
' invoicing progress and the traceability picking checks. Errors are logged, and the row is then
' not added.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniFattureVendita
Imports TelnoVan.TelnoVan

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"


#End Region

    ''' <summary>
    ''' StampaRiga is only ever set to True here and never reset, so a True passed in by the caller
    ''' keeps the row shown whatever the filters say.
    ''' </summary>
    Private Sub StampaTabellaRighe_Dati_DDT(ByRef DBData As Odbc.OdbcConnection,
                                ByRef Table As Table, ChiaveDDt As Integer, FiltroNumDDt As String, FiltroOrdine As String, ByRef StampaRiga As Boolean)
        Try
            Dim DatiTestata As New TestataDDTVendita

            If ChiaveDDt > 0 Then
                DatiTestata = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDt)
                ' A positive key that finds no header raises an exception, which the Catch logs,
                ' so nothing is added to the table.
                If DatiTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")
            End If
            ' This list receives the order number of each DDT row that has one. An order appears
            ' once for every row that refers to it, which does not change the Contains checks
            ' below.
            Dim ArrListNumeroOrdine As New ArrayList
            Dim ArrListRigaDDT As ArrayList = Nothing
            Dim DatiRighe As New FunzioniOrdiniVendita.TestataOrdineVendita

            If DatiTestata.Chiave > 0 Then
                ArrListRigaDDT = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBData, DatiTestata.Chiave, "", False, , "", 0, "")
                If ArrListRigaDDT IsNot Nothing AndAlso ArrListRigaDDT IsNot DBNull.Value AndAlso ArrListRigaDDT.Count > 0 Then
                    For Each Riga As RigaDDT In ArrListRigaDDT
                        ' There is one order-header lookup per DDT row, so a DDT with n rows costs
                        ' n extra queries.
                        DatiRighe = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, Riga.ChiaveOrdine)
                        If DatiRighe.NumeroOrdine <> "" Then
                            ArrListNumeroOrdine.Add(DatiRighe.NumeroOrdine)
                        End If
                    Next
                End If
            End If

            ' Exactly one of the four branches applies, chosen by which filters are blank after
            ' trimming. Appending "" first turns a Nothing filter into an empty string. The DDT
            ' number is matched as a case-insensitive substring, while the order number must equal
            ' a list entry exactly, case included. For example, filter "12" matches DDT "A-0123",
            ' but order filter "ov5" does not match order "OV5".
            If ((FiltroNumDDt & "").Trim <> "" AndAlso (FiltroOrdine & "").Trim <> "") Then
                ' Both filters must match, and a DDT whose header was not loaded never passes.
                If DatiTestata.Chiave > 0 AndAlso DatiTestata.NumeroDDT.ToLower.Contains(FiltroNumDDt.ToLower) AndAlso (ArrListNumeroOrdine IsNot Nothing AndAlso ArrListNumeroOrdine IsNot DBNull.Value AndAlso ArrListNumeroOrdine.Count > 0 AndAlso ArrListNumeroOrdine.Contains(FiltroOrdine)) Then
                    StampaRiga = True
                End If
            ElseIf ((FiltroNumDDt & "").Trim <> "" AndAlso (FiltroOrdine & "").Trim = "") Then
                If DatiTestata.Chiave > 0 AndAlso DatiTestata.NumeroDDT.ToLower.Contains(FiltroNumDDt.ToLower) Then
                    StampaRiga = True
                End If
            ElseIf ((FiltroNumDDt & "").Trim = "" AndAlso (FiltroOrdine & "").Trim <> "") Then
                If (ArrListNumeroOrdine IsNot Nothing AndAlso ArrListNumeroOrdine IsNot DBNull.Value AndAlso ArrListNumeroOrdine.Count > 0) AndAlso ArrListNumeroOrdine.Contains(FiltroOrdine) Then
                    StampaRiga = True
                End If
            ElseIf ((FiltroNumDDt & "").Trim = "" AndAlso (FiltroOrdine & "").Trim = "") Then
                ' With no filters, every group header is shown, the righelibere one included.
                StampaRiga = True
            End If

            If StampaRiga Then
                Dim TableRow1 As New TableRow
                TableRow1.CssClass = "OrangeRow"
                Dim TableCell1 As New TableCell

                ' The cell spans twelve base columns plus one for each optional column, matching
                ' the width of the line rows. With both photo and warehouse enabled it spans 14.
                ' Boolean.Parse throws on a blank or non-boolean value, which sends the method to
                ' the Catch.
                Dim NumCol As Integer = 12
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then NumCol += 1
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then NumCol += 1
                TableCell1.ColumnSpan = NumCol
                TableCell1.CssClass = "BoldBlueCell"

                If ChiaveDDt > 0 Then

                    Dim IntestatarioCell As New Label
                    IntestatarioCell.CssClass = "BoldBlueCell"
                    If Language.ContainsKey("cliesped") Then
                        IntestatarioCell.Text = Language.Item("cliesped")
                    Else
                        IntestatarioCell.Text = "cliesped"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"

                    ' The customer code is joined to its an_enti name. Appending "" before Trim
                    ' keeps a Nothing lookup from failing and leaves "CODE - ".
                    Dim NomeRagioneSociale As String = (DatiTestata.IntestatarioOriginale & " - ") & (Utility.GetCodeValue(DBData, "an_enti", DatiTestata.IntestatarioOriginale, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").Trim

                    ' Longer text is cut to its first 20 characters plus "..", so a 28-character
                    ' name ends up 22 characters long.
                    If NomeRagioneSociale.Length > 20 Then
                        NomeRagioneSociale = NomeRagioneSociale.Substring(0, 20) & ".."
                    End If

                    ' Data values are HTML-encoded because the Label text is written as raw
                    ' markup. The translated captions are appended as they are.
                    IntestatarioCell.Text &= System.Web.HttpUtility.HtmlEncode(NomeRagioneSociale)


                    IntestatarioCell.Text &= " </font>"

                    If Language.ContainsKey("numddt") Then
                        IntestatarioCell.Text &= Language.Item("numddt")
                    Else
                        IntestatarioCell.Text &= "numddt"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"
                    IntestatarioCell.Text &= System.Web.HttpUtility.HtmlEncode(DatiTestata.NumeroDDT & "")
                    IntestatarioCell.Text &= " </font>"

                    If Language.ContainsKey("dataddt") Then
                        IntestatarioCell.Text &= Language.Item("dataddt")
                    Else
                        IntestatarioCell.Text &= "dataddt"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"
                    ' DataDDT must be an 8-digit yyyyMMdd string to be shown as dd/MM/yyyy. Any
                    ' other form throws, and the whole row is dropped through the Catch.
                    IntestatarioCell.Text &= DateTime.ParseExact(DatiTestata.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    IntestatarioCell.Text &= " </font>"

                    If Language.ContainsKey("causale") Then
                        IntestatarioCell.Text &= Language.Item("causale")
                    Else
                        IntestatarioCell.Text &= "causale"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"
                    IntestatarioCell.Text &= System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_causaliven", DatiTestata.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                    IntestatarioCell.Text &= " </font>"

                    If Language.ContainsKey("magazzino") Then
                        IntestatarioCell.Text &= Language.Item("magazzino")
                    Else
                        IntestatarioCell.Text &= "magazzino"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"
                    IntestatarioCell.Text &= System.Web.HttpUtility.HtmlEncode((DatiTestata.Magazzino & " - ") & Utility.GetCodeValue(DBData, "an_magazzini", DatiTestata.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                    IntestatarioCell.Text &= " </font>"

                    If Language.ContainsKey("modpagamento") Then
                        IntestatarioCell.Text &= Language.Item("modpagamento")
                    Else
                        IntestatarioCell.Text &= "modpagamento"
                    End If
                    IntestatarioCell.Text &= " <font color=#000>"
                    IntestatarioCell.Text &= System.Web.HttpUtility.HtmlEncode(Utility.GetCodeValue(DBData, "an_modpag", DatiTestata.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")

                    IntestatarioCell.Text &= " </font>"

                    TableCell1.Controls.Add(IntestatarioCell)

                    Dim BottoneApriRiga As New HtmlControls.HtmlInputButton
                    BottoneApriRiga.Attributes.Add("class", "ButtonInfo")
                    If Language.ContainsKey("apriddt") Then
                        BottoneApriRiga.Attributes.Add("title", Language.Item("apriddt"))
                    Else
                        BottoneApriRiga.Attributes.Add("title", "apriddt")
                    End If
                    ' The DDT scheda opens in edit mode only when the PASSAASCHEDAINMODALITA
                    ' setting contains "modifica" in any case. Any other value, or no setting,
                    ' opens it read-only.
                    Dim lettura As String = ""
                    If ListaFunzioniDDT.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioniDDT.Item("PASSAASCHEDAINMODALITA") & "").Trim.ToLower().Contains("modifica") Then
                        lettura = "modifica"
                    Else
                        lettura = "visualizza"
                    End If
                    BottoneApriRiga.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDDTVendita&page=6&chiaveddt=" & ChiaveDDt & "&modalitascheda=" & lettura, ""))
                    TableCell1.Controls.Add(BottoneApriRiga)
                Else
                    ' Without a DDT key, the first cell shows only the righelibere caption, and
                    ' the second cell below stays empty.
                    If Language.ContainsKey("righelibere") Then
                        TableCell1.Text = Language.Item("righelibere")
                    Else
                        TableCell1.Text = "righelibere"
                    End If
                End If
                TableRow1.Cells.Add(TableCell1)
                ' The second cell is created even when it gets no button, so the row always has
                ' exactly two cells.
                TableCell1 = New TableCell
                TableCell1.HorizontalAlign = HorizontalAlign.Center

                ' Action buttons appear only for a real DDT in Modifica mode and not during the
                ' ordinarighefattura action.
                If ChiaveDDt > 0 AndAlso ModalitaScheda = ModalitaScheda.Modifica Then

                    If Request("azione") & "" <> "ordinarighefattura" Then
                        ' A DDT in NoFatturate state gets a delete button when editing is allowed.
                        ' One in NoFatturabili state gets either an add button or an error marker,
                        ' and any other state gets nothing.
                        If DatiTestata.AvanzamentoFatturazione = Avanzamento.NoFatturate AndAlso AbilitaModifica = stResult.OK Then
                            Dim BottoneEliminaRighe As New HtmlControls.HtmlInputButton
                            BottoneEliminaRighe.Attributes.Add("class", "ButtonDelete")
                            If Language.ContainsKey("eliminarighe") Then
                                BottoneEliminaRighe.Attributes.Add("title", Language.Item("eliminarighe"))
                            Else
                                BottoneEliminaRighe.Attributes.Add("title", "eliminarighe")
                            End If

                            ' The query string asks page 3 for the delete action on this DDT key
                            ' through AjaxExecute. The response goes into the container named by
                            ' the container2 request value, which is encoded for a JavaScript
                            ' string.
                            Dim UrlBottoneEliminaRighe As String = "app=" & Request("app")
                            UrlBottoneEliminaRighe &= "&page=3"
                            UrlBottoneEliminaRighe &= "&azione=eliminarighedachiaveddt"
                            UrlBottoneEliminaRighe &= "&chiaveddt=" & ChiaveDDt
                            GeneraUrl(UrlBottoneEliminaRighe, True, True, True, True)
                            BottoneEliminaRighe.Attributes.Add("onclick", "AjaxExecute('" & UrlBottoneEliminaRighe & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');")
                            TableCell1.Controls.Add(BottoneEliminaRighe)

                        ElseIf DatiTestata.AvanzamentoFatturazione = Avanzamento.NoFatturabili Then

                            Dim pr As Boolean = True
                            ' PerRicerca starts as "1" and is the line-type filter passed to
                            ' RecuperaRigheDDTVendita.
                            Dim PerRicerca As String = (1 & "").Trim
                            Dim ArrListRigheNonFatturate As New ArrayList
                            If (Request("findtiporiga") & "").Trim <> "" Then
                                ' A findtiporiga value is used only if "1" contains it. Otherwise
                                ' no rows are loaded, the loop below has nothing to check, and pr
                                ' stays True.
                                If PerRicerca.Contains(Request("findtiporiga")) Then
                                    PerRicerca = Request("findtiporiga")
                                    ArrListRigheNonFatturate = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBData, ChiaveDDt, "", False, , PerRicerca, 0, "")
                                End If
                            Else
                                ArrListRigheNonFatturate = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBData, ChiaveDDt, "", False, , PerRicerca, 0, "")
                            End If
                            'metto pr a False se ce ne è anche solo una con tracciabilità 
                            'e prelievi non completati.
                            For Each RigaDDT As RigaDDT In ArrListRigheNonFatturate
                                ' Only Normale rows whose product has traceability are checked.
                                ' The first one with incomplete pickings sets pr to False and ends
                                ' the loop.
                                If RigaDDT.TipoRiga = TipoRigaCicloAttivo.Normale Then
                                    Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, RigaDDT.Prodotto)
                                    If ParametriControlloQualita.Tracciabilita Then
                                        Dim ProdottoComposto As Boolean = False
                                        If FunzioniControlloQualita.ControllaCompletamentoPrelievi(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDdtVendita, RigaDDT.Chiave, RigaDDT.Magazzino, ProdottoComposto) <> FunzioniControlloQualita.EsitoControlloPartite.OK Then
                                            pr = False
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                            If pr Then
                                ' The add button also needs the DDT currency to equal the invoice
                                ' currency, so lines from a DDT in another currency get no add
                                ' button here.
                                If AbilitaModifica = stResult.OK AndAlso TestataFatturaVendita.Valuta = DatiTestata.Valuta Then
                                    Dim BottoneAggiungiRighe As New HtmlControls.HtmlInputButton
                                    BottoneAggiungiRighe.Attributes.Add("class", "ButtonAdd")
                                    If Language.ContainsKey("aggiungirighe") Then
                                        BottoneAggiungiRighe.Attributes.Add("title", Language.Item("aggiungirighe"))
                                    Else
                                        BottoneAggiungiRighe.Attributes.Add("title", "aggiungirighe")
                                    End If

                                    Dim UrlBottoneAggiungiRighe As String = "app=" & Request("app")
                                    UrlBottoneAggiungiRighe &= "&page=3"
                                    UrlBottoneAggiungiRighe &= "&azione=aggiungirighedachiaveddt"
                                    UrlBottoneAggiungiRighe &= "&chiaveddt=" & ChiaveDDt
                                    GeneraUrl(UrlBottoneAggiungiRighe, True, True, True, True)
                                    BottoneAggiungiRighe.Attributes.Add("onclick", "AjaxExecute('" & UrlBottoneAggiungiRighe & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');")
                                    TableCell1.Controls.Add(BottoneAggiungiRighe)
                                End If
                            Else
                                ' When the causale moves no stock, the incomplete-picking marker
                                ' is not shown and the cell stays empty.
                                If Not Causale.NoMovMaga Then
                                    Dim BottoneError As New HtmlControls.HtmlInputButton
                                    BottoneError.Attributes.Add("class", "ButtonError")
                                    TableCell1.Controls.Add(BottoneError)
                                    ' The tooltip goes on the cell, not on the button inside it.
                                    If Language.ContainsKey("at_prelievinoncompletati") Then
                                        ' "attenzione prelievo non completato"
                                        TableCell1.Attributes.Add("title", Language.Item("at_prelievinoncompletati"))
                                    Else
                                        TableCell1.Attributes.Add("title", "at_prelievinoncompletati")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' The row is added only at the very end, so a failure anywhere above leaves the
                ' table unchanged.
                TableRow1.Cells.Add(TableCell1)
                Table.Rows.Add(TableRow1)
            End If
        Catch ex As Exception
            ' StampaRiga may already be True when the exception arrives, even though no row was
            ' added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
