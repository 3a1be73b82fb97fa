' Keeps the header of a purchase order consistent with its rows, and deletes an order together
' with everything attached to it. EliminaOrdineAcquisto refuses orders whose delivery or invoicing
' progress has started, then clears rows, notes, attachments, linked documents, interface links
' and accrual records before deleting the header. AggiornaTestataOrdineAcquisto recomputes dates,
' totals and commessa references from the rows, and can chain the delivery and invoicing progress
' updates. Each public operation has two overloads: one joins the caller's connection and
' transaction, and one opens its own, delegates, then commits or rolls back. All failures are
' logged and reported as False rather than thrown.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan


Partial Public Class FunzioniOrdiniAcquisto


    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back itself, so the caller
    ''' must roll back when False comes back. Dependents are removed in a fixed order (rows, notes,
    ''' attachments, documents, interface link, accrual records) and the header row goes last. Each
    ''' step throws on failure, so the first error stops the sequence.
    ''' </summary>
    Public Function EliminaOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim ordAcqHead As TestataOrdineAcquisto
            Dim ordAcqBody As ArrayList
            Dim righeOrdineAcquisto As RigaOrdineAcquisto
            Dim erroneRowsBW As ArrayList

            Dim NoteAcq As ArrayList
            Dim Nota As FunzioniCommenti.Nota

            Dim elencoAllegatiAcquisto As ArrayList
            Dim AllegatoAcquisto As AllegatoOrdine
            Dim funzDoc As FunzioniDocumentale
            Dim DocAcq As ArrayList
            Dim document As FunzioniDocumentale.DocumentProperty


            ordAcqHead = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less is treated as "order not found". The order key is added
            ' to the error text so the log shows which order failed.
            If ordAcqHead.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)

            'CONTROLLO AVANZAMENTO ORDINE
            If ordAcqHead.AvanzamentoBollettazione <> 0 _
                OrElse ordAcqHead.AvanzamentoFatturazione <> 0 Then
                ' Only an order with both progress fields equal to 0 can be deleted. Any started
                ' delivery or invoicing progress aborts the delete before anything has been
                ' removed.
                Throw New Exception("er_EliminaOrdineAcquisto_AVANZAMENTO_INIZIATO_" & ordAcqHead.Chiave)
            End If


            ordAcqBody = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            erroneRowsBW = New ArrayList

            For Each riga As Object In ordAcqBody
                righeOrdineAcquisto = CType(riga, RigaOrdineAcquisto)
                ' Only rows with no kit (KKit = 0) and kit rows whose KKit equals their own key
                ' are passed to EliminaRigaOrdineAcquisto. Rows whose KKit points at another row
                ' are skipped by this loop.
                If righeOrdineAcquisto.KKit = 0 OrElse righeOrdineAcquisto.KKit = righeOrdineAcquisto.Chiave Then 'AVOID CASCADE 
                    ' Deletion is called with False and the shared erroneRowsBW list. Any row that
                    ' reports failure aborts the whole order delete.
                    If Me.EliminaRigaOrdineAcquisto(DBdata, DBdataTran, righeOrdineAcquisto.Chiave, False, erroneRowsBW) = False Then Throw New Exception("er_AnnullaRigaOrdineAcquisto_" & righeOrdineAcquisto.Chiave)
                End If
            Next

            'RECUPERO LE NOTE
            NoteAcq = RecuperaNoteTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            'CANCELLO LE NOTE DELLA TESTATA
            If NoteAcq IsNot Nothing Then
                For Each riga As Object In NoteAcq
                    Nota = CType(riga, FunzioniCommenti.Nota)
                    ' A Nothing result from the note lookup is tolerated, but each note that is
                    ' found must delete successfully.
                    If Not (EliminaNotaTestataOrdineAcquisto(DBdata, DBdataTran, Nota.Chiave, False)) Then Throw New Exception("er_EliminaNotaTestataOrdineAcquisto_" & Nota.Chiave)
                Next
            End If


            ' Attachments are deleted with both the company and the archive connections, because
            ' EliminaAllegato takes both transaction pairs.
            elencoAllegatiAcquisto = Me.RecuperaAllegati(DBdata, DBdataTran, ChiaveOrdine, Nothing)
            For Each allegato As Object In elencoAllegatiAcquisto
                AllegatoAcquisto = CType(allegato, AllegatoOrdine)
                If Me.EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoAcquisto.Chiave) = False Then Throw New Exception("er_EliminaAllegato_" & AllegatoAcquisto.Chiave)
            Next

            funzDoc = New FunzioniDocumentale(Login)
            ' Documents are looked up by the order key under the "ORDINEACQUISTO" type tag, the
            ' same tag used later when versions are marked obsolete.
            DocAcq = funzDoc.RecuperaListaDocumentoDaChiaveDoc(DBdata, DBdataTran, ChiaveOrdine, "ORDINEACQUISTO")
            For Each doc As Object In DocAcq
                document = CType(doc, FunzioniDocumentale.DocumentProperty)
                ' Only entries with a positive Codice and Versione = -1 are deleted through
                ' EliminaFile. Every other entry is only unlinked from the order key through
                ' SlegaDocumentoDaChiaveDoc.
                If document.Codice > 0 AndAlso document.Versione = -1 Then 'FA PRENDERE LA VERSIONE ATTIVA
                    If funzDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, document.Codice) = False Then Throw New Exception("er_EliminaFile_" & document.Codice)
                Else
                    If funzDoc.SlegaDocumentoDaChiaveDoc(DBdata, DBdataTran, document.Codice) = False Then Throw New Exception("er_SlegaDocumentoDaChiaveDoc_" & document.Codice)
                End If
            Next


            'SLEGO L'ORDINE DALLA TABELLA DI INTERFACCIA dt_ddtven_head_pa
            If Me.Utility.DoesTableExists(DBdata, DBdataTran, "dt_ddtven_head_pa", True) Then
                Dim existsColumn As Boolean = False
                ' The probe SELECT works as a column-existence check. If the table lacks
                ' CHIAVEORDACQ, the query throws while existsColumn is still False, and the error
                ' is swallowed so the delete continues.
                Try
                    Dim sqlStr As String
                    sqlStr = "SELECT CHIAVEORDACQ FROM dt_ddtven_head_pa WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
                    Dim comm As New OdbcCommand(sqlStr, DBdata, DBdataTran)
                    comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    ' The scalar result is ignored; only whether the query runs matters.
                    comm.ExecuteScalar()
                
                    existsColumn = True

                    Dim SqlWhere As New Collections.Specialized.StringCollection
                    SqlWhere.Add("CHIAVEORDACQ" & "=" & ChiaveOrdine)
                    ' SetFlag is given the value 0, the column CHIAVEORDACQ and a WHERE clause on
                    ' this order key. A negative count counts as failure, while zero matched rows
                    ' is accepted.
                    Dim updatedRows As Integer = Me.Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head_pa", 0, "CHIAVEORDACQ", SqlWhere)
                    If updatedRows < 0 Then Throw New Exception("er_SlegaOrdAcqDDTVen_" & ChiaveOrdine)
                Catch ex As Exception
                    ' Once the probe has succeeded, any later failure in the unlinking step is
                    ' real and is rethrown to abort the delete.
                    If existsColumn Then Throw ex
                End Try
            End If

            If Me.EliminaRateoRiscontroDaKOrdAcq(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception("er_EliminaRateoRiscontroDaKOrdAcq_" & ChiaveOrdine)


            'ELIMINA TESTATA ORDINE ACQUISTO
            Dim elencoCriteriWhere As New Collections.Specialized.StringCollection
            elencoCriteriWhere.Add("CHIAVE" & "=" & ChiaveOrdine)
            ' The header delete must affect exactly one row. Zero or several rows count as
            ' failure.
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_head", elencoCriteriWhere, True) <> 1 Then Throw New Exception("er_EliminaOrdineAcquisto_" & ChiaveOrdine)


            Return True
        Catch ex As Exception
            ' Failures are logged with the current user and turned into False. No rollback happens
            ' here because the transaction belongs to the caller.
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region " Aggiornamento record Testata OrdineAcquisto "
    ''' <summary>
    ''' Standalone overload: opens a connection from Login.DBAziendaString, starts a transaction and
    ''' delegates to the transactional overload. It commits only on True; otherwise it rolls back,
    ''' logs and returns False. The Finally block closes the connection on every path.
    ''' </summary>
    Public Function AggiornaTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal AggiornaAvanzamentoBollettazione As Boolean, ByVal AggiornaAvanzamentoFatturazione As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.AggiornaTestataOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine, AggiornaAvanzamentoBollettazione, AggiornaAvanzamentoFatturazione) = False Then Throw New Exception("er_AggiornaTestataOrdineAcquisto_" & ChiaveOrdine)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran stays Nothing when Open or BeginTransaction fails, so there is nothing to
            ' roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna date di consegna (richiesta e confermata), totali e riferimenti commessa della testata a partire dalle righe dell'ordine
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine</param>
    Public Function AggiornaTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal AggiornaAvanzamentoBollettazione As Boolean, ByVal AggiornaAvanzamentoFatturazione As Boolean) As Boolean
        Try
            Dim OrdAcqHead As TestataOrdineAcquisto
            Dim TotaleNettoOrdine As Double
            Dim TotaleNettoMagazzino As Double
            Dim DataRichiesta As Integer
            Dim DataConfermata As Integer
            Dim CodiciCommesse As String
            Dim StringaCostiPerCommessa As Dictionary(Of String, Decimal)

            Dim StringaSql As String
            Dim Comando As OdbcCommand
            Dim Ris As Integer
            Dim doc As FunzioniDocumentale


            Dim annullaRigaOrdine As ArrayList
            Dim rigaOrdine As RigaOrdineAcquisto


            Dim param As Dictionary(Of String, String)
            ' Parameters are read up front. Only USAAPPROVAZIONEDOC is used, in the approval check
            ' at the end.
            param = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)

            ' The header is read before the UPDATE, so OrdAcqHead keeps the old Stampato flag and
            ' the old TotaleOrdine. The obsolete-document check and the approval check compare
            ' against these old values.
            OrdAcqHead = Me.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            If OrdAcqHead.Chiave <= 0 Then Throw New Exception("er_objOrdAcqOri_" & ChiaveOrdine)

            'INIZIALIZZA
            TotaleNettoOrdine = 0
            TotaleNettoMagazzino = 0
            DataRichiesta = 0
            DataConfermata = 0
            CodiciCommesse = ""
            StringaCostiPerCommessa = New Dictionary(Of String, Decimal)

            'RECUPERO LE RIGHE DELL'ORDINE
            annullaRigaOrdine = Me.RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")


            For Each elemento As Object In annullaRigaOrdine
                rigaOrdine = CType(elemento, RigaOrdineAcquisto)
                ' Goods and kit rows contribute quantity times the discounted unit price. For
                ' example, Quantita 3 and a discounted price of 12.5 give 37.5.
                If rigaOrdine.TipoRiga = TipoRigaCicloAttivo.Riga OrElse rigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaKit Then
                    Dim totaleRigaImportoScontato As Double

                    totaleRigaImportoScontato = Convert.ToDouble(rigaOrdine.Quantita) * Me.CalcolaPrezzoScontatoRigaOrdine(rigaOrdine)
                    ' The delivery dates are integers, and the largest value across the rows wins.
                    ' If no row carries a date, the header gets 0.
                    If rigaOrdine.DataConsegnaRichiesta > DataRichiesta Then DataRichiesta = rigaOrdine.DataConsegnaRichiesta
                    If rigaOrdine.DataConsegnaConfermata > DataConfermata Then DataConfermata = rigaOrdine.DataConsegnaConfermata

                    If (If(rigaOrdine.CodiceCommessa, "")).Trim <> "" Then
                        ' The list always ends with a comma, and a comma is prefixed before
                        ' searching, so whole codes are matched. With CodiciCommesse "A,B," the
                        ' search for ",B," in ",A,B," finds it and B is not added again, while
                        ' "AB" would not match.
                        If ("," & CodiciCommesse).IndexOf("," & If(rigaOrdine.CodiceCommessa, "") & ",") = -1 Then CodiciCommesse &= rigaOrdine.CodiceCommessa & ","
                    End If

                    ' A commessa is added to the references even when its row is excluded from the
                    ' totals here. The references cover every row, whatever its price confirmation
                    ' state.
                    If rigaOrdine.ConfermaPrz <> StatoConfermaPrezzo.ConfermatoNonDefinitivo Then 'ESCLUDO LE RIGHE IN STATO CONFERMATO NON DEFINITIVO

                        TotaleNettoOrdine += totaleRigaImportoScontato

                        If (If(rigaOrdine.CodiceCommessa, "")).Trim <> "" Then
                            'IMPOSTO IL VALORE NELLA STRINGHE DELLA STRINGA DEI CODICI COMMESSA
                            If Not StringaCostiPerCommessa.ContainsKey(rigaOrdine.CodiceCommessa) Then StringaCostiPerCommessa.Add(rigaOrdine.CodiceCommessa, Decimal.Zero)
                            ' Row values are accumulated per commessa code. Rows without a
                            ' commessa go to TotaleNettoMagazzino instead, so the order total
                            ' equals the commessa sums plus the warehouse total.
                            StringaCostiPerCommessa(rigaOrdine.CodiceCommessa) += totaleRigaImportoScontato
                        Else
                            TotaleNettoMagazzino += totaleRigaImportoScontato
                        End If
                    End If

                ElseIf rigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaDiCommento OrElse rigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaDaDescrizione Then
                    Dim prezzoScontatoRigaDC As Double

                    ' Comment and description rows contribute their discounted price without
                    ' multiplying by quantity.
                    prezzoScontatoRigaDC = Me.CalcolaPrezzoScontatoRigaOrdine(rigaOrdine)
                    If rigaOrdine.ConfermaPrz <> StatoConfermaPrezzo.ConfermatoNonDefinitivo Then 'ESCLUDO LE RIGHE IN STATO CONFERMATO NON DEFINITIVO
                        TotaleNettoOrdine += prezzoScontatoRigaDC
                    End If

                    ' Here the commessa split is not gated by ConfermaPrz. Rows in the
                    ' not-definitive state still add cost to their commesse and to the warehouse
                    ' total, though not to TotaleNettoOrdine.
                    If (If(rigaOrdine.CodiceCommessa, "")).Trim <> "" Then
                        Dim commesse() As String
                        commesse = If(rigaOrdine.CodiceCommessa, "").Split(","c)
                        For Each commessa As String In commesse
                            If (If(commessa, "")).Trim <> "" Then
                                If ("," & CodiciCommesse).IndexOf("," & If(commessa, "") & ",") = -1 Then CodiciCommesse &= commessa & ","
                                Dim totaleCostoCommessa As Double
                                ' The price is divided evenly by the number of parts the split
                                ' produces, blank ones included. A price of 90 with "A,B,C" gives
                                ' 30 each. With "A,,B" the divisor is also 3, so A and B get 30
                                ' each.
                                totaleCostoCommessa = prezzoScontatoRigaDC / If(rigaOrdine.CodiceCommessa, "").Split(","c).Count
                                If Not StringaCostiPerCommessa.ContainsKey(commessa) Then StringaCostiPerCommessa.Add(commessa, Decimal.Zero)
                                StringaCostiPerCommessa(commessa) += totaleCostoCommessa
                            End If
                        Next
                    Else
                        TotaleNettoMagazzino += prezzoScontatoRigaDC
                    End If

                End If 'ESCLUDO TIPO RIGA 4 DESCRITTIVA MENTRE LA 2 TENGO LA QUANTITA' TOT DEL MATERIALE PER IL TOTALE DELL'ORDINE

            Next


            'RIMUOVO L'ULTIMA VIRGOLA DALLA STRINGA DEI CODICI COMMESSA
            If (If(CodiciCommesse, "")).Trim.EndsWith(",") Then CodiciCommesse = CodiciCommesse.Remove(CodiciCommesse.Length - 1, 1)

            ' Header fields are rebuilt from the row totals. PWUTENTE and PWPROGRAMMA are bound as
            ' parameters, while the numeric values are written directly into the SQL text.
            StringaSql = "UPDATE dt_ordacq_head"
            StringaSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql &= " PWUTENTE=?,"
            StringaSql &= " PWPROGRAMMA=?,"
            StringaSql &= " DATACONSEGNARICHIESTA=" & DataRichiesta & ","
            StringaSql &= " DATACONSEGNACONFERMATA=" & DataConfermata & ","
            ' Totals are rounded to 6 decimals, and any comma is replaced with a dot. This keeps
            ' the literal valid SQL when the current culture uses a decimal comma, for example
            ' 1234,5 becomes 1234.5.
            StringaSql &= " TOTALEORDINE=" & Math.Round(TotaleNettoOrdine, 6).ToString.Replace(",", ".") & ","
            StringaSql &= " TOTALEAMAGAZZINO=" & Math.Round(TotaleNettoMagazzino, 6).ToString.Replace(",", ".") & ","
            ' The reference list goes through ValidateString with ElencoDiCodici before it is
            ' placed between single quotes.
            StringaSql &= " RIFERIMENTI='" & Me.Utility.ValidateString(CodiciCommesse, TelnoVan.TelnoVan.MatchType.ElencoDiCodici) & "',"
            StringaSql &= " STAMPATO=" & 0 'PER COME E' STRUTTURATO IL DB ORDINE.XML NON SI RIESCE A CAPIRE SE ESSO E' STATO MODIFICATO. LO INTERPRETA SEMPRE COME MODIFICATO E COME TALE RISCRIVE IL DOCUMENTALE
            StringaSql &= " WHERE CHIAVE=" & ChiaveOrdine
            Comando = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            Ris = Comando.ExecuteNonQuery
            ' The update must touch exactly one header row. Otherwise the whole recalculation is
            ' reported as failed.
            If Ris <> 1 Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")

            ' The check uses the Stampato value read before the update, which just reset the
            ' column to 0. If the order had been printed, every stored version of its document is
            ' marked obsolete.
            If OrdAcqHead.Stampato <> 0 Then
                doc = New FunzioniDocumentale(Me.Login)
                If doc.SettaObsoletoTutteVersioni(DBdata, DBdataTran, "ORDINEACQUISTO", ChiaveOrdine) = False Then Throw New Exception("er_SettaObsoletoTutteVersioni_ORDACQ_" & ChiaveOrdine)
            End If

            ' Each commessa gets its total posted as the Ordinato cost type, keyed by this order.
            If StringaCostiPerCommessa.Count > 0 Then
                Dim objFunzioniCommessa As FunzioniCommessa = New FunzioniCommessa(Login)
                For Each cas As KeyValuePair(Of String, Decimal) In StringaCostiPerCommessa
                    If objFunzioniCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineAcquisto, cas.Key, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Ordinato, cas.Value) = False Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If

            ' The progress recalculations run inside the same transaction, so their failure rolls
            ' back the caller's whole unit of work.
            If AggiornaAvanzamentoBollettazione Then
                If Me.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")
            End If
            If AggiornaAvanzamentoFatturazione Then
                If Me.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
            End If

            If param.ContainsKey("USAAPPROVAZIONEDOC") AndAlso If(param("USAAPPROVAZIONEDOC"), "").Trim <> "" Then
                ' Boolean.Parse accepts only True or False, in any letter case. Any other
                ' non-blank value throws, which is logged and turns the whole update into False.
                If Boolean.Parse(param("USAAPPROVAZIONEDOC")) Then
                    ' The new total, rounded to 6 decimals, is compared with the header's previous
                    ' total. For example, an old 100 and a new 100.0000001 compare equal, so the
                    ' approval state is left alone. Any real change sends the order back to
                    ' DAAPPROVARE.
                    If Math.Round(TotaleNettoOrdine, 6) <> OrdAcqHead.TotaleOrdine Then
                        If Not Me.ModificaStatoApprovazioneOrdine(DBdata, DBdataTran, ChiaveOrdine, StatoApprovazioneDoc.DAAPPROVARE) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & ChiaveOrdine)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Avanzamento Ordine Acquisto "

    ''' <summary>
    ''' Standalone overload with its own connection and transaction, handled the same way as the
    ''' header-update wrapper: commit on success, rollback and log on failure, close in Finally.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine) = False Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Derives the header's delivery progress from its goods and kit rows: the total delivered
    ''' value, the latest actual arrival date, an overall C/P/N state and the delivered value per
    ''' commessa. Like the other transactional overloads, it leaves commit and rollback to the
    ''' caller.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim TotaleBollettato As Double
            Dim DataArrivoEffettivo As Integer
            Dim ContNonIniziate As Integer
            Dim ContParzialmenteCompletate As Integer
            Dim ContCompletate As Integer
            Dim StringaCostiPerCommessa As Hashtable

            Dim RigheOrdine As ArrayList
            Dim rigaOrdine As RigaOrdineAcquisto
            Dim AccessoRiga As FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto

            Dim StringaSQL As String
            Dim Comando As OdbcCommand
            Dim Result As Integer
            Dim StatoRigaSel As String

            'INIZIALIZZO
            TotaleBollettato = 0
            DataArrivoEffettivo = 0
            ContNonIniziate = 0
            ContParzialmenteCompletate = 0
            ContCompletate = 0
            StringaCostiPerCommessa = New Hashtable

            'RECUPERO LE RIGHE DI TIPO RIGA E RIGA KIT
            StatoRigaSel = CInt(TipoRigaCicloAttivo.Riga) & "," & CInt(TipoRigaCicloAttivo.RigaKit)

            RigheOrdine = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, StatoRigaSel)

            For Each xRig As Object In RigheOrdine
                rigaOrdine = CType(xRig, RigaOrdineAcquisto)
                ' The latest actual arrival date becomes the header's DATACONSEGNAREALE, and it
                ' stays 0 when no row has one.
                If rigaOrdine.DataArrivoEffettivo > DataArrivoEffettivo Then DataArrivoEffettivo = rigaOrdine.DataArrivoEffettivo

                TotaleBollettato += rigaOrdine.ValoreBollettato

                AccessoRiga = rigaOrdine.AvanzamentoBollettazione

                ' Only the three known states are counted. A row with any other value counts in
                ' none of the three counters.
                Select Case AccessoRiga
                    Case AvanzamentoOrdineAcquisto.Completata : ContCompletate += 1
                    Case AvanzamentoOrdineAcquisto.Parziale : ContParzialmenteCompletate += 1
                    Case AvanzamentoOrdineAcquisto.NonIniziata : ContNonIniziate += 1
                End Select
                If (If(rigaOrdine.CodiceCommessa, "")).Trim <> "" Then
                    'IMPOSTO IL VALORE NELLA STRINGHE DELLA STRINGA DEI CODICI COMMESSA
                    If StringaCostiPerCommessa.ContainsKey(rigaOrdine.CodiceCommessa) Then
                        ' The Hashtable holds Object values, so the addition here is resolved at
                        ' run time.
                        StringaCostiPerCommessa.Item(rigaOrdine.CodiceCommessa) += rigaOrdine.ValoreBollettato
                    Else
                        StringaCostiPerCommessa.Add(rigaOrdine.CodiceCommessa, rigaOrdine.ValoreBollettato)
                    End If
                End If
            Next

            ' All completed gives C, only not-started gives N, and no counted rows at all also
            ' gives N. Any mix gives P. For example, 2 completed and 1 not started gives Parziale.
            If ContCompletate > 0 AndAlso ContParzialmenteCompletate = 0 AndAlso ContNonIniziate = 0 Then
                AccessoRiga = FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Completata
            ElseIf ContCompletate = 0 AndAlso ContParzialmenteCompletate = 0 AndAlso ContNonIniziate > 0 Then
                AccessoRiga = FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.NonIniziata
            ElseIf ContCompletate = 0 AndAlso ContParzialmenteCompletate = 0 AndAlso ContNonIniziate = 0 Then
                AccessoRiga = FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.NonIniziata
            Else
                AccessoRiga = FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Parziale
            End If

            StringaSQL = "UPDATE dt_ordacq_head"
            StringaSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL &= " PWUTENTE=?,"
            StringaSQL &= " PWPROGRAMMA=?,"
            ' The enum is mapped to the letters C, P or N stored in AVANZAMENTOBOLLETTAZIONE.
            ' AccessoRiga always holds one of these three after the derivation above.
            Select Case AccessoRiga
                Case AvanzamentoOrdineAcquisto.Completata : StringaSQL &= " AVANZAMENTOBOLLETTAZIONE='C',"
                Case AvanzamentoOrdineAcquisto.Parziale : StringaSQL &= " AVANZAMENTOBOLLETTAZIONE='P',"
                Case AvanzamentoOrdineAcquisto.NonIniziata : StringaSQL &= " AVANZAMENTOBOLLETTAZIONE='N',"
            End Select
            ' Same 6-decimal rounding and comma-to-dot replacement as the header totals, so the
            ' SQL literal is independent of culture.
            StringaSQL &= " TOTALEBOLLETTATO=" & Math.Round(TotaleBollettato, 6).ToString.Replace(",", ".") & ","
            StringaSQL &= " DATACONSEGNAREALE=" & DataArrivoEffettivo
            StringaSQL &= " WHERE CHIAVE=" & ChiaveOrdine
            Comando = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Me.Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Me.Login.ApplicazioneDelTab, ""))
            Result = Comando.ExecuteNonQuery
            ' Exactly one header row must be updated.
            If Result <> 1 Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")

            If StringaCostiPerCommessa.Count > 0 Then
                Dim objFunzioniCommessa As FunzioniCommessa = New FunzioniCommessa(Me.Login)
                ' Each Hashtable entry is enumerated as an Object, and its KEY and VALUE are read
                ' at run time. Each commessa total is posted as the Bollettato cost type against
                ' this order.
                For Each cas As Object In StringaCostiPerCommessa
                    If objFunzioniCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineAcquisto, cas.KEY, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Bollettato, cas.VALUE) = False Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload for invoicing progress, following the same open, delegate, commit or
    ''' roll back, and close pattern as the other wrappers.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine) = False Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


#End Region

End Class 'FunzioniOrdiniAcquisto
