' Changes one row of a conto lavoro order and carries the change into the records that depend on
' it: notes, linked requests, bill of materials components, stock commitments, packaging,
' production phase progress, program quantities, asset activity, supplier DDT prices and the order
' header. ModificaRigaOrdineContoLavoro first reads the stored row and its header. It then writes
' the new values through ModificaRigaOrdineContoLavoro_Dati, and compares the old row snapshot
' with the new arguments to choose which follow-up updates to run. Every step shares the caller's
' connection and transaction, and any failed step throws; the error is logged and the method
' returns False, with commit or rollback left to the caller. The single-argument
' RicalcolaValutaAziendaRigaOrdine opens its own connection and transaction so the currency
' recalculation can run on its own.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

    ''' <summary>
    ''' Returns True only if every step below succeeds. The Magazzino and Quantita arguments are the
    ''' new values, while RigaOrd keeps the stored ones. HashNuoveRichieste maps a commessa row key
    ''' to a quantity text and may be Nothing.
    ''' </summary>
    Public Function ModificaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByVal ChiaveRiga As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Magazzino As String,
                                                  ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal,
                                                  ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal,
                                                  ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal,
                                                  ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer,
                                                  ByVal AggiornaTestataOrdine As Boolean, ByVal HashNuoveRichieste As Hashtable,
                                                  ByVal FaseLavorazione As String, ByVal DescProdotto As String, ByVal VoceDiCosto As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String) As Boolean

        Try

            ' The row is read before anything is written, so RigaOrd stays a snapshot of the old
            ' quantity, price, date and warehouse, plus its DistinteRiga. Every "changed?" test
            ' below compares against this snapshot.
            Dim RigaOrd As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, True, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A non-positive key means the row was not found. The Throw jumps to the Catch, so the
            ' method logs the error and returns False without touching anything.
            If RigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")

            ' The header is needed for TipoOrdine, which is written onto the row and decides
            ' whether the finished product commitment is updated.
            Dim TestataOrd As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrd.ChiaveOrdine)
            If TestataOrd.Chiave <= 0 Then Throw New Exception("er_OrdineCL_" & RigaOrd.ChiaveOrdine)

            ' The discounted price is computed from the new price and the nine discounts, so the
            ' PREZZOSCONTATO written by the update matches the other new values.
            Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaOrdine(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            If Not ModificaRigaOrdineContoLavoro_Dati(DBdata, DBdataTran, ChiaveRiga, RigaOrd.TipoRiga,
                                                      DataConsegnaRichiesta, DataConsegnaConfermata, Magazzino, Quantita, UnitaMisura, Prezzo,
                                                      Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                      ConfermaPrz, Riferimenti, DataRiferimenti, FaseLavorazione,
                                                      TestataOrd.TipoOrdine, DescProdotto, VoceDiCosto, CodiceIVA, CentroDiCosto, PrezzoScontato) Then Throw New Exception("er_ModificaRigaOrdineContoLavoro_Dati")

            ' Company-currency values are recalculated only when the stored discounted price
            ' differs from the new one. This runs after the update, so the recalculation reads the
            ' new values.
            If RigaOrd.PrezzoScontato <> PrezzoScontato Then
                If Not RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, ChiaveRiga) Then Throw New Exception("er_RicalcolaValutaAziendaRigaOrdine")
            End If

            ' OldPrezzoOrd comes from the in-memory snapshot, so it reflects the row before the
            ' update.
            Dim OldPrezzoOrd As Double = CalcolaPrezzoScontatoRigaOrdine(RigaOrd)

            ' NewPrezzoOrd re-reads the row by key, so it has to come after
            ' ModificaRigaOrdineContoLavoro_Dati to see the new price and discounts.
            Dim NewPrezzoOrd As Double = CalcolaPrezzoScontatoRigaOrdine(DBdata, DBdataTran, ChiaveRiga)

            ' Only Normale rows get the notes, requests, components, stock, packaging and program
            ' updates. SpeseDiTrasporto rows join in the asset and DDT block further down.
            If RigaOrd.TipoRiga = TipoRigaCicloAttivo.Normale Then

                '       Cancella Note In Transito
                If RigaOrd.CodiceCommessa <> "" Then

                    ' Existing notes whose TIPONOTA code is 2 or 3 are deleted, and notes of any
                    ' other type are kept. Fresh automatic notes are written later for each new
                    ' request.
                    Dim NoteInTransito As ArrayList = RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRiga, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If NoteInTransito.Count > 0 Then
                        For Each NotaTransito As FunzioniCommenti.Nota In NoteInTransito
                            With NotaTransito
                                If .CampiCodice("TIPONOTA") = 2 OrElse .CampiCodice("TIPONOTA") = 3 Then
                                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, CType(.Chiave, Integer)) Then Throw New Exception("er_EliminaNotaRigaOrdine")
                                End If
                            End With
                        Next
                    End If

                    Dim F_Commessa As New FunzioniCommessa(Login)
                    Dim F_Richieste As New FunzioniRichieste(Login)

                    ' Every request link of this row for this order is fetched. Each link and its
                    ' request are then deleted, so the row's requests are fully replaced by the
                    ' ones in HashNuoveRichieste.
                    Dim RichiesteLegate As ArrayList = F_Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrd.ChiaveOrdine, TipoOrdine.ContoLavoroAAA)

                    If RichiesteLegate.Count > 0 Then
                        For Each RichLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In RichiesteLegate
                            ' The request is read before its link is removed, and the deletion
                            ' uses the key of the request that was read.
                            Dim Rich As FunzioniRichieste.Richiesta = F_Richieste.RecuperaRichiesta(DBdata, DBdataTran, RichLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If Not F_Richieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichLegame.ChiaveRichiesta, RichLegame.ChiaveRigaOrdine, RichLegame.ChiaveOrdine, RichLegame.TipoOrdine, RichLegame.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                            If Not F_Richieste.EliminaRichiesta(DBdata, DBdataTran, Rich.Chiave, True) Then Throw New Exception("er_EliminaRichiesta")
                        Next
                    End If

                    ' When the table is Nothing, the old requests stay deleted and no new ones are
                    ' created. Entries with an empty value are skipped.
                    If Not HashNuoveRichieste Is Nothing Then

                        Dim Id As IDictionaryEnumerator = HashNuoveRichieste.GetEnumerator

                        While Id.MoveNext

                            If Id.Current.Value & "" <> "" Then

                                ' Decimal.Parse uses the current culture, and a value that does
                                ' not parse throws, which makes the method return False. Zero or
                                ' negative quantities are skipped. For example, key 15 with value
                                ' "4" creates a request of 4 for commessa row 15, while value "0"
                                ' creates nothing.
                                If CDec(Decimal.Parse(Id.Current.Value)) > 0 Then

                                    ' The product and unit of measure come from the stored row,
                                    ' not from the new arguments. The key is converted with CInt
                                    ' and used as the commessa row key.
                                    Dim NewRich As Integer = F_Richieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, RigaOrd.Prodotto, RigaOrd.UnitaMisura, CDbl(Decimal.Parse(Id.Current.Value)), CInt(Id.Current.Key), RigaOrd.CodiceCommessa, "")

                                    ' A non-positive key means the insert failed.
                                    If NewRich <= 0 Then Throw New Exception("er_InserisciRichiestaDaCommessa")

                                    ' The link to this order row carries the same quantity and the
                                    ' new requested delivery date, not the confirmed date.
                                    If Not F_Richieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, NewRich, RigaOrd.ChiaveOrdine, TipoOrdine.ContoLavoroAAA,
                                                                                           ChiaveRiga, CDbl(Decimal.Parse(Id.Current.Value)), RigaOrd.LineaProduzione,
                                                                                           DataConsegnaRichiesta, 0, TipoDDT.DDTNessuno, 0, 0, TipoFattura.FatturaNessuna, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")

                                    ' The commessa row is read to get its full code, which goes
                                    ' into both automatic notes.
                                    Dim RigaComm As FunzioniCommessa.DettaglioRigaCommessa = F_Commessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, CInt(Id.Current.Key))
                                    Dim CodiceCommessa As String = RigaComm.CodiceCompleto

                                    ' The first automatic note holds only the full commessa code.
                                    If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrd.ChiaveOrdine, CodiceCommessa, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) Then Throw New Exception("er_InserisciNotaRigaInTransito")

                                    ' CodiceCommessa is reused here for the second note's text.
                                    ' The text holds the quantity with two decimals in the current
                                    ' culture, the user description, today's date as dd/MM/yyyy
                                    ' and the component code. For example, value "4" gives
                                    ' "Richiesta di 4,00 pezzi ..." under an Italian culture.
                                    CodiceCommessa = "Richiesta di " & CType(Decimal.Parse(Id.Current.Value), Decimal).ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & RigaComm.CodiceCompleto

                                    If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrd.ChiaveOrdine, CodiceCommessa, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) Then Throw New Exception("er_InserisciNotaRigaInTransito")

                                End If
                            End If
                        End While

                    End If

                End If


                ' Component quantities in the bill of materials are rescaled only when the row
                ' quantity changes.
                If RigaOrd.Quantita <> Quantita Then

                    '   Aggiorna Quantità Componenti nella Distinta
                    For Each Distinta As DistintaRigaOrdineContoLavoro In RigaOrd.DistinteRiga

                        ' The per-unit requirement defaults to 1 when the old row quantity is
                        ' zero, which avoids a division by zero.
                        Dim QTAimpegno As Decimal = 1
                        ' The per-unit requirement is the old needed quantity divided by the old
                        ' row quantity. For example, old quantity 10 with 25 needed gives 2.5, and
                        ' a new quantity of 12 then gives 30.
                        If RigaOrd.Quantita > 0 Then QTAimpegno = CType(Distinta.QuantitaNecessaria / CDbl(RigaOrd.Quantita), Decimal)
                        If Not ModificaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, Distinta.Chiave, Distinta.Magazzino, QTAimpegno, Quantita * QTAimpegno) Then Throw New Exception("er_ModificaDistintaRigaOrdineContoLavoro")

                    Next

                End If

                ' This is the supply date: the confirmed date when it is non-zero, otherwise the
                ' requested date. That is the same rule that ModificaRigaOrdineContoLavoro_Dati
                ' uses to write DATAAPPR.
                Dim NewDataAppr As Integer = DataConsegnaRichiesta
                If DataConsegnaConfermata <> 0 Then NewDataAppr = DataConsegnaConfermata
                If RigaOrd.DataAppr <> NewDataAppr Then

                    ' Component commitment dates are moved only when the supply date actually
                    ' changes.
                    If Not ModificaDateImpegnoComponentiRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, NewDataAppr) Then Throw New Exception("er_DATASCADENZAIMPEGNO_" & ChiaveRiga)

                End If

                ' Manutenzione orders skip the finished product commitment altogether.
                If TestataOrd.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then

                    '   Aggiorna impegno prodotto PF
                    If RigaOrd.Prodotto <> "" Then

                        ' The commitment is first removed from the old warehouse and then added to
                        ' the new one, so a change of warehouse moves the commitment along with a
                        ' change of quantity.
                        Dim F_Magazzino As New FunzioniMagazzino(Login)

                        'elimino l'impegno attuale
                        Dim QtaDaImpegnare As Decimal = RigaOrd.Quantita - RigaOrd.QuantitaRicevuta

                        ' The outstanding quantity is clamped at zero. For example, old quantity
                        ' 10 with 4 received removes 6, and if 12 were received it removes 0.
                        If QtaDaImpegnare < 0 Then QtaDaImpegnare = 0

                        ' The negative amount removes the old outstanding commitment from the
                        ' row's stored warehouse.
                        If Not F_Magazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrd.Magazzino, RigaOrd.Prodotto, -QtaDaImpegnare, FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                        'ricalcolo e imposto l'impegno per la nuova qta
                        Dim NuovaQtaDaImpegnare As Decimal = Quantita - RigaOrd.QuantitaRicevuta

                        ' The new outstanding quantity is the new quantity minus what was already
                        ' received, clamped at zero. For example, a new quantity of 8 with 4
                        ' received adds 4 on the new warehouse.
                        If NuovaQtaDaImpegnare < 0 Then NuovaQtaDaImpegnare = 0

                        If Not F_Magazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, RigaOrd.Prodotto, NuovaQtaDaImpegnare, FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    End If

                End If

                '   Aggiorna imballi automatici
                If RigaOrd.Quantita <> Quantita Then
                    Dim F_Prodotti As New FunzioniProdotti(Login)
                    ' Every packaging line of the row is deleted, and then the automatic packaging
                    ' is regenerated for the new quantity.
                    Dim ImballiChiave As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
                    For Each Imb As ImballoRigaOrdine In ImballiChiave
                        If Not EliminaImballoRigaOrdine(DBdata, DBdataTran, Imb.Chiave) Then Throw New Exception("er_EliminaImballoRigaOrdine")
                    Next
                    If Not InserisciImballoAutoRigaOrdine(DBdata, DBdataTran, ChiaveRiga, 0) Then Throw New Exception("er_InserisciImballoAutoRigaOrdine_" & ChiaveRiga)
                    'Aggiorna Avanzamento Fase di produzione
                    If RigaOrd.ChiaveOrdineProduzione > 0 AndAlso RigaOrd.ChiaveFaseProduzione > 0 Then
                        ' Production phase progress is refreshed only when the quantity changed
                        ' and the row is tied to both a production order and a phase.
                        Dim F_OP As New FunzioniOrdiniProduzione(Login)
                        If Not F_OP.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, RigaOrd.ChiaveFaseProduzione) Then
                            Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                        End If
                    End If
                End If

                '   Se origine da programma (esterno), aggiorna programma
                If RigaOrd.ChiaveRigaPrgOri > 0 Then
                    ' A row that came from a program row has that program's quantities refreshed
                    ' from the order.
                    If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, RigaOrd.ChiaveRigaPrgOri) Then Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If

            End If

            '   Per ordini di ciclo passivo in conto lavoro

            If RigaOrd.TipoRiga = TipoRigaCicloAttivo.Normale OrElse RigaOrd.TipoRiga = TipoRigaCicloAttivo.SpeseDiTrasporto Then

                ' The asset activity and DDT updates run for both Normale and SpeseDiTrasporto
                ' rows.
                Dim F_Cespiti As New FunzioniCespiti(Login)

                ' USADITTA defaults to True when the GestioneCespiti parameter is missing or
                ' empty.
                Dim UsaDitta As Boolean = True

                Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                ' Boolean.Parse accepts only true or false, in any letter case. Any other text
                ' throws, and the method returns False.
                If Parametri.ContainsKey("USADITTA") AndAlso Parametri("USADITTA") <> "" Then UsaDitta = Boolean.Parse(Parametri("USADITTA"))

                ' Inserimento Cespite Ordine 
                Dim ValoreInEuro As Decimal
                ' The asset activity is looked up by the ContoLavoro cost type, the order key and
                ' this row key as text.
                Dim AttivitaOrdine As FunzioniCespiti.AttivitaOrdine = F_Cespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata,
                                                                DBdataTran, PWKernel.FunzioniCespiti.TipoCosto.ContoLavoro,
                                                                RigaOrd.ChiaveOrdine, CStr(ChiaveRiga), UsaDitta)

                ' A non-positive key means the row has no asset activity, so nothing is updated
                ' for it.
                If AttivitaOrdine.Chiave > 0 Then

                    '           se aggiorna con più righe cespiti
                    If AttivitaOrdine.ChiaveRigaOrdine.Split(",").Count > 1 Then

                        '           imposto qtà e riporto il prezzo dalla riga di inserimento in ordine
                        AttivitaOrdine.Quantita = 1
                        ' The row's old total is removed and the new one added. For example, a
                        ' value of 500 with an old share of 10 × 20 and a new share of 12 × 20
                        ' becomes 540.
                        AttivitaOrdine.ValoreInValuta -= CDbl(OldPrezzoOrd) * RigaOrd.Quantita
                        AttivitaOrdine.ValoreInValuta += CDbl(NewPrezzoOrd) * Quantita

                        ' Valore is recomputed from the adjusted currency value through
                        ' Utility.CambioValuta, using the activity's currency and the order date.
                        AttivitaOrdine.Valore = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, AttivitaOrdine.Valuta, RigaOrd.DataOrdine, CDbl(AttivitaOrdine.ValoreInValuta), AttivitaOrdine.Cambio)
                        ' The exchange rate is forced to 1 when the activity's currency is the
                        ' company currency.
                        If AttivitaOrdine.Valuta = Login.ValutaAzienda Then AttivitaOrdine.Cambio = 1

                        If Not F_Cespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, AttivitaOrdine.Chiave,
                                              AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica,
                                              AttivitaOrdine.NumeroPratica, AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica,
                                              AttivitaOrdine.ChiaveOrdine, AttivitaOrdine.ChiaveRigaOrdine,
                                              AttivitaOrdine.NumeroOrdine, AttivitaOrdine.DataOrdine, AttivitaOrdine.Fornitore, AttivitaOrdine.Valore, AttivitaOrdine.Valuta, AttivitaOrdine.Cambio, AttivitaOrdine.ValoreInValuta,
                                              AttivitaOrdine.UM, AttivitaOrdine.Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, UsaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)

                    Else
                        ' A single-row activity is rebuilt entirely from the row: the new unit
                        ' discounted price, with the new Quantita passed separately.
                        ValoreInEuro = CDec(NewPrezzoOrd)

                        ' Cambio starts at 1 and is handed to CambioValuta together with the
                        ' value. Both are then stored on the activity.
                        Dim Cambio As Decimal = 1

                        Dim ValoreInValuta As Decimal = Utility.CambioValuta(DBdata, DBdataTran,
                                                                         Login.ValutaAzienda,
                                                                         RigaOrd.Valuta,
                                                                         RigaOrd.DataOrdine,
                                                                         CDbl(ValoreInEuro),
                                                                         Cambio)

                        ' In this call the converted amount goes in the Valore position, and the
                        ' new unit price goes in the ValoreInValuta position.
                        If Not F_Cespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, AttivitaOrdine.Chiave,
                                              AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica,
                                              AttivitaOrdine.NumeroPratica, AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica,
                                              RigaOrd.ChiaveOrdine, CStr(ChiaveRiga),
                                              RigaOrd.NumeroOrdine, RigaOrd.DataOrdine, RigaOrd.Fornitore, ValoreInValuta, RigaOrd.Valuta, Cambio, ValoreInEuro,
                                              RigaOrd.UnitaMisura, Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, UsaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)

                    End If

                End If

                '       Se Bollettazione di spese effettuata
                If RigaOrd.AvanzamentoBollettazione <> 0 Then

                    ' Supplier DDT lines are repriced only when the row's bill progress is
                    ' non-zero.
                    Dim F_DDTForn As New FunzioniDDTFornitore(Login)

                    Dim ElencoRigheBolla As ArrayList = F_DDTForn.RecuperaRigheDDTFornitoreDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrd.ChiaveOrdine, TipoOrdine.ContoLavoroAAA, RigaOrd.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

                    ' Every DDT line of this order row gets the same new discounted price.
                    For Each RigaDDT As FunzioniDDTFornitore.RigaDDT In ElencoRigheBolla
                        Dim CambioBolla As Decimal = 1
                        ' In the company currency the price is used as is, with an exchange rate
                        ' of 1.
                        Dim PrezzoBolla As Decimal = CDbl(NewPrezzoOrd)

                        If Login.ValutaAzienda <> RigaOrd.Valuta Then
                            ' In a foreign currency the price is converted at the order date. An
                            ' exchange rate of 0 after the conversion is rejected.
                            PrezzoBolla = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaOrd.Valuta, RigaOrd.DataOrdine, CDbl(NewPrezzoOrd), CambioBolla)
                            If CambioBolla = 0 Then Throw New Exception("er_CambioUtilizzato")
                        End If

                        If Not F_DDTForn.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, RigaDDT.Chiave, RigaOrd.Valuta, CambioBolla, CDbl(NewPrezzoOrd), PrezzoBolla, True, True) Then Throw New Exception("er_ModificaPrezzoRigaDDTFornitore")
                    Next

                    ' The bill progress status is recomputed only when the quantity changed,
                    ' because the repricing alone does not alter it.
                    If RigaOrd.Quantita <> Quantita Then
                        '           aggiorno lo stato di avanzamento bolle se aggiorno le quantità
                        If Not aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, RigaOrd.Chiave, True) Then Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & RigaOrd.Chiave)

                    End If

                End If

            End If

            ' When AggiornaTestataOrdine is False, the header is not recalculated here.
            If AggiornaTestataOrdine Then
                If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrd.ChiaveOrdine, False, False, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & RigaOrd.ChiaveOrdine)
            End If

            ModificaRigaOrdineContoLavoro = True

        Catch ex As Exception

            ' The error is logged with the user, and the transaction is not rolled back here
            ' because it belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)

            ModificaRigaOrdineContoLavoro = False

        End Try

    End Function

    ''' <summary>
    ''' Writes the new values into the dt_ordter_rows record with key ChiaveRiga in one UPDATE, on
    ''' the caller's connection and transaction. It returns False on any failure.
    ''' </summary>
    Public Function ModificaRigaOrdineContoLavoro_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                       ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo,
                                                       ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Magazzino As String,
                                                       ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal,
                                                       ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal,
                                                       ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal,
                                                       ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String,
                                                       ByVal DataRiferimenti As Integer, ByVal FaseLavorazione As String,
                                                       ByVal TipoOrdine As String, ByVal DescProdotto As String,
                                                       ByVal VoceDiCosto As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String,
                                                       ByVal PrezzoScontato As Decimal) As Boolean

        Try

            ' DATAAPPR takes the confirmed date, falling back to the requested date, and stays 0
            ' when both are 0.
            Dim DataAppr As Integer = 0
            If DataConsegnaConfermata <> 0 Then
                DataAppr = DataConsegnaConfermata
            ElseIf DataConsegnaRichiesta <> 0 Then
                DataAppr = DataConsegnaRichiesta
            End If

            '   Se nota non si cambia quantità
            If TipoRiga = TipoRigaCicloAttivo.Nota1 OrElse TipoRiga = TipoRigaCicloAttivo.Nota2 Then Quantita = 1

            ' Note rows (Nota1, Nota2) have had Quantita forced to 1 just above, so a note row
            ' always stores a quantity of 1.
            Dim sSQL As String
            sSQL = "UPDATE dt_ordter_rows"

            ' The audit fields record the database timestamp, the user and the calling
            ' application.
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' Text values go through Utility.ValidateString with StringaSQL and are placed inside
            ' quotes. A Nothing user or application is turned into an empty string first.
            sSQL += " PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), MatchType.StringaSQL) & "',"
            sSQL += " PWPROGRAMMA='" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), MatchType.StringaSQL) & "',"

            sSQL += " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            sSQL += " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            sSQL += " MAGAZZINO='" & Utility.ValidateString(If(Magazzino, ""), MatchType.StringaSQL) & "',"
            sSQL += " UM='" & Utility.ValidateString(If(UnitaMisura, ""), MatchType.StringaSQL) & "',"
            ' Decimals are rounded to 6 places, and any comma is replaced by a dot, so the SQL
            ' literal keeps the dot separator under an Italian culture. For example, 1234,5
            ' becomes 1234.5.
            sSQL += " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sSQL += " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            sSQL += " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' The price confirmation state is stored as the integer value of its enum.
            sSQL += " PREZZODADEFINIRE=" & CInt(ConfermaPrz) & ","
            sSQL += " RIFERIMENTI='" & Utility.ValidateString(If(Riferimenti, ""), MatchType.StringaSQL) & "',"
            sSQL += " DATARIFERIMENTI=" & DataRiferimenti & ","
            sSQL += " FASELAVORAZIONE='" & Utility.ValidateString(If(FaseLavorazione, ""), MatchType.StringaSQL) & "',"
            ' The order type comes from the header passed in by the caller, so the row mirrors the
            ' header.
            sSQL += " TIPOORDINE='" & Utility.ValidateString(If(TipoOrdine, ""), MatchType.StringaSQL) & "',"
            sSQL += " DATAAPPR=" & DataAppr & ","
            sSQL += " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, MatchType.StringaSQL) & "',"
            sSQL += " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto, MatchType.StringaSQL) & "',"
            sSQL += " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto, MatchType.StringaSQL) & "',"
            sSQL += " CODICEIVA='" & Utility.ValidateString(CodiceIVA, MatchType.StringaSQL) & "',"
            ' PREZZOSCONTATO is the value the caller computed from the same price and discounts.
            sSQL += " PREZZOSCONTATO=" & Math.Round(PrezzoScontato, 6).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveRiga

            Dim cmd As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one row must be affected. Zero means the key does not exist, and this
            ' throws, so the method returns False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaOrdineContoLavoro")

            ModificaRigaOrdineContoLavoro_Dati = True

        Catch ex As Exception

            ' The error is logged and the method returns False, leaving rollback to the caller.
            Utility.LogRecord(ex, Login.Utente)

            ModificaRigaOrdineContoLavoro_Dati = False

        End Try

    End Function

    ''' <summary>
    ''' Runs the transactional overload in its own connection and transaction: it opens the
    ''' connection from Login.DBAziendaString, begins the transaction, commits only on success, and
    ''' closes the connection.
    ''' </summary>
    Public Function RicalcolaValutaAziendaRigaOrdine(ByVal ChiaveRiga As Integer) As Boolean

        Dim TransDB As New OdbcConnection
        Dim TransDBTran As OdbcTransaction = Nothing

        Try

            TransDB.ConnectionString = Login.DBAziendaString
            TransDB.Open()
            TransDBTran = TransDB.BeginTransaction

            ' A False result from the overload is turned into an exception, so the changes are
            ' rolled back.
            If Not RicalcolaValutaAziendaRigaOrdine(TransDB, TransDBTran, ChiaveRiga) Then Throw New Exception("er_RicalcolaValutaAziendaRigaOrdine")

            TransDBTran.Commit()
            TransDB.Close()
            RicalcolaValutaAziendaRigaOrdine = True

        Catch ex As Exception

            ' The rollback is attempted only if BeginTransaction was reached. The connection is
            ' closed on both paths.
            If Not TransDBTran Is Nothing Then TransDBTran.Rollback()
            TransDB.Close()

            Utility.LogRecord(ex, Login.Utente)

            RicalcolaValutaAziendaRigaOrdine = False

        End Try

    End Function

End Class
