' Builds the web table that lists an invoice's rows, then rows still to be billed from open
' delivery notes (DDT) and from unbilled sales orders. StampaTabellaRighe_Dati drives the whole
' build and hands each section to the StampaTabellaRighe_* printers. RecuperaCampagnaPromozionale
' resolves a row's promotion through two hashtables that live for one table build, so invoice, DDT
' and order rows share their lookups. TipoVisual selects the sections. "all" shows every section,
' "nonevase" shows only pending DDT and order sections, and any other non-empty value shows only
' the invoice rows. The DDT and order sections also need the InserimentoFatturaDDT card mode.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Imports System.Drawing

Imports PWKernel
Imports TelnoVan.TelnoVan

Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl

#Region "Oggetti privati della pagina"


#End Region

#Region "Gestione tabella contenente le righe della fattura"

    ''' <summary>
    ''' Compone la tabella contenente l'elenco delle righe della fattura
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <returns>Tabella HMTL contenente l'elenco delle righe prodotto</returns>
    ''' <remarks></remarks>
    Private Function StampaTabellaRighe_Dati(ByRef DBData As OdbcConnection, ByVal RigheFattura As ArrayList, ByRef TotaleRighe As Decimal, ByVal TipoVisual As String, ByVal trovatoRigaDaProporzionare As Boolean, ByRef NumRighe As Integer, ByVal TotQta As Dictionary(Of String, Decimal)) As Table
        ' Any exception is logged and the method returns Nothing rather than a partly built table,
        ' so callers must handle Nothing. This includes a bad Boolean.Parse of a parameter or a
        ' failed causal lookup.
        Try
            Dim MyTable As New Table
            MyTable.CssClass = "CoolGridSmall"
            MyTable.Width = Unit.Percentage(100)
            MyTable.CellPadding = 1
            MyTable.CellSpacing = 0
            MyTable.ID = "TabellaRighe"

            ' This list is handed to StampaTabellaRighe_Dati_RigheDDT for each pending DDT. The
            ' unbilled-order loop then skips any order row whose key equals a ChiaveRigaOrdine of
            ' an entry in it.
            Dim Righe As ArrayList = New ArrayList
            Dim OrdinamentoFattura As Integer = 0
            ' Highest ORDINAMENTO stored for this invoice's rows. It stays 0 when the query yields
            ' Nothing or DBNull, for example on an invoice with no saved rows, and it is passed to
            ' every invoice-row print.
            Dim ValoreOrdinamento As Object = Utility.GetCodeValue(DBData, "dt_fatven_rows", TestataFatturaVendita.Chiave, "CHIAVEFATTURA", "MAX(ORDINAMENTO)", False, Nothing, "", -1)
            If Not (ValoreOrdinamento Is Nothing) AndAlso Not (ValoreOrdinamento Is DBNull.Value) Then
                OrdinamentoFattura = Integer.Parse(ValoreOrdinamento)
            End If

            'recupero le causali movimento legati alle casuali vendita
            Dim CodiceCausale As String = TestataFatturaVendita.Causale
            ' With the parameter set to true, the header's causal is replaced by an empty code
            ' before the causal lookup.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then
                CodiceCausale = ""
            End If
            Dim rChiaviOrdiniVendita As New ArrayList()
            Dim rHash As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBData, CodiceCausale)
            ' A Nothing result is turned into an exception, so the catch block ends the build and
            ' returns Nothing.
            If rHash Is Nothing Then Throw New Exception(String.Format("er_RecuperaHashCausaliVendita_{0}", CodiceCausale))
            ' Joins the causal keys into a comma list used to filter the DDT and order queries,
            ' e.g. keys V1 and V2 give "V1,V2". An empty dictionary leaves "".
            Dim SetCausali As String = ""
            For Each KeyEntry As KeyValuePair(Of String, FunzioniAnagrafiche.CausaleVendita) In rHash
                SetCausali = SetCausali & KeyEntry.Key & ","
            Next
            If SetCausali.EndsWith(",") Then SetCausali = SetCausali.TrimEnd(","c)

            ' rDDTDaEvadere holds the DDT keys whose sections may be printed.
            ' DDTAbbinatiRigheFattura holds DDT numbers, not keys, already matched to invoice
            ' rows. rDDTEvasiParzialmente holds keys already shown as invoice groups, and the DDT
            ' section loop skips them.
            Dim rDDTDaEvadere As New ArrayList()
            Dim DDTAbbinatiRigheFattura As New ArrayList()
            Dim rDDTEvasiParzialmente As New ArrayList()

            Dim rRigaDDT As New FunzioniDDTVendita.RigaDDT()

            ' True only for TipoVisual "all" or "nonevase", and only while the card is inserting
            ' an invoice from DDT.
            If (If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim = "nonevase")) AndAlso ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.InserimentoFatturaDDT Then
                ' During the row-reordering action the pending DDT list is not loaded, so no DDT
                ' sections are printed on that request.
                If Request("azione") Is Nothing OrElse Request("azione") <> "ordinarighefattura" Then
                    'inserisce nell'arraylist delle chiavi notulari anche tutti i DDT non evasi completamente
                    Dim rChiaviDDT As ArrayList = FunzioniDDTVendita.RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBData, TestataFatturaVendita.ClienteFatturazione, SetCausali, "", BooleanFilter.None, 0, 0, "", Nothing, Nothing, If(Request("findnumeroddt"), "").Trim, 0, 0, False, 0, Nothing, Nothing)
                    ' Keys are added once each even if the query returns duplicates.
                    For Each ChiaveDDT As Integer In rChiaviDDT
                        If Not rDDTDaEvadere.Contains(ChiaveDDT) Then
                            rDDTDaEvadere.Add(ChiaveDDT)
                        End If
                    Next
                End If
            End If

            'aggiunge le chiavi delle righe presenti in fattura
            If (If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim <> "nonevase")) Then
                For Each riga As FunzioniFattureVendita.RigaFattura In RigheFattura
                    ' A DDT key is registered only the first time it is met. Two invoice rows with
                    ' ChiaveDDT 5 load the DDT row once, and the second row is skipped because 5
                    ' is already listed.
                    If Not rDDTDaEvadere.Contains(riga.ChiaveDDT) Then
                        rRigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, riga.ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Any)
                        ' The record must have a positive key and a non-blank number, and the
                        ' number must not be listed yet. Two different keys that carry the same
                        ' DDT number are therefore registered only once.
                        If rRigaDDT.Chiave > 0 AndAlso (Not rRigaDDT.NumeroDDT Is Nothing AndAlso rRigaDDT.NumeroDDT.Trim <> "") AndAlso Not DDTAbbinatiRigheFattura.Contains(rRigaDDT.NumeroDDT) Then
                            DDTAbbinatiRigheFattura.Add(rRigaDDT.NumeroDDT)
                            ' Adding the key to both lists makes the later DDT section loop skip
                            ' it, because the DDT is already printed as a group of invoice rows.
                            rDDTDaEvadere.Add(riga.ChiaveDDT)
                            rDDTEvasiParzialmente.Add(riga.ChiaveDDT)
                        End If
                    End If
                    ' Distinct order keys of the invoice rows, used below to check whether those
                    ' orders still have unbilled rows.
                    If Not rChiaviOrdiniVendita.Contains(riga.ChiaveOrdine) Then
                        rChiaviOrdiniVendita.Add(riga.ChiaveOrdine)
                    End If
                Next
            End If

            ''''''''''azioni disponibili
            Dim rRowAzione As TableRow = Nothing
            Dim rCellAzione As TableCell = Nothing
            ' 13 base columns plus one each for the photo and warehouse parameters, so a
            ' full-width message cell spans the table. With both parameters on it spans 15.
            Dim ncols As Integer = 13

            ' This warning is added whatever TipoVisual is, before any other row.
            If trovatoRigaDaProporzionare Then 'se trovato possiamo avvisare che ci sono righe da proporzionare
                rRowAzione = New TableRow
                rRowAzione.CssClass = "OrangeRow"
                rCellAzione = New TableCell
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ncols = ncols + 1
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then ncols = ncols + 1
                rCellAzione.ColumnSpan = ncols
                rCellAzione.CssClass = "BoldRedCell"
                If Language.ContainsKey("presenzarighedaproporzionare") Then
                    rCellAzione.Text = "<BR>" & Language("presenzarighedaproporzionare") & "<BR><BR>"
                Else
                    rCellAzione.Text = "presenzarighedaproporzionare"
                End If
                rRowAzione.Cells.Add(rCellAzione)
                MyTable.Rows.Add(rRowAzione)
            End If


            '''se mi è stato richiesto di mostrare solo le righe non evase, devo verificare che non ci siano ordini che non hanno avuto una quantità totale
            '''che è presente all'interno di righe ddt o all'interno della fattura considerata
            Dim azione2Presente As Boolean = False
            ' Needs "all" or "nonevase", but the order list is only filled under "all". The first
            ' row of any listed order whose billing progress is not Evaso adds one warning row,
            ' and both loops then exit, so at most one warning appears.
            If (If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim = "nonevase")) AndAlso ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.InserimentoFatturaDDT Then
                For Each ChiaveOrdine As Integer In rChiaviOrdiniVendita
                    Dim TipiRigaAccettati As String = TipoRigaCicloAttivo.Standard & "," & TipoRigaCicloAttivo.ComponenteKit
                    Dim rRigheOrdine As New ArrayList()
                    ' A findtiporiga filter is used only if it is a substring of the
                    ' "Standard,ComponenteKit" list. Otherwise rRigheOrdine stays empty and that
                    ' order is not checked.
                    If If(Request("findtiporiga"), "").Trim <> "" Then
                        If TipiRigaAccettati.Contains(Request("findtiporiga")) Then
                            TipiRigaAccettati = Request("findtiporiga")
                            rRigheOrdine = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Any, TipiRigaAccettati, "", "", "", 0, 0)
                        End If
                    Else
                        rRigheOrdine = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Any, TipiRigaAccettati, "", "", "", 0, 0)
                    End If
                    For Each rigordine As FunzioniOrdiniVendita.RigaOrdine In rRigheOrdine
                        If rigordine.AvanzamentoFatturazione <> FunzioniOrdiniVendita.Avanzamento.Evaso Then
                            azione2Presente = True
                            rRowAzione = New TableRow
                            rRowAzione.CssClass = "OrangeRow"
                            rCellAzione = New TableCell
                            ncols = 13
                            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ncols = ncols + 1
                            If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then ncols = ncols + 1
                            rCellAzione.ColumnSpan = ncols
                            rCellAzione.CssClass = "BoldRedCell"
                            If Language.ContainsKey("presenzarighesolovalorecollegate") Then
                                rCellAzione.Text = "<BR>" & Language("presenzarighesolovalorecollegate") & "<BR><BR>"
                            Else
                                rCellAzione.Text = "presenzarighesolovalorecollegate"
                            End If
                            rRowAzione.Cells.Add(rCellAzione)
                            MyTable.Rows.Add(rRowAzione)
                        End If
                        If azione2Presente Then Exit For
                    Next
                    If azione2Presente Then Exit For
                Next
            End If


            ''' gestione della visualizzazione delle promozioni righe ''''''''''
            Dim HashDettagliPromo As Hashtable = New Hashtable
            Dim HashCampagnePromozionali As Hashtable = New Hashtable

            ' OldNumeroDDT holds the previous row's DDT key as text. newlisnesDDT is reset before
            ' each DDT header call and read afterwards to decide whether a partial total is due at
            ' the next group change.
            Dim OldNumeroDDT As String = ""
            Dim newlisnesDDT As Boolean = False
            Dim CountRighe As Integer = 0

            ' Totaliqta sums quantities per unit of measure for the current DDT group only, while
            ' TotQta from the caller keeps running across all groups.
            Dim Totaliqta As New Dictionary(Of String, Decimal)
            Dim TotaleParzialeFatturato As Double = 0

            Dim rCodiciDestinazioneNaturaPresenti As New Dictionary(Of String, String)

            If If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim <> "nonevase") Then
                For Each Riga As FunzioniFattureVendita.RigaFattura In RigheFattura

                    ' Rows are grouped by consecutive ChiaveDDT. The keys 5,5,7 give two groups,
                    ' while 5,7,5 gives three, with a header and partial total each time the key
                    ' changes.
                    If OldNumeroDDT <> Riga.ChiaveDDT.ToString Then
                        If newlisnesDDT Then 'se ci sono righe
                            ' Closes the previous group with its partial amount, row count and
                            ' per-unit quantities, then resets all three for the new group. The
                            ' label falls back to the key name when there is no translation.
                            StampaTabellaRighe_TotaleParziale(MyTable, TotaleParzialeFatturato, CountRighe, Totaliqta, If(Language.ContainsKey("totaleparziale"), Language("totaleparziale"), "totaleparziale"))
                            TotaleParzialeFatturato = 0
                            CountRighe = 0
                            Totaliqta = New Dictionary(Of String, Decimal)
                        End If
                        newlisnesDDT = False
                        OldNumeroDDT = Riga.ChiaveDDT.ToString
                        StampaTabellaRighe_Dati_DDT(DBData, MyTable, Riga.ChiaveDDT, If(Request("findnumeroddt"), "").Trim, If(Request("findnumeroordine"), "").Trim, newlisnesDDT)
                    End If

                    '''recupero promozione dalla riga
                    Dim CampagnaPromozionale As FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBData, HashDettagliPromo, HashCampagnePromozionali, Riga.Promozione)

                    ' The current ordering, the resolved promotion, the search filters and the
                    ' running totals go to the row printer, which also receives the dictionary of
                    ' destination/nature codes shared across rows.
                    StampaTabellaRighe_Dati_Riga(DBData, MyTable, Riga, OrdinamentoFattura, CampagnaPromozionale, TotaleRighe, newlisnesDDT, If(Request("findnumeroordine"), "").Trim, If(Request("findnumeroddt"), "").Trim, rCodiciDestinazioneNaturaPresenti, TotaleParzialeFatturato)
                    NumRighe += 1
                    CountRighe += 1

                    ' Comment rows are left out of the quantity totals. Rows of 3 PZ, 2 PZ and 1
                    ' KG give PZ 5 and KG 1 in both dictionaries.
                    If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoPredefinito AndAlso Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoLibero Then


                        If Not TotQta.ContainsKey(Riga.UnitaMisura) Then TotQta.Add(Riga.UnitaMisura, 0)
                        If Not Totaliqta.ContainsKey(Riga.UnitaMisura) Then Totaliqta.Add(Riga.UnitaMisura, 0)
                        TotQta(Riga.UnitaMisura) += Riga.Quantita
                        Totaliqta(Riga.UnitaMisura) += Riga.Quantita

                    End If

                Next

                ' The last group gets its partial total only when TotaleRighe is non-zero at the
                ' end, because no later key change will close it.
                If TotaleRighe <> 0 Then 'se ci sono righe
                    StampaTabellaRighe_TotaleParziale(MyTable, TotaleParzialeFatturato, CountRighe, Totaliqta, If(Language.ContainsKey("totaleparziale"), Language("totaleparziale"), "totaleparziale"))
                End If
            End If

            'lista dei ddt
            If (If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim = "nonevase")) Then
                If rDDTDaEvadere.Count > 0 Then
                    For Each ChiaveDDT As Integer In rDDTDaEvadere
                        ' DDTs already printed as invoice groups are skipped. For each remaining
                        ' one a header is printed, and its rows are handed to the DDT-rows printer
                        ' along with the shared caches.
                        If Not rDDTEvasiParzialmente.Contains(ChiaveDDT) Then
                            newlisnesDDT = False
                            StampaTabellaRighe_Dati_DDT(DBData, MyTable, ChiaveDDT, If(Request("findnumeroddt"), "").Trim, If(Request("findnumeroordine"), "").Trim, newlisnesDDT)
                            'se ho delle righe da stampare posso aggiungere la sezione per quel DDT
                            StampaTabellaRighe_Dati_RigheDDT(DBData, MyTable, ChiaveDDT, Righe, HashDettagliPromo, HashCampagnePromozionali, newlisnesDDT)

                        End If
                    Next
                End If
            End If


            '''''' lista degli ordini aperti
            Dim rChiaviOrdiniAperti As New ArrayList()
            ' The keys are made distinct and sorted ascending, so order rows appear grouped by
            ' order key.
            Dim rChiaviOrdiniDaEvadere As New ArrayList()
            If (If(TipoVisual, "").Trim = "all" OrElse (If(TipoVisual, "").Trim <> "" AndAlso If(TipoVisual, "").Trim = "nonevase")) AndAlso ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.InserimentoFatturaDDT Then
                rChiaviOrdiniAperti = FunzioniOrdiniVendita.RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(DBData, TestataFatturaVendita.ClienteFatturazione, SetCausali, 0, 0, "", If(Request("findnumeroordine"), "").Trim)

                For Each ChiaveOrdinePro As Integer In rChiaviOrdiniAperti
                    If Not rChiaviOrdiniDaEvadere.Contains(ChiaveOrdinePro) Then
                        rChiaviOrdiniDaEvadere.Add(ChiaveOrdinePro)
                    End If
                Next

                rChiaviOrdiniDaEvadere.Sort()

                ' Ensures the blue "ordininonfatturati" heading is added once, just before the
                ' first order row that passes the filters.
                Dim trovataRigaOrdine As Boolean = False
                If rChiaviOrdiniDaEvadere.Count > 0 Then
                    ' carico la lista degli ordini di vendita per l'inserimento delle righe
                    For Each ChiaveOrdine As Integer In rChiaviOrdiniDaEvadere
                        Dim TipiRigaAccettati As String = TipoRigaCicloAttivo.Standard & "," & TipoRigaCicloAttivo.ComponenteKit
                        Dim rRigheOrdini As New ArrayList()
                        If If(Request("findtiporiga"), "").Trim <> "" Then
                            If TipiRigaAccettati.Contains(Request("findtiporiga")) Then
                                TipiRigaAccettati = Request("findtiporiga")
                                rRigheOrdini = FunzioniOrdiniVendita.RecuperaRigheOrdineVenditaNonFatturati(DBData, ChiaveOrdine, If(Request("cercaprodotto"), ""), False, FunzioniCommenti.ModalitaRestituzioneNota.Any, TipiRigaAccettati)
                            End If
                        Else
                            rRigheOrdini = FunzioniOrdiniVendita.RecuperaRigheOrdineVenditaNonFatturati(DBData, ChiaveOrdine, If(Request("cercaprodotto"), ""), False, FunzioniCommenti.ModalitaRestituzioneNota.Any, TipiRigaAccettati)
                        End If

                        For Each Riga As FunzioniOrdiniVendita.RigaOrdine In rRigheOrdini
                            ' An order row is excluded when an invoice row or an entry of Righe
                            ' already points to it, so it is not offered twice.
                            Dim Ok As Boolean = True
                            '''se trovo quella riga ordine già collegata ad una riga in analisi evito di riutilizzarla nel caso
                            For Each riga2 As FunzioniFattureVendita.RigaFattura In RigheFattura
                                If Riga.Chiave = riga2.ChiaveRigaOrdine Then
                                    Ok = False
                                    Exit For
                                End If
                            Next

                            If Ok Then
                                For Each riga2 As FunzioniDDTVendita.RigaDDT In Righe
                                    If Riga.Chiave = riga2.ChiaveRigaOrdine Then
                                        Ok = False
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Search filters come last and can override the exclusion. Any
                            ' DDT-number search hides every order row. An order-number search that
                            ' equals the row's NumeroOrdine forces it visible even if already
                            ' linked. In every other case Ok keeps its value and only newlisnesDDT
                            ' is reset.
                            If If(Request("findnumeroddt"), "").Trim <> "" AndAlso If(Request("findnumeroordine"), "").Trim <> "" Then
                                Ok = False
                            ElseIf If(Request("findnumeroddt"), "").Trim <> "" AndAlso If(Request("findnumeroordine"), "").Trim = "" Then
                                Ok = False
                            ElseIf If(Request("findnumeroddt"), "").Trim = "" AndAlso If(Request("findnumeroordine"), "").Trim <> "" AndAlso If(Request("findnumeroordine"), "").Trim = Riga.NumeroOrdine Then
                                Ok = True
                            Else
                                newlisnesDDT = False
                            End If

                            If Ok Then

                                If Not trovataRigaOrdine Then
                                    trovataRigaOrdine = True
                                    rRowAzione = New TableRow
                                    rRowAzione.CssClass = "OrangeRow"
                                    rCellAzione = New TableCell
                                    ncols = 13
                                    If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ncols = ncols + 1
                                    If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then ncols = ncols + 1
                                    rCellAzione.ColumnSpan = ncols
                                    rCellAzione.CssClass = "BoldBlueCell"
                                    If Language.ContainsKey("ordininonfatturati") Then
                                        rCellAzione.Text = Language("ordininonfatturati")
                                    Else
                                        rCellAzione.Text = "ordininonfatturati"
                                    End If
                                    rRowAzione.Cells.Add(rCellAzione)
                                    MyTable.Rows.Add(rRowAzione)
                                End If
                                'recupero promozione dalla riga
                                Dim CampagnaPromozionale As FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBData, HashDettagliPromo, HashCampagnePromozionali, Riga.Promozione)
                                ' Each visible order row is printed with its promotion, which
                                ' comes from the same caches used for the invoice and DDT rows.
                                StampaTabellaRighe_Dati_RigaOrdine(DBData, MyTable, Riga, CampagnaPromozionale)
                            End If

                        Next

                    Next

                End If

            End If


            ' The table returned holds, in order, the warning rows, the invoice groups, the
            ' pending DDT sections and the unbilled order rows, as far as TipoVisual and the mode
            ' allow.
            Return MyTable
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Ritorna, se presente, il dettaglio della campagna promozionale associata ad una riga della fattura
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="HashDettagliPromo">Hashtable contenente gli oggetti di dettaglio campagna già letti in precedenza</param>
    ''' <param name="HashCampagnePromozionali">Hashtable contenente gli oggetti di campagna promozionale già letti in precedenza</param>
    ''' <param name="Promozione">Ci è l'identificativo del dettaglio campagna della riga fattura da analizzare</param>
    ''' <returns>Oggetto di tipo CampagnaPromozionale contenente i dati della campagna letta</returns>
    ''' <remarks></remarks>
    Private Function RecuperaCampagnaPromozionale(ByRef DBData As OdbcConnection, ByRef HashDettagliPromo As Hashtable, ByRef HashCampagnePromozionali As Hashtable, ByVal Promozione As Integer) As FunzioniCampagnePromozionali.CampagnaPromozionale
        ' Returns a new empty CampagnaPromozionale when Promozione is zero or negative. A failed
        ' detail or campaign read (Chiave <= 0) throws, is logged, and yields Nothing, so callers
        ' see Nothing only on error.
        Try
            Dim rFunzioniCampPromo As New FunzioniCampagnePromozionali(Login)
            Dim rCampagnaPromozionale As New FunzioniCampagnePromozionali.CampagnaPromozionale
            Dim rDettaglioCampagna As New FunzioniCampagnePromozionali.DettaglioCampagna
            If Promozione > 0 Then
                ' Cache hits skip the database read. The hashtable compares the boxed Integer keys
                ' by value, so the same promotion id always finds its entry.
                If HashDettagliPromo.Contains(Promozione) Then
                    rDettaglioCampagna = CType(HashDettagliPromo(Promozione), FunzioniCampagnePromozionali.DettaglioCampagna)
                Else
                    rDettaglioCampagna = rFunzioniCampPromo.RecuperaDettaglioCampagna(DBData, Promozione)
                    If rDettaglioCampagna.Chiave <= 0 Then Throw New Exception(String.Format("er_RecuperaDettaglioCampagna_{0}", Promozione))
                    HashDettagliPromo.Add(Promozione, rDettaglioCampagna)
                End If
                ' The campaign cache is keyed by ChiaveCampagna, so several promotion details of
                ' one campaign cause a single campaign read.
                If HashCampagnePromozionali.Contains(rDettaglioCampagna.ChiaveCampagna) Then
                    rCampagnaPromozionale = CType(HashCampagnePromozionali(rDettaglioCampagna.ChiaveCampagna), FunzioniCampagnePromozionali.CampagnaPromozionale)
                Else
                    rCampagnaPromozionale = rFunzioniCampPromo.RecuperaCampagnaPromozionale(DBData, rDettaglioCampagna.ChiaveCampagna, False)
                    If rCampagnaPromozionale.Chiave <= 0 Then Throw New Exception(String.Format("er_RecuperaCampagnaPromozionale_{0}", rDettaglioCampagna.ChiaveCampagna))
                    HashCampagnePromozionali.Add(rDettaglioCampagna.ChiaveCampagna, rCampagnaPromozionale)
                End If
            End If
            Return rCampagnaPromozionale
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
