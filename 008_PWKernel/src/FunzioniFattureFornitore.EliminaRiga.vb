' Deletes one supplier invoice row inside a transaction the caller supplies, and undoes what that
' row had caused in the linked documents. The steps run in this order: the row's notes, the row
' record, and optionally the invoice header. Then it reverses progress on the source order row or
' DDT row and reverses invoiced quantities on linked requests. For order rows it also adjusts or
' removes cost entries and adds one ticket activity per linked ticket. Last, it rebuilds any cost
' distribution the row took part in. Every failure becomes a thrown coded message, caught at the
' end, logged, and returned as False. ListaKTicketLegatiPerNotifiche is read and extended so that
' a caller deleting several rows notifies each ticket only once.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniFattureFornitore

#Region " Fields "

#End Region

#Region " Funzioni "

#Region " Righe Fattura "

    ''' <summary>
    ''' Elimina la riga passata dalla fattura specificata.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns>True se l'eliminazione è andata a buon fine, False altrimenti.</returns>
    Public Function EliminaRigaFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaFattura, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal aggFlagStampato As Boolean, ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean
        ' Each failing step raises an Exception whose message is a short error code. The single
        ' Catch logs it and returns False. Nothing here commits or rolls back DBdataTran, so
        ' writes already made stay pending and the caller decides what to do with them.
        Try

            'Elimina le note di riga
            If Not RigaOrigine.ListaNote Is Nothing Then
                ' Notes are deleted one by one before the row itself. The first note that fails to
                ' delete aborts the whole method, with that note's key in the error code. A
                ' Nothing list skips the step and an empty list loops zero times.
                For Each Nota As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaFattura(DBdata, DBdataTran, Nota.Chiave) Then
                        Throw New Exception("er_EliminaNotaRigaFattura_" & Nota.Chiave)
                    End If
                Next
            End If

            'Cancella la riga della fattura
            Dim Wc As New Collections.Specialized.StringCollection
            ' The filter is the single pair CHIAVE=key, so the delete targets only the record of
            ' this row.
            Wc.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' A count of zero or less means nothing was deleted, for example a row already
            ' removed. It is treated as a failure, not as success.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_rows", Wc) <= 0 Then
                Throw New Exception("er_DeleteRecord")
            End If

            'Aggiorna la testata della fattura se specificato
            If AggiornaTestataFattura Then
                ' Runs only when the caller asks, after the row record is gone. A caller removing
                ' several rows can pass False and update the header once at the end. The
                ' "eliminariga" tag and aggFlagStampato are passed on unchanged.
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, aggFlagStampato, "eliminariga") Then
                    Throw New Exception("er_AggiornaTestataDDTFornitore")
                End If
            End If

            'Aggiorna l'avanzamento di fatturazione della riga ordine.
            If RigaOrigine.ChiaveRigaOrdine > 0 AndAlso RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                Dim OrdineAcquisto As New FunzioniOrdiniAcquisto(Login)
                ' The call runs after the row record is deleted, so the order row's invoicing
                ' progress is updated once this invoice row no longer exists.
                If Not OrdineAcquisto.aggAvanzFattRigaOrdAcq(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
                    Throw New Exception("er_aggAvanzFattRigaOrdAcq")
                End If

            ElseIf RigaOrigine.ChiaveRigaOrdine > 0 AndAlso RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro Then
                ' Subcontracting orders use their own functions class with the same arguments as
                ' the purchase case above.
                Dim ContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                If Not ContoLavoro.aggAvanzFattRigaOrdTer(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
                    Throw New Exception("er_aggAvanzFattRigaOrdTer")
                End If

            End If

            'Aggiorna l'avanzamento di fatturazione della riga DDT.
            If RigaOrigine.ChiaveRigaDDT <> 0 Then
                Dim DDTFornitore As New FunzioniDDTFornitore(Login)
                If Not DDTFornitore.aggAvanzFattRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveRigaDDT, AggiornaAvanzamentoTestataDDT) Then
                    Throw New Exception("er_aggAvanzFattRigaDDT_" & RigaOrigine.ChiaveRigaDDT)
                End If
            End If

            ' Both helpers are created once and reused by every iteration of the request loop
            ' below.
            Dim Richieste As New FunzioniRichieste(Login)
            Dim FunzCom As New FunzioniCommessa(Login)

            ' The source of the request links depends on how the row was created. If both order
            ' keys are non-zero, the links are read from the order row. Otherwise, if both DDT
            ' keys are positive, they are read from the DDT row. If neither holds, the row is a
            ' free row and they are read from the invoice row itself.
            Dim LKRora As ArrayList = Nothing

            If RigaOrigine.ChiaveOrdine <> 0 AndAlso RigaOrigine.ChiaveRigaOrdine <> 0 Then
                'Riga figlia di ordine, recupero le richieste di questa riga di ordine.
                LKRora = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, RigaOrigine.ChiaveOrdine, RigaOrigine.TipoOrdine)
                ' Nothing signals a failed lookup and aborts. An empty list is valid and simply
                ' makes the loop below do nothing.
                If LKRora Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine_" & RigaOrigine.ChiaveRigaOrdine)
            Else
                If RigaOrigine.ChiaveDDT > 0 AndAlso RigaOrigine.ChiaveRigaDDT > 0 Then
                    'Riga figlia di bolla, recupero le richieste di questa rigra DDT.
                    LKRora = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT(DBdata, DBdataTran, RigaOrigine.ChiaveRigaDDT, RigaOrigine.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore)
                    If LKRora Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaDDT_" & RigaOrigine.ChiaveRigaDDT)
                Else
                    'Non è ne figlia di ordine ne figlia di DDT quindi è una riga libera.
                    LKRora = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura(DBdata, DBdataTran, RigaOrigine.Chiave, RigaOrigine.ChiaveFattura, TelnoVan.TelnoVan.TipoFattura.FatturaFornitore)
                    If LKRora Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaFattura_" & RigaOrigine.Chiave)
                End If
            End If

            'Aggiorna l'avanzamento delle richieste legate
            Dim QtaDaBollare As Double = RigaOrigine.Quantita
            ' QtaDaBollare starts at the row quantity and is used up link by link. Take quantity
            ' 10. A first link with Competenza 6 and QuantitaEvasa 8 takes 6, leaving 4. A second
            ' link with Competenza 5 and QuantitaEvasa 3 takes 3, leaving 1. A third link with
            ' Competenza 4 and QuantitaEvasa 9 takes 4, capped to 1, leaving 0.
            For Each RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In LKRora
                ' Once the row quantity is used up, the remaining links are left as they are.
                If QtaDaBollare <= 0 Then Exit For
                ' A request key of zero or less means the request could not be loaded, and the
                ' method aborts.
                Dim RichiestaLegata As FunzioniRichieste.Richiesta = Richieste.RecuperaRichiesta(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, , ModalitaRestituzioneNota.Html)
                If RichiestaLegata.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")

                ' Only two kinds of request are handled: production requests tied to a job-order
                ' detail row, and sales requests. Links to any other request leave QtaDaBollare
                ' unchanged and the loop moves on.
                If RichiestaLegata.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerProduzione AndAlso RichiestaLegata.ChiaveDettaglioRigaCommessa > 0 Then

                    'Richiesta per Produzione / Commessa:
                    Dim QtaDaBollareRichiesta As Double = 0
                    ' The amount to reverse is the smaller of what the request shows as done and
                    ' what this link was worth. For example, QuantitaEvasa 8 with Competenza 6
                    ' gives 6.
                    If RichiestaLegata.QuantitaEvasa > RichiestaRigaOrdineLegame.Competenza Then
                        'Non posso avanzare di piu' di quello che valeva la vecchia legame
                        QtaDaBollareRichiesta = RichiestaRigaOrdineLegame.Competenza
                    Else
                        'Posso avanzare quello che manca a valere la quantita inserita
                        QtaDaBollareRichiesta = RichiestaLegata.QuantitaEvasa
                    End If
                    ' The amount is also capped by the quantity still left to reverse for this
                    ' invoice row.
                    If QtaDaBollare < QtaDaBollareRichiesta Then QtaDaBollareRichiesta = QtaDaBollare

                    ' A zero amount means there is nothing to reverse for this link. Even then,
                    ' the subtraction after this block still runs.
                    If QtaDaBollareRichiesta > 0 Then
                        'Aggiorno l'avanzamento della richiesta.
                        If Not Richieste.AggiornaAvanzamentoFatturazioneSuRichiesta(DBdata, DBdataTran, RichiestaLegata.Chiave, -QtaDaBollareRichiesta) Then
                            ' The amount was passed negated, so the call lowers the request's
                            ' invoiced progress by what this row had contributed.
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaDDTFornitore")
                        End If
                        'Se la richiesta è di DDT allora aggiorno la bollatezza dell'ultimo documento della proprietà SERIALE_ULT_DOC della richiesta
                        If RichiestaRigaOrdineLegame.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.RigaLibera AndAlso RichiestaRigaOrdineLegame.TipoDDT = TelnoVan.TelnoVan.TipoDDT.RigaLibera Then
                            ' The request's actual arrival date and the invoice row's order type
                            ' travel with the negative amount.
                            If Not Richieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, RichiestaLegata.Chiave, -QtaDaBollareRichiesta, RichiestaLegata.DataArrivoEffettivo, RigaOrigine.TipoOrdine) Then
                                Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                            End If
                            'Aggiorno campi descrittivi del dettaglio riga commessa
                            If Not FunzCom.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, False, RichiestaLegata.ChiaveDettaglioRigaCommessa, RigaOrigine.ChiaveRigaOrdine, RigaOrigine.ChiaveOrdine, RigaOrigine.TipoOrdine) Then
                                Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                            End If
                            'Elimina base legame con richiesta di produzione/commessa.
                            If Not Richieste.EliminaRichiestaRigaFatturaLegame(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, RigaOrigine.Chiave, RichiestaRigaOrdineLegame.ChiaveFattura, RichiestaRigaOrdineLegame.TipoFattura, RichiestaRigaOrdineLegame.Competenza) Then
                                ' The link is removed by request key, invoice row key, invoice
                                ' key, invoice type and Competenza.
                                Throw New Exception("er_EliminaRichiestaRigaFatturaLegame_" & RichiestaLegata.Chiave)
                            End If
                            'Se la richiesta non esiste più in alcuna legame allora la elimina
                            Dim LKlegami As ArrayList = Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta)
                            If LKlegami Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta_" & RichiestaRigaOrdineLegame.ChiaveRichiesta)
                            If LKlegami.Count = 0 Then
                                If Not Richieste.EliminaRichiesta(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, True) Then
                                    Throw New Exception("er_EliminaRichiesta_" & RichiestaRigaOrdineLegame.ChiaveRichiesta)
                                End If
                            End If
                        End If
                    End If

                    ' Subtracting here, outside the positive check, keeps QtaDaBollare in step
                    ' with what was taken from each link.
                    QtaDaBollare -= QtaDaBollareRichiesta

                ElseIf RichiestaLegata.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then

                    'Richiesta per Vendita:
                    Dim QtaDaBollareRichiesta As Double = 0
                    ' Sales requests follow the same min(QuantitaEvasa, Competenza) rule, capped
                    ' by the remaining quantity. Only invoiced progress is reversed for them;
                    ' links and requests are not deleted.
                    If RichiestaLegata.QuantitaEvasa > RichiestaRigaOrdineLegame.Competenza Then
                        'Non posso avanzare di piu' di quello che valeva la vecchia legame
                        QtaDaBollareRichiesta = RichiestaRigaOrdineLegame.Competenza
                    Else
                        'Posso avanzare quello che manca a valere la quantita inserita
                        QtaDaBollareRichiesta = RichiestaLegata.QuantitaEvasa
                    End If
                    If QtaDaBollare < QtaDaBollareRichiesta Then QtaDaBollareRichiesta = QtaDaBollare

                    If QtaDaBollareRichiesta > 0 Then
                        'Aggiorno l'avanzamento della richiesta.
                        If Not Richieste.AggiornaAvanzamentoFatturazioneSuRichiesta(DBdata, DBdataTran, RichiestaLegata.Chiave, -QtaDaBollareRichiesta) Then
                            Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaDDTFornitore")
                        End If
                    End If

                    ' Reduces the quantity left to reverse for the next link, exactly as in the
                    ' production branch.
                    QtaDaBollare -= QtaDaBollareRichiesta

                End If
            Next

            'Elimino eventuali voci di costo per questa riga fattura se presente un ordine acquisto
            If RigaOrigine.ChiaveRigaOrdine > 0 Then

                Dim TipoCosto As FunzioniCespiti.TipoCosto
                If RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                    TipoCosto = FunzioniCespiti.TipoCosto.Acquisto
                ElseIf RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro Then
                    TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro
                End If

                'variabili funzioni cespiti
                Dim CespitiX As New FunzioniCespiti(Login)

                Dim UsaDitta As Boolean = True
                ' UsaDitta defaults to True and is overridden only when USADITTA is present and
                ' non-empty. Boolean.Parse accepts True or False in any letter case. Other text
                ' throws, which ends in the False return.
                Dim mParamCespiti As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti")
                If mParamCespiti.ContainsKey("USADITTA") AndAlso mParamCespiti("USADITTA") <> "" Then
                    UsaDitta = Boolean.Parse(mParamCespiti("USADITTA"))
                End If

                ' The entries are selected by invoice key and row key. Each entry's
                ' ChiaveRigaFattura is a comma-separated list of the invoice row keys it covers.
                For Each CostoFattura As FunzioniCespiti.CostoFattura In CespitiX.RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave, UsaDitta)
                    ' An entry covering several rows is kept but reduced by this row's share. An
                    ' entry covering only this row is deleted outright in the Else branch.
                    If CostoFattura.ChiaveRigaFattura.Split(",").Count > 1 Then

                        ' Quantity is forced to 1, and both values drop by price times quantity.
                        ' With a fattura-currency price of 12.5 and quantity 4, ValoreInValuta
                        ' falls by 50. Valore falls by the azienda-currency price times 4.
                        CostoFattura.Quantita = 1
                        CostoFattura.ValoreInValuta -= RigaOrigine.PrezzoInValutaFattura * RigaOrigine.Quantita
                        CostoFattura.Valore -= RigaOrigine.PrezzoInValutaAzienda * RigaOrigine.Quantita

                        ' When the entry's currency is the company currency, the exchange rate is
                        ' reset to 1. Otherwise the stored rate is kept.
                        If CostoFattura.Valuta = Login.ValutaAzienda Then
                            CostoFattura.Cambio = 1
                        End If

                        ' The ",key," form on the list with a comma after it covers a key in a later
                        ' position; on the list with a comma before it, a key in first position.
                        ' Only a whole key matches: deleting row 15 turns "12,15,150" into "12,150"
                        ' and "15,115" into "115".
                        If (CostoFattura.ChiaveRigaFattura & ",").IndexOf("," & RigaOrigine.Chiave & ",") <> -1 Then
                            ' The comma appended before Replace is stripped again by TrimEnd, so
                            ' the result has no trailing separator.
                            CostoFattura.ChiaveRigaFattura = (CostoFattura.ChiaveRigaFattura & ",").Replace("," & RigaOrigine.Chiave & ",", ",").TrimEnd(","c)
                        ElseIf ("," & CostoFattura.ChiaveRigaFattura).IndexOf("," & RigaOrigine.Chiave & ",") <> -1 Then
                            CostoFattura.ChiaveRigaFattura = ("," & CostoFattura.ChiaveRigaFattura).Replace("," & RigaOrigine.Chiave & ",", ",").TrimStart(","c)
                        End If

                        ' Capitalisation status is read from the practice each time and passed
                        ' into the update together with UsaDitta and the parameter set.
                        Dim Capitalizzato As Boolean = CespitiX.ControllaCapitalizzatoCespite(DBdata, DBdataTran, CostoFattura.ChiavePratica, UsaDitta)

                        ' Every stored field is written back. Only Quantita, Valore,
                        ' ValoreInValuta, Cambio and ChiaveRigaFattura differ from what was read.
                        If Not CespitiX.ModificaCostoFattura(DBdata, DBdataTran, CostoFattura.Chiave,
                                                    CostoFattura.TipoCosto, CostoFattura.Cespite, CostoFattura.ChiavePratica,
                                                    CostoFattura.ChiaveAttivitaPratica, CostoFattura.NumeroPratica,
                                                    CostoFattura.DataPratica, CostoFattura.OggettoPratica,
                                                    CostoFattura.TipoCostoPratica, CostoFattura.ChiaveFattura,
                                                    CostoFattura.ChiaveRigaFattura, CostoFattura.NumeroFattura,
                                                    CostoFattura.DataFattura, CostoFattura.Fornitore, CostoFattura.Valore,
                                                    CostoFattura.Valuta, CostoFattura.Cambio, CostoFattura.ValoreInValuta,
                                                    CostoFattura.UM, CostoFattura.Quantita, CostoFattura.Analizzato,
                                                    CostoFattura.Manuale, CostoFattura.DataCompetenza,
                                                    CostoFattura.CostoAggiuntivo, CostoFattura.Nota, Capitalizzato, UsaDitta, mParamCespiti) Then

                            Throw New Exception("Er_ModificaCostoFattura_" & CostoFattura.Chiave)

                        End If

                    Else
                        ' The entry belonged to this row alone, so it is removed together with the
                        ' row.
                        If Not CespitiX.EliminaCostoFattura(DBdata, DBdataTran, CostoFattura.Chiave, UsaDitta, mParamCespiti) Then
                            Throw New Exception("Er_EliminaCostoFattura_" & CostoFattura.Chiave)
                        End If

                    End If
                Next

                'invio notifica
                If RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then

                    'controllo se è legata ad un ticket per inviare la notifica
                    Dim OrdineF As New FunzioniOrdiniAcquisto(Login)
                    ' The order header and row are read again to check that they exist, and to get
                    ' the row type and order key. A key of zero or less aborts the method.
                    Dim Testata As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = OrdineF.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RigaOrigine.ChiaveOrdine)
                    Dim Riga As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = OrdineF.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, False, ModalitaRestituzioneNota.Html)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & RigaOrigine.ChiaveRigaOrdine)

                    ' Ticket activities are written only when the order row is of type Testo or
                    ' VaiA. Other row types send no notification.
                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VaiA Then
                        ' Activities are looked up under cost type Acquisto for the whole order.
                        ' Each one points to a practice that may carry a ticket.
                        Dim ListaAttivitaOrdine As ArrayList = CespitiX.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, Riga.ChiaveOrdine, , UsaDitta)
                        For Each AttivitaOrdine As FunzioniCespiti.AttivitaOrdine In ListaAttivitaOrdine

                            Dim ParametriOrd As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniAcquisto")

                            ' The ticket module's USADITTA setting is read separately from the
                            ' cost module's. It defaults to True and fails the same way on
                            ' unparsable text.
                            Dim UsaDittaTicket As Boolean = True
                            Dim MParametriTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")

                            If MParametriTicket.ContainsKey("USADITTA") AndAlso MParametriTicket("USADITTA") <> "" Then
                                UsaDittaTicket = Boolean.Parse(MParametriTicket("USADITTA"))
                            End If

                            ' The activity text uses the user's language unless
                            ' CODLINGUAATTIVITALINK holds a non-blank code. The If(…, "") guards
                            ' against a Nothing value before Trim.
                            Dim CodiceLingua As String = Login.Lingua
                            If MParametriTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(MParametriTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                                CodiceLingua = MParametriTicket("CODLINGUAATTIVITALINK")
                            End If

                            ' The label dictionary is loaded from the ticket application's folder
                            ' under Login.RootPath, in the chosen language.
                            Dim MDizionarioTicket As Dictionary(Of String, String) = Utility.GetDictionary(CodiceLingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary")

                            Dim Pratica As FunzioniCespiti.Pratica = CespitiX.RecuperaPratica(DBdata, DBdataTran, AttivitaOrdine.ChiavePratica, UsaDitta)

                            ' A practice with no ticket (key 0 or less) produces no activity.
                            If Pratica.ChiaveTicket > 0 Then
                                Dim FunzioniTicketX As New FunzioniTicket(Login, UsaDittaTicket)
                                Dim TicketPrecedente As FunzioniTicket.Ticket = FunzioniTicketX.RecuperaTicket(DBdata, DBdataTran, Pratica.ChiaveTicket)
                                If TicketPrecedente.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & Pratica.ChiaveTicket)

                                ' A ticket already in the shared list is skipped. The list must be
                                ' an instance, because Nothing would throw here and the method
                                ' would return False.
                                If Not ListaKTicketLegatiPerNotifiche.Contains(TicketPrecedente.Chiave) Then

                                    'costruisco la descrizione dell'attività
                                    Dim DescrizioneAttivita As String = ""
                                    ' Each label is looked up in the dictionary. When a key is
                                    ' missing, the key text itself is used.
                                    If MDizionarioTicket.ContainsKey("eliminatarigafatturafornitore") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("eliminatarigafatturafornitore")
                                    Else
                                        DescrizioneAttivita &= "eliminatarigafatturafornitore"
                                    End If

                                    ' The text built here is the deleted-row label, the invoice
                                    ' number, the practice label, the date label and today's date,
                                    ' joined by single spaces.
                                    DescrizioneAttivita &= " " & RigaOrigine.NumeroFattura & " "

                                    If MDizionarioTicket.ContainsKey("legataallapratica") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("legataallapratica")
                                    Else
                                        DescrizioneAttivita &= "legataallapratica"
                                    End If

                                    DescrizioneAttivita &= " "

                                    If MDizionarioTicket.ContainsKey("indata") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("indata")
                                    Else
                                        DescrizioneAttivita &= "indata"
                                    End If

                                    ' In this format string, "/" is the current culture's date
                                    ' separator, so the exact output follows the thread culture.
                                    DescrizioneAttivita &= " " & Date.Now.ToString("dd/MM/yyyy")

                                    ' The activity keeps the ticket's status, progress and
                                    ' priority unchanged by passing the same values as old and
                                    ' new. It references the invoice and row keys. A result of
                                    ' zero or less aborts.
                                    If FunzioniTicketX.InserisciAttivitaTicket(DBdata, DBdataTran, TicketPrecedente.Chiave, Login.Utente, DateTime.Now, DescrizioneAttivita, FunzioniTicket.TipoAttivita.VariazioneFTTFornitore, "", "", "", TicketPrecedente.StatoTicket, TicketPrecedente.StatoTicket, TicketPrecedente.Avanzamento, FunzioniTicket.Esito.NessunEsito, MDizionarioTicket, FunzioniTicket.TipoRiferimentoAttivita.FatturaFornitore, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave, 0, TicketPrecedente.Priorita, TicketPrecedente.Priorita) <= 0 Then
                                        Throw New Exception("er_InserisciAttivitaTicket")
                                    End If

                                    ' The key is recorded only after a successful insert, so later
                                    ' practices in this call, and later calls sharing the list, do
                                    ' not notify this ticket again.
                                    ListaKTicketLegatiPerNotifiche.Add(TicketPrecedente.Chiave)
                                End If

                            End If

                        Next

                    End If

                ElseIf RigaOrigine.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro Then

                    'controllo se è legata ad un ticket per inviare la notifica
                    Dim OrdineF As New FunzioniOrdiniContoLavoro(Login)
                    ' The subcontracting branch repeats the purchase checks: header and row must
                    ' exist, and only Testo or VaiA rows notify.
                    Dim Testata As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = OrdineF.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveOrdine)
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RigaOrigine.ChiaveOrdine)
                    Dim Riga As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = OrdineF.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine, False, False, ModalitaRestituzioneNota.Html)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaOrigine.ChiaveRigaOrdine)

                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Testo OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VaiA Then
                        ' Activities are searched under cost type ContoLavoro instead of Acquisto.
                        ' Everything after that mirrors the purchase branch.
                        Dim ListaAttivitaOrdine As ArrayList = CespitiX.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, Riga.ChiaveOrdine, , UsaDitta)
                        For Each AttivitaOrdine As FunzioniCespiti.AttivitaOrdine In ListaAttivitaOrdine

                            Dim ParametriOrd As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro")

                            Dim UsaDittaTicket As Boolean = True
                            Dim MParametriTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")

                            If MParametriTicket.ContainsKey("USADITTA") AndAlso MParametriTicket("USADITTA") <> "" Then
                                UsaDittaTicket = Boolean.Parse(MParametriTicket("USADITTA"))
                            End If

                            Dim CodiceLingua As String = Login.Lingua
                            If MParametriTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(MParametriTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then
                                CodiceLingua = MParametriTicket("CODLINGUAATTIVITALINK")
                            End If

                            Dim MDizionarioTicket As Dictionary(Of String, String) = Utility.GetDictionary(CodiceLingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary")

                            Dim Pratica As FunzioniCespiti.Pratica = CespitiX.RecuperaPratica(DBdata, DBdataTran, AttivitaOrdine.ChiavePratica, UsaDitta)

                            If Pratica.ChiaveTicket > 0 Then
                                Dim FunzioniTicketX As New FunzioniTicket(Login, UsaDittaTicket)
                                Dim TicketPrecedente As FunzioniTicket.Ticket = FunzioniTicketX.RecuperaTicket(DBdata, DBdataTran, Pratica.ChiaveTicket)
                                If TicketPrecedente.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & Pratica.ChiaveTicket)

                                ' This uses the same shared list, so a ticket already notified
                                ' through a purchase row in an earlier call is skipped here too.
                                If Not ListaKTicketLegatiPerNotifiche.Contains(TicketPrecedente.Chiave) Then
                                    'costruisco la descrizione dell'attività
                                    Dim DescrizioneAttivita As String = ""
                                    If MDizionarioTicket.ContainsKey("eliminatarigafatturafornitore") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("eliminatarigafatturafornitore")
                                    Else
                                        DescrizioneAttivita &= "eliminatarigafatturafornitore"
                                    End If

                                    DescrizioneAttivita &= " " & RigaOrigine.NumeroFattura & " "

                                    If MDizionarioTicket.ContainsKey("legataallapratica") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("legataallapratica")
                                    Else
                                        DescrizioneAttivita &= "legataallapratica"
                                    End If

                                    DescrizioneAttivita &= " "

                                    If MDizionarioTicket.ContainsKey("indata") Then
                                        DescrizioneAttivita &= MDizionarioTicket.Item("indata")
                                    Else
                                        DescrizioneAttivita &= "indata"
                                    End If

                                    DescrizioneAttivita &= " " & Date.Now.ToString("dd/MM/yyyy")

                                    If FunzioniTicketX.InserisciAttivitaTicket(DBdata, DBdataTran, TicketPrecedente.Chiave, Login.Utente, DateTime.Now, DescrizioneAttivita, FunzioniTicket.TipoAttivita.VariazioneFTTFornitore, "", "", "", TicketPrecedente.StatoTicket, TicketPrecedente.StatoTicket, TicketPrecedente.Avanzamento, FunzioniTicket.Esito.NessunEsito, MDizionarioTicket, FunzioniTicket.TipoRiferimentoAttivita.FatturaFornitore, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave, 0, TicketPrecedente.Priorita, TicketPrecedente.Priorita) <= 0 Then
                                        Throw New Exception("er_InserisciAttivitaTicket")
                                    End If
                                    ' Recorded after the insert, for the same once-per-ticket
                                    ' rule.
                                    ListaKTicketLegatiPerNotifiche.Add(TicketPrecedente.Chiave)
                                End If

                            End If
                        Next
                    End If

                End If

            End If

            'se ho una distribuzione, devo reinserirla qui senza quella della riga che elimino!

            'caso in cui la riga che elimino era distribuita
            If ControllaPresenzaDistribuzione(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave) Then
                'prendo la distribuzione esistente
                Dim ListaDistribuzioni As List(Of Distribuzione) = RecuperaListaDatiDistribuzioniDaOrigine(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave)

                ' In this case the deleted row was a cost source. The saved distributions are read
                ' before AnnullaDistribuzioneCosti removes them, because the loop below needs
                ' their origin lists, destination lists, method and column. Nothing aborts the
                ' method.
                If ListaDistribuzioni Is Nothing Then
                    Throw New Exception("er_RecuperaListaDatiDistribuzioniDaOrigine_" & RigaOrigine.ChiaveFattura & "_" & RigaOrigine.Chiave)
                End If
                'elimino la distribuzione esistente, ma Non rimuovo il contenuto da processare se esiste
                If Not AnnullaDistribuzioneCosti(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave) Then
                    ' The error code carries the invoice key and row key, joined by an underscore.
                    Throw New Exception("er_AnnullaDistribuzioneCosti_" & RigaOrigine.ChiaveFattura & "_" & RigaOrigine.Chiave)
                End If

                'senza ricalcolareDistribuzioni ricalcolo per ogni riga di distribuzione
                For Each Distribuzione As Distribuzione In ListaDistribuzioni
                    ' Each saved distribution is applied again through DistribuisciCosti with its
                    ' own stored lists, method and column, plus the True flag. An empty list
                    ' re-applies nothing.
                    If Not DistribuisciCosti(DBdata, DBdataTran, Distribuzione.ListaRigheFattOrigine, Distribuzione.ListaRigheFattDestinazione, Distribuzione.Metodo, Distribuzione.Colonna, True) Then
                        Throw New Exception("er_DistribuisciCosti_" & Distribuzione.ListaRigheFattOrigine & "_" & Distribuzione.ListaRigheFattDestinazione)
                    End If
                Next
            End If


            'caso in cui la riga che elimino era presente in una distribuzione in quanto destinataria di un costo
            If ControllaPresenzaDistribuzione(DBdata, DBdataTran, 0, 0, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave) Then
                'prendo la distribuzione esistente
                Dim ListaDistribuzioni As List(Of Distribuzione) = RecuperaListaDatiDistribuzioniDaDestinazione(DBdata, DBdataTran, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave)

                ' In this case the row received a cost. The existence check and the cancel call
                ' pass 0,0 as origin and use the row as destination, so only distributions
                ' targeting this row are affected.
                If ListaDistribuzioni Is Nothing Then
                    Throw New Exception("er_RecuperaListaDatiDistribuzioniDaDestinazione_" & RigaOrigine.ChiaveFattura & "_" & RigaOrigine.Chiave)
                End If
                'elimino la distribuzione esistente, ma Non rimuovo il contenuto da processare se esiste
                If Not AnnullaDistribuzioneCosti(DBdata, DBdataTran, 0, 0, RigaOrigine.ChiaveFattura, RigaOrigine.Chiave) Then
                    ' Same error-code format as the source case above.
                    Throw New Exception("er_AnnullaDistribuzioneCosti_" & RigaOrigine.ChiaveFattura & "_" & RigaOrigine.Chiave)
                End If

                'senza ricalcolareDistribuzioni ricalcolo per ogni riga di distribuzione
                For Each Distribuzione As Distribuzione In ListaDistribuzioni
                    ' The destination case re-applies each saved distribution exactly as the
                    ' source case does.
                    If Not DistribuisciCosti(DBdata, DBdataTran, Distribuzione.ListaRigheFattOrigine, Distribuzione.ListaRigheFattDestinazione, Distribuzione.Metodo, Distribuzione.Colonna, True) Then
                        Throw New Exception("er_DistribuisciCosti_" & Distribuzione.ListaRigheFattOrigine & "_" & Distribuzione.ListaRigheFattDestinazione)
                    End If
                Next

            End If

            ' Reached only when every step above succeeded without throwing.
            Return True

        Catch ex As Exception
            ' The exception is logged under the current user, and the caller sees only False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
