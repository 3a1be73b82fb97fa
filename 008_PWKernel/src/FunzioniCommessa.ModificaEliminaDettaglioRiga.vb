Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniCommessa

#Region "Attributi privati"

#End Region

#Region "Metodi privati"

#End Region

#Region "Metodi pubblici"

    ''' <summary>
    ''' Funzione che permette modificare la quantità programmata di un dettaglio commessa
    ''' </summary>
    ''' <param name="DBData">Database connection</param>
    ''' <param name="DBDataTran">Database transaction</param>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglio commessa da modificare</param>
    ''' <param name="Quantita">Quantità del dettaglio</param>
    ''' <returns>True se l'operazione è andata a buon fine, false in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function ModificaQuantitaDettaglioRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer,
                                                          ByVal Quantita As Decimal, ByVal AggiornaOrdAperti As Boolean) As Boolean

        Dim Sql As String
        Dim Cmd As OdbcCommand

        Try
            Sql = "UPDATE dt_commes_detail SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            ' ToString() follows the current culture, so with a comma decimal separator the value
            ' would break the SQL literal; the comma is replaced with a dot. Example: 1.2345675
            ' rounds away from zero to 1.234568, which may print as "1,234568" and is sent as
            ' "1.234568".
            Sql += " QUANTITA = " & Math.Round(Quantita, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".")
            Sql += " WHERE CHIAVE =" & ChiaveDettaglio
            Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            ' ODBC parameters are positional. The order of the AddWithValue calls must match the
            ' order of the ? markers, and the names are ignored. A missing user or program is
            ' stored as an empty string.
            Cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must be updated. A missing key, or a key matching several rows,
            ' raises an error.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaQuantitaDettaglioRigaCommessa_" & ChiaveDettaglio)

            ' When AggiornaOrdAperti is False, only the detail row's quantity changes.
            If AggiornaOrdAperti Then

                ' The row is re-read inside the same transaction, so ActDRC.Quantita is the value
                ' just stored, already rounded to six decimals. That stored value, not the raw
                ' parameter, is what gets passed to every order line below.
                Dim ActDRC As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
                ' A key of zero or less means the detail was not found.
                If ActDRC.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)

                Dim FunzRich As New FunzioniRichieste(Login)
                Dim FunzOA As New FunzioniOrdiniAcquisto(Login)
                Dim FunzOCL As New FunzioniOrdiniContoLavoro(Login)
                Dim FunzMag As New FunzioniMagazzino(Login)
                Dim ActMov As New FunzioniMagazzino.MovimentoMagazzino
                Dim ActROA As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto
                Dim ActROCL As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
                Dim ActROAIT As New FunzioniOrdiniAcquisto.RigaOrdineInTransito
                Dim ActROCLIT As New FunzioniOrdiniContoLavoro.RigaOrdineInTransito

                Dim ListaChiaveOrdineAcquisto As New ArrayList
                Dim ListaChiaveOrdineContoLavoro As New ArrayList
                Dim NewCompDespesa As New Hashtable

                ' The map holds one entry, this detail key with its new quantity. The same map is
                ' passed to every order line modification below.
                NewCompDespesa.Add(ActDRC.Chiave, ActDRC.Quantita)

                'Movimenti di magazzino di carico componenti su commessa
                Dim ListaMovimenti As ArrayList = FunzMag.RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa(DBData, DBDataTran, ActDRC.Chiave, False)

                For Each Movimenti As FunzioniMagazzino.MovimentoMagazzino In ListaMovimenti
                    ' Only movements that load components onto the job order are followed. Other
                    ' movement types are skipped.
                    If Movimenti.Causale = FunzMag.RecuperaCausaleMovimentoDaComportamentoCausale(FunzioniMagazzino.ComportamentoCausale.CaricoComponentiSuCommessa).Codice Then

                        ' The link to the order line is stored on the origin movement, not on the
                        ' job order movement itself.
                        ActMov = FunzMag.RecuperaMovimentoMagazzino(DBData, DBDataTran, Movimenti.ChiaveMovimentoOrigine)
                        If ActMov.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino_" & Movimenti.ChiaveMovimentoOrigine)

                        ' A movement with no linked order line is skipped.
                        If ActMov.ChiaveRigaOrdine > 0 Then

                            Select Case ActMov.TipoOrdine
                                Case TipoOrdine.Acquisto

                                    'Recupero della riga ordine acquisto
                                    ActROA = FunzOA.RecuperaRigaOrdineAcquisto(DBData, DBDataTran, ActMov.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROA.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ActMov.ChiaveRigaOrdine)

                                    ' Lines whose delivery progress is Completata keep their
                                    ' quantity, and their order header is not refreshed.
                                    If ActROA.AvanzamentoBollettazione <> FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Completata Then

                                        'Modifica modificata in rispetto allincidenza rispetto alla vecchia quantità
                                        If Not FunzOA.ModificaRigaOrdineAcquisto(DBData, DBDataTran, ActROA.Chiave, ActROA.DataConsegnaRichiesta, ActROA.DataConsegnaConfermata,
                                                                                ActROA.Magazzino, ActDRC.Quantita, ActROA.UnitaMisura, ActROA.Prezzo, ActROA.Sconto1, ActROA.Sconto2,
                                                                                ActROA.Sconto3, ActROA.Sconto4, ActROA.Sconto5, ActROA.Sconto6, ActROA.Sconto7, ActROA.Sconto8, ActROA.Sconto9,
                                                                                ActROA.ConfermaPrz, ActROA.Riferimenti, ActROA.DataRiferimenti, False, NewCompDespesa, ActROA.DescProdotto, ActROA.VoceDiCosto, ActROA.CodiceIVA, ActROA.CentroDiCosto, ActROA.KKit) Then Throw New Exception("er_ModificaRigaOrdineAcquisto_" & ActROA.Chiave)

                                        ' Each order key is kept once, so a header is refreshed
                                        ' only once even when several of its lines changed.
                                        If Not ListaChiaveOrdineAcquisto.Contains(ActROA.ChiaveOrdine) Then ListaChiaveOrdineAcquisto.Add(ActROA.ChiaveOrdine)

                                    End If

                                Case TipoOrdine.ContoLavoro

                                    'Recupero della riga ordine conto lavorazione
                                    ActROCL = FunzOCL.RecuperaRigaOrdineContoLavoro(DBData, DBDataTran, ActMov.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROCL.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ActMov.ChiaveRigaOrdine)

                                    If ActROCL.AvanzamentoBollettazione <> FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.Completata Then

                                        'Modifica modificata in rispetto allincidenza rispetto alla vecchia quantità
                                        If Not FunzOCL.ModificaRigaOrdineContoLavoro(DBData, DBDataTran, ActROCL.Chiave, ActROCL.DataConsegnaRichiesta, ActROCL.DataConsegnaConfermata,
                                                                                ActROCL.Magazzino, ActDRC.Quantita, ActROCL.UnitaMisura, ActROCL.Prezzo, ActROCL.Sconto1, ActROCL.Sconto2,
                                                                                ActROCL.Sconto3, ActROCL.Sconto4, ActROCL.Sconto5, ActROCL.Sconto6, ActROCL.Sconto7, ActROCL.Sconto8, ActROCL.Sconto9,
                                                                                ActROCL.ConfermaPrz, ActROCL.Riferimenti, ActROCL.DataRiferimenti, False, NewCompDespesa, ActROCL.FaseLavorazione, ActROCL.DescProdotto, ActROCL.VoceDiCosto, ActROCL.CodiceIVA, ActROCL.CentroDiCosto) Then Throw New Exception("er_ModificaRigaOrdineContoLavoro_" & ActROCL.Chiave)

                                        If Not ListaChiaveOrdineContoLavoro.Contains(ActROCL.ChiaveOrdine) Then ListaChiaveOrdineContoLavoro.Add(ActROCL.ChiaveOrdine)

                                    End If

                            End Select

                        End If

                    End If

                Next

                'Modifica delle richieste
                Dim ActRich As FunzioniRichieste.Richiesta
                Dim ActRORL As FunzioniRichieste.RichiestaRigaOrdineLegame
                Dim ListaRORL As ArrayList = Nothing

                Dim ListaRic As ArrayList = FunzRich.RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBData, DBDataTran, ActDRC.CodiceCommessa, ActDRC.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                For Each ActRich In ListaRic

                    ListaRORL = FunzRich.RecuperaRichiestaRigaOrdineLegameDaChiaveRichiesta(DBData, DBDataTran, ActRich.Chiave)

                    ' Requests with in-transit lines update the in-transit order rows. Every other
                    ' progress state goes to the branch below, which updates the regular order
                    ' rows linked through the request.
                    If ActRich.AvanzamentoOrdine = FunzioniRichieste.AvanzamentoOrdine.RigheInTransito Then

                        'Modifica delle ordinazioni
                        For Each ActRORL In ListaRORL

                            'Aggiorno l'ordine acquisto/conto lavoro in transito
                            Select Case ActRORL.TipoOrdine

                                ' In-transit rows are updated whatever their progress, and their
                                ' orders are not added to the header refresh lists.
                                Case TipoOrdine.Acquisto

                                    'Recupero della riga ordine acquisto in transito
                                    ActROAIT = FunzOA.RecuperaRigaOrdineAcquistoInTransito(DBData, DBDataTran, ActRORL.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROAIT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquistoInTransito_" & ActRORL.ChiaveRigaOrdine)

                                    'Aggiornamento della riga ordine acquisto inserita dal cliente
                                    If Not FunzOA.ModificaRigaOrdineAcquistoInTransito(DBData, DBDataTran, ActROAIT.Chiave, ActROAIT.DataConsegnaRichiesta,
                                                                                  ActROAIT.DataConsegnaConfermata, ActDRC.Quantita, ActROAIT.UnitaMisura, ActROAIT.Prezzo,
                                                                                  ActROAIT.Sconto1, ActROAIT.Sconto2, ActROAIT.Sconto3, ActROAIT.Sconto4, ActROAIT.Sconto5,
                                                                                  ActROAIT.Sconto6, ActROAIT.Sconto7, ActROAIT.Sconto8, ActROAIT.Sconto9, ActROAIT.ConfermaPrz,
                                                                                  ActROAIT.Riferimenti, ActROAIT.DataRiferimenti, ActROAIT.VoceDiCosto,
                                                                                  NewCompDespesa, ActROAIT.DescProdotto, ActROAIT.Magazzino, ActROAIT.CodiceIVA, ActROAIT.CentroDiCosto, ActROAIT.KKit) Then Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito_" & ActROAIT.Chiave)

                                Case TipoOrdine.ContoLavoro

                                    'Recupero della riga ordine conto lavoro in transito
                                    ActROCLIT = FunzOCL.RecuperaRigaOrdineContoLavoroInTransito(DBData, DBDataTran, ActRORL.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROCLIT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoroInTransito_" & ActRORL.ChiaveRigaOrdine)

                                    'Aggiornamento della riga ordine conto lavorazione inserita dal cliente
                                    If Not FunzOCL.ModificaRigaOrdineContoLavoroInTransito(DBData, DBDataTran, ActROCLIT.Chiave, ActROCLIT.DataConsegnaRichiesta,
                                                                                          ActDRC.Quantita, ActROCLIT.UnitaMisura, ActROCLIT.Prezzo,
                                                                                          ActROCLIT.Sconto1, ActROCLIT.Sconto2, ActROCLIT.Sconto3, ActROCLIT.Sconto4, ActROCLIT.Sconto5,
                                                                                          ActROCLIT.Sconto6, ActROCLIT.Sconto7, ActROCLIT.Sconto8, ActROCLIT.Sconto9, ActROCLIT.ConfermaPrz,
                                                                                          ActROCLIT.Riferimenti, ActROCLIT.DataRiferimenti, NewCompDespesa, ActROCLIT.FaseLavorazione,
                                                                                          ActROCLIT.DescProdotto, ActROCLIT.VoceDiCosto, ActROCLIT.Magazzino, ActROCLIT.CodiceIVA, ActROCLIT.CentroDiCosto) Then Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito_" & ActROCLIT.Chiave)

                            End Select

                        Next

                    Else

                        For Each ActRORL In ListaRORL

                            'Aggiornamento ordine ancora a magazzino, quindi senza ordinazione, ma rigaordine già creata 
                            'Aggiorno l'ordine acquisto/conto lavoro in transito
                            Select Case ActRORL.TipoOrdine

                                Case TipoOrdine.Acquisto

                                    'Recupero della riga ordine acquisto
                                    ActROA = FunzOA.RecuperaRigaOrdineAcquisto(DBData, DBDataTran, ActRORL.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROA.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ActRORL.ChiaveRigaOrdine)

                                    If ActROA.AvanzamentoBollettazione <> FunzioniOrdiniAcquisto.AvanzamentoOrdineAcquisto.Completata Then

                                        'Modifica modificata in rispetto allincidenza rispetto alla vecchia quantità
                                        If Not FunzOA.ModificaRigaOrdineAcquisto(DBData, DBDataTran, ActROA.Chiave, ActROA.DataConsegnaRichiesta, ActROA.DataConsegnaConfermata,
                                                                                ActROA.Magazzino, ActDRC.Quantita, ActROA.UnitaMisura, ActROA.Prezzo, ActROA.Sconto1, ActROA.Sconto2,
                                                                                ActROA.Sconto3, ActROA.Sconto4, ActROA.Sconto5, ActROA.Sconto6, ActROA.Sconto7, ActROA.Sconto8, ActROA.Sconto9,
                                                                                ActROA.ConfermaPrz, ActROA.Riferimenti, ActROA.DataRiferimenti, False, NewCompDespesa, ActROA.DescProdotto, ActROA.VoceDiCosto, ActROA.CodiceIVA, ActROA.CentroDiCosto, ActROA.KKit) Then Throw New Exception("er_ModificaRigaOrdineAcquisto_" & ActROA.Chiave)

                                        If Not ListaChiaveOrdineAcquisto.Contains(ActROA.ChiaveOrdine) Then ListaChiaveOrdineAcquisto.Add(ActROA.ChiaveOrdine)

                                    End If

                                Case TipoOrdine.ContoLavoro

                                    'Recupero della riga ordine conto lavorazione
                                    ActROCL = FunzOCL.RecuperaRigaOrdineContoLavoro(DBData, DBDataTran, ActRORL.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                    If ActROCL.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ActRORL.ChiaveRigaOrdine)

                                    If ActROCL.AvanzamentoBollettazione <> FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.Completata Then

                                        'Modifica modificata in rispetto allincidenza rispetto alla vecchia quantità
                                        If Not FunzOCL.ModificaRigaOrdineContoLavoro(DBData, DBDataTran, ActROCL.Chiave, ActROCL.DataConsegnaRichiesta, ActROCL.DataConsegnaConfermata,
                                                                                ActROCL.Magazzino, ActDRC.Quantita, ActROCL.UnitaMisura, ActROCL.Prezzo, ActROCL.Sconto1, ActROCL.Sconto2,
                                                                                ActROCL.Sconto3, ActROCL.Sconto4, ActROCL.Sconto5, ActROCL.Sconto6, ActROCL.Sconto7, ActROCL.Sconto8, ActROCL.Sconto9,
                                                                                ActROCL.ConfermaPrz, ActROCL.Riferimenti, ActROCL.DataRiferimenti, False, NewCompDespesa, ActROCL.FaseLavorazione, ActROCL.DescProdotto, ActROCL.VoceDiCosto, ActROCL.CodiceIVA, ActROCL.CentroDiCosto) Then Throw New Exception("er_ModificaRigaOrdineContoLavoro_" & ActROCL.Chiave)

                                        If Not ListaChiaveOrdineContoLavoro.Contains(ActROCL.ChiaveOrdine) Then ListaChiaveOrdineContoLavoro.Add(ActROCL.ChiaveOrdine)

                                    End If

                            End Select

                        Next

                    End If

                Next

                'Aggiorno la tastata degli ordini acquisto
                For Each ChiaveOrdine As Integer In ListaChiaveOrdineAcquisto
                    ' Headers are refreshed only after all lines are changed, so each header
                    ' reflects every updated line. Any failure aborts the remaining refreshes.
                    If Not FunzOA.AggiornaTestataOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto_" & ChiaveOrdine)
                Next

                'Aggiorno la tastata degli ordini CL
                For Each ChiaveOrdine As Integer In ListaChiaveOrdineContoLavoro
                    If Not FunzOCL.AggiornaTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveOrdine, True, True, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & ChiaveOrdine)
                Next

            End If

            ' This method never commits or rolls back. On a False result the detail update and any
            ' order line changes are still pending in the caller's transaction, and the caller
            ' decides whether to roll them back.
            Return True

        Catch ex As Exception

            'Errore generico
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Funzione che effettua il recupero/annullamento del recupero del dettaglio commessa
    ''' </summary>
    ''' <param name="Chiave">Chiave del record della commessa da modificare</param>
    ''' <param name="Recupero">true-> impostare a recuperato il dettaglio, false-> annullare recupero</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaRecuperoDettaglioRigaCommessa(ByVal Chiave As Integer, ByVal Recupero As Boolean) As Boolean

        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            'Avvio la transazione 
            Transazione = Connessione.BeginTransaction

            ' The inner function returns False instead of throwing, so the exception is what
            ' triggers the rollback.
            If Not ModificaRecuperoDettaglioRigaCommessa(Connessione, Transazione, Chiave, Recupero) Then Throw New Exception("er_ModificaRecuperoDettaglioRigaCommessa_" & Chiave)

            Transazione.Commit()

            'Chiudo la connessione al database
            Connessione.Close()

            Return True

        Catch ex As Exception

            'Rollback della transazione
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Chiudo la connessione al database
            If Connessione.State = ConnectionState.Open Then
                ' On the failure path the connection is still open here, so it is closed in this
                ' block.
                Connessione.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Funzione che effettua il recupero/annullamento del recupero del dettaglio commessa
    ''' </summary>
    ''' <param name="DBData">Database connection</param>
    ''' <param name="DBDataTran">Database transaction</param>
    ''' <param name="ChiaveDettaglio">Record della commessa da modificare</param>
    ''' <param name="Recupero">true-> impostare a recuperato il dettaglio, false-> annullare recupero</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaRecuperoDettaglioRigaCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal Recupero As Boolean) As Boolean

        Try

            ' Exactly one row must change. A missing key raises an error, and the caller rolls
            ' back.
            If Utility.SetFlag(DBData, DBDataTran, "dt_commes_detail", Recupero, "RECUPERO", New StringCollection From {"CHIAVE=" & ChiaveDettaglio}) <> 1 Then Throw New Exception("er_SetFlag dt_commes_detail RECUPERO " & Recupero & " CHIAVE " & ChiaveDettaglio)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Funzione che effettua la cancellazione del dettaglio della commessa
    ''' </summary>
    ''' <param name="ChiaveDettaglioRiga">Chiave del record della riga commessa</param>
    ''' <param name="EliminaFigli">Indica se si vogliono cancellare i record collegati alla riga da eliminare</param> 
    ''' <returns>True se l'opreazione è andate a buon fine, false in cas oi errore</returns>
    ''' <remarks></remarks>
    Public Function EliminaDettaglioRigaCommessa(ByVal ChiaveDettaglioRiga As Integer, ByVal EliminaFigli As Boolean) As Boolean

        'Creo la connessione al database
        Dim Connessione As New OdbcConnection
        ' The read connection has no transaction. Reads on it run outside the write transaction,
        ' and it is used only for the stock pick-up step.
        Dim ConnessioneLettura As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Try

            'Apro la connessione
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ConnessioneLettura.ConnectionString = Login.DBAziendaString
            ConnessioneLettura.Open()

            'Avvio la transazione 
            Transazione = Connessione.BeginTransaction

            ' The inner function reports failure as False instead of throwing. Throwing here
            ' routes every failure to the rollback below.
            If Not EliminaDettaglioRigaCommessa(ConnessioneLettura, Connessione, Transazione, ChiaveDettaglioRiga, EliminaFigli) Then Throw New Exception("er_EliminaDettaglioRigaCommessa_" & ChiaveDettaglioRiga)

            Transazione.Commit()

            'Chiudo la connessione al database
            ConnessioneLettura.Close()
            Connessione.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged before rolling back, and no change is committed unless every
            ' step succeeded.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False

        Finally

            'Chiudo la connessione al database
            If Connessione.State = ConnectionState.Open Then Connessione.Close()
            ' Both connections are closed on every path, including after a rollback.
            If ConnessioneLettura.State = ConnectionState.Open Then ConnessioneLettura.Close()

        End Try

    End Function

    ''' <summary>
    ''' Funzione che effettua la cancellazione del dettaglio della commessa
    ''' </summary>
    ''' <param name="DBdata">Database connection</param>
    ''' <param name="DBdataTran">Database transaction</param>
    ''' <param name="ChiaveDettaglioRiga">Chiave del record della riga commessa</param>
    ''' <param name="EliminaFigli">Indica se si vogliono cancellare i record collegati alla riga da eliminare</param> 
    ''' <returns>True se l'opreazione è andate a buon fine, false in cas oi errore</returns>
    ''' <remarks></remarks>
    Public Function EliminaDettaglioRigaCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglioRiga As Integer, ByVal EliminaFigli As Boolean) As Boolean

        'Creo la connessione al database
        Dim Connessione As New OdbcConnection

        ' This overload opens its own read connection but joins the caller's transaction. The
        ' caller owns commit and rollback.
        Try

            'Apro la connessione
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' The new connection acts only as the read connection. All writes go to the caller's
            ' connection and transaction, and this overload does not commit.
            If Not EliminaDettaglioRigaCommessa(Connessione, DBdata, DBdataTran, ChiaveDettaglioRiga, EliminaFigli) Then Throw New Exception("er_EliminaDettaglioRigaCommessa_" & ChiaveDettaglioRiga)

            'Chiudo la connessione al database
            Connessione.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            'Chiudo la connessione al database
            If Connessione.State = ConnectionState.Open Then Connessione.Close()

        End Try

    End Function

    ''' <summary>
    ''' Funzione che effettua la cancellazione del dettaglio della commessa
    ''' </summary>
    ''' <param name="DBdataRead">Database read connection</param>
    ''' <param name="DBdata">Database connection</param>
    ''' <param name="DBdataTran">Database transaction</param>
    ''' <param name="ChiaveDettaglioRiga">Chiave del record della riga commessa</param>
    ''' <param name="EliminaFigli">Indica se si vogliono cancellare i record collegati alla riga da eliminare</param> 
    ''' <returns>True se l'opreazione è andate a buon fine, false in cas oi errore</returns>
    ''' <remarks></remarks>
    Public Function EliminaDettaglioRigaCommessa(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDettaglioRiga As Integer, ByVal EliminaFigli As Boolean) As Boolean

        Try

            'Variabili
            Dim DettaglioRiga As DettaglioRigaCommessa
            Dim Condizione As StringCollection
            Dim ListaFigli As ArrayList

            'Recupero la riga da cancellare
            DettaglioRiga = RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveDettaglioRiga)
            If DettaglioRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglioRiga)

            'Elimino tutti i collegamenti con le richieste dell'utente
            If Not SlegaDettaglioDaRichieste(DBdata, DBdataTran, DettaglioRiga.Chiave, False, "", True, BooleanFilter.Tutti, BooleanFilter.Tutti) Then Throw New Exception("er_SlegaDettaglioDaRichieste_" & DettaglioRiga.Chiave)

            If EliminaFigli Then

                'Eventuale prelevamento del prodotto da commessa
                If DettaglioRiga.QuantitaInCommessa <> 0 Then
                    If Not PrelievoDaCommessaECaricoSuMagazzino(DBdataRead, DBdata, DBdataTran, DettaglioRiga.Chiave, DettaglioRiga.QuantitaInCommessa) Then Throw New Exception("er_PrelievoDaCommessaECaricoSuMagazzino_" & DettaglioRiga.Chiave)
                End If

                'Elimino tutti i collegamenti con le richieste dell'utente anche dei figli se presenti
                If DettaglioRiga.PresenzaFigli Then

                    ' Children are looked up by job order, job order line and this detail's key.
                    ' Nothing as a result is treated as an error, while an empty list simply means
                    ' no children.
                    ListaFigli = RecuperaDettagliRigaCommessa(DBdata, DBdataTran, DettaglioRiga.CodiceCommessa, DettaglioRiga.ChiaveRigaCommessa, DettaglioRiga.Chiave, False)
                    If ListaFigli Is Nothing Then Throw New Exception("er_RecuperaDettagliRigaCommessa_" & DettaglioRiga.CodiceCommessa & "_" & DettaglioRiga.ChiaveRigaCommessa & "_" & DettaglioRiga.Chiave)

                    For Each Figlio As DettaglioRigaCommessa In ListaFigli

                        'Elimino tutti i collegamenti con le richieste dell'utente
                        If Not SlegaDettaglioDaRichieste(DBdata, DBdataTran, Figlio.Chiave, False, "", True, BooleanFilter.Tutti, BooleanFilter.Tutti) Then Throw New Exception("er_SlegaDettaglioDaRichieste_FIGLIO_" & Figlio.Chiave)

                        'Cancello il  dettaglio della commessa
                        If Not EliminaDettaglioRigaCommessa(DBdataRead, DBdata, DBdataTran, Figlio.Chiave, True) Then Throw New Exception("er_EliminaDettaglioRigaCommessa_FIGLIO_" & Figlio.Chiave)

                    Next

                End If

            End If

            'Elimino il  dettaglio della commessa
            Condizione = New StringCollection
            Condizione.Add("CHIAVE=" & DettaglioRiga.Chiave)
            ' Exactly one row must be deleted. Any other count aborts, and the caller rolls back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_commes_detail", Condizione, True) <> 1 Then Throw New Exception("er_DeleteRecord dt_commes_detail " & DettaglioRiga.Chiave)

            'Verifico se devo risettare la flag dettaglio presenza figli
            If If(DettaglioRiga.ChiavePadre, "").Trim() <> "" Then

                'Verifico la presenza di eventuali figli
                Dim Sql As String = "SELECT COUNT(*) FROM dt_commes_detail WHERE CHIAVEPADRE=?"
                Dim Cmd As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("CHIAVEPADRE", If(DettaglioRiga.ChiavePadre, "").Trim())

                ' The count is taken after this row's delete, so it counts only the remaining
                ' siblings. The flag is cleared only when the last child under that parent is
                ' gone.
                If Cmd.ExecuteScalar() = 0 Then
                    'Se non ci sono figli
                    'prendo il padre, se esiste e se ne vale la pena
                    Sql = "SELECT COUNT(*) from dt_commes_detail WHERE CHIAVE=? AND PRESENZAFIGLI='true'"
                    Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                    Cmd.Parameters.AddWithValue("CHIAVE", If(DettaglioRiga.ChiavePadre, "").Trim())

                    ' The parent is touched only if it still exists with PRESENZAFIGLI set.
                    ' Without this check, SetFlag would affect zero rows on a missing parent and
                    ' the whole deletion would fail.
                    If Cmd.ExecuteScalar() > 0 Then
                        'e lo metto a false
                        Condizione = New StringCollection
                        Condizione.Add("CHIAVE=" & DettaglioRiga.ChiavePadre)
                        If Utility.SetFlag(DBdata, DBdataTran, "dt_commes_detail", "false", "PRESENZAFIGLI", Condizione) <> 1 Then Throw New Exception("er_SetFlag PRESENZAFIGLI " & DettaglioRiga.ChiavePadre)
                    End If

                End If

            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

End Class
