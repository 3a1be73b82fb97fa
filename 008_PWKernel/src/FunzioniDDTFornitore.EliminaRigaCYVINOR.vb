' Deletes one supplier delivery-note row and undoes its effects inside a database transaction. The
' transaction is either supplied by the caller or opened by the overload that takes only the row
' key. EliminaRigaDDTFornitore_CYVINOR reads the row first and keeps it in memory, so the later
' steps can still use its keys after the record is deleted: removing the lot, the stock movements,
' request progress, order progress, job-detail quantities and return rows, and refreshing the
' header. Each helper reports success as a Boolean, and a False becomes an exception carrying an
' error code, which is logged and returned as False. Only the wrapper overload commits or rolls
' back.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

#Region "DDT Fornitore"

#Region "Righe DDT Fornitore"

#Region "Elimina"

    ''' <summary>
    ''' Elimina una riga di un DDT fornitore e tutto ciò che ne consegue
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave">Chiave della riga da eliminare</param>
    ''' <param name="AggiornaTestataDDT"></param>
    ''' <param name="AggiornaAvanzamentoTestataOrdine"></param>
    ''' <returns></returns>
    Public Function EliminaRigaDDTFornitore_CYVINOR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, _
                                           ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean
        ' A second connection outside the transaction, used only for the return-row removal near
        ' the end; the Finally block closes it on every path.
        Dim DBRead As New OdbcConnection

        Try

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            Dim FunzioniCommessa1 As New FunzioniCommessa(Login)


            ' The row is read before it is deleted, and every later step works from this in-memory
            ' copy because the record is gone once the delete runs.
            Dim RigaDDT As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, Chiave)

            ' A key of zero or less means the row was not found, so nothing is deleted.
            If Not RigaDDT.Chiave > 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & Chiave)
            ' Exactly one record must be removed; zero (row already gone) or more than one aborts
            ' the whole operation.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_rows", Where) = 1 Then Throw New Exception("er_EliminaRigaDDTFornitore")

            Dim FunzioniMagazzino1 As New FunzioniMagazzino(Login)
            Dim FunzioniControlloQualita1 As New FunzioniControlloQualita(Login)
            Dim FunzioniOrdiniAcquisto1 As New FunzioniOrdiniAcquisto(Login)
            Dim FunzioniOrdiniContoLavoro1 As New FunzioniOrdiniContoLavoro(Login)

            'elimino il lotto associato alla riga del DDT
            If RigaDDT.ChiaveLotto Then
                ' The lot key is tested as a Boolean on the line above, so any nonzero key counts
                ' as a linked lot.
                If Not FunzioniControlloQualita1.EliminaTestataLotto(DBdata, DBdataTran, RigaDDT.ChiaveLotto) Then Throw New Exception("er_EliminaTestataLotto")
            End If

            ' Removes the stock movements produced by this row, matched by header key, supplier
            ' document type and row key.
            If Not FunzioniMagazzino1.EliminaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, RigaDDT.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.Fornitore, RigaDDT.Chiave) Then Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaDDT")

            ' Quantity still to be handed back to the requests linked to the order line; each
            ' request consumes part of it until it reaches zero.
            Dim QuantitaPassoPasso As Double = RigaDDT.Quantita


            Dim FunzioniRichieste1 As New FunzioniRichieste(Me.Login)
            ' Links between purchase requests and the order line this row fulfilled; they are
            ' handled in list order, so earlier links have their received quantity reversed first.
            Dim ListaRichiesteLegameChiaveRigaOrdAcq As System.Collections.ArrayList = FunzioniRichieste1.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaDDT.ChiaveRigaOrdine, RigaDDT.ChiaveOrdine, RigaDDT.TipoOrdine)

            For Each RichiestaRigaOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegameChiaveRigaOrdAcq


                ' Stops once the row's whole quantity has been handed back; the remaining requests
                ' keep their received quantities.
                If QuantitaPassoPasso <= 0 Then Exit For

                Dim Richiesta As FunzioniRichieste.Richiesta = FunzioniRichieste1.RecuperaRichiesta(DBdata, DBdataTran, RichiestaRigaOrdineLegame.ChiaveRichiesta)
                If Not Richiesta.Chiave > 0 Then Throw New Exception("er_RecuperaRichiesta")

                If Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerCommessa AndAlso Richiesta.ChiaveDettaglioRigaCommessa > 0 Then

                    Dim QuantitaDaTogliere As Double = 0

                    ' The amount to reverse is the smaller of the request's received quantity and
                    ' the link's share (Competenza), then capped by what is left of the row.
                    ' Example: a row of 10 and a first link with share 6 and 8 received gives 6,
                    ' leaving 4; a second link with share 5 and 3 received gives 3, leaving 1.
                    If Richiesta.QuantitaRicevuta > RichiestaRigaOrdineLegame.Competenza Then
                        QuantitaDaTogliere = RichiestaRigaOrdineLegame.Competenza
                    Else
                        QuantitaDaTogliere = Richiesta.QuantitaRicevuta
                    End If


                    If QuantitaPassoPasso < QuantitaDaTogliere Then QuantitaDaTogliere = QuantitaPassoPasso

                    If QuantitaDaTogliere > 0 Then
                        ' A negative quantity is passed so the request's delivery progress goes
                        ' down instead of up.
                        If Not FunzioniRichieste1.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, Richiesta.Chiave, -QuantitaDaTogliere, Richiesta.DataArrivoEffettivo, RigaDDT.TipoOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")

                        'Aggiorno i campi descrittivi sul dettaglio della commessa
                        If Not FunzioniCommessa1.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, False, Richiesta.ChiaveDettaglioRigaCommessa, RigaDDT.ChiaveRigaOrdine, RigaDDT.ChiaveOrdine, RigaDDT.TipoOrdine) Then Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")

                    End If

                    QuantitaPassoPasso -= QuantitaDaTogliere

                ElseIf Richiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                    ' Sales requests follow the same min-and-cap rule but have no job detail to
                    ' refresh; requests of any other type are skipped without consuming quantity.
                    Dim QuantitaDaTogliere As Double = 0

                    If Richiesta.QuantitaRicevuta > RichiestaRigaOrdineLegame.Competenza Then

                        QuantitaDaTogliere = RichiestaRigaOrdineLegame.Competenza

                    Else

                        QuantitaDaTogliere = Richiesta.QuantitaRicevuta

                    End If

                    If QuantitaPassoPasso < QuantitaDaTogliere Then QuantitaDaTogliere = QuantitaPassoPasso


                    If QuantitaDaTogliere > 0 Then
                        If Not FunzioniRichieste1.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, Richiesta.Chiave, -QuantitaDaTogliere, Richiesta.DataArrivoEffettivo, RigaDDT.TipoOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")

                    End If

                    QuantitaPassoPasso -= QuantitaDaTogliere

                End If

            Next


            'Aggiorno l'avanzamento della riga ordine acquisto
            If RigaDDT.ChiaveRigaOrdine > 0 AndAlso RigaDDT.TipoOrdine = TipoOrdine.OrdineDiAcquisto Then

                ' Updates the delivery progress of the purchase order line, passing on the flag
                ' that concerns the order header.
                If Not FunzioniOrdiniAcquisto1.aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, RigaDDT.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & RigaDDT.ChiaveRigaOrdine)

            ElseIf RigaDDT.ChiaveRigaOrdine > 0 AndAlso RigaDDT.TipoOrdine = TipoOrdine.Lavorazione Then

                ' For subcontract orders the line progress is updated first, then the line is read
                ' again to decide whether component quantities on job details must be moved back.
                If Not FunzioniOrdiniContoLavoro1.aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, RigaDDT.ChiaveRigaOrdine) Then Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & RigaDDT.ChiaveRigaOrdine)

                Dim RigaOrdineTerzo As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro1.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveRigaOrdine, False)

                If Not RigaOrdineTerzo.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaDDT.ChiaveRigaOrdine)

                ' Maintenance orders skip the component adjustment entirely.
                If Not RigaOrdineTerzo.TipoOrdine = FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione Then


                    Dim distinteRigaOrdineTerzo As ArrayList = FunzioniOrdiniContoLavoro1.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaDDT.ChiaveRigaOrdine, "")


                    For Each distintaRigaOrdineTerzo As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In distinteRigaOrdineTerzo

                        If distintaRigaOrdineTerzo.ChiaveDettaglioRigaCommessa > 0 Then
                            Dim quantità As Decimal
                            ' Per-unit need of each component is the needed quantity divided by
                            ' the order line quantity. Example: 20 needed on a line of 4 gives 5
                            ' per unit, so deleting a row of 2 moves 10.
                            quantità = distintaRigaOrdineTerzo.QuantitaNecessaria / RigaOrdineTerzo.Quantita


                            ' Both updates use the same amount with opposite signs, so the
                            ' component quantity moves from used back to in preparation on the job
                            ' detail.
                            If Not FunzioniCommessa1.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, distintaRigaOrdineTerzo.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, quantità * RigaDDT.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & distintaRigaOrdineTerzo.ChiaveDettaglioRigaCommessa)
                            If Not FunzioniCommessa1.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, distintaRigaOrdineTerzo.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, -quantità * RigaDDT.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & distintaRigaOrdineTerzo.ChiaveDettaglioRigaCommessa)

                        End If


                    Next


                End If

            End If

            Dim funzioniReclami As New FunzioniReclami(Login)
            ' Removes the return rows tied to this delivery row; this is the only step that uses
            ' the separate read connection.
            If Not funzioniReclami.EliminaRigaDDTRientrodaChiaveRigaDDT(DBRead, DBdata, DBdataTran, RigaDDT) Then Throw New Exception("er_EliminaRigaDDTRientrodaChiaveRigaDDT_" & RigaDDT.Chiave)


            If AggiornaTestataDDT Then
                ' The header is refreshed only when asked, using the header key taken from the
                ' in-memory row.
                If Not Me.AggiornaTestataDDTFornitore(DBdata, DBdataTran, RigaDDT.ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTFornitore")

            End If

            DBRead.Close()

            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False; rolling back the transaction is left to the
            ' caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the exception path, where the explicit Close above was never reached.
            If Not DBRead.State = ConnectionState.Closed Then DBRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina riga ddt fornitore
    ''' </summary>
    ''' <param name="Chiave">Chiave riga ddt</param>
    ''' <param name="AggiornaTestataDDT">True se deve anche essere aggiornata la testata del DDT di riferimento, false altrimenti</param>
    ''' <param name="AggiornaAvanzamentoTestataOrdine">True se deve essere aggiornato l'avanzamento di testata ordiene di acquisto o lavorazione servizio in riferimento altrimenti false</param>
    ''' <param name="ListaKTicketPerNotifiche">output Lista dei kticket delle note da notificare</param>
    ''' <returns>True se la cancellazione è andata a buon fine, false altrimenti</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaDDTFornitore(ByVal Chiave As Integer, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                            ByRef ListaKTicketPerNotifiche As ArrayList) As Boolean

        ' This overload owns the whole unit of work: one connection carries the transaction and a
        ' second one serves reads outside it.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBdataRead As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Everything the inner overload writes goes through this transaction, so a failure at
            ' any step undoes all of it.
            DBdataTran = DBdata.BeginTransaction()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The notification list is passed through by reference, so whatever the inner overload
            ' adds to it reaches this method's caller.
            If Not Me.EliminaRigaDDTFornitore(DBdataRead, DBdata, DBdataTran, Chiave, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, ListaKTicketPerNotifiche) Then Throw New Exception("er_EliminaRigaDDTFornitore")

            ' Commits only after the whole deletion has succeeded.
            DBdataTran.Commit()

            DBdata.Close()

            DBdataRead.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, so a rollback is
            ' attempted only once it exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes both connections on the failure path as well, where the explicit Close calls
            ' were skipped.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

            If Not DBdataRead.State = ConnectionState.Closed Then
                DBdataRead.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Elimina una riga ddt fornitore e tutte le note ed informazioni che ci appartengono
    ''' </summary>
    ''' <param name="dbDataRead"></param>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <param name="AggiornaTestataDDT"></param>
    ''' <param name="AggiornaAvanzamentoTestataOrdine"></param>
    ''' <param name="ListaKTicketPerNotifiche">output Lista dei kticket delle note da notificare</param>
    ''' <returns></returns>
    Public Function EliminaRigaDDTFornitore(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, _
                                           ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByRef ListaKTicketPerNotifiche As ArrayList) As Boolean

        Try

            ' Loads the row and then its header, so both can be handed to the overload that does
            ' the actual deletion.
            Dim RigaDDT As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, Chiave, True) 'Recupero la riga del ddt

            If Not RigaDDT.Chiave > 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & Chiave)

            Dim TestataDDT As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, RigaDDT.ChiaveDDT)

            ' A missing header aborts the operation before anything is deleted.
            If Not TestataDDT.Chiave > 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & RigaDDT.ChiaveDDT)

            If Not EliminaRigaDDTFornitore(dbDataRead, DBdata, DBdataTran, RigaDDT, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine, TestataDDT, ListaKTicketPerNotifiche) Then Throw New Exception("er_EliminaRigaDDTFornitore")

            Return True

        Catch ex As Exception
            ' Logs the error and returns False without rolling back; the caller's transaction
            ' decides the outcome.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#End Region

End Class
