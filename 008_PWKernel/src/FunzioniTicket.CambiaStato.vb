' Changes a ticket's state in the company database and records the change. The public
' CambiaStatoTicket opens a connection and transaction, hands them to the overload that works
' inside a caller's transaction, and commits only when that overload returns a positive key. The
' transactional overload checks the ticket, the state, the type and the dependencies, then builds
' a parameterised UPDATE on dt_ticket. After the update it reopens a closed parent, recalculates
' progress across the tree, removes the tree from scheduling, writes an activity, rereads the
' ticket and applies automations. CambiaStatoTicketInData makes the same kind of update at a date
' the caller gives, and the approval methods wrap or reuse the approval-change overload; the inner
' methods log their failures and return -1 or False instead of throwing.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket
#Region "Campi privati di connessione al database"

#End Region

#Region "Procedura di cambio dello stato del ticket"

    ''' <summary>
    ''' Converts Chiave with CInt, so a non-numeric key throws inside the Try and ends as -1.
    ''' Everything the inner overload writes shares the single transaction opened here, so one
    ''' commit or one rollback covers the whole state change.
    ''' </summary>
    Public Function CambiaStatoTicket(Chiave As String, Stato As StatoPrj, Avanzamento As Integer,
                                      TipoAvanz As TipoAvanzamento, Optional Nota As String = Nothing,
                         Optional ForzaAperturaSingoloTicket As Boolean = False, Optional Language As Dictionary(Of String, String) = Nothing,
                         Optional UsaDittaCespiti? As Boolean = Nothing) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBPWCondiviseConnection As New OdbcConnection
        Dim DBPWCondiviseTran As OdbcTransaction = Nothing
        Dim DBTicketCoreConnection As New OdbcConnection
        Dim DBTicketCoreTran As OdbcTransaction = Nothing
        Try

            ' apro transazione
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload logs its own errors and returns -1 without rolling back, so
            ' turning a result of 0 or less into an exception is what makes the catch undo its
            ' partial writes.
            Dim ret As Integer = CambiaStatoTicket(DBdata, DBdataTran, CInt(Chiave), Stato, Avanzamento, TipoAvanz, Nota, ForzaAperturaSingoloTicket, Language, UsaDittaCespiti)
            If ret <= 0 Then
                Throw New Exception("er_CambiaStatoTicket_" & Chiave)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return ret
            End If
        Catch ex As Exception
            ' The transaction is still Nothing only if opening the connection or starting the
            ' transaction failed, and then there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            ' Runs on every path, so the connection is closed even after a rollback or when the
            ' inner call returned -1.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works entirely on the caller's connection and transaction and never commits or rolls back.
    ''' It returns Chiave on success and -1 after logging on any failure, so the caller must roll
    ''' back on -1. It calls itself to reopen a closed parent ticket.
    ''' </summary>
    Public Function CambiaStatoTicket(DBdata As OdbcConnection, DBdataTran As OdbcTransaction, Chiave As Integer, Stato As StatoPrj, Avanzamento As Integer,
                                  TipoAvanz As TipoAvanzamento, Optional Nota As String = Nothing,
                                  Optional ForzaAperturaSingoloTicket As Boolean = False,
                                  Optional Language As Dictionary(Of String, String) = Nothing,
                                      Optional UsaDittaCespiti? As Boolean = Nothing) As Integer
        Try
            'comincio il controllo di integrità
            Dim TicketDaModificre As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            ' A ticket read back with a key of 0 or less is treated as not found, and nothing is
            ' written.
            If TicketDaModificre.Chiave <= 0 Then
                Throw New Exception("er_Recuperaticket_" & Chiave)
            End If

            'carico gli utenti coinvolti così come sono per scriverli nella tabella delle attività a scopi storici
            Dim UtentiCoinvolti As String = TicketDaModificre.UtentiCoinvolti
            Dim Azione As AutoAzioneOrigineTicket = AutoAzioneOrigineTicket.CambioStato
            ' A state code unknown to StatiTicket stops the change before any write.
            If Not StatiTicket.ContainsKey(Stato.Codice) Then Throw New Exception("er_StatoTicket_" & Stato.Codice)
            Dim TipoAttivita As TipoAttivita = TipoAttivita.CambioStato
            ' recupero la tipologia per vedere se serve ristabilire l'approvazione per il cliente
            Dim Tipologia As Tipologia = RecuperaTipologia(DBdata, DBdataTran, TicketDaModificre.Tipo)
            If String.IsNullOrWhiteSpace(Tipologia.Codice) Then Throw New Exception("er_TipologiaTicket _" & TicketDaModificre.Tipo)
            Dim Approvato As approvazioneProject = TicketDaModificre.Approvato
            ' Reopening means the old base state is Chiuso and the new one is not. For a type
            ' whose category needs approval, the pending value is used so that the dependency
            ' check below sees the approval that will apply after reopening, not the stored one.
            If TicketDaModificre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso
                Stato.StatoBase <> StatoBaseTicket.Chiuso AndAlso
                IsApproval(Tipologia.Categoria) Then
                Approvato = approvazioneProject.inAttesa
            End If
            ' Only a NonCompleto result blocks the change; any other result lets the update go
            ' ahead.
            If ControllaCompletamentoDipendenze(DBdata, DBdataTran, Chiave, Stato, Approvato) = stResult.NonCompleto Then
                Throw New Exception("er_ControllaCompletamentodipendenze_" & Chiave)
            End If
            'cominciamo l'aggiornamento
            Dim SQLString As String = "UPDATE dt_ticket SET"
            ' ODBC binds parameters by position, so each Add must stay in step with the ? fragment
            ' appended next to it. The company parameter is added last because its placeholder
            ' ends the WHERE clause.
            Dim Parametri As New List(Of Object)
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            Parametri.Add(Me.Login.Utente)
            SQLString &= " PWPROGRAMMA=?,"
            Parametri.Add(Me.Login.ApplicazioneDelTab)

            SQLString &= " UTENTICOINVOLTI=?,"
            Parametri.Add(UtentiCoinvolti)
            SQLString &= " STATOTICKET=?,"
            Parametri.Add(Stato.Codice)
            ' These fragments end with a comma because TIPOAVANZAMENTO follows with no leading
            ' comma. Other base states leave GIAINIZIATO and GIACHIUSO as they are, so this method
            ' sets those flags but never clears them.
            If Stato.StatoBase = StatoBaseTicket.InCorso Then
                SQLString &= " GIAINIZIATO=1,"
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                SQLString &= " GIAINIZIATO=1,"
                SQLString &= " GIACHIUSO=1,"
            End If
            ' Every later fragment starts with a comma, so the SET list stays valid whichever
            ' branch below is taken.
            SQLString &= " TIPOAVANZAMENTO=" & TipoAvanz
            ' Reopen branch: it clears the closing date and the closing user, resets DATAAZPREVATT
            ' to 0 and writes the caller's progress. For example, a ticket closed at 100 and
            ' reopened with Avanzamento 40 is stored with AVANZAMENTO=40.
            If TicketDaModificre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso Stato.StatoBase <> StatoBaseTicket.Chiuso Then
                SQLString &= ", DATAAZPREVATT=0"
                SQLString &= ", DATACHIUSURA=NULL"
                SQLString &= ", AVANZAMENTO=" & Avanzamento
                SQLString &= ", UTENTECHIUSURA=''"
                ' se posso annullo le approvazioni
                If IsApproval(Tipologia.Categoria) Then
                    ' Language and UsaDittaCespiti are loaded only when an approval has to be
                    ' cancelled, and only if the caller did not pass them.
                    If Language Is Nothing Then
                        ' A non-blank FORZALINGUAGESTIONE parameter overrides the login language
                        ' for the dictionary; a blank value falls back to Me.Login.Lingua.
                        Dim Forza As String = Utility.GetParameter("FORZALINGUAGESTIONE", Nothing, "GestioneTicket", True)
                        If String.IsNullOrWhiteSpace(Forza) Then Forza = Me.Login.Lingua
                        Language = Utility.GetDictionary(Forza, Me.Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                    End If
                    If Not UsaDittaCespiti.HasValue Then
                        Dim _UsaDitta As String = Utility.GetParameter("USADITTA", Nothing, "GestioneCespiti", True)
                        Dim _Valore As Boolean
                        ' USADITTA is read as a Boolean, and any text that does not parse counts
                        ' as True. For example, "False" gives False, while "no" fails to parse and
                        ' gives True.
                        Dim _Parsed As Boolean = Boolean.TryParse(_UsaDitta, _Valore)
                        UsaDittaCespiti = _Valore
                        UsaDittaCespiti = If(Not _Parsed, True, UsaDittaCespiti)
                    End If

                    ' The approval is cancelled inside the same transaction, so a failure here
                    ' also undoes the state update once the caller rolls back.
                    If Not AnnullaApprovazioneTicket(DBdata, DBdataTran, TicketDaModificre.Chiave, UsaDittaCespiti.Value, Language, 0, "", Nothing, "") Then
                        Throw New Exception("er_AnnullaApprovazioneTicket_" & TicketDaModificre.Chiave)
                    End If
                End If
                ' Azione decides which automations TrovaEApplicaAzione looks up at the end.
                Azione = AutoAzioneOrigineTicket.Riapertura
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                ' Closing branch, also taken when a closed ticket moves to another closed state:
                ' progress is forced to 100 whatever Avanzamento says, and the current user is
                ' recorded as the closer. The closing time is written as an invariant-culture
                ' literal to the minute, while PWDATA takes the database's CURRENT_TIMESTAMP.
                TipoAttivita = TipoAttivita.Chiusura
                SQLString &= ", AVANZAMENTO= 100"
                SQLString &= ", UTENTECHIUSURA=?"
                Parametri.Add(Me.Login.Utente)
                SQLString &= ", DATACHIUSURA='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
                Azione = AutoAzioneOrigineTicket.Chiusura
            Else
                ' This branch is for a change that neither reopens nor closes the ticket: only
                ' progress changes, and the closing fields keep their values.
                SQLString &= ", AVANZAMENTO=" & Avanzamento
            End If
            SQLString &= " WHERE CHIAVE=" & Chiave
            ' With UsaDittaNuovo set, only tickets with no company or with the login company can
            ' be updated. For any other ticket the update touches no rows.
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
                Parametri.Add(Me.Login.Azienda)
            End If
            Dim SQLCommand As New OdbcCommand(SQLString, DBdata, DBdataTran)
            For Each Parametro As Object In Parametri
                ' Null values are bound as empty strings; for example, a missing
                ' ApplicazioneDelTab writes '' to PWPROGRAMMA.
                SQLCommand.Parameters.AddWithValue("?", If(Parametro, ""))
            Next
            ' Exactly one row must change. A missing key, or a ticket of another company, gives 0
            ' and aborts the change.
            If SQLCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE dt_ticket " & Chiave)
            End If
            If TicketDaModificre.TicketOrigine <> 0 AndAlso Not ForzaAperturaSingoloTicket Then     'Se stiamo modificando un sottoticket ed è necessaria la propagazione dell'apertura  del ticket alla chiusura
                If TicketDaModificre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso _
                        AndAlso Stato.StatoBase <> StatoBaseTicket.Chiuso Then       'Cerco il ticket Padre solo se il ticket figlio è stato riaperto, in quanto la chiusura di un sottoticket non deve comportare la chiusura del ticket padre
                    ' The parent is read within the same transaction, after the child has been
                    ' updated.
                    Dim TicketPadre As Ticket = RecuperaTicket(DBdata, DBdataTran, TicketDaModificre.TicketOrigine)
                    If TicketPadre.Chiave <= 0 Then
                        Throw New Exception("er_Recuperaticket_" & Chiave)
                    End If
                    If TicketPadre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                        ' The parent moves to the Riaperto state returned by Me(Argomento, Tipo)
                        ' and keeps its own progress and progress type. This recursive call also
                        ' runs the parent branch, so each closed ancestor is reopened in turn as
                        ' long as Riaperto is not a closed base state; any failure on the way
                        ' aborts the whole change.
                        If CambiaStatoTicket(DBdata, DBdataTran, TicketPadre.Chiave, Me(TicketPadre.Argomento, TicketPadre.Tipo).Riaperto, TicketPadre.Avanzamento, TicketPadre.TipoAvanzamento, Nothing, False, Nothing, Nothing) <= 0 Then
                            Throw New Exception("er_CambiaStatoTicket_" & TicketPadre.Chiave)
                        End If
                    End If
                End If
            End If

            ' Progress is recalculated after the update and any reopening of the parent, so the
            ' totals of the tree reflect the new state.
            If Not RicalcolaAvanzamentiAlberoTicket(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_RicalcolaAvanzamentiAlberoTicket_" & Chiave)
            End If

            'elimina gli eventuali dati presenti sulla programmazione per il singolo ticket
            'cerco se il ticket è presente sulla programmazione
            If Not EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)
            End If

            'Inserisco il record nella tabella delle attività
            If InserisciAttivitaTicket(DBdata, DBdataTran, Chiave, Me.Login.Utente, Date.Now, Nota, TipoAttivita, "", "", "", TicketDaModificre.StatoTicket, Stato, Avanzamento, Nothing, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, TicketDaModificre.Priorita, TicketDaModificre.Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then
                Throw New Exception("er_InserisciAttivitaTicket_CAMBIOSTATO_" & Chiave)
            End If

            'rileggo il ticket con il nuovo stato per fare le azioni collegate
            Dim TicketModificato As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            ' The ticket is reread so that automations see the values written above, including the
            ' recalculated progress.
            If TicketModificato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & Chiave)
            End If
            'controllo se ci sono delle automazioni collegate al cambio di stato
            If Not TrovaEApplicaAzione(DBdata, DBdataTran, TicketModificato, Azione) Then
                Throw New Exception("er_TrovaEApplicaAzione_" & AutoAzioneOrigineTicket.CambioStato & "_" & TicketModificato.Chiave)
            End If

            ' The key itself marks success; it is always positive because a key of 0 or less was
            ' rejected earlier.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Records a state change at a given date. Compared with CambiaStatoTicket, it does not reset
    ''' approvals, reopen parents, recalculate the tree, clear scheduling, set TIPOAVANZAMENTO or
    ''' run automations. The caller owns the transaction and must roll back when the result is -1.
    ''' </summary>
    Public Function CambiaStatoTicketInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As String, Stato As StatoPrj, Avanzamento As Integer,
                                  Data As Date, Optional Nota As String = Nothing) As Integer
        Try
            'comincio il controllo di integrità
            Dim TicketDaModificre As Ticket = RecuperaTicket(DBdata, DBdataTran, CInt(Chiave))
            If TicketDaModificre.Chiave <= 0 Then
                Throw New Exception("er_Recuperaticket_" & Chiave)
            End If
            'controllo che la data sia successiva alle attività inserite dopo
            Dim SQLCommand As New OdbcCommand(String.Format("SELECT MAX(A.DATA) FROM dt_ticket_att A JOIN vl_ticket_tree T " & vbCrLf &
                                                            "ON {0} IN (T.L0,T.L1,T.L2,T.L3,T.L4,T.L5,T.L6,T.L7) AND A.CHIAVETICKET IN (T.L0,T.L1,T.L2,T.L3,T.L4,T.L5,T.L6,T.L7)", Chiave) & " AND STATOTICKETORIGINE <> STATOTICKET", DBdata, DBdataTran)
            ' The query returns the latest date of an activity that changed state in any ticket
            ' sharing a vl_ticket_tree path with Chiave. It returns DBNull when no such activity
            ' exists, and then any date is accepted.
            Dim MaxDataAtt As Object = SQLCommand.ExecuteScalar
            ' Cuts Data to whole seconds, so a time of 10:15:30.750 is compared and stored as
            ' 10:15:30.
            Data = New Date(Data.Year, Data.Month, Data.Day, Data.Hour, Data.Minute, Data.Second)
            ' A date equal to the latest activity is allowed; only a strictly earlier date is
            ' refused, so the history stays in order.
            If Not MaxDataAtt.Equals(DBNull.Value) AndAlso Data < CDate(MaxDataAtt) Then
                Throw New Exception("er_presente_att_succ_" & Chiave & "_" & Data.ToString("yyyy-MM-dd\_HH:mm") & ">" & CDate(MaxDataAtt).ToString("yyyy-MM-dd\_HH:mm"))
            End If


            'carico gli utenti coinvolti così come sono per scriverli nella tabella delle attività a scopi storici
            Dim UtentiCoinvolti As String = TicketDaModificre.UtentiCoinvolti
            ' The user is looked up as a whole code in the comma-separated list.
            If Array.IndexOf(UtentiCoinvolti.Split(","c), Me.Login.Utente) < 0 Then UtentiCoinvolti += "," & Me.Login.Utente
            If Not StatiTicket.ContainsKey(Stato.Codice) Then Throw New Exception("er_StatoTicket_" & Stato.Codice)
            Dim TipoAttivita As TipoAttivita = TipoAttivita.CambioStato
            'cominciamo l'aggiornamento
            Dim SQLString As String = "UPDATE dt_ticket SET"
            Dim Parametri As New List(Of Object)
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            Parametri.Add(Me.Login.Utente)
            SQLString &= " PWPROGRAMMA=?,"
            Parametri.Add(Me.Login.ApplicazioneDelTab)

            SQLString &= " UTENTICOINVOLTI=?,"
            Parametri.Add(UtentiCoinvolti)
            If Stato.StatoBase = StatoBaseTicket.InCorso Then
                SQLString &= " GIAINIZIATO=1,"
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                SQLString &= " GIAINIZIATO=1,"
                SQLString &= " GIACHIUSO=1,"
            End If
            ' STATOTICKET comes last here with no trailing comma, which is why the GIAINIZIATO and
            ' GIACHIUSO fragments come before it.
            SQLString &= " STATOTICKET=?"
            Parametri.Add(Stato.Codice)
            If TicketDaModificre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso Stato.StatoBase <> StatoBaseTicket.Chiuso Then
                SQLString &= ", DATAAZPREVATT=0"
                SQLString &= ", DATACHIUSURA=NULL"
                SQLString &= ", AVANZAMENTO=" & Avanzamento
                SQLString &= ", UTENTECHIUSURA=''"
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                TipoAttivita = TipoAttivita.Chiusura
                SQLString &= ", AVANZAMENTO= 100"
                SQLString &= ", UTENTECHIUSURA=?"
                Parametri.Add(Me.Login.Utente)
                ' The closing date is the caller's Data to the minute, not the current time.
                SQLString &= ", DATACHIUSURA='" & Data.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                SQLString &= ", AVANZAMENTO=" & Avanzamento
            End If
            SQLString &= " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then
                SQLString &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
                Parametri.Add(Me.Login.Azienda)
            End If
            Dim SQLCommand2 As New OdbcCommand(SQLString, DBdata, DBdataTran)
            For Each Parametro As Object In Parametri
                SQLCommand2.Parameters.AddWithValue("?", If(Parametro, ""))
            Next
            If SQLCommand2.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE dt_ticket " & Chiave)
            End If

            ' The activity carries Data, so the history places the change at the requested time
            ' and not at the time of the call.
            If InserisciAttivitaTicket(DBdata, DBdataTran, CInt(Chiave), Me.Login.Utente, Data, Nota, TipoAttivita, "", "", "", TicketDaModificre.StatoTicket, Stato, Avanzamento, Nothing, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, TicketDaModificre.Priorita, TicketDaModificre.Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then
                Throw New Exception("er_InserisciAttivitaTicket_CAMBIOSTATO_" & Chiave)
            End If

            ' CInt cannot fail here, because Chiave already passed CInt when the ticket was read.
            Return CInt(Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Procedure Hook di cambio stato approvazione per i ticket"

    ''' <summary>
    ''' Opens the company connection and two more connections, both from Login.DBString, each with
    ''' its own transaction, and passes all six to the transactional overload. These are separate
    ''' transactions, committed one after another in the order company, shared, core.
    ''' </summary>
    Public Function CambiaStatoApprovazioneTicket(Chiave As Integer, Approvato As approvazioneProject, UsaDittaPerCespiti As Boolean,
                                                  Language As Dictionary(Of String, String), CodiceOspite As String, GruppoAccesso As String, EntitaCollegate As List(Of Tuple(Of String, String)),
                                                  Extra As LinkApprovalExtra, Optional NotaUtente As String = "") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBPWCondiviseConnection As New OdbcConnection
        Dim DBPWCondiviseTran As OdbcTransaction = Nothing
        Dim DBTicketCoreConnection As New OdbcConnection
        Dim DBTicketCoreTran As OdbcTransaction = Nothing
        Try

            ' apro transazione
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBPWCondiviseConnection.ConnectionString = Me.Login.DBString
            DBPWCondiviseConnection.Open()
            DBPWCondiviseTran = DBPWCondiviseConnection.BeginTransaction

            DBTicketCoreConnection.ConnectionString = Me.Login.DBString
            DBTicketCoreConnection.Open()
            DBTicketCoreTran = DBTicketCoreConnection.BeginTransaction

            If Not CambiaStatoApprovazioneTicket(DBdata, DBdataTran, DBPWCondiviseConnection, DBPWCondiviseTran, DBTicketCoreConnection, DBTicketCoreTran,
                                                 Chiave, Approvato, UsaDittaPerCespiti, Language, CodiceOspite, GruppoAccesso, EntitaCollegate, Extra, NotaUtente) Then
                Throw New Exception("er_CambiaStatoApprovazioneTicket_" & Chiave)
            Else
                DBdataTran.Commit()
                ' Each transaction reference is set to Nothing once it has committed, so that if a
                ' later commit throws, the catch does not try to roll back a transaction that is
                ' already complete.
                DBdataTran = Nothing
                DBPWCondiviseTran.Commit()
                DBPWCondiviseTran = Nothing
                DBTicketCoreTran.Commit()
                DBdata.Close()
                DBPWCondiviseConnection.Close()
                DBTicketCoreConnection.Close()
                Return True
            End If
        Catch ex As Exception
            ' Rolls back each transaction whose reference is still set; those that never started
            ' are Nothing and are skipped.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            If Not DBPWCondiviseTran Is Nothing Then DBPWCondiviseTran.Rollback()
            If Not DBTicketCoreTran Is Nothing Then DBTicketCoreTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Closes any connection still open, whether the method succeeded or failed.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBPWCondiviseConnection.State <> ConnectionState.Closed Then DBPWCondiviseConnection.Close()
            If DBTicketCoreConnection.State <> ConnectionState.Closed Then DBTicketCoreConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Puts the approval back to inAttesa using only the caller's company connection and
    ''' transaction. The shared and core connections, their transactions and Extra are passed as
    ''' Nothing. CambiaStatoTicket calls it when reopening and passes 0 as CodiceOspite and empty
    ''' values for the rest.
    ''' </summary>
    Public Function AnnullaApprovazioneTicket(DBData As OdbcConnection, DBDataTran As OdbcTransaction, Chiave As Integer, UsaDittaPerCespiti As Boolean,
                                              Language As Dictionary(Of String, String), CodiceOspite As String, GruppoAccesso As String, EntitaCollegate As List(Of Tuple(Of String, String)),
                                              Optional NotaUtente As String = "") As Boolean
        Return CambiaStatoApprovazioneTicket(DBData, DBDataTran, Nothing, Nothing, Nothing, Nothing, Chiave, approvazioneProject.inAttesa, UsaDittaPerCespiti, Language, CodiceOspite, GruppoAccesso, EntitaCollegate, Nothing, NotaUtente)
    End Function


#End Region

#Region "Allegati dei ticket"

#End Region

End Class
