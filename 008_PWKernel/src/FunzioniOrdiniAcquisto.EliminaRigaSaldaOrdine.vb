' Deletes a single purchase order row along with the records that depend on it, and settles
' (closes) whole purchase orders or single rows, all through one ODBC connection and transaction
' passed by the caller. Deletion checks the row's progress first, then clears dependents before
' deleting the row itself: kit rows, notes, packaging, request links, on-order stock, references,
' quality lots, asset activities with their tickets, and programme links. It can then recount the
' order header. The settle overloads that take only keys open a connection and transaction,
' delegate to the transactional overload, then commit or roll back. Every method catches its own
' exceptions, logs them and returns False, so each caller turns False into an exception that
' aborts its own chain.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan
Imports TelnoVan.PWSerialization

Partial Public Class FunzioniOrdiniAcquisto


#Region "Metodi Privati"


#Region "Ordini di acquisto"

    ''' <summary>
    ''' Metodo che consente di eliminare una riga ordine
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="AggiornaTestataOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestataOrdine As Boolean, ByRef ListaKTicketPerNotifiche As ArrayList) As Boolean
        ' The caller owns the transaction, so this method never commits or rolls back. On any
        ' failure it returns False and leaves the rollback to the caller. ListaKTicketPerNotifiche
        ' is shared ByRef across calls so that each ticket gets at most one cancellation activity.
        Try

            ' This helper is used only for the in-transit check below.
            Dim objFunzioniDDTFornitore As New FunzioniDDTFornitore(Login)


            ' The row is read inside the same transaction. A Chiave of zero or less means it was
            ' not found, and the method stops before touching anything.
            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveRiga)

            ' Only rows whose delivery and invoicing progress are both NonIniziata can be deleted.
            ' If either one has started, the deletion is refused.
            If RigaOrdine.AvanzamentoBollettazione <> AvanzamentoOrdineAcquisto.NonIniziata _
            OrElse RigaOrdine.AvanzamentoFatturazione <> AvanzamentoOrdineAcquisto.NonIniziata Then
                Throw New Exception("er_EliminaRigaOrdineAcquisto_AVANZAMENTO_INIZIATO_" & RigaOrdine.Chiave)
            End If

            ' A row that still appears among supplier delivery note rows in transit is also
            ' refused.
            If objFunzioniDDTFornitore.CotrollaPresenzaRigheInTransitoDaChiaveRigaOrdine(RigaOrdine.Chiave, TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto) Then Throw New Exception("er_rigaordine_intransito_bollettazione_" & RigaOrdine.Chiave)

            ' Kit components are stored as rows whose KKIT holds this row's key. They go first so
            ' that no orphan components are left behind.
            If Not EliminaRigheCollegateKKit(DBdata, DBdataTran, RigaOrdine.Chiave) Then
                Throw New Exception("er_EliminaRigheCollegateKKit_" & RigaOrdine.Chiave)
            End If

            ' Notes are deleted one at a time. A Nothing list simply skips this step.
            If RigaOrdine.ListaNote IsNot Nothing Then
                For Each Nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                    If Not EliminaNotaRigaOrdine(DBdata, DBdataTran, Nota) Then Throw New Exception("er_EliminaNotaRigaOrdine_" & Nota.Chiave)
                Next
            End If

            ' Packaging records exist only for rows of type RigaOrdine.
            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdine Then
                Dim ListaImballi As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
                For Each ImballoOrdine As ImballoRigaOrdine In ListaImballi
                    If Not EliminaImballoRigaOrdine(DBdata, DBdataTran, ImballoOrdine.Chiave) Then Throw New Exception("er_EliminaImballoRigaOrdine")
                Next
            End If

            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdine Then

                Dim ImportoScontato As Double = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

                Dim objFunzioniRichieste As New FunzioniRichieste(Login)

                ' Links between purchase requests and this row are removed. The request itself is
                ' only read, to confirm it exists.
                Dim ListaLegami As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, RigaOrdine.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto)
                For Each LegameRichiesta As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaLegami
                    Dim RichiestaTmp As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, LegameRichiesta.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If RichiestaTmp.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    ' Cancello i collegamenti con gli ordini eventualmente presenti
                    If Not objFunzioniRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, LegameRichiesta.ChiaveRichiesta, ChiaveRiga, LegameRichiesta.ChiaveOrdine, LegameRichiesta.TipoOrdine, LegameRichiesta.Competenza) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                Next

                Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
                ' On-order stock is reduced by the row quantity. For example, a Quantita of 5
                ' passes -5 to the InOrdineAcquisto bucket for that warehouse and product.
                If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrdine.Magazzino, RigaOrdine.Prodotto, RigaOrdine.Quantita * -1, FunzioniMagazzino.TipologiaGiacenza.InOrdineAcquisto) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

                ' References of the row are removed before the row itself is deleted.
                If Not EliminaReferenzeRiga(DBdata, DBdataTran, RigaOrdine.Chiave) Then Throw New Exception("Er_EliminaReferenzeRiga_" & RigaOrdine.Chiave)

                Dim objFunzioniControlloQualita As New FunzioniControlloQualita(Login)
                Dim ListaTestateLotti As ArrayList = objFunzioniControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineAcquisto, RigaOrdine.Chiave, RigaOrdine.ChiaveOrdine)
                ' Nothing means the lookup failed, while an empty list means there are no lots.
                ' Only Nothing aborts.
                If ListaTestateLotti Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_" & RigaOrdine.Chiave)
                For Each TestataLotto As FunzioniControlloQualita.TestataLotto In ListaTestateLotti
                    If Not objFunzioniControlloQualita.EliminaTestataLotto(DBdata, DBdataTran, TestataLotto.Chiave) Then Throw New Exception("er_EliminaTestataLotto_" & TestataLotto.Chiave)
                Next
            End If


            ' Asset activities are handled for both ordinary rows and CosteGenerica rows.
            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdine _
            OrElse RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CosteGenerica Then

                Dim objFunzioniCespiti As New FunzioniCespiti(Login)

                Dim visibilitaDitta As Boolean = True

                ' Ricavo il valore del parametro di visibilità dei dati alla propria ditta
                Dim ParamCespite As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "")
                ' USADITTA stays True when the parameter is missing or empty. Any text that
                ' Boolean.Parse rejects throws, and the catch turns that into False.
                If ParamCespite.ContainsKey("USADITTA") AndAlso ParamCespite("USADITTA") <> "" Then
                    visibilitaDitta = Boolean.Parse(ParamCespite("USADITTA"))
                End If

                ' Activities are fetched by order key, not row key. Each one's ChiaveRigaOrdine
                ' therefore has to be checked against this row below.
                Dim pListaAttivitaCollegataOrdine As ArrayList = objFunzioniCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.Acquisto, RigaOrdine.ChiaveOrdine, , visibilitaDitta)
                For Each vAttivitaOrdine As FunzioniCespiti.AttivitaOrdine In pListaAttivitaCollegataOrdine

                    ' ChiaveRigaOrdine is a comma list of row keys. With ChiaveRiga 34, "12,34" is
                    ' modified, "34" alone is deleted in the ElseIf branch, and "12" is left
                    ' untouched.
                    If vAttivitaOrdine.ChiaveRigaOrdine.Split(",").Count > 1 AndAlso Array.IndexOf(vAttivitaOrdine.ChiaveRigaOrdine.Split(","c), CStr(ChiaveRiga)) <> -1 Then
                        'un attività potrebbe essere legata a più righe, in questo caso modifico l'attività.
                        vAttivitaOrdine.Quantita = 1
                        ' The amount subtracted is the discounted price times quantity, the share
                        ' the line added. For example, a discounted price of 10 and a quantity
                        ' of 3 lower ValoreInValuta by 30.
                        vAttivitaOrdine.ValoreInValuta -= CalcolaPrezzoScontatoRigaOrdine(RigaOrdine) * RigaOrdine.Quantita 'l'ho sommate prima, adesso a quelle già presenti tolgo queste
                        ' Valore is recomputed from the reduced ValoreInValuta, converting between
                        ' the company currency and the activity currency at the order date.
                        vAttivitaOrdine.Valore = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, vAttivitaOrdine.Valuta, RigaOrdine.DataOrdine, vAttivitaOrdine.ValoreInValuta, vAttivitaOrdine.Cambio)

                        ' When the activity is already in the company currency, the exchange rate
                        ' is forced to 1.
                        If vAttivitaOrdine.Valuta = Login.ValutaAzienda Then vAttivitaOrdine.Cambio = 1

                        ' The key is removed as a whole item of the list, with its comma. For
                        ' example, "12,34,56" without 34 gives "12,56", and "34,56" without 34
                        ' gives "56".
                        Dim ListaChiaviRiga As New List(Of String)(vAttivitaOrdine.ChiaveRigaOrdine.Split(","c))
                        ListaChiaviRiga.Remove(CStr(ChiaveRiga))
                        vAttivitaOrdine.ChiaveRigaOrdine = String.Join(",", ListaChiaviRiga.ToArray())

                        If Not objFunzioniCespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, _
                            vAttivitaOrdine.Chiave, vAttivitaOrdine.TipoCosto, vAttivitaOrdine.Cespite, _
                            vAttivitaOrdine.ChiavePratica, vAttivitaOrdine.ChiaveAttivitaPratica, _
                            vAttivitaOrdine.NumeroPratica, vAttivitaOrdine.DataPratica, vAttivitaOrdine.OggettoPratica, vAttivitaOrdine.TipoCostoPratica, _
                            vAttivitaOrdine.ChiaveOrdine, vAttivitaOrdine.ChiaveRigaOrdine, vAttivitaOrdine.NumeroOrdine, vAttivitaOrdine.DataOrdine, vAttivitaOrdine.Fornitore, _
                            vAttivitaOrdine.Valore, vAttivitaOrdine.Valuta, vAttivitaOrdine.Cambio, vAttivitaOrdine.ValoreInValuta, vAttivitaOrdine.UM, _
                            vAttivitaOrdine.Quantita, vAttivitaOrdine.Analizzato, vAttivitaOrdine.Manuale, visibilitaDitta _
                            ) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & vAttivitaOrdine.Chiave)
                    ElseIf vAttivitaOrdine.ChiaveRigaOrdine = CStr(ChiaveRiga) Then
                        ' An activity tied only to this row is removed entirely, and the asset
                        ' parameters are passed along.
                        If Not objFunzioniCespiti.EliminaAttivitaOrdine(DBdata, DBdataTran, vAttivitaOrdine.Chiave, visibilitaDitta, ParamCespite) Then Throw New Exception("Er_EliminaAttivitaOrdine_" & vAttivitaOrdine.Chiave)
                    End If

                    'Gestione ticket legato all'attività
                    Dim ParamOrdini As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniAcquisto", "")
                    ' Ricavo il valore del parametro di visibilità dei dati alla propria ditta
                    Dim visibilitaDittaTicket As Boolean = True
                    ' The ticket parameters are read again for each activity. Their USADITTA
                    ' follows the same empty-means-True rule as the asset parameter.
                    Dim ParamTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "")
                    If ParamTicket.ContainsKey("USADITTA") AndAlso ParamTicket("USADITTA") <> "" Then
                        visibilitaDittaTicket = Boolean.Parse(ParamTicket("USADITTA"))
                    End If

                    ' The dictionary language is the user's own unless CODLINGUAATTIVITALINK is
                    ' set to non-blank text. Appending "" keeps a Nothing value from failing the
                    ' Trim.
                    Dim pLinguaAttivitaLinkTicket As String = Login.Lingua
                    If ParamTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso CStr(ParamTicket("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                        pLinguaAttivitaLinkTicket = ParamTicket("CODLINGUAATTIVITALINK")
                    End If
                    ' The dictionary is loaded from the ticket application folder under the
                    ' installation root. It supplies the labels for the cancellation text.
                    Dim dictionaryTicket As Dictionary(Of String, String) = Utility.GetDictionary(pLinguaAttivitaLinkTicket, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                    ' This ticket block runs for every activity of the order, whether or not it
                    ' was modified or deleted above. It acts only when the activity's case file
                    ' carries a ticket key above zero.
                    Dim vPraticaTmp As FunzioniCespiti.Pratica = objFunzioniCespiti.RecuperaPratica(DBdata, DBdataTran, vAttivitaOrdine.ChiavePratica, visibilitaDitta)
                    If vPraticaTmp.ChiaveTicket > 0 Then
                        Dim objFunzioniTicket As New FunzioniTicket(Login, visibilitaDittaTicket)
                        ' A ticket key that cannot be loaded aborts the whole deletion.
                        Dim vTicketTemp As FunzioniTicket.Ticket = objFunzioniTicket.RecuperaTicket(DBdata, DBdataTran, vPraticaTmp.ChiaveTicket)
                        If vTicketTemp.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & vPraticaTmp.ChiaveTicket)
                        ' This is the ticket activity that recorded the creation of this order.
                        ' Its key is used both as a reference in the new activity and for the
                        ' cleanup that follows.
                        Dim vAttivitaCreazioneRiferimento As FunzioniTicket.AttivitaTicket = objFunzioniTicket.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, vAttivitaOrdine.ChiaveOrdine, FunzioniTicket.TipoRiferimentoAttivita.OrdineAcquisto, FunzioniTicket.TipoAttivita.OrdineAcquisto, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                        ' Verifico che il ticket relativo all'ordine non sia già stato elaborato
                        If Not ListaKTicketPerNotifiche.Contains(vTicketTemp.Chiave) Then
                            ' Imposto la descrizione
                            Dim vDescrizione As String = ""
                            ' Each label falls back to its own key when the dictionary lacks it.
                            ' The text is built as the label, a space and the order number, then
                            ' the "indata" label with no space before it, then a space and today's
                            ' date as dd/MM/yyyy.
                            If dictionaryTicket.ContainsKey("annullatoordineacquiston") Then vDescrizione &= dictionaryTicket("annullatoordineacquiston") Else vDescrizione &= "annullatoordineacquiston"
                            vDescrizione &= " " & RigaOrdine.NumeroOrdine

                            If dictionaryTicket.ContainsKey("indata") Then vDescrizione &= dictionaryTicket("indata") Else vDescrizione &= "indata"
                            vDescrizione &= " " & Date.Now.ToString("dd/MM/yyyy")
                            ' Status, progress and priority are passed unchanged as both old and
                            ' new values, so the new activity only records the cancellation. A
                            ' returned key of zero or less counts as failure.
                            If objFunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, vTicketTemp.Chiave, Login.Utente, Date.Now, vDescrizione, _
                                                                             FunzioniTicket.TipoAttivita.OrdineAcquisto, "", "", "", _
                                                                             vTicketTemp.StatoTicket, vTicketTemp.StatoTicket, _
                                                                             vTicketTemp.Avanzamento, FunzioniTicket.Esito.Senza, _
                                                                             dictionaryTicket, FunzioniTicket.TipoRiferimentoAttivita.Ordine, 0, 0, _
                                                                             vAttivitaCreazioneRiferimento.Chiave, vTicketTemp.Priorita, vTicketTemp.Priorita, FunzioniTicket.approvazioneProject.nessuna, New FunzioniTicket.Ticket) <= 0 Then _
                                Throw New Exception("er_InserisciAttivitaTicket")
                            ' Aggiungo l'ID del Ticket gestito alla lista
                            ListaKTicketPerNotifiche.Add(vTicketTemp.Chiave)
                        End If

                        ' The creation reference is cleared even when the ticket was already
                        ' notified by an earlier row, as long as a reference activity was found.
                        If vAttivitaCreazioneRiferimento.Chiave > 0 Then
                            ' Elimino il riferimento e il legame
                            If Not objFunzioniTicket.EliminaRiferimentiAttivitaTicket(DBdata, DBdataTran, vAttivitaCreazioneRiferimento.Chiave) Then _
                                Throw New Exception("er_EliminaRiferimentiAttivitaTicket")
                        End If
                    End If

                Next


            End If

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim CausaleTmp As FunzioniAnagrafiche.CausaleAcquisto = objFunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, RigaOrdine.Causale)
            ' For rows whose causale is a purchase programme, the rows linked through programme
            ' keys have both keys reset to 0. This releases them from this row.
            If CausaleTmp.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then
                'Cancello eventuali riferimenti al programma acquisti
                Dim ListaRigheProgrammaCollegate As ArrayList = RecuperaRigheOrdineAcquistoDaProgramma(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, RigaOrdine.Chiave, , FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each RigaTMP As RigaOrdineAcquisto In ListaRigheProgrammaCollegate
                    If Not AggiornaRigaOrdineAcquistoChiaviProgramma(DBdata, DBdataTran, RigaTMP.Chiave, 0, 0) Then Throw New Exception("er_AggiornaRigaOrdineAcquistoChiaviProgramma_" & RigaTMP.Chiave)
                Next
            End If

            'Cancello eventuali riferimenti al programma di produzione
            If RigaOrdine.ChiaveRigaPrgOri > 0 Then
                ' When the row came from a production programme row, that programme row's
                ' quantities are refreshed from its orders.
                If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, RigaOrdine.ChiaveRigaPrgOri) Then Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
            End If


            'Cancello la riga della tabella degli ordini
            Dim pCondWhere As New System.Collections.Specialized.StringCollection
            ' The row is deleted by primary key. A result other than exactly 1, whether 0 or more,
            ' is treated as failure.
            pCondWhere.Add("CHIAVE=" & ChiaveRiga)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_rows", pCondWhere, True) <> 1 Then Throw New Exception("er_EliminaRigaOrdineAcquisto")

            ' Recounting the header is optional, so a caller deleting many rows can refresh the
            ' header once at the end.
            If AggiornaTestataOrdine Then
                'Eseguo il riconteggio delle righe
                If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If


            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and reported only as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo che provvede ad eliminare tutte le righe collegate ad una eventuale kit
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveRiga">Chiave della riga kit</param>
    ''' <returns>Un booleano che indica se l'eliminazione è avvenuta con successo</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheCollegateKKit(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        ' The kit row itself is excluded from the condition, so only its components are deleted
        ' here. The kit row is removed by its own caller.
        Try
            Dim pCondWhere As New System.Collections.Specialized.StringCollection
            pCondWhere.Add("KKIT=" & ChiaveRiga)
            pCondWhere.Add("CHIAVE<>" & ChiaveRiga)
            ' Any count of zero or more is accepted, so a row with no components succeeds. Only -1
            ' is treated as failure.
            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_ordacq_rows", pCondWhere, True) > -1 Then Throw New Exception("er_Utility.DeleteRecord KKIT = " & ChiaveRiga)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Metodo che provvede a saldare in quantità e soldi un ordine con tutte le sue righe.
    ''' </summary>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Boolean
        ' This overload owns its connection, which is opened from the company database string.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' One transaction covers all rows of the order, so a failure on any row undoes the
            ' whole settlement.
            DBDataTran = DBData.BeginTransaction

            ' The transactional overload below does the work. False becomes an exception so that
            ' the rollback in the catch runs.
            If Not SaldaOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine) Then Throw New Exception("er_SaldaOrdineAcquisto")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only if BeginTransaction was reached. A failure while opening
            ' leaves DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' On the success path the connection is already closed. This only closes it after a
            ' failure.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Metodo che provvede a saldare in quantità e soldi un ordine con tutte le sue righe.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' All rows of the order are loaded within the caller's transaction.
            Dim ListaRigheOrdine As ArrayList = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            For Each RigaOrdine As RigaOrdineAcquisto In ListaRigheOrdine
                ' Rows whose delivery progress is already Completata are skipped. Each other row
                ' is settled through the overload that takes the row object, with header refresh
                ' set to True.
                If RigaOrdine.AvanzamentoBollettazione <> AvanzamentoOrdineAcquisto.Completata Then
                    If Not SaldaRigaOrdineAcquisto(DBdata, DBdataTran, RigaOrdine, True) Then Throw New Exception("er_SaldaOrdineAcquisto_" & RigaOrdine.Chiave)
                End If
            Next

            ' The header's delivery progress is recalculated once, after all rows have been
            ' settled.
            If Not AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo che consente di saldare in quantità e soldi una riga ordine di acquisto.
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="AggiornaAvanzamentoBollettazioneTesta"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaRigaOrdineAcquisto(ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        ' This is the same connection and transaction handling as the order-level wrapper, applied
        ' to a single row.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' False from the transactional overload becomes an exception, which triggers the
            ' rollback.
            If Not SaldaRigaOrdineAcquisto(DBData, DBDataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_SaldaRigaOrdineAcquisto")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' As above, the rollback is skipped when the transaction was never started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Metodo che consente di saldare in quantità e soldi una riga ordine di acquisto.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <param name="AggiornaAvanzamentoBollettazioneTesta"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaRigaOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        Try
            ' The row is loaded by key inside the transaction. A key of zero or less means it was
            ' not found.
            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RigaOrigine_" & ChiaveRiga)

            ' The actual settlement is done by the overload that takes the loaded row object and
            ' passes on the header-refresh flag.
            If Not SaldaRigaOrdineAcquisto(DBdata, DBdataTran, RigaOrdine, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_SaldaRigaOrdineAcquisto_" & RigaOrdine.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#End Region

End Class
