' Builds one line of an in-transit sales delivery note (dt_ddtven_tran) inside a transaction the
' caller already opened, and returns that line's key or -1. InserisciRigaDDTVenditaInTransito
' checks the linked order and offer lines and works out the weight. It hands the row to
' InserisciRigaDDTVenditaInTransito_Dati, which picks the key and writes the INSERT. Notes are
' then attached from the caller, the allestimento line, the order line, the offer line and the
' product. Writes go through the caller's DBdata/DBdataTran, while lookups use a second connection
' opened from Login.DBAziendaString. RecuperaRigheDDTVenditaInTransito is a wrapper that opens its
' own connection and calls the overload that takes a connection and a transaction.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Returns the new line's key, or -1 if any step fails. Every failure, including a
    ''' Boolean.Parse of a malformed flag, is thrown, logged with Utility.LogRecord and turned into
    ''' -1. The caller's transaction is neither committed nor rolled back here, so the caller must
    ''' roll it back on -1 to drop rows and notes that were already written. If TipoRiga is not
    ''' Prodotto, RigaCommento or RigaEsenteIVA, no row is inserted and ChiaveRigaDDT stays 0.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransito(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal ChiaveOrdineVendita As Integer, _
                                                           ByVal ChiaveRigaOrdineVendita As Integer, _
                                                           ByVal ChiaveAllestimento As Integer, _
                                                           ByVal ChiaveRigaAllestimento As Integer, _
                                                           ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                           ByVal CausaleVendita As String, _
                                                           ByVal Magazzino As String, _
                                                           ByVal Intestatario As String, _
                                                           ByVal ClienteFatturazione As String, _
                                                           ByVal IndirizzoAlternativo As String, _
                                                           ByVal Valuta As String, _
                                                           ByVal DataConsegnaRichiesta As Integer, _
                                                           ByVal CodiceProdotto As String, _
                                                           ByVal UnitaMisura As String, _
                                                           ByVal Quantita As Decimal, _
                                                           ByVal Prezzo As Decimal, _
                                                           ByVal Sconto1 As Decimal, _
                                                           ByVal Sconto2 As Decimal, _
                                                           ByVal Sconto3 As Decimal, _
                                                           ByVal Sconto4 As Decimal, _
                                                           ByVal Sconto5 As Decimal, _
                                                           ByVal Sconto6 As Decimal, _
                                                           ByVal Sconto7 As Decimal, _
                                                           ByVal Sconto8 As Decimal, _
                                                           ByVal Sconto9 As Decimal, _
                                                           ByVal ScontoNC As Decimal, _
                                                           ByVal Riferimenti As String, _
                                                           ByVal DataRiferimenti As Integer, _
                                                           ByVal CodiceIva As String, _
                                                           ByVal Capozona As String, _
                                                           ByVal ProvvigioneCapozona As Decimal, _
                                                           ByVal Agente As String, _
                                                           ByVal ProvvigioneAgente As Decimal, _
                                                           ByVal Negozio As String, _
                                                           ByVal ProvvigioneNegozio As Decimal, _
                                                           ByVal Nota As String, _
                                                           ByVal RiportaNotaSuDDT As Boolean, _
                                                           ByVal Promozione As Integer, _
                                                           ByVal DistintaBase As String, _
                                                           ByVal Coupon As Integer, _
                                                           ByVal Omaggio As Boolean, _
                                                           ByVal RicalcolaImballoProdotto As Boolean, _
                                                           ByVal DescProdotto As String, _
                                                           ByVal Commessa As String, _
                                                           ByVal UMVendita As String, _
                                                           ByVal QuantitaVendita As Decimal, _
                                                           ByVal PrezzoVendita As Decimal) As Integer
        ' DBkernel is a second connection, separate from DBdata and outside DBdataTran. Product,
        ' unit, allestimento-note and customer lookups run on it, while order and offer lines are
        ' read through the caller's transaction.
        Dim DBkernel As New OdbcConnection
        Try
            'db
            DBkernel.ConnectionString = Login.DBAziendaString
            DBkernel.Open()

            ' These helpers are built from the same Login as this class, so they share the company
            ' connection settings and the user name used for logging.
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)

            Dim MenoIvaKG As String = "KG"
            Dim PesoMenoIva As Decimal = 0
            Dim ImballaggioMenoIva As Decimal = 0
            Dim ChiaveRigaDDT As Integer = 0

            ' Empty RigaOrdine and RigaOfferta values are kept even when nothing is loaded. The
            ' note-copying steps further down test their Chiave (> 0) to decide whether order and
            ' offer notes apply.
            Dim RigaOrdine As New FunzioniOrdiniVendita.RigaOrdine
            Dim RigaOfferta As New FunzioniOfferteVendita.RigaOfferta
            ' An order line is loaded only for a positive key, and it is read through
            ' DBdata/DBdataTran so it sees the caller's uncommitted work.
            If ChiaveRigaOrdineVendita > 0 Then
                Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
                RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdineVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                ' A lookup that finds nothing returns a line with Chiave <= 0, and that is treated
                ' as a failure, not as "no order".
                If (RigaOrdine.Chiave <= 0) Then
                    Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdineVendita)
                End If
                ' The loaded line must be the one asked for and must belong to
                ' ChiaveOrdineVendita. A line key that belongs to another order is rejected, so
                ' the DDT row never points to a mismatched order/line pair.
                If RigaOrdine.Chiave <> ChiaveRigaOrdineVendita OrElse RigaOrdine.ChiaveOrdine <> ChiaveOrdineVendita Then
                    Throw New Exception("er_CHIAVE_RIGA_ORDINE")
                End If
                ' The offer is reached only through the order line's ChiaveRigaOfferta. Without an
                ' order line, RigaOfferta stays empty and offer notes are skipped.
                If RigaOrdine.ChiaveRigaOfferta > 0 Then
                    Dim FunzioniOfferteVendita As New FunzioniOfferteVendita(Login)
                    RigaOfferta = FunzioniOfferteVendita.RecuperaRigaOffertaVendita(DBdata, DBdataTran, RigaOrdine.ChiaveRigaOfferta, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If (RigaOfferta.Chiave <= 0) Then
                        Throw New Exception("er_RecuperaRigaOffertaVendita")
                    End If
                End If
            End If

            ' Only product rows need a product record, a weight and the sale-unit check. Comment
            ' and VAT-exempt rows go straight to the insert with an empty product type.
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                Dim SQLstring As String
                Dim Prodotto As FunzioniProdotti.Prodotto
                ' PrelevaProdotto signals "not found" with a blank Codice, which the next check
                ' turns into an error.
                Prodotto = FunzioniProdotti.PrelevaProdotto(DBkernel, CodiceProdotto, False, False)
                If Prodotto.Codice.Trim = "" Then
                    Throw New Exception("er_PrelevaProdotto")
                End If
                ' The weight is worked out one of two ways. If UMVendita is listed in
                ' an_unitmisurapeso, the sale quantity is already a weight, and the total is
                ' QuantitaVendita converted by ConversionePesoProdotti. Otherwise the product's
                ' own unit weight is converted and multiplied by Quantita, so 10 pieces at a
                ' converted unit weight of 0.75 give 7.5. In both cases a result of -1 from the
                ' conversion counts as a failure.
                Dim PesoTotRigaOrd As Decimal
                Dim PesoUnitario As Decimal

                'se unita di misura della vendita e del peso coincidono allora pesa al kg, altrimenti pesa a unita
                If (Utility.GetCodeValue(DBkernel, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE", True, Nothing, "", -1) & "").trim <> "" Then
                    ' The `& ""` in the test above turns a Nothing lookup result into "" before
                    ' Trim, so an unknown unit simply takes the else branch.
                    PesoTotRigaOrd = Utility.ConversionePesoProdotti(DBkernel, UMVendita, QuantitaVendita)
                    If PesoTotRigaOrd = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    End If
                    PesoMenoIva = PesoTotRigaOrd
                Else
                    PesoUnitario = Utility.ConversionePesoProdotti(DBkernel, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    If PesoUnitario = -1 Then
                        Throw New Exception("er_ ConversionePesoProdotti")
                    End If
                    ' This branch multiplies by Quantita, in the row's UnitaMisura, not by
                    ' QuantitaVendita.
                    PesoMenoIva = Quantita * PesoUnitario
                End If

                ' The check runs only when the company parameter UTILIZZAUMVENDITA exists, is
                ' non-blank and parses as True. Any text other than True/False makes Boolean.Parse
                ' throw, so the whole call returns -1.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso _
                Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                    'se attivato il parametro e non ho il fattore, mostro l'errore
                    If FunzioniProdotti.RecuperaUMProdottoDaProdUM(DBkernel, Prodotto.Codice, UMVendita, True, 0).UM.Trim = "" Then
                        ' When the parameter is on, the product must have a conversion entry for
                        ' UMVendita. A blank UM from RecuperaUMProdottoDaProdUM stops the insert
                        ' before any row is written.
                        Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & Prodotto.Codice & "_" & UMVendita)
                    End If
                End If

                ' PesoMenoIva becomes the row's PESO. ImballaggioMenoIva is still 0 at this point
                ' and becomes COLLI. The product's TipoProdotto comes from the record loaded
                ' above.
                ChiaveRigaDDT = InserisciRigaDDTVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRigaAllestimento, _
                                                       ChiaveAllestimento, _
                                                       CausaleVendita, _
                                                       Magazzino, _
                                                       Intestatario, _
                                                       ClienteFatturazione, _
                                                       IndirizzoAlternativo, _
                                                       Valuta, _
                                                       DataConsegnaRichiesta, _
                                                       Prodotto.TipoProdotto, _
                                                       TipoRiga, _
                                                       CodiceProdotto, _
                                                       UnitaMisura, _
                                                       Quantita, _
                                                       Prezzo, _
                                                       Sconto1, _
                                                       Sconto2, _
                                                       Sconto3, _
                                                       Sconto4, _
                                                       Sconto5, _
                                                       Sconto6, _
                                                       Sconto7, _
                                                       Sconto8, _
                                                       Sconto9, _
                                                       ScontoNC, _
                                                       Riferimenti, _
                                                       DataRiferimenti, _
                                                       ChiaveOrdineVendita, _
                                                       ChiaveRigaOrdineVendita, _
                                                       CodiceIva, _
                                                       PesoMenoIva, _
                                                       ImballaggioMenoIva, _
                                                       Capozona, _
                                                       ProvvigioneCapozona, _
                                                       Agente, _
                                                       ProvvigioneAgente, _
                                                       Negozio, _
                                                       ProvvigioneNegozio, _
                                                       Promozione, _
                                                       DistintaBase, _
                                                       Coupon, _
                                                       Omaggio, _
                                                       DescProdotto, _
                                                       Commessa, _
                                                       UMVendita, _
                                                       QuantitaVendita, _
                                                       PrezzoVendita)
                ' The helper returns -1 on any failure, so a key of zero or less means no row
                ' exists to attach notes or packaging to.
                If ChiaveRigaDDT <= 0 Then
                    Throw New Exception("er_InserisciRigaDDTVenditaInTransito_Dati")
                End If

                'Alla fine della creazione del documento vengono ricalcolati
                'gli imballi raggruppandoli in base all'imballo principale.
                If RicalcolaImballoProdotto Then
                    ' The packaging regrouping needs the new row's key, so it can only run after
                    ' the insert has succeeded.
                    If Not RicalcolaGruppoImballiRigaDDTInTransito(DBdata, DBdataTran, ChiaveRigaDDT, True) Then
                        Throw New Exception("er_RicalcolaGruppoImballiRigaDDTInTransito")
                    End If
                End If
            ElseIf TipoRiga = TipoRigaCicloAttivo.RigaCommento OrElse TipoRiga = TipoRigaCicloAttivo.RigaEsenteIVA Then
                ' For comment and VAT-exempt rows the product type is passed as "", and the helper
                ' forces the quantity to 1 whatever Quantita says.
                ChiaveRigaDDT = InserisciRigaDDTVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRigaAllestimento, _
                                                       ChiaveAllestimento, _
                                                       CausaleVendita, _
                                                       Magazzino, _
                                                       Intestatario, _
                                                       ClienteFatturazione, _
                                                       IndirizzoAlternativo, _
                                                       Valuta, _
                                                       DataConsegnaRichiesta, _
                                                       "", _
                                                       TipoRiga, _
                                                       CodiceProdotto, _
                                                       UnitaMisura, _
                                                       Quantita, _
                                                       Prezzo, _
                                                       Sconto1, _
                                                       Sconto2, _
                                                       Sconto3, _
                                                       Sconto4, _
                                                       Sconto5, _
                                                       Sconto6, _
                                                       Sconto7, _
                                                       Sconto8, _
                                                       Sconto9, _
                                                       ScontoNC, _
                                                       Riferimenti, _
                                                       DataRiferimenti, _
                                                       ChiaveOrdineVendita, _
                                                       ChiaveRigaOrdineVendita, _
                                                       CodiceIva, _
                                                       PesoMenoIva, _
                                                       ImballaggioMenoIva, _
                                                       Capozona, _
                                                       ProvvigioneCapozona, _
                                                       Agente, _
                                                       ProvvigioneAgente, _
                                                       Negozio, _
                                                       ProvvigioneNegozio, _
                                                       Promozione, _
                                                       DistintaBase, _
                                                       Coupon, _
                                                       Omaggio, _
                                                       DescProdotto, _
                                                       Commessa, _
                                                       UMVendita, _
                                                       QuantitaVendita, _
                                                       PrezzoVendita)
                If ChiaveRigaDDT <= 0 Then
                    Throw New Exception("er_InserisciRigaDDTVenditaInTransito_Dati")
                End If
            End If

            ' The caller's free-text note is stored as a user note. RiportaNotaSuDDT is passed for
            ' both the DDT flag and the invoice flag, so it shows on both documents or on neither.
            If Nota.Trim <> "" Then
                ' Notes are attached to ChiaveRigaDDT, so every note step must come after the
                ' insert that produced the key.
                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDT, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuDDT, RiportaNotaSuDDT) Then
                    Throw New Exception("er_InserisciNotaRigaInTransito")
                End If
            End If
            'copio le note dell'allestimento
            Dim ListaNote As ArrayList = FunzioniAllestimentiVendita.PrelevaNoteRigaAllestimento(DBkernel, ChiaveRigaAllestimento, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' A Nothing list means the allestimento-note lookup failed. An empty list just means
            ' there is nothing to copy.
            If ListaNote Is Nothing Then
                Throw New Exception("er_PrelevaNoteRigaAllestimento_" & ChiaveRigaAllestimento)
            End If
            Dim Nta As FunzioniCommenti.Nota
            For Each Nta In ListaNote
                ' Only user, reference and product-derived notes are copied, and only those
                ' flagged RIPORTASUDDT. The note keeps its own DDT and invoice flags. Any flag
                ' that is not "True"/"False" text makes Boolean.Parse throw.
                If (Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                    Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse _
                    Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso _
                    Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")) Then
                    If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDT, Nta.pa, Nta.CampiCodice("TIPONOTA"), _
                                                Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")), _
                                                Boolean.Parse(Nta.CampiCodice("RIPORTASUFATTURA"))) Then
                        Throw New Exception("er_InserisciNotaRigaInTransito")
                    End If
                End If
            Next
            'se prelevo le note da ordine, elimino quelle dell'allestimento
            If RigaOrdine.Chiave > 0 Then
                'copio le note dell'ordine
                For Each Nta In RigaOrdine.ListaNote
                    ' Order notes pass the same type and DDT filter. A note flagged
                    ' RIPORTASUALLESTIMENTO is skipped when an allestimento line exists, because
                    ' the allestimento list copied above is where that note would come from, so
                    ' the same note is not attached twice.
                    If (Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                        Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse _
                        Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso _
                        Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")) AndAlso (ChiaveRigaAllestimento <= 0 OrElse Not Boolean.Parse(Nta.CampiCodice("RIPORTASUALLESTIMENTO"))) Then
                        If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDT, Nta.pa, Nta.CampiCodice("TIPONOTA"), _
                                                     Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")), _
                                                     Boolean.Parse(Nta.CampiCodice("RIPORTASUFATTURA"))) Then
                            Throw New Exception("er_InserisciNotaRigaInTransito")
                        End If
                    End If
                Next
            End If
            'se prelevo le note da offerta, elimino quelle dell'allestimento e dell'ordine
            If RigaOfferta.Chiave > 0 Then
                'copio le note dell'offerta
                For Each Nta In RigaOfferta.ListaNote
                    ' Offer notes are filtered the same way, with one more skip: a note flagged
                    ' RIPORTASUORDINE is left out when an order line exists. For example, with
                    ' both an allestimento line and an order line, only offer notes flagged for
                    ' neither of those documents get through.
                    If (Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                        Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza OrElse _
                        Nta.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaProdotto) AndAlso _
                        Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")) AndAlso (ChiaveRigaAllestimento <= 0 OrElse Not Boolean.Parse(Nta.CampiCodice("RIPORTASUALLESTIMENTO"))) AndAlso (RigaOrdine.Chiave <= 0 OrElse Not Boolean.Parse(Nta.CampiCodice("RIPORTASUORDINE"))) Then
                        If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDT, Nta.pa, Nta.CampiCodice("TIPONOTA"), _
                                                     Boolean.Parse(Nta.CampiCodice("RIPORTASUDDT")), _
                                                     Boolean.Parse(Nta.CampiCodice("RIPORTASUFATTURA"))) Then
                            Throw New Exception("er_InserisciNotaRigaInTransito")
                        End If
                    End If
                Next
            End If

            'se prodotto, inserisco le note del prodotto se previsto
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                ' Product notes and the customer record are read on DBkernel. The customer's
                ' Lingua is needed to pick notes written for that customer's language.
                Dim ListaNoteProdotto As ArrayList = FunzioniProdotti.RecuperaNote(DBkernel, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Dim FunzElementi As New FunzioniElementi(Login)
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi
                AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBkernel, Intestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                ' A blank Codice means Intestatario was not found, and without it no language
                ' match is possible, so the call fails.
                If AnagraficaElementi.Codice.Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Intestatario)
                End If
                ' TIPIDOCUMENTO is one string naming the document types a product note applies to.
                ' Each test below is a plain substring search with IndexOf.
                For Each Nta In ListaNoteProdotto
                    If (Nta.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" Then
                        ' A note must name DDTVENDITA to be copied at all. A blank TIPIDOCUMENTO
                        ' never matches.
                        If Nta.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> -1 Then
                            ' A note with no language applies to everyone. Otherwise it must match
                            ' the customer's Lingua, ignoring case.
                            If (Nta.CampiCodice("LINGUA") & "").trim = "" OrElse _
                                (Nta.CampiCodice("LINGUA") & "").trim.ToLower = AnagraficaElementi.Lingua.ToLower Then
                                ' These three nested tests skip a note that names an earlier
                                ' document in the chain when that document is present. For
                                ' example, if an order line exists and TIPIDOCUMENTO contains
                                ' ORDINEVENDITA, the note is not copied again here.
                                If ChiaveRigaAllestimento <= 0 OrElse Nta.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") = -1 Then
                                    If RigaOrdine.Chiave <= 0 OrElse Nta.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") = -1 Then
                                        If RigaOfferta.Chiave <= 0 OrElse Nta.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("OFFERTAVENDITA") = -1 Then
                                            ' The invoice flag of the copied note depends only on
                                            ' FATTURAVENDITA appearing in TIPIDOCUMENTO. The DDT
                                            ' flag is always True.
                                            Dim Fattura As Boolean = Nta.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> -1
                                            ' Copied product notes are always stored as
                                            ' RiportataDaProdotto, whatever type they had on the
                                            ' product.
                                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaDDT, Nta.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True, Fattura) Then
                                                Throw New Exception("er_InserisciNotaRigaInTransito")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' On success DBkernel is closed before returning. The Finally block covers the
            ' exception path.
            DBkernel.Close()
            Return ChiaveRigaDDT
        Catch ex As Exception
            ' Only logs. The -1 at the end is what tells the caller that the step failed.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes DBkernel only if an exception left it open. It has already been closed on the
            ' normal path.
            If DBkernel.State <> ConnectionState.Closed Then
                DBkernel.Close()
            End If
        End Try
        ' Reached only after an exception. Success returns ChiaveRigaDDT from inside the Try
        ' block.
        Return -1
    End Function
    ''' <summary>
    ''' Writes a single dt_ddtven_tran row inside the caller's transaction and returns its new key,
    ''' or -1. Every failure, including an insert that does not affect exactly one row, is logged
    ''' and turned into -1 without touching the transaction. The VALUES list is built in exactly the
    ''' order of the column list, so adding or moving a column means changing both lists in step.
    ''' </summary>
    Private Function InserisciRigaDDTVenditaInTransito_Dati(ByRef DBdata As OdbcConnection, _
                                                            ByRef DBdataTran As OdbcTransaction, _
                                                            ByVal ChiaveRigaAllestimento As Integer, _
                                                            ByVal ChiaveAllestimento As Integer, _
                                                            ByVal CausaleVendita As String, _
                                                            ByVal Magazzino As String, _
                                                            ByVal Intestatario As String, _
                                                            ByVal ClienteFatturazione As String, _
                                                            ByVal IndirizzoAlternativo As String, _
                                                            ByVal Valuta As String, _
                                                            ByVal DataConsegnaRichiesta As Integer, _
                                                            ByVal TipoProdotto As String, _
                                                            ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                            ByVal Prodotto As String, _
                                                            ByVal UnitaMisura As String, _
                                                            ByVal Quantita As Decimal, _
                                                            ByVal Prezzo As Decimal, _
                                                            ByVal Sconto1 As Decimal, _
                                                            ByVal Sconto2 As Decimal, _
                                                            ByVal Sconto3 As Decimal, _
                                                            ByVal Sconto4 As Decimal, _
                                                            ByVal Sconto5 As Decimal, _
                                                            ByVal Sconto6 As Decimal, _
                                                            ByVal Sconto7 As Decimal, _
                                                            ByVal Sconto8 As Decimal, _
                                                            ByVal Sconto9 As Decimal, _
                                                            ByVal ScontoNC As Decimal, _
                                                            ByVal Riferimenti As String, _
                                                            ByVal DataRiferimenti As Integer, _
                                                            ByVal ChiaveOrdineVendita As Integer, _
                                                            ByVal ChiaveRigaOrdineVendita As Integer, _
                                                            ByVal CodiceIva As String, _
                                                            ByVal Peso As Decimal, _
                                                            ByVal Colli As Decimal, _
                                                            ByVal Capozona As String, _
                                                            ByVal ProvvigioneCapozona As Decimal, _
                                                            ByVal Agente As String, _
                                                            ByVal ProvvigioneAgente As Decimal, _
                                                            ByVal Negozio As String, _
                                                            ByVal ProvvigioneNegozio As Decimal, _
                                                            ByVal Promozione As Integer, _
                                                            ByVal DistintaBase As String, _
                                                            ByVal Coupon As Integer, _
                                                            ByVal Omaggio As Boolean, _
                                                            ByVal DescProdotto As String, _
                                                            ByVal Commessa As String, _
                                                            ByVal UMVendita As String, _
                                                            ByVal QuantitaVendita As Decimal, _
                                                            ByVal PrezzoVendita As Decimal) As Integer
        Try
            Dim SQLstring As String
            ' The new key is one above the highest key in dt_ddtven_tran, read FOR UPDATE inside the
            ' caller's transaction, so a row inserted at the same time waits for this one and takes
            ' the next key. On an empty table COALESCE gives 1. With keys 1..41 present, the new
            ' row gets 42.
            SQLstring = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_tran FOR UPDATE"
            '--------------------------
            Dim OdbcComm2 As New OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' ExecuteScalar returns the single COALESCE value, which is converted to Integer to
            ' become CHIAVE below.
            Dim ChiaveDDT As Integer = CType(OdbcComm2.ExecuteScalar, Integer)
            ' Comment and VAT-exempt rows are always stored with quantity 1, whatever the caller
            ' passed.
            If TipoRiga = TipoRigaCicloAttivo.RigaCommento OrElse TipoRiga = TipoRigaCicloAttivo.RigaEsenteIVA Then
                Quantita = 1
            End If
            ' The column order here fixes the order of the VALUES built below, and of the four ?
            ' markers (PWUTENTE, PWPROGRAMMA, CODICEIVA, DISTINTABASE).
            SQLstring = "INSERT INTO dt_ddtven_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            SQLstring = SQLstring & "TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,INDIRIZZOALTERNATIVO,VALUTA,DATACREAZIONERIGA,CAUSALE,MAGAZZINO,"
            SQLstring = SQLstring & "DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,UM,QUANTITA,PREZZO,"
            SQLstring = SQLstring & "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,"
            SQLstring = SQLstring & "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,"
            SQLstring = SQLstring & "CHIAVEORDINE,CHIAVERIGAORDINE,"
            SQLstring = SQLstring & "CHIAVEALLESTIMENTO,CHIAVERIGAALLESTIMENTO,"
            SQLstring = SQLstring & "PESO,COLLI,"
            SQLstring = SQLstring & "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,COUPON,OMAGGIO,COMMESSA,UMVEN,QTAVEN,PRZVEN)"
            ' INUSE is 0 and USERINUSE/PRGINUSE are empty, so the new row starts unlocked. PWDATA
            ' takes the database's CURRENT_TIMESTAMP.
            SQLstring = SQLstring & " VALUES(0,'','',"
            SQLstring = SQLstring & "CURRENT_TIMESTAMP,?,?,"
            ' Text values are put between quotes after Utility.ValidateString with the MatchType
            ' set shown. DITTA comes from Login.Azienda, and the STATO that follows is always
            ' empty.
            SQLstring = SQLstring & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "','',"
            ' The key read under FOR UPDATE is written straight into CHIAVE, so this INSERT must
            ' run in the same transaction as that SELECT.
            SQLstring = SQLstring & ChiaveDDT & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(IndirizzoAlternativo, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            ' DATACREAZIONERIGA is the current local date as an eight-digit yyyyMMdd number, in
            ' the same integer form as DataConsegnaRichiesta and DataRiferimenti.
            SQLstring = SQLstring & Date.Now.ToString("yyyyMMdd") & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & DataConsegnaRichiesta & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            ' The row type is stored as its enum's integer value inside quotes.
            SQLstring = SQLstring & "'" & CInt(TipoRiga) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            ' Decimals are rounded to 6 places (Math.Round rounds half to even by default), and
            ' any comma from a culture such as Italian is swapped for a dot. For example,
            ' 3.1415926 becomes "3.141593", and 12,5 becomes 12.5.
            SQLstring = SQLstring & System.Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & System.Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            ' Riferimenti goes through ValidateString with a wider MatchType set than the other
            ' text fields, which adds parentheses, whitespace and slash.
            SQLstring = SQLstring & "'" & Utility.ValidateString(Riferimenti, MatchType.Number + MatchType.Letter + MatchType.DotComma + MatchType.OpenCloseParenthesis + MatchType.Whitespace + MatchType.Slash) & "',"
            SQLstring = SQLstring & DataRiferimenti & ","
            ' This ? marker is CODICEIVA, the third positional parameter.
            SQLstring = SQLstring & "?,"
            ' Order and allestimento keys are written as plain numbers, so 0 is stored when there
            ' is no link.
            SQLstring = SQLstring & ChiaveOrdineVendita & "," & ChiaveRigaOrdineVendita
            SQLstring = SQLstring & "," & ChiaveAllestimento & "," & ChiaveRigaAllestimento & ","
            ' Peso and Colli are not rounded, only converted to dot-decimal text.
            SQLstring = SQLstring & Peso.ToString.Replace(",", ".") & "," & Colli.ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & System.Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & System.Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(Negozio, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            ' The ? marker in the middle of this line is DISTINTABASE, the fourth parameter.
            ' Coupon is written as quoted text, and Omaggio is converted to an integer by
            ' Convert_BooleanToInt.
            SQLstring = SQLstring & System.Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & "," & Promozione & ",?,'" & Coupon & "'," & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQLstring = SQLstring & "'" & Utility.ValidateString(Commessa, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & "'" & Utility.ValidateString(UMVendita, TelnoVan.TelnoVan.MatchType.Number + TelnoVan.TelnoVan.MatchType.Letter + TelnoVan.TelnoVan.MatchType.DotComma) & "',"
            SQLstring = SQLstring & System.Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            ' The closing parenthesis ends VALUES. The last three values are UMVEN, QTAVEN and
            ' PRZVEN.
            SQLstring = SQLstring & System.Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ")"

            Dim OdbcComm As New OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' OdbcCommand binds ? markers by position, not by name, so these four AddWithValue
            ' calls must stay in the order the markers appear: user, program, VAT code, bill of
            ' materials. The If(x, "") form turns a Nothing value into an empty string.
            OdbcComm.Parameters.AddWithValue("@Utente", If(Login.Utente, ""))
            OdbcComm.Parameters.AddWithValue("@Programma", If(Login.ApplicazioneDelTab, ""))
            OdbcComm.Parameters.AddWithValue("@CodiceIva", If(CodiceIva, ""))
            OdbcComm.Parameters.AddWithValue("@DistintaBase", If(DistintaBase, ""))
            ' Anything other than exactly one inserted row is turned into an exception, which the
            ' Catch logs and maps to -1.
            If OdbcComm.ExecuteNonQuery = 1 Then
                Return ChiaveDDT
            Else
                Throw New Exception("ER_InserisciRigaDDTVenditaInTransito_Dati")
            End If

        Catch ex As Exception
            ' The transaction is left as it is. The public caller receives -1 and stops adding
            ' notes for this row.
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' Reached only after an exception. A successful insert has already returned ChiaveDDT.
        Return -1
    End Function
    ''' <summary>
    ''' Recupera le righe del libero documento che sono in transito
    ''' </summary>
    ''' <param name="Intestatario">Intestatario del DDT</param>
    ''' <param name="Causale">Causale del DDT</param>
    ''' <param name="Magazzino">Magazzino del DDT</param>
    ''' <param name="Valuta">Valuta del DDt</param>
    ''' <param name="RecuperaNote">True se si vogliono recuperare le note, false = solo i totali</param>
    ''' <param name="ModalitaRecuperaNote">Indica come restituire le note</param>
    Public Function RecuperaRigheDDTVenditaInTransito(ByVal Intestatario As String, _
                                                      ByVal Causale As String, _
                                                      ByVal Magazzino As String, _
                                                      ByVal Valuta As String, _
                                                      ByVal RecuperaNote As Boolean, _
                                                      ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, _
                                                      Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        ' The wrapper opens its own connection from Login.DBAziendaString, so it can be called
        ' without a connection of its own.
        Dim DBkernel As New OdbcConnection
        Try
            'db
            DBkernel.ConnectionString = Login.DBAziendaString
            DBkernel.Open()
            ' A Nothing transaction is passed, so the overload reads outside any transaction on
            ' this connection.
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Lista As ArrayList
            ' All filters, including the optional FiltroTipoRiga, are passed through unchanged.
            ' The list is returned as the overload builds it.
            Lista = RecuperaRigheDDTVenditaInTransito(DBkernel, DBdataTran, Intestatario, Causale, Magazzino, Valuta, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBkernel.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBkernel.State <> ConnectionState.Closed Then
                DBkernel.Close()
            End If
        End Try
        ' Reached only after an exception has been logged. Callers must treat Nothing as a
        ' failure, which is different from an empty list.
        Return Nothing
    End Function

End Class
