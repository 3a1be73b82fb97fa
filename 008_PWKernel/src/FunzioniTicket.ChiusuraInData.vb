' Closes a ticket at a given date inside a caller-supplied ODBC transaction and can first close
' its open derived tickets and, for an unresolved outcome, its dependent project tickets.
' PossibileChiudereTicketInData walks the same tree without writing, so callers can check
' beforehand whether a closure at that date would be accepted. Both functions read the current
' user, company and application from Login. Failures come back as error codes or result values
' rather than exceptions. The file also starts notification reading on a background task and wraps
' ticket deletion in its own connection and transaction.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Common
Imports System.Threading.Tasks

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Children are closed before the parent, so the parent's open-children check passes. Every
    ''' write uses the caller's transaction, and nothing is rolled back here, so the caller must
    ''' roll back on a non-empty result. TicketInteressati is shared down the recursion and collects
    ''' the key of each ticket this call closes.
    ''' </summary>
    Public Function ChiudiTicketInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Stato As StatoPrj, ByVal Esito As Esito, ByVal Utente As String, ByVal Data As Date, ByVal Nota As String, Optional ByVal TicketInteressati As List(Of Integer) = Nothing, Optional ByVal StatoChiusuraACascata As StatoPrj = Nothing) As String
        Try
            Dim Query As String
            Dim CMD As OdbcCommand
            Dim Ticket, TicketDerivato As Ticket
            Dim UtentiCoinvolti As String
            Dim ListaTicketDerivati As List(Of Ticket)
            Dim ListaDipendentiProject As List(Of Dipendenza)
            Dim risultato As String
            Dim DipendenzaFineProjectInizio As Dipendenza

            ' MAX gives DBNull when no state-changing activity exists for the ticket or its direct
            ' derived tickets. In that case any closing date is accepted.
            Dim UltimaAttivita As Object = (New OdbcCommand("SELECT MAX(DATA) FROM dt_ticket_att WHERE (CHIAVETICKET = " & Chiave & " OR  CHIAVETICKET IN (SELECT CHIAVE FROM dt_ticket WHERE TICKETORIGINE = " & Chiave & ")) AND STATOTICKETORIGINE <> STATOTICKET", DBdata, DBdataTran)).ExecuteScalar
            ' Drops the sub-second part before comparing: 10:15:30.750 becomes 10:15:30, matching
            ' the seconds-only value later written to DATACHIUSURA.
            Data = New Date(Data.Year, Data.Month, Data.Day, Data.Hour, Data.Minute, Data.Second)
            If Not UltimaAttivita.Equals(System.DBNull.Value) AndAlso Data < CDate(UltimaAttivita) Then
                Throw New Exception("er_presente_att_succ_" & Chiave & "_" & Data.ToString("yyyy-MM-dd\_HH:mm") & "<" & CDate(UltimaAttivita).ToString("yyyy-MM-dd\_HH:mm"))
            End If

            Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            If Not Ticket.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            UtentiCoinvolti = Ticket.UtentiCoinvolti
            ' Adds the closing user to the comma-separated list only if not already present, so
            ' repeated closures do not duplicate names.
            If Not UtentiCoinvolti.Split(","c).Contains(Utente) Then UtentiCoinvolti = UtentiCoinvolti & "," & Utente

            ListaTicketDerivati = Me.RecuperaListaTicketDerivati(DBdata, DBdataTran, Ticket.Chiave, True, False)

            ' When the cascade state is left at its default, any open derived ticket blocks
            ' closure. This returns a code without throwing or logging.
            If StatoChiusuraACascata.Equals(Nothing) Then
                If ListaTicketDerivati.Count > 0 Then Return "er_presentifigliaperti"
            Else
                For Each TicketDerivato In ListaTicketDerivati
                    If TicketDerivato.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then Continue For

                    ' Cascaded closures use the logged-in user and the current time, not the
                    ' Utente and Data given here. The first failing child's code is returned at
                    ' once and its siblings are left untouched.
                    risultato = Me.ChiudiTicketInData(DBdata, DBdataTran, TicketDerivato.Chiave, StatoChiusuraACascata, StatoChiusuraACascata.Esito, Login.Utente, Date.Now, "", TicketInteressati, StatoChiusuraACascata)
                    If risultato <> "" Then
                        Return risultato
                    End If
                Next

                ' Only an unresolved outcome also closes tickets linked through FineFinePos or
                ' InizioFinePos dependencies. Other dependency types are skipped.
                If CType(StatoChiusuraACascata.Esito, Esito) = FunzioniTicket.Esito.NonRisolto Then
                    ListaDipendentiProject = RecuperaDipendentiProject(DBdata, DBdataTran, Chiave)

                    If ListaDipendentiProject Is Nothing Then Throw New Exception("er_RecuperaDipendentiProject_" & Chiave)

                    For Each DipendenzaFineProjectInizio In ListaDipendentiProject
                        If Not (DipendenzaFineProjectInizio.Tipo = TipoDipendenza.FineFinePos OrElse DipendenzaFineProjectInizio.Tipo = TipoDipendenza.InizioFinePos) Then Continue For

                        TicketDerivato = Me.RecuperaTicket(DBdata, DBdataTran, DipendenzaFineProjectInizio.ChiaveTicketDipendente)
                        If Not TicketDerivato.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & DipendenzaFineProjectInizio.ChiaveTicketDipendente)

                        If TicketDerivato.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then Continue For

                        risultato = Me.ChiudiTicketInData(DBdata, DBdataTran, TicketDerivato.Chiave, StatoChiusuraACascata, StatoChiusuraACascata.Esito, Login.Utente, Date.Now, "", TicketInteressati, StatoChiusuraACascata)
                        If risultato <> "" Then
                            Return risultato
                        End If
                    Next
                End If
            End If

            ' Only stERRORE aborts; any other result from the dependency check lets the closure
            ' proceed.
            If ControllaCompletamentoDipendenze(DBdata, DBdataTran, Chiave, Stato, Ticket.Approvato) = TelnoVan.TelnoVan.stResult.stERRORE Then Throw New Exception("er_ControllaCompletamentodipendenze_" & Chiave)

            Query = "UPDATE dt_ticket SET"
            Query = Query & " PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " PWUTENTE=?,"
            Query = Query & " PWPROGRAMMA=?,"
            Query = Query & " UTENTECHIUSURA=?,"
            ' The date is inlined with invariant culture so the literal stays in year-month-day
            ' form whatever the server's regional settings.
            Query = Query & " DATACHIUSURA='" & Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Query = Query & " UTENTICOINVOLTI=?,"
            Query = Query & " STATOTICKET=?,"
            ' InCorso marks the ticket as started, while Chiuso marks it as both started and
            ' closed. Any other base state leaves both flags unchanged.
            If Stato.StatoBase = StatoBaseTicket.InCorso Then
                Query = Query & " GIAINIZIATO=1,"
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                Query = Query & " GIAINIZIATO=1,"
                Query = Query & " GIACHIUSO=1,"
            End If
            Query = Query & " AVANZAMENTO= 100,"
            Query = Query & " ESITO='" & CInt(Esito) & "'"
            Query = Query & " WHERE CHIAVE=" & Chiave
            ' ODBC binds ? placeholders by position, so the parameters below must be added in the
            ' same order as they appear in the query text. The optional DITTA placeholder comes
            ' last and is added last.
            If UsaDittaNuovo Then
                Query = Query & " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
            End If
            CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CMD.Parameters.AddWithValue("UTENTECHIUSURA", If(Utente, ""))
            CMD.Parameters.AddWithValue("UTENTICOINVOLTI", If(UtentiCoinvolti, ""))
            CMD.Parameters.AddWithValue("STATOTICKET", If(Stato.Codice, ""))
            If UsaDittaNuovo Then
                CMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            ' Zero rows, for example when the company filter excludes the ticket, is treated as a
            ' failure just like a missing key.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_ticket " & Chiave)

            ' The parent is added after its children, so the list ends up in closing order.
            If TicketInteressati IsNot Nothing Then TicketInteressati.Add(Chiave)

            ' The activity records the old state and the new state with 100 percent progress. A
            ' result of zero or less is treated as an insert failure.
            If Not InserisciAttivitaTicket(DBdata, DBdataTran, Chiave, Login.Utente, Data, Nota, TipoAttivita.Chiusura, Ticket.UtenteAssegnato, Ticket.UtenteAssegnato,
                                       Ticket.GruppoAssegnato, Ticket.StatoTicket, Stato, 100, Esito.ConPassaggio, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0,
                                       Ticket.Priorita, Ticket.Priorita, approvazioneProject.inAttesa, Nothing) > 0 Then
                Throw New Exception("er_InsAttivita")
            End If


            ' Reloaded after the update so the automatic closing actions see the new state and
            ' closing data, not the copy read before the update.
            Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            If Not Ticket.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            If Not TrovaEApplicaAzione(DBdata, DBdataTran, Ticket, AutoAzioneOrigineTicket.Chiusura) Then Throw New Exception("er_TrovaEApplicaAzione_" & AutoAzioneOrigineTicket.Chiusura & "_" & Ticket.Chiave)

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_chiuditicket"
        End Try
    End Function

    ''' <summary>
    ''' Dry run of ChiudiTicketInData: it returns stNO when closure would be refused, stSI when
    ''' allowed and stERRORE on an exception. The first result from a child that is not stSI is
    ''' passed straight up.
    ''' </summary>
    Public Function PossibileChiudereTicketInData(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction,
                                                  ByVal ChiaveTicket As Integer, ByVal DataChiusura As Date,
                                                  ByVal StatoChiusuraACascata As StatoPrj) As TelnoVan.TelnoVan.stResult
        Try
            Dim Ticket, TicketDerivato As Ticket
            Dim ListaTicketDerivati As List(Of Ticket)
            ' Uses the tree view to collect activities from every ticket on the same path as
            ' ChiaveTicket, up to eight levels. This covers more than the close routine's check,
            ' which looks only at the ticket and its direct children.
            Dim UltimaAttivita As Object = (New OdbcCommand(String.Format("SELECT MAX(A.DATA) FROM dt_ticket_att A JOIN vl_ticket_tree T 
ON {0} IN (T.L0,T.L1,T.L2,T.L3,T.L4,T.L5,T.L6,T.L7) AND A.CHIAVETICKET IN (T.L0,T.L1,T.L2,T.L3,T.L4,T.L5,T.L6,T.L7)
AND STATOTICKETORIGINE <> STATOTICKET", ChiaveTicket), DBData, DBDataTran)).ExecuteScalar
            DataChiusura = DataChiusura.Trim
            If Not UltimaAttivita.Equals(System.DBNull.Value) AndAlso DataChiusura < CDate(UltimaAttivita) Then Return TelnoVan.TelnoVan.stResult.stNO
            Ticket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
            If Not Ticket.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)
            ListaTicketDerivati = Me.RecuperaListaTicketDerivati(DBData, DBDataTran, Ticket.Chiave, True, False)
            ' Mirrors the close routine: without a cascade state, any open derived ticket answers
            ' stNO instead of an error code.
            If StatoChiusuraACascata.Equals(Nothing) Then
                If ListaTicketDerivati.Count > 0 Then Return TelnoVan.TelnoVan.stResult.stNO
            Else
                For Each TicketDerivato In ListaTicketDerivati
                    If TicketDerivato.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then Continue For
                    Dim risultato = PossibileChiudereTicketInData(DBData, DBDataTran, TicketDerivato.Chiave, DataChiusura, StatoChiusuraACascata)
                    If Not risultato = TelnoVan.TelnoVan.stResult.stSI Then Return risultato
                Next
                ' Dependent project tickets are checked only for an unresolved outcome, with the
                ' same dependency types the close routine follows.
                If CType(StatoChiusuraACascata.Esito, Esito) = Esito.NonRisolto Then
                    Dim ListaDipendentiProject As List(Of Dipendenza) = RecuperaDipendentiProject(DBData, DBDataTran, ChiaveTicket)
                    If ListaDipendentiProject Is Nothing Then Throw New Exception("er_RecuperaDipendentiProject_" & ChiaveTicket)
                    For Each DipendenzaFineProjectInizio As Dipendenza In ListaDipendentiProject
                        If Not (DipendenzaFineProjectInizio.Tipo = TipoDipendenza.FineFinePos OrElse DipendenzaFineProjectInizio.Tipo = TipoDipendenza.InizioFinePos) Then Continue For
                        Dim TicketDerivatoDip As Ticket = Me.RecuperaTicket(DBData, DBDataTran, DipendenzaFineProjectInizio.ChiaveTicketDipendente)
                        If Not TicketDerivatoDip.Chiave > 0 Then Throw New Exception("er_RecuperaTicket_" & DipendenzaFineProjectInizio.ChiaveTicketDipendente)
                        If TicketDerivatoDip.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then Continue For
                        Dim risultato = PossibileChiudereTicketInData(DBData, DBDataTran, TicketDerivatoDip.Chiave, DataChiusura, StatoChiusuraACascata)
                        If Not risultato = TelnoVan.TelnoVan.stResult.stSI Then Return risultato
                    Next
                End If
            End If
            Return TelnoVan.TelnoVan.stResult.stSI
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.stERRORE
        End Try
    End Function

    ''' <summary>
    ''' Returns as soon as the task is queued. Exceptions raised inside the background task are not
    ''' caught by this Try, which only covers queuing it. Null or empty ticket lists skip the task
    ''' entirely.
    ''' </summary>
    Public Sub LeggiNotificheNonBloccante(ByVal KTicket As List(Of Integer), ByVal UtentiInclusi As List(Of String), ByVal UtentiEsclusi As List(Of String), Optional ByVal KNotificaLimite As Integer = 0)
        Try
            If KTicket Is Nothing OrElse KTicket.Count <= 0 Then Exit Sub
            Task.Run(Sub() LeggiNotificheAsincrona(KTicket, UtentiInclusi, UtentiEsclusi, KNotificaLimite))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection and transaction around the transactional overload. The two
    ''' open-children and open-priority codes still commit and are returned to the caller. Any other
    ''' non-empty result rolls back and becomes er_eliminaticket.
    ''' </summary>
    Public Function EliminaTicket(ByVal Chiave As Integer, Optional ByVal ChiaveDocEliminato As Integer = 0) As String
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim risultato As String
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            risultato = EliminaTicket(DBData, DBDataTran, Chiave, ChiaveDocEliminato)
            If risultato <> "" AndAlso risultato <> "er_presentifigliaperti" AndAlso risultato <> "er_presentiprioritariaperti" Then Throw New Exception("er_EliminaTicket_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return risultato
        Catch ex As Exception
            ' DBDataTran is still Nothing if opening the connection failed, so only a transaction
            ' that was started is rolled back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_eliminaticket"
        Finally
            ' Closes the connection on the error path too. A successful path has already closed
            ' it, so the state check avoids closing twice.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
