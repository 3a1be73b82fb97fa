' Deletes one contract-work order row inside a transaction supplied by the caller, clearing what
' depends on it before removing the row: packaging, notes, bill of materials, request links,
' stock, transport-document and warehouse-movement links, quality lots, cost entries, maintenance
' tickets and external-work progress. Afterwards it refreshes the production phase, the order
' header, the transport-document links and the purchase-program rows. Each failing step throws,
' and the catch logs and returns False without rolling back, so the transaction owner must roll
' back on False. The second method opens its own connection and transaction, calls the
' transactional SaldaRigaOrdineContoLavoro overload, then commits, or rolls back if anything
' fails.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniHtml
Imports PWKernel.FunzioniRichieste
Partial Public Class FunzioniOrdiniContoLavoro


#Region "Variabili"
#End Region


#Region "Eliminazioni"

    ''' <summary>
    ''' Returns True only when every cascade step succeeds. ListaKTicketLegatiPerNotifiche is shared
    ''' by reference across calls, so a caller deleting several rows gets at most one cancellation
    ''' activity per ticket. AggiornaTestataOrdine lets a caller that deletes many rows skip the
    ''' header refresh and run it once afterwards.
    ''' </summary>
    Public Function EliminaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestataOrdine As Boolean, ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean
        Dim RigaOrdine As RigaOrdineContoLavoro
        Dim TestataOrdine As TestataOrdineContoLavoro
        Dim FunzioniAttrezz As FunzioniAttrezzature
        Dim ChiaveLavEst As Integer
        Try

            ' The row is loaded with its notes, because they are deleted one by one further down;
            ' a key of zero or less means the row was not found.
            RigaOrdine = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, False, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineContoLavoro")
            End If
            ' A row can only be deleted while both delivery and invoicing progress are still
            ' DaFare; any row already partly shipped or billed is rejected, and the error text
            ' carries its key.
            If RigaOrdine.AvanzamentoBollettazione <> TelnoVan.TelnoVan.AvanzamentoProdotto.DaFare OrElse RigaOrdine.AvanzamentoFatturazione <> TelnoVan.TelnoVan.AvanzamentoProdotto.DaFare Then
                Throw New Exception("er_EliminaRigaOrdineContoLavoro_AVANZAMENTO_" & RigaOrdine.Chiave)
            End If

            ' The header is needed later because maintenance orders skip the stock update.
            TestataOrdine = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine)
            If TestataOrdine.Chiave <= 0 Then
                Throw New Exception("er_OrdineCL_" & RigaOrdine.ChiaveOrdine)
            End If

            ' Packaging exists only for MS rows, so other row types skip this step.
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MS Then
                Dim ListaImballiRiga As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
                Dim RigaImballo As New ImballoRigaOrdine
                For Each RigaImballo In ListaImballiRiga
                    If EliminaImballoRigaOrdine(DBdata, DBdataTran, RigaImballo.Chiave) = False Then
                        Throw New Exception("er_EliminaImballoRigaOrdine")
                    End If
                Next
            End If

            ' A row with no note list skips note deletion; each note failure aborts with that
            ' note's key.
            If RigaOrdine.ListaNote IsNot Nothing Then
                Dim Nota As FunzioniCommenti.Nota
                For Each Nota In RigaOrdine.ListaNote
                    If EliminaNotaRigaOrdine(DBdata, DBdataTran, Nota, False) = False Then
                        Throw New Exception("er_EliminaNotaRigaOrdine_" & Nota.Chiave)
                    End If
                Next
            End If

            Dim Richiesta As Richiesta
            Dim ListaRichiesteLegame As ArrayList
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MS Then
                Dim Ricavo As Double = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)
                ' From here to the end of the block everything applies to MS rows only, starting
                ' with the row's bill of materials.
                If EliminaDistintaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga) = False Then
                    Throw New Exception("er_EliminaDistintaRigaOrdineContoLavoro")
                End If
                Dim FunzRichiest As New FunzioniRichieste(Login)
                ' Links between requests and this row are scoped to the contract-work order type.
                ' Each linked request must still load before its link is removed, so a link to a
                ' missing request aborts the deletion.
                ListaRichiesteLegame = FunzRichiest.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro)
                For Each RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegame
                    Richiesta = FunzRichiest.RecuperaRichiesta(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Richiesta.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRichiesta")
                    End If
                    If FunzRichiest.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta, ChiaveRiga, RichiestaRigaOrdineLegame.ChiaveOrdine, RichiestaRigaOrdineLegame.TipoOrdine, RichiestaRigaOrdineLegame.Competenza, True) = False Then
                        Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                    End If
                Next

                ' Except for maintenance orders, the "in contract-work order" stock for the row's
                ' warehouse and product is lowered by the row quantity. For example, a row of 10
                ' passes -10.
                If Not TestataOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Manutenzione Then
                    Dim FunzMagaz As New FunzioniMagazzino(Login)
                    If FunzMagaz.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrdine.Magazzino, RigaOrdine.Prodotto, -RigaOrdine.Quantita, FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) = False Then
                        Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If

                Dim SqlString As String
                Dim Command As OdbcCommand

                ' Transport-document rows that point at this order row are detached by zeroing all
                ' three contract-work keys and stamping the audit columns. The two ? placeholders
                ' are bound by position, so the AddWithValue calls must stay in the same order as
                ' PWUTENTE and PWPROGRAMMA in the SQL.
                SqlString = "UPDATE dt_ddttra_rows"
                SqlString = SqlString & " Set PWDATA=CURRENT_TIMESTAMP,"
                SqlString = SqlString & " PWUTENTE=?,"
                SqlString = SqlString & " PWPROGRAMMA=?,"
                SqlString = SqlString & " CHIAVEORDINECONTOLAVORO=0,"
                SqlString = SqlString & " CHIAVERIGAORDINECONTOLAVORO=0,"
                SqlString = SqlString & " CHIAVEDISTINTARIGAORDINECONTOLAVORO=0"
                SqlString = SqlString & " WHERE CHIAVEORDINECONTOLAVORO=" & RigaOrdine.ChiaveOrdine
                SqlString = SqlString & " AND CHIAVERIGAORDINECONTOLAVORO=" & RigaOrdine.Chiave
                Command = New OdbcCommand(SqlString, DBdata, DBdataTran)
                Command.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                Command.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                ' ExecuteNonQuery returns the number of affected rows, so matching nothing (0) is
                ' accepted and only a negative result counts as failure.
                If Command.ExecuteNonQuery < 0 Then
                    Throw New Exception("er_dt_righeddttrasporto")
                End If


                ' Warehouse movements of order type 'C' tied to this row lose their order type,
                ' keys, number and date, which leaves them without any order reference.
                SqlString = "UPDATE dt_maga_mov"
                SqlString = SqlString & " SET PWDATA=CURRENT_TIMESTAMP,"
                SqlString = SqlString & " PWUTENTE=?,"
                SqlString = SqlString & " PWPROGRAMMA=?,"
                SqlString = SqlString & " TIPOORDINE='',"
                SqlString = SqlString & " CHIAVEORDINE=0,"
                SqlString = SqlString & " CHIAVERIGAORDINE=0,"
                SqlString = SqlString & " NUMEROORDINE='',"
                SqlString = SqlString & " DATAORDINE=0"
                SqlString = SqlString & " WHERE CHIAVEORDINE=" & RigaOrdine.ChiaveOrdine
                SqlString = SqlString & " AND CHIAVERIGAORDINE=" & RigaOrdine.Chiave
                SqlString = SqlString & " AND TIPOORDINE='C'"
                Command = New OdbcCommand(SqlString, DBdata, DBdataTran)
                Command.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                Command.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                If Command.ExecuteNonQuery < 0 Then
                    Throw New Exception("er_dt_righeddttrasporto")
                End If
                If EliminaReferenzeRiga(DBdata, DBdataTran, RigaOrdine.Chiave) = False Then
                    Throw New Exception("Er_EliminaReferenzeRiga_" & RigaOrdine.Chiave)
                End If
                '5.12.1.0
                'gestione eliminazione lotto associato alla riga
                Dim FunzControlloQualita As New FunzioniControlloQualita(Login)
                ' Nothing means the lot lookup failed, while an empty list only means no lot came
                ' from this row as a subcontractor order.
                Dim ListaTestateLotti As ArrayList = FunzControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista, RigaOrdine.Chiave, RigaOrdine.ChiaveOrdine)
                If ListaTestateLotti Is Nothing Then
                    Throw New Exception("er_RecuperaTestateLottiDaOrigine_" & RigaOrdine.Chiave)
                End If
                For Each TestataLotto As FunzioniControlloQualita.TestataLotto In ListaTestateLotti
                    If FunzControlloQualita.EliminaTestataLotto(DBdata, DBdataTran, TestataLotto.Chiave) = False Then
                        Throw New Exception("er_EliminaTestataLotto_" & TestataLotto.Chiave)
                    End If
                Next


            End If


            ' Both material rows (MS) and activity rows (MA_attivita) can carry cost entries, so
            ' both go through this pass.
            If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MS OrElse RigaOrdine.TipoRiga = TipoRigaCicloAttivo.MA_attivita Then

                Dim FunzioniCosti As New FunzioniCespiti(Login)
                Dim UsaDitta As Boolean = True
                Dim ParametriGestCespiti As Generic.Dictionary(Of String, String)
                ' USADITTA defaults to True when it is missing or blank. Any other text that is
                ' not a boolean makes Boolean.Parse throw, and the method then returns False.
                ParametriGestCespiti = Utility.GetParameters("GestioneCespiti", "", True)
                If ParametriGestCespiti.ContainsKey("USADITTA") Then
                    If ParametriGestCespiti("USADITTA") <> "" Then
                        UsaDitta = Boolean.Parse(ParametriGestCespiti("USADITTA"))
                    End If
                End If

                ' The cost entries of the whole order are fetched, and each entry is then matched
                ' against this row's key.
                Dim ListaCosti As ArrayList = FunzioniCosti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, RigaOrdine.ChiaveOrdine, "", UsaDitta)
                For Each Costo As FunzioniCespiti.AttivitaOrdine In ListaCosti
                    ' A cost entry whose ChiaveRigaOrdine lists several comma-separated row
                    ' keys is shared with other rows, so it is reduced rather than deleted.
                    ' This line's discounted price * Quantita comes off ValoreInValuta, Valore is
                    ' converted again into the company currency, and this row's key is dropped
                    ' from the list. For example, with keys "12,15,20" and ValoreInValuta 500,
                    ' deleting row 15 (discounted price 40, quantity 5) leaves 300 and "12,20".
                    If Costo.ChiaveRigaOrdine.Split(",").Count > 1 Then 'se > 1 vuol dire che è associato a più righe di attività
                        ' Shared entries that do not list this row are skipped. Keys are trimmed
                        ' before comparing, so "12, 15" still matches row 15.
                        If Array.IndexOf(Costo.ChiaveRigaOrdine.Split(","c).Select(Function(k) k.Trim()).ToArray(), ChiaveRiga.ToString()) = -1 Then Continue For
                        ' Quantity is forced to 1 because the reduced value is kept as a single
                        ' total.
                        Costo.Quantita = 1
                        Costo.ValoreInValuta -= CalcolaPrezzoScontatoRigaOrdine(RigaOrdine) * RigaOrdine.Quantita
                        ' The company-currency value is derived again from the reduced foreign
                        ' value, using the order date and the entry's stored exchange rate.
                        Costo.Valore = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Costo.Valuta, RigaOrdine.DataOrdine, Costo.ValoreInValuta, Costo.Cambio)
                        ' When the entry is already in company currency, the exchange rate is
                        ' reset to 1.
                        If Costo.Valuta = Login.ValutaAzienda Then
                            Costo.Cambio = 1
                        End If
                        ' The list is split on commas, every key equal to this row's key is
                        ' removed, and the rest are joined again, so deleting 12 from
                        ' "12,15,20" gives "15,20".
                        Dim ListaChiaviRiga As New Generic.List(Of String)(Costo.ChiaveRigaOrdine.Split(","c))
                        ListaChiaviRiga.RemoveAll(Function(k) k.Trim() = ChiaveRiga.ToString())
                        Costo.ChiaveRigaOrdine = String.Join(",", ListaChiaviRiga)
                        If FunzioniCosti.ModificaAttivitaOrdine(DBdata, DBdataTran, Costo.Chiave, Costo.TipoCosto, Costo.Cespite, Costo.ChiavePratica, Costo.ChiaveAttivitaPratica, Costo.NumeroPratica, Costo.DataPratica, Costo.OggettoPratica, Costo.TipoCostoPratica, Costo.ChiaveOrdine, Costo.ChiaveRigaOrdine, Costo.NumeroOrdine, Costo.DataOrdine, Costo.Fornitore, Costo.Valore, Costo.Valuta, Costo.Cambio, Costo.ValoreInValuta, Costo.UM, Costo.Quantita, Costo.Analizzato, Costo.Manuale, UsaDitta) = False Then
                            Throw New Exception("Er_ModificaAttivitaOrdine_" & Costo.Chiave)
                        End If
                    ElseIf Costo.ChiaveRigaOrdine = ChiaveRiga Then
                        If FunzioniCosti.EliminaAttivitaOrdine(DBdata, DBdataTran, Costo.Chiave, UsaDitta, ParametriGestCespiti) = False Then
                            Throw New Exception("Er_EliminaAttivitaOrdine_" & Costo.Chiave)
                        End If
                    End If
                Next
            End If

            'elimina riga dalla lavorazione esterna e aggiorna la sua quantità
            FunzioniAttrezz = New FunzioniAttrezzature(Login)
            ' The lookup returns -1 on error, 0 when the row has no external work, and a positive
            ' key otherwise.
            ChiaveLavEst = FunzioniAttrezz.RecuperaChiaveDaLavorazioneEsterna(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, RigaOrdine.Chiave)
            If ChiaveLavEst = -1 Then
                Throw New Exception("er_RecuperaChiaveDaLavorazioneEsterna")
            End If
            If ChiaveLavEst > 0 Then
                '5.21.2.10
                'elimina delle attiivtà di ticket legate al costo, mantengo sempre la prima che mi serve successivamente per salvare i riferimenti delle attività
                Dim ParametriGestionePrj As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

                Dim UsaDitta2 As Boolean = True
                Dim ParametriGestTicket As Generic.Dictionary(Of String, String)
                ' The ticket USADITTA flag is parsed the same way as the asset one, with True as
                ' the default.
                ParametriGestTicket = Utility.GetParameters("GestioneTicket", "", True)
                If ParametriGestTicket.ContainsKey("USADITTA") Then
                    If ParametriGestTicket("USADITTA") <> "" Then
                        UsaDitta2 = Boolean.Parse(ParametriGestTicket("USADITTA"))
                    End If
                End If

                Dim CodLinguaTicket As String = Login.Lingua
                ' CODLINGUAATTIVITALINK, when not blank, overrides the user's language for the
                ' ticket dictionary that the activity text is taken from.
                If ParametriGestTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso ParametriGestTicket("CODLINGUAATTIVITALINK")?.Trim() <> "" Then CodLinguaTicket = ParametriGestTicket("CODLINGUAATTIVITALINK")

                Dim Dictionary As Generic.Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaTicket, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                Dim Manutenzione As FunzioniAttrezzature.ContrManutenAttrezzatura = FunzioniAttrezz.RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveLavEst)

                ' Ticket handling runs only when the maintenance record of the external work links
                ' a ticket.
                If Manutenzione.ChiaveTicket > 0 Then

                    Dim msgAnnullamentoTicket As String = ""
                    'recuperiamo la descrizione della chiave annullato (12)
                    If Dictionary.ContainsKey("annullato") Then
                        ' The cancellation text comes from the dictionary entry "annullato", and
                        ' the literal key is used when the entry is absent.
                        msgAnnullamentoTicket = Dictionary("annullato")
                    Else
                        msgAnnullamentoTicket = "annullato"
                    End If

                    Dim FunzioniTicket As New FunzioniTicket(Login, UsaDitta2)

                    Dim Ticket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(DBdata, DBdataTran, Manutenzione.ChiaveTicket)
                    If Ticket.Chiave <= 0 Then
                        Throw New Exception("Er_RecuperaTicket_" & Manutenzione.ChiaveTicket)
                    End If

                    ' This is the activity created earlier as the reference of this order on the
                    ' ticket; its key is zero or less when none exists.
                    Dim AttivitaCreataRiferimentoTK As FunzioniTicket.AttivitaTicket = FunzioniTicket.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, FunzioniTicket.TipoRiferimentoAttivita.OrdineContoLavoro, FunzioniTicket.TipoAttivita.OrdineContoLavoro, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    'se il ticket non è già inserito nella lista lo aggiungiamo e creiamo una attività di ticket
                    '5.21.2.14
                    If ListaKTicketLegatiPerNotifiche.Contains(Ticket.Chiave) = False Then
                        ' Status, progress and priority are passed as both old and new values, so
                        ' the ticket itself does not change state. The new activity points to the
                        ' reference activity found above.
                        If FunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, Ticket.Chiave, Login.Utente, DateTime.Now, msgAnnullamentoTicket, FunzioniTicket.TipoAttivita.OrdineContoLavoro, "", "", "", Ticket.StatoTicket, Ticket.StatoTicket, Ticket.Avanzamento, FunzioniTicket.Esito.Nothing, Dictionary, FunzioniTicket.TipoRiferimentoAttivita.OrdineContoLavoro, 0, 0, AttivitaCreataRiferimentoTK.Chiave, Ticket.Priorita, Ticket.Priorita, FunzioniTicket.approvazioneProject.Nessuno, Nothing) <= 0 Then
                            Throw New Exception("er_InserisciAttivitaTicket")
                        Else
                            ListaKTicketLegatiPerNotifiche.Add(Ticket.Chiave)
                        End If
                    End If
                    'Ho già una attività di ticket in cui modifichero la descrizione, quindi elimino solo i riferimenti
                    If AttivitaCreataRiferimentoTK.Chiave > 0 Then
                        If FunzioniTicket.EliminaRiferimentiAttivitaTicket(DBdata, DBdataTran, AttivitaCreataRiferimentoTK.Chiave) = False Then
                            Throw New Exception("er_EliminaRiferimentiAttivitaTicket")
                        End If
                    End If
                End If
            End If


            ' External-work progress is updated for every row, not only when a key was found, and
            ' runs before the row disappears.
            If FunzioniAttrezz.AggiornaAvanzLavEstDaEliminaRigaOrdine(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, ChiaveRiga) = False Then
                Throw New Exception("er_AggiornaAvanzLavEstDaEliminaRigaOrdine")
            End If
            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & ChiaveRiga)
            ' Exactly one record must be deleted. Zero means the row vanished, and more than one
            ' means the key was not unique; both abort the method.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows", Where, True) <> 1 Then
                Throw New Exception("er_EliminaRigaOrdineContoLavoro")
            End If
            'se presente riga pianificata di produzione aggiorno lo stato del ciclo attivo di produzione
            If RigaOrdine.ChiaveOrdineProduzione > 0 AndAlso RigaOrdine.ChiaveFaseProduzione > 0 Then
                Dim FunzioniPRD As New FunzioniOrdiniProduzione(Login)
                If FunzioniPRD.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, RigaOrdine.ChiaveFaseProduzione) = False Then
                    Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                End If
            End If
            If AggiornaTestataOrdine Then

                ' The header totals and states are recalculated, then the order's
                ' transport-document links are refreshed from the remaining rows.
                If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
                End If

                If AggiornaLegamiOrdineDDTTrasporto(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine) = False Then
                    Throw New Exception("er_AggiornaLegamiOrdineDDTTrasporto")
                End If
            End If

            Dim FunzioniAnag As New FunzioniAnagrafiche(Login)
            Dim CausaleAcq As FunzioniAnagrafiche.CausaleAcquisto
            CausaleAcq = FunzioniAnag.RecuperaCausaleAcquisto(DBdata, DBdataTran, RigaOrdine.Causale)

            ' When the row's purchase cause is a purchase program, rows generated from it keep no
            ' program keys: both are set to 0.
            If CausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then
                Dim ListaRigheCollegate As ArrayList = RecuperaRigheOrdineContoLavoroDaProgramma(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, RigaOrdine.Chiave, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each Riga As RigaOrdineContoLavoro In ListaRigheCollegate
                    If AggiornaRigaOrdineContoLavoroChiaviProgramma(DBdata, DBdataTran, Riga.Chiave, 0, 0) = False Then
                        Throw New Exception("er_AggiornaRigaOrdineContoLavoroChiaviProgramma_" & Riga.Chiave)
                    End If
                Next
            End If

            'aggiorna la quantità della riga no ddt del programma collegato
            If RigaOrdine.ChiaveRigaPrgOri > 0 Then
                ' The originating program row's quantity is recalculated now that this order row
                ' no longer draws on it.
                If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, RigaOrdine.ChiaveRigaPrgOri) Then
                    Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If
            End If

            Return True
        Catch ex As Exception
            ' The error is only logged here; rolling back stays with the caller that owns the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional overload in its own transaction, so the work is committed entirely or
    ''' not at all.
    ''' </summary>
    Public Function SaldaRigaOrdineContoLavoro(ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Everything done by the inner overload runs inside this transaction.
            DBDataTran = DBData.BeginTransaction

            If Not SaldaRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_SaldaRigaOrdineContoLavoro")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The rollback runs only if the transaction was started; if Open failed, DBDataTran is
            ' still Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' After a commit the connection is already closed, so this only closes a connection
            ' left open by a failure.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
