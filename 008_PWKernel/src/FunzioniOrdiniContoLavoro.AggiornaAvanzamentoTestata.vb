' Removes an order header from dt_ordter_head together with its rows, header notes, attachments
' and linked archive documents, and recomputes the header's stored totals, delivery dates,
' references and progress states from its rows. Each transactional overload here takes an open
' connection and transaction by reference, neither commits nor rolls back, and reports failure by
' logging the exception and returning False, so the caller decides the outcome. Each overload
' taking only the order key opens its own connection from Login.DBAziendaString, starts a
' transaction, delegates to its transactional twin and commits only on True. The header update can
' in turn run the Bollettazione, Fatturazione and Trasporto progress updates and the per-job cost
' totals, all inside the same transaction.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Eliminazione"
    ''' <summary>
    ''' Runs entirely inside the caller's transactions, so on a failure partway the deletions
    ''' already made stay pending until the caller rolls back; DBArchivio and its transaction are
    ''' passed on only to attachment and archive file deletion.
    ''' </summary>
    Public Function EliminaOrdineContoLavoro(ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByRef DBArchivio As OdbcConnection,
                                             ByRef DBArchivioTran As OdbcTransaction,
                                             ByVal ChiaveOrdine As Integer) As Boolean
        Try
            'Recupero la testata
            Dim OrdineDaEliminare As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            ' A returned header whose Chiave is zero or less is treated as not found and aborts
            ' the deletion before anything is touched.
            OrdineDaEliminare = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)


            'Testino che non lo recuperi
            If OrdineDaEliminare.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdine)

            'Testo che non ci sia alcun avanzamento in modo che non ci siano dei documenti che hanno già riferimento a questo ordine
            If OrdineDaEliminare.AvanzamentoBollettazione <> AvanzamentoOrdineContoLavoro.Nessuno OrElse
               OrdineDaEliminare.AvanzamentoFatturazione <> AvanzamentoOrdineContoLavoro.Nessuno Then Throw New Exception("er_EliminaOrdineContoLavoro_AVANZAMENTO_" & OrdineDaEliminare.Chiave)

            'Recupero tutte le RIGHE dell'ordine
            Dim ListaRighe As ArrayList
            ' Rows are fetched with an empty filter and both Boolean flags False, then deleted one
            ' at a time through EliminaRigaOrdineContoLavoro, with the same ListaRigheCancellate
            ' passed to every call.
            ListaRighe = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")


            'Le cancello tutte
            Dim ListaRigheCancellate As New ArrayList
            For Each RigaDaEliminare As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In ListaRighe
                ' The first row that fails stops the loop; earlier rows remain deleted within the
                ' open transaction.
                If Not EliminaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDaEliminare.Chiave, False, ListaRigheCancellate) Then Throw New Exception("er_EliminaRigaOrdineContoLavoro")
            Next


            'Recupero tutte le NOTE da cancellare
            Dim ListaNote As ArrayList = RecuperaNoteTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)


            'Le cancello tutte
            If Not ListaNote Is Nothing Then
                ' Notes are fetched with NoteDaRecuperare.Tutte so every header note is removed,
                ' and a Nothing list is simply treated as no notes.
                For Each NotaDaEliminare As FunzioniCommenti.Nota In ListaNote
                    If Not EliminaNotaTestataOrdineContoLavoro(DBdata, DBdataTran, NotaDaEliminare.Chiave, False) Then Throw New Exception("er_EliminaNotaTestataOrdineContoLavoro_" & NotaDaEliminare.Chiave)
                Next
            End If

            'Cancello  la riga degli allegati
            Dim ListaAllegati As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveOrdine, Nothing)
            ' Attachment deletion receives both the company and archive connections with their
            ' transactions, so whatever it changes in either database stays under the caller's
            ' commit or rollback.
            For Each AllAllegato As FunzioniOrdiniContoLavoro.AllegatoOrdine In ListaAllegati
                If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllAllegato.Chiave) Then Throw New Exception("er_EliminaAllegato")
            Next
            'Documentale
            Dim objDoc As New FunzioniDocumentale(Login)
            ' Archive documents are looked up by the order key with the document type
            ' ORDINECONTOLAVORO, the same type whose versions the header update marks obsolete.
            Dim Properties As ArrayList = objDoc.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveOrdine, "ORDINECONTOLAVORO")
            For Each objProp As FunzioniDocumentale.DocumentProperty In Properties
                ' Only an entry with a positive Codice and Versione equal to -1 has its file
                ' deleted; every other entry, including one with Codice zero or below, is just
                ' unlinked from the order key.
                If objProp.Codice > 0 AndAlso objProp.Versione = -1 Then
                    If Not objDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, objProp.Codice) Then Throw New Exception("er_EliminaFile") 'cancello fisicatemente il file archiviato
                Else
                    If Not objDoc.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, objProp.Codice) Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc") 'slego dalla chiave doc l'immagine ma lascio documento e stato
                End If
            Next

            ' The header is deleted last, after everything that refers to its key; DeleteRecord
            ' must report exactly one removed row, so a header that is already gone makes the
            ' whole deletion fail.
            Dim mWCWhere As New Collections.Specialized.StringCollection
            mWCWhere.Add("CHIAVE=" & ChiaveOrdine)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_head", mWCWhere, True) <> 1 Then Throw New Exception("er_EliminaOrdineContoLavoro")

            Return True
        Catch ex As Exception
            ' Every error is logged against the current user and turned into a False result, so no
            ' exception reaches the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Aggiornamento testata"
    ''' <summary>
    ''' Standalone entry point: a False result from the transactional overload is turned into an
    ''' exception, so the same Catch path rolls back all partial changes.
    ''' </summary>
    Public Function AggiornaTestataOrdineContoLavoro(ByVal ChiaveOrdine As Integer,
                                                     ByVal AggiornaAvanzamentoBollettazione As Boolean,
                                                     ByVal AggiornaAvanzamentoFatturazione As Boolean,
                                                     ByVal AggiornaAvanzamentoTrasporto As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction starts before any work so that the header, cost and progress changes
            ' commit or roll back together.
            DBDataTran = DBData.BeginTransaction


            If Not AggiornaTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine, AggiornaAvanzamentoBollettazione, AggiornaAvanzamentoFatturazione, AggiornaAvanzamentoTrasporto) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")


            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths too, including when Open itself succeeded
            ' but a later step threw.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the header from all its rows and writes it back in one UPDATE, then refreshes
    ''' ordered costs per job code and, when requested, the three progress states, every step
    ''' sharing the caller's transaction.
    ''' </summary>
    Public Function AggiornaTestataOrdineContoLavoro(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ByVal ChiaveOrdine As Integer,
                                                     ByVal AggiornaAvanzamentoBollettazione As Boolean,
                                                     ByVal AggiornaAvanzamentoFatturazione As Boolean,
                                                     ByVal AggiornaAvanzamentoTrasporto As Boolean) As Boolean
        Try
            'Impostazioni
            Dim mParameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneLorvolin", "CICLOPASSIVO", True)


            'Recupero la testata
            Dim mTestata As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
            ' mTestata keeps the values read before the UPDATE below; its Stampato and
            ' TotaleOrdine are compared later against the newly written state.
            If mTestata.Chiave <= 0 Then Throw New Exception("er_objOrdTerOri_" & ChiaveOrdine)


            ' TotaleOrdine sums the row amounts that count, TotaleOrdineAMagazzino keeps the part
            ' with a blank CodiceCommessa, and TotaleCostiPerCommessaOrdinato groups the rest by
            ' job code.
            Dim TotaleOrdineAMagazzino As Double = 0
            Dim TotaleOrdine As Double = 0
            ' Delivery dates are integers and the header takes the largest value found among the
            ' rows; with no eligible rows both stay 0.
            Dim DataDiConsegnaRichiesta As Integer = 0
            Dim DataDiConsegnaConfermata As Integer = 0
            ' riferimenti is built as comma-terminated codes, for example "C1,C2,", and loses its
            ' final comma after the loop.
            Dim riferimenti As String = ""
            Dim TotaleCostiPerCommessaOrdinato As New Generic.Dictionary(Of String, Decimal)
            Dim lista As ArrayList = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each ObjRiga As RigaOrdineContoLavoro In lista
                'Calcolo il prezzo unitario scontato che è diverso tra le varie righe 
                If ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdineContoLavoro OrElse ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDocFatturaDiAcquisto Then
                    ' For ordinary rows the amount is quantity times the discounted unit price,
                    ' for example 4 x 12.5 = 50.
                    Dim PrezzoTotaleRigaOrdine As Double = Convert.ToDouble(ObjRiga.Quantita) * CalcolaPrezzoScontatoRigaOrdine(ObjRiga)
                    If ObjRiga.DataConsegnaRichiesta > DataDiConsegnaRichiesta Then DataDiConsegnaRichiesta = ObjRiga.DataConsegnaRichiesta
                    If ObjRiga.DataConsegnaConfermata > DataDiConsegnaConfermata Then DataDiConsegnaConfermata = ObjRiga.DataConsegnaConfermata
                    'Metto il codice commessa nei riferimenti
                    If (ObjRiga.CodiceCommessa & "").Trim <> "" AndAlso ("," & riferimenti).IndexOf("," & ObjRiga.CodiceCommessa & ",") = -1 Then
                        ' The lookup prepends a comma so that every stored code is bounded by
                        ' commas on both sides: with "C1,C2," checking C2 searches ",C2," in
                        ' ",C1,C2," and finds it, while C alone is not matched inside C1.
                        riferimenti &= ObjRiga.CodiceCommessa & ","
                    End If
                    'Aggiorno il totale
                    If ObjRiga.ConfermaPrz <> TelnoVan.TelnoVan.StatoConfermaPrezzo.PrezzoConfermato Then
                        ' Reached only for rows not at PrezzoConfermato; confirmed ordinary rows
                        ' still supply dates and references above, but add nothing to any total.
                        TotaleOrdine += PrezzoTotaleRigaOrdine
                        If (ObjRiga.CodiceCommessa & "").Trim <> "" Then
                            ' A non-blank CodiceCommessa is used whole as the key, so rows sharing
                            ' a code are summed together.
                            If TotaleCostiPerCommessaOrdinato.ContainsKey(ObjRiga.CodiceCommessa) Then
                                TotaleCostiPerCommessaOrdinato(ObjRiga.CodiceCommessa) = TotaleCostiPerCommessaOrdinato(ObjRiga.CodiceCommessa) + PrezzoTotaleRigaOrdine
                            Else
                                TotaleCostiPerCommessaOrdinato.Add(ObjRiga.CodiceCommessa, PrezzoTotaleRigaOrdine)
                            End If
                        Else
                            TotaleOrdineAMagazzino += PrezzoTotaleRigaOrdine
                        End If
                    End If
                ElseIf ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdineContoLavoroSommarioIVATrasporto OrElse ObjRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdineContoLavoroSommarioIVAVario Then
                    ' Transport and various-charge summary rows use the discounted price alone,
                    ' with no quantity factor.
                    Dim PrezzoTotaleRigaOrdine As Double = CalcolaPrezzoScontatoRigaOrdine(ObjRiga)
                    'Aggiorno il totale
                    If ObjRiga.ConfermaPrz <> TelnoVan.TelnoVan.StatoConfermaPrezzo.PrezzoConfermato Then
                        TotaleOrdine += PrezzoTotaleRigaOrdine
                    End If
                    'Devo suddividere il totale su tutte le commesse/centri di costo
                    If (ObjRiga.CodiceCommessa & "").Trim <> "" Then
                        ' Unlike ordinary rows, summary rows feed the job split and the warehouse
                        ' total whatever their price confirmation; only TotaleOrdine skips
                        ' confirmed ones.
                        For Each codCentroCosto As String In (ObjRiga.CodiceCommessa & "").Split(",")
                            If (codCentroCosto & "").Trim <> "" Then
                                'Metto il codice commessa nei riferimenti
                                If ("," & riferimenti).IndexOf("," & codCentroCosto & ",") = -1 Then
                                    riferimenti &= codCentroCosto & ","
                                End If
                                'smisto il totale
                                Dim importoAcentroCosto As Double = (PrezzoTotaleRigaOrdine / (ObjRiga.CodiceCommessa & "").Split(",").Count(Function(c) (c & "").Trim <> ""))
                                If TotaleCostiPerCommessaOrdinato.ContainsKey(codCentroCosto) Then
                                    TotaleCostiPerCommessaOrdinato(codCentroCosto) = TotaleCostiPerCommessaOrdinato(codCentroCosto) + importoAcentroCosto
                                Else
                                    TotaleCostiPerCommessaOrdinato.Add(codCentroCosto, importoAcentroCosto)
                                End If
                            End If
                        Next
                    Else
                        TotaleOrdineAMagazzino += PrezzoTotaleRigaOrdine
                    End If
                End If

            Next
            ' Drops the single trailing comma, so "C1,C2," is stored as "C1,C2"; an empty string
            ' is left unchanged.
            If (riferimenti & "").Trim.EndsWith(",") Then riferimenti = riferimenti.Remove(riferimenti.Length - 1, 1)

            ' Amounts are rounded to 6 decimals and any decimal comma the current culture produces
            ' becomes a dot for the SQL literal; user and program go through positional ODBC ?
            ' parameters, so the AddWithValue calls must stay in placeholder order.
            Dim sqlQuery As String = "UPDATE dt_ordter_head"
            sqlQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sqlQuery &= " PWUTENTE=?,"
            sqlQuery &= " PWPROGRAMMA=?,"
            sqlQuery &= " DATACONSEGNARICHIESTA=" & DataDiConsegnaRichiesta & ","
            sqlQuery &= " DATACONSEGNACONFERMATA=" & DataDiConsegnaConfermata & ","
            sqlQuery &= " TOTALEORDINE=" & Math.Round(TotaleOrdine, 6).ToString.Replace(",", ".") & ","
            sqlQuery &= " TOTALEAMAGAZZINO=" & Math.Round(TotaleOrdineAMagazzino, 6).ToString.Replace(",", ".") & ","
            sqlQuery &= " RIFERIMENTI='" & Utility.ValidateString(riferimenti, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' Every recalculation resets STAMPATO to 0, which is why the earlier printed state has
            ' to come from mTestata rather than from the table.
            sqlQuery &= " STAMPATO=" & 0 'Aggiornamento regole 28/02/2011
            sqlQuery &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim cmdSql As New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            cmdSql.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdSql.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one header row must change; zero means the key no longer exists and the
            ' update fails.
            If cmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")

            'Se l'ordine era già stampato rendo obsolete tutte le versioni del documento
            If CBool(mTestata.Stampato) Then
                ' Only a header printed before this update has all its archived ORDINECONTOLAVORO
                ' versions marked obsolete.
                Dim objDoc As New FunzioniDocumentale(Login)
                If Not objDoc.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "ORDINECONTOLAVORO", ChiaveOrdine) Then Throw New Exception("er_SettaObsoletoTutteVersioni_ORDTER_" & ChiaveOrdine)
            End If
            'Aggiorno il totale costi per commessa e tipo costo
            If TotaleCostiPerCommessaOrdinato.Count > 0 Then
                Dim objCommessa As New FunzioniCommessa(Login)
                ' Entries are iterated As Object and read through late-bound Key and Value, one
                ' AggiornaTotaleCostiPerCommessa call per job code with the Ordinato cost type.
                For Each obj As Object In TotaleCostiPerCommessaOrdinato
                    If Not objCommessa.AggiornaTotaleCostiPerCommessa(DBdata,
                                                                      DBdataTran,
                                                                      ChiaveOrdine,
                                                                      FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineContoLavoro,
                                                                      obj.Key,
                                                                      FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Ordinato,
                                                                      obj.Value) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If
            ' The progress updates follow the totals in the order Bollettazione, Fatturazione,
            ' Trasporto; each runs only when its flag is set, and a failure skips the remaining
            ' ones.
            If AggiornaAvanzamentoBollettazione Then
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro")
            End If
            If AggiornaAvanzamentoFatturazione Then
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")
            End If
            If AggiornaAvanzamentoTrasporto Then
                If Not AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoTrasportoTestataOrdineContoLavoro")
            End If


            'AGGIORNAMENTO DEL 14/06/2017 (REGOLE DEL 09/06/2017)
            'SE ATTIVO IL PARAMATRO USAAPPROVAZIONE DOC E IL SINGOLO ORDINE HA FATTO RIFERIMENTO A UNA STIMA, RISPETTO ALLA SITUAZIONE ORIGINARIA (CONFERMATA), LO STATO DI APPROVAZIONE DEVIENE ATTESA.
            If If(mParameters.ContainsKey("USAAPPROVAZIONEDOC") AndAlso (mParameters("USAAPPROVAZIONEDOC") & "").Trim <> "", Boolean.Parse(mParameters("USAAPPROVAZIONEDOC")), False) Then
                ' mTestata was read before the UPDATE, so this compares the new total with the
                ' stored one, rounded to 6 decimals as it is saved. Any difference sets approval
                ' back to waiting.
                If Math.Round(TotaleOrdine, 6) <> mTestata.TotaleOrdine Then
                    ' Reached only when USAAPPROVAZIONEDOC is present, non-blank and parses as
                    ' True; a missing or blank value counts as False, while text that
                    ' Boolean.Parse rejects throws and fails the whole update.
                    If Not ModificaStatoApprovazioneOrdine(DBdata, DBdataTran, ChiaveOrdine, TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprovazioneInAttesa) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione Avanzamenti Ordine"

#Region "Avanzamento Bollettzione"
    ''' <summary>
    ''' Standalone wrapper with the same pattern as the header one: its own connection and
    ''' transaction, committing only when the transactional overload returns True.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction


            If Not AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro")


            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds AVANZAMENTOBOLLETTAZIONE, TOTALEBOLLETTATO and DATACONSEGNAREALE from the rows
    ''' selected by the filter "1,5", then posts each job code's summed ValoreBollettato as a
    ''' Bollettato cost.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            'Recupero i valori complessivi di tutte le RIGHE
            Dim TotaleBollettato As Double = 0
            ' Takes the largest DataArrivoEffettivo among the rows for DATACONSEGNAREALE; it stays
            ' 0 when no rows are returned.
            Dim DataArrivoEffettivo As Integer = 0
            Dim NumeroRigheCompletate As Integer = 0
            Dim NumeroRigheParziali As Integer = 0
            Dim NumeroRigheNonIniziate As Integer = 0
            'Aggiunta del 14/11/2012
            'Devo smistare il totale dello stornato su ogni singolo centro di costo indicato
            Dim RipartizioneSuCentroDiCosto As New Hashtable
            'AGGIUNTA 13/08/2015
            Dim filtro As String = 1 & "," & 5
            'FINE AGGIUNTA
            Dim lista As ArrayList = RecuperaRigheOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, filtro)
            For Each riga As RigaOrdineContoLavoro In lista
                'Cerchiamo la data di arrivo presso il magazzino dalla riga dell'ordine
                If riga.DataArrivoEffettivo > DataArrivoEffettivo Then DataArrivoEffettivo = riga.DataArrivoEffettivo
                ' ValoreBollettato is summed from every returned row, whatever its progress state.
                TotaleBollettato += riga.ValoreBollettato
                'verifico tutte le righe e costruisco i contatori per vedere dopo come impostare lo stato di 
                'aggiornamento della testata
                Select Case riga.AvanzamentoBollettazione
                    ' A row whose progress is none of Completata, Parziale or NonIniziata still
                    ' adds to the totals but is not counted toward the header state.
                    Case AvanzamentoOrdineContoLavoro.Completata
                        NumeroRigheCompletate += 1
                    Case AvanzamentoOrdineContoLavoro.Parziale
                        NumeroRigheParziali += 1
                    Case AvanzamentoOrdineContoLavoro.NonIniziata
                        NumeroRigheNonIniziate += 1
                End Select
                'Avanzamento eseguito da un indirizzo gestionale: Aggiorno lo stornato su commessa
                If (riga.CodiceCommessa & "").Trim <> "" Then
                    ' Here the whole CodiceCommessa string is the key, not split on commas as in
                    ' the header update; the Hashtable holds Object values, so += is a late-bound
                    ' addition.
                    If RipartizioneSuCentroDiCosto.ContainsKey(riga.CodiceCommessa) Then
                        RipartizioneSuCentroDiCosto(riga.CodiceCommessa) += riga.ValoreBollettato
                    Else
                        RipartizioneSuCentroDiCosto.Add(riga.CodiceCommessa, riga.ValoreBollettato)
                    End If
                End If
            Next
            'controllo sui contatori per impostare lo stato
            Dim StatoAvanzamentoTestata As AvanzamentoOrdineContoLavoro = AvanzamentoOrdineContoLavoro.Completata
            ' Examples: 3 completed rows only give Completata; only not-started rows, or no
            ' counted rows at all, give NonIniziata; 2 completed plus 1 not started, or any
            ' partial row, give Parziale.
            If NumeroRigheCompletate > 0 AndAlso NumeroRigheParziali = 0 AndAlso NumeroRigheNonIniziate = 0 Then
                StatoAvanzamentoTestata = AvanzamentoOrdineContoLavoro.Completata
            ElseIf NumeroRigheCompletate = 0 AndAlso NumeroRigheParziali = 0 AndAlso NumeroRigheNonIniziate > 0 Then
                StatoAvanzamentoTestata = AvanzamentoOrdineContoLavoro.NonIniziata
            ElseIf NumeroRigheCompletate = 0 AndAlso NumeroRigheParziali = 0 AndAlso NumeroRigheNonIniziate = 0 Then
                StatoAvanzamentoTestata = AvanzamentoOrdineContoLavoro.NonIniziata
            Else
                StatoAvanzamentoTestata = AvanzamentoOrdineContoLavoro.Parziale
            End If

            Dim sqlQuery As String = "UPDATE dt_ordter_head"
            sqlQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sqlQuery &= " PWUTENTE=?,"
            sqlQuery &= " PWPROGRAMMA=?,"
            ' Each branch above yields one of these three states, so AVANZAMENTOBOLLETTAZIONE is
            ' always set, to C, P or N.
            Select Case StatoAvanzamentoTestata
                Case AvanzamentoOrdineContoLavoro.Completata
                    sqlQuery &= " AVANZAMENTOBOLLETTAZIONE='C',"
                Case AvanzamentoOrdineContoLavoro.Parziale
                    sqlQuery &= " AVANZAMENTOBOLLETTAZIONE='P',"
                Case AvanzamentoOrdineContoLavoro.NonIniziata
                    sqlQuery &= " AVANZAMENTOBOLLETTAZIONE='N',"
            End Select
            sqlQuery &= " TOTALEBOLLETTATO=" & Math.Round(TotaleBollettato, 6).ToString.Replace(",", ".") & ","
            sqlQuery &= " DATACONSEGNAREALE=" & DataArrivoEffettivo
            sqlQuery &= " WHERE CHIAVE=" & ChiaveOrdine
            Dim cmdSql As New OdbcCommand(sqlQuery, DBData, DBDataTran)
            cmdSql.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdSql.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one header must be updated, otherwise the method fails before any job cost
            ' is posted.
            If cmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro")

            'Aggiornamento stornato per centro di costo
            If RipartizioneSuCentroDiCosto.Count > 0 Then
                Dim objCommessa As New FunzioniCommessa(Login)
                ' Posts each job code's total with the Bollettato cost type, using the same
                ' late-bound Key and Value access as the ordered costs.
                For Each obj As Object In RipartizioneSuCentroDiCosto
                    If Not objCommessa.AggiornaTotaleCostiPerCommessa(DBData,
                                                                      DBDataTran,
                                                                      ChiaveOrdine,
                                                                      FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineContoLavoro,
                                                                      obj.Key,
                                                                      FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Bollettato,
                                                                      obj.Value) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Avanzamento Fatturazione"
    ''' <summary>
    ''' Standalone wrapper for the Fatturazione progress update, with the same connection, commit,
    ''' rollback and logging handling as the other wrappers.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction


            If Not AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")


            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
#End Region

#End Region

End Class
