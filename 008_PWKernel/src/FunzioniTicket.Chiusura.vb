' Reassigns tickets and changes who is involved in them, and closes tickets, all inside ODBC
' transactions. AssegnaECoinvolgiSuTicket works out the involved-user differences, rewrites the
' ticket row, sends assignment and involvement mails, and passes the same changes down to derived
' tickets. It then logs an activity and clears the ticket tree from the schedule. The
' parameterless ChiudiTicket overload opens its own connection and transaction and calls the
' transactional overload. That overload delegates to ChiudiTicketInData and then hands the
' collected notifications to LeggiNotificheNonBloccante.
Imports System.Data
Imports System.Data.Odbc
Imports Telerik.Web.UI
Imports TelnoVan.TelnoVan
Imports System.Web
Imports Siberix
Imports eltelix.FileManager
Imports System.Linq


Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back. Every failure is
    ''' logged and reported as False, so the caller must roll back. Utente takes precedence over
    ''' Gruppo; if both are blank, the ticket is unassigned.
    ''' </summary>
    Public Function AssegnaECoinvolgiSuTicket(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByRef DbSys As OdbcConnection, _
                                               Chiave As String, _
                                               Utente As String, _
                                               Gruppo As String, _
                                               NuoviUtentiCoinvoltiExt As IEnumerable(Of String), _
                                               StatoTicket As StatoPrj, _
                                               ForzaSuFigli As Boolean, _
                                               UtentiEscludinotifiche As IEnumerable(Of String), _
                                               Nota As String, _
                                               Optional ListaParametri As Dictionary(Of String, String) = Nothing, Optional Language As Dictionary(Of String, String) = Nothing) As Boolean

        Try
            ' Kept as a local copy so the lambdas below that build the note can resolve user
            ' names.
            Dim DbSysLocale As OdbcConnection = DbSys
            Dim DettTicket As Ticket = RecuperaTicket(DBdata, DBdataTran, CInt(Chiave))
            ' A key of zero or less means no ticket was loaded.
            If Not (DettTicket.Chiave > 0) Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim FunzPeg As New FunzioniPegasoWeb(Login)
            Dim StrutturaCodice As New FunzioniPegasoWeb.StrutturaUtente
            ' A blank Utente is allowed and means the ticket is not assigned to a single user. A
            ' non-blank one must resolve to a user with a code.
            If Not String.IsNullOrWhiteSpace(Utente) AndAlso String.IsNullOrWhiteSpace(FunzPeg.RecuperaUtente(DbSys, Utente).Codice) Then
                Throw New Exception("er_RecuperaUtente_" & Utente)
            End If

            ' Splitting an empty column yields one empty string; the filter drops it so an empty
            ' list stays empty.
            Dim UtentiPrecedentiCoinvolti As List(Of String) = (DettTicket.UtentiCoinvolti.Split(",") _
                                                         .Where(Function(U) Not String.IsNullOrWhiteSpace(U))).ToList

            'costruisco lista utenti coinvolti capendo quali offliner/online considerare
            Dim NuoviUtentiCoinvolti As IEnumerable(Of String) = (NuoviUtentiCoinvoltiExt.Union({Login.Utente, Utente}) _
                                        .Where(Function(U) Not String.IsNullOrWhiteSpace(U))).ToList
            ' For a ticket derived from another one, the origin ticket's involved users are merged
            ' in so they are never counted as removed. The origin ticket must exist.
            If DettTicket.TicketOrigine > 0 Then
                Dim TicketOfflineRel As Ticket = RecuperaTicket(DBdata, DBdataTran, DettTicket.TicketOrigine)
                If Not (TicketOfflineRel.Chiave > 0) Then Throw New Exception("er_RecuperaTicket_" & DettTicket.TicketOrigine)
                NuoviUtentiCoinvolti = NuoviUtentiCoinvolti.Union(TicketOfflineRel.UtentiCoinvolti.Split(",") _
                                                                  .Where(Function(U) Not String.IsNullOrWhiteSpace(U)))
            End If

            ' Worked example: previous "A,B", new {A,C} gives C to add and B to remove. These two
            ' lists drive the early exit, the mails, the propagation to derived tickets and the
            ' activity note.
            Dim UtentiDaAggiungere As IEnumerable(Of String) = (From U In NuoviUtentiCoinvolti Where Not UtentiPrecedentiCoinvolti.Contains(U) _
                                                                Where Not String.IsNullOrWhiteSpace(U)).ToList
            Dim UtentiDaTogliere As IEnumerable(Of String) = (From U In UtentiPrecedentiCoinvolti Where Not NuoviUtentiCoinvolti.Contains(U) _
                                                               Where Not String.IsNullOrWhiteSpace(U)).ToList

            'Se ho impostato una data di inizio gestione che non è ancora stata utilizzata perchè questo è il primo avanzamento , tengo sempre conto dell'iniziogestione originale
            Dim DataInizioGestione As Boolean = Not Utility.IsDate(CStr(DettTicket.DataInzioGestione))
            ' Nothing about assignment or involvement changes, so only the state is updated when
            ' its code differs. A CambiaStatoTicket result of 0 or less is a failure. This path
            ' skips the dependency check, the mails, the derived tickets, the activity log and the
            ' schedule cleanup.
            If DettTicket.GruppoAssegnato = Gruppo AndAlso DettTicket.UtenteAssegnato = Utente AndAlso UtentiDaAggiungere.Count = 0 AndAlso UtentiDaTogliere.Count = 0 Then
                If StatoTicket.Codice <> DettTicket.StatoTicket.Codice AndAlso CambiaStatoTicket(DBdata, DBdataTran, CInt(Chiave), StatoTicket, DettTicket.Avanzamento, DettTicket.TipoAvanzamento, Nothing, False, Nothing, Nothing) <= 0 Then Throw New Exception("er_CambiaStatoTicket_" & Chiave & "_" & StatoTicket.Codice)
                Return True
            Else
                ' When assignment or involvement changes, the target state must pass the
                ' dependency check first.
                If ControllaCompletamentoDipendenze(DBdata, DBdataTran, CInt(Chiave), StatoTicket, DettTicket.Approvato) = stResult.NOK Then
                    Throw New Exception("er_ControllaCompletamentodipendenze_" & Chiave)
                End If
            End If


            ' ODBC placeholders are positional. Each AddWithValue below must run in the same order
            ' as its "?" is appended to Sql, or values land in the wrong columns.
            Dim Comm As New OdbcCommand("", DBdata, DBdataTran)
            Dim Sql As String = "UPDATE dt_ticket SET"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE=?,"
            Comm.Parameters.AddWithValue("?", Login.Utente)
            Sql = Sql & " PWPROGRAMMA=?,"
            Comm.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            Sql = Sql & " UTENTICOINVOLTI=?"
            ' The stored list is the full new set, not the previous list plus additions.
            Comm.Parameters.AddWithValue("?", String.Join(",", NuoviUtentiCoinvolti))

            ' Assigning a user clears the group. The state is always written in this branch.
            If Utente <> "" Then
                Sql = Sql & " ,UTENTEASSEGNATO=?"
                Comm.Parameters.AddWithValue("?", Utente)
                Sql = Sql & " ,GRUPPOASSEGNATO=''"
                Sql = Sql & " ,STATOTICKET=?"
                Comm.Parameters.AddWithValue("?", StatoTicket.Codice)

                ' The assignment date and the started/closed flags are set only when the assigned
                ' user actually changes.
                If Not (DettTicket.UtenteAssegnato = Utente) Then
                    ' The date is written as a literal formatted with the invariant culture, so
                    ' the text does not depend on the server locale.
                    Sql = Sql & " ,DATAASSEGNAZIONE='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
                    If StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                        Sql = Sql & " ,GIAINIZIATO=1"
                    ElseIf StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                        Sql = Sql & " ,GIAINIZIATO=1"
                        Sql = Sql & " ,GIACHIUSO=1"
                    End If
                End If
                ' The start-of-handling date is written only if the ticket has none yet and the
                ' new state is in progress. It goes in as a yyyyMMdd number without quotes.
                If DataInizioGestione AndAlso StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                    Sql = Sql & ", DATAINIZIOGEST=" & Date.Now.ToString("yyyyMMdd")
                End If
            ElseIf Trim(Gruppo) <> "" Then
                Sql = Sql & " ,UTENTEASSEGNATO=''"
                Sql = Sql & " ,GRUPPOASSEGNATO=?"
                Comm.Parameters.AddWithValue("?", Trim(Gruppo))
                If Not (DettTicket.GruppoAssegnato = Trim(Gruppo)) Then
                    Sql = Sql & " ,DATAASSEGNAZIONE='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
                    Sql = Sql & " ,STATOTICKET=?"
                    Comm.Parameters.AddWithValue("?", StatoTicket.Codice)
                    If StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                        Sql = Sql & " ,GIAINIZIATO=1"
                    ElseIf StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                        Sql = Sql & " ,GIAINIZIATO=1"
                        Sql = Sql & " ,GIACHIUSO=1"
                    End If
                End If
                If DataInizioGestione AndAlso StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                    Sql = Sql & ", DATAINIZIOGEST=" & Date.Now.ToString("yyyyMMdd")
                End If
            Else
                ' With neither user nor group, the ticket is unassigned and its assignment date is
                ' nulled.
                Sql = Sql & " ,UTENTEASSEGNATO=''"
                Sql = Sql & " ,GRUPPOASSEGNATO=''"
                ' An in-progress ticket that loses its assignee is moved to the pause state for
                ' its topic and type. StatoTicket is replaced, so the mails and the activity
                ' record below use the pause state.
                If DettTicket.StatoTicket.StatoBase = StatoBaseTicket.InCorso AndAlso
                   (Not String.IsNullOrWhiteSpace(DettTicket.UtenteAssegnato) OrElse Not String.IsNullOrWhiteSpace(DettTicket.GruppoAssegnato)) Then
                    StatoTicket = Me(DettTicket.Argomento, DettTicket.Tipo).Pausa
                    Sql = Sql & " ,STATOTICKET=?"
                    Comm.Parameters.AddWithValue("?", StatoTicket.Codice)
                End If
                Sql = Sql & " ,DATAASSEGNAZIONE=NULL"
            End If


            Sql = Sql & " WHERE CHIAVE=?"
            Comm.Parameters.AddWithValue("?", CInt(Chiave))
            ' With the company filter, only rows of the login's company or rows with a blank
            ' company match.
            If UsaDittaNuovo Then
                Sql = Sql & " AND (DITTA=? OR DITTA='')"
                Comm.Parameters.AddWithValue("?", Login.Azienda)
            End If
            Comm.CommandText = Sql
            ' Exactly one row must be updated. Zero rows, for example a ticket of another company,
            ' aborts the operation.
            If Not (Comm.ExecuteNonQuery = 1) Then Throw New Exception("er_UPDATE_dt_ticket_" & Chiave)


            Dim UtenteEsclusoCapogruppo As String = ""

            ' Draft tickets send no mails.
            If StatoTicket.StatoBase <> StatoBaseTicket.Bozza Then
                ' AndAlso binds tighter than OrElse. No mail is sent when the group is unchanged
                ' and either nothing is assigned, the user is unchanged, or the new user is the
                ' caller. Example: group "HELP" kept while the user moves from A to B (not the
                ' caller) sends the mail.
                If Not ((Utente = "" AndAlso Gruppo = "" OrElse DettTicket.UtenteAssegnato = Utente OrElse Utente = Login.Utente) AndAlso Trim(DettTicket.GruppoAssegnato) = Trim(Gruppo)) Then
                    'invio mail assegnazione per cui non fanno parte del gruppo precedente
                    If Not InviaMailAssegnazione(DBdata, DBdataTran, DettTicket.Chiave, Utente, Gruppo) Then
                        ' A failed mail is only logged as a warning and does not abort the
                        ' assignment.
                        Utility.LogRecord("ticket", "er_InviaMailAssegnazione_" & Chiave, LogLevel.Warn, "PWNET")
                    End If
                    ' Whoever received the assignment mail, the user or every member of the group,
                    ' is added to the exclusion list so they do not also get an involvement mail.
                    If Utente <> "" Then
                        UtentiEscludinotifiche = UtentiEscludinotifiche.Union({Utente})
                    ElseIf Gruppo <> "" Then
                        UtentiEscludinotifiche = UtentiEscludinotifiche.Union(FunzPeg.RecuperaUtentiGruppo(Gruppo, "").Cast(Of String))
                    End If
                End If

                For Each UtenteCoinvolto In UtentiDaAggiungere

                    ' The caller and excluded users are skipped.
                    If Not UtentiEscludinotifiche.Contains(UtenteCoinvolto) AndAlso Not (Login.Utente = UtenteCoinvolto) Then
                        If Not InviaMailCoinvolgimento(DBdata, DBdataTran, DettTicket.Chiave, UtenteCoinvolto) Then
                            Utility.LogRecord("ticket", "er_InviaMailCoinvolgimento_" & Chiave, LogLevel.Warn, "PWNET")
                        End If
                    End If
                Next
            End If

            ' Parameters are loaded only when the caller did not pass them; they are needed for
            ' the language choice below.
            If ListaParametri Is Nothing Then
                ListaParametri = Utility.GetParameters("GestioneTicket", "", True)
            End If

            Dim ListaTicketDerivati As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, CInt(Chiave), False, False)

            ' Nothing means the lookup failed; an empty list just means there are no derived
            ' tickets.
            If ListaTicketDerivati Is Nothing Then
                Throw New Exception("er_RecuperaListaTicketDerivati_" & Chiave)
            End If

            For Each DettTicketDerivato As Ticket In ListaTicketDerivati
                ' Each derived ticket gets the same additions and removals. Users who just
                ' received an involvement mail here are added to the exclusion list so they are
                ' not mailed again for each child.
                CambiaCoinvoltiSuTicket(DBdata, DBdataTran, DbSys, DettTicketDerivato.Chiave, UtentiDaAggiungere, UtentiDaTogliere, ForzaSuFigli, If(UtentiEscludinotifiche, New String() {}).Union(If(UtenteEsclusoCapogruppo = "", New String() {}, New String() {UtenteEsclusoCapogruppo}).Union(UtentiDaAggiungere)), ListaParametri, Language)
            Next

            ' A change of user or group is logged as an assignment activity. A change limited to
            ' involved users is logged as an involvement activity whose note lists the names.
            If Utente <> DettTicket.UtenteAssegnato OrElse Gruppo <> DettTicket.GruppoAssegnato Then
                If Not InserisciAttivitaTicket(DBdata, DBdataTran, DettTicket.Chiave, Login.Utente, Date.Now, Nota, TipoAttivita.Assegnazione, DettTicket.UtenteAssegnato, Utente, Gruppo, DettTicket.StatoTicket, StatoTicket, DettTicket.Avanzamento, Esito.Nessuno, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, DettTicket.Priorita, DettTicket.Priorita, approvazioneProject.inAttesa, Nothing) > 0 Then Throw New Exception("er_InsAttivita")
            ElseIf UtentiDaAggiungere.Count <> 0 OrElse UtentiDaTogliere.Count <> 0 Then
                If Language Is Nothing Then
                    ' A non-blank FORZALINGUAGESTIONE parameter overrides the login language for
                    ' the dictionary.
                    Dim Lingua As String = If(ListaParametri.ContainsKey("FORZALINGUAGESTIONE") AndAlso (ListaParametri("FORZALINGUAGESTIONE") & "").Trim <> "", ListaParametri("FORZALINGUAGESTIONE"), Login.Lingua)
                    Language = Utility.GetDictionary(Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                End If
                ' The note is HTML. Blank lines separate the caller's text from each list, and
                ' each user is shown as "- Nome Cognome".
                If Nota <> "" Then Nota = Nota & "<br/><br/>"
                If UtentiDaAggiungere.Count > 0 Then
                    ' A missing dictionary entry falls back to the key itself as the heading.
                    Nota = Nota & (If(Language.ContainsKey("nuoviutenticoinvolti"), Language("nuoviutenticoinvolti"), "nuoviutenticoinvolti")) & "<br/>" & String.Join("<br/>", UtentiDaAggiungere.Select(Function(e) FunzPeg.RecuperaUtente(DbSysLocale, e)).Select(Function(e) "- " & e.Nome & " " & e.Cognome))
                End If
                If UtentiDaTogliere.Count > 0 Then
                    If Nota <> "" Then Nota = Nota & "<br/><br/>"
                    Nota = Nota & (If(Language.ContainsKey("utentirimossi"), Language("utentirimossi"), "utentirimossi")) & "<br/>" & String.Join("<br/>", UtentiDaTogliere.Select(Function(e) FunzPeg.RecuperaUtente(DbSysLocale, e)).Select(Function(e) "- " & e.Nome & " " & e.Cognome))
                End If

                If Not InserisciAttivitaTicket(DBdata, DBdataTran, DettTicket.Chiave, Login.Utente, Date.Now, Nota, TipoAttivita.AggCoinvolti, DettTicket.UtenteAssegnato, DettTicket.UtenteAssegnato, DettTicket.GruppoAssegnato, DettTicket.StatoTicket, StatoTicket,
                                           DettTicket.Avanzamento, Esito.Nessuno, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, DettTicket.Priorita, DettTicket.Priorita, approvazioneProject.inAttesa, Nothing) > 0 Then Throw New Exception("er_InsAttivita")
            End If

            ' Runs on every non-early path. A failure here also fails the whole call.
            If Not EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, CInt(Chiave)) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Owns the connection and transaction. It commits only on success or on the two non-blocking
    ''' codes, which are returned to the caller after the commit. Any other failure rolls back and
    ''' returns "er_chiuditicket".
    ''' </summary>
    Public Function ChiudiTicket(Chiave As Integer, Stato As StatoPrj, Esito As Esito, Nota As String, Optional StatoChiusuraACascata As StatoPrj = Nothing) As String
        Dim Conn As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            DBDataTran = Conn.BeginTransaction

            Dim res As String = ChiudiTicket(Conn, DBDataTran, Chiave, Stato, Esito, Nota, StatoChiusuraACascata)

            ' The open-children and open-priority codes still commit, so whatever was written
            ' before they were returned is kept.
            If res <> "" AndAlso res <> "er_presentifigliaperti" AndAlso res <> "er_presentiprioritariaperti" Then
                Throw New Exception("er_ChiudiTicket_" & Chiave)
            End If

            DBDataTran.Commit()
            Conn.Close()

            Return res

        Catch ex As Exception
            ' The transaction is Nothing if opening the connection failed, so there is nothing to
            ' roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_chiuditicket"
        Finally
            'Chiudo la connessione
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's transaction without committing it. Returns "" on success; otherwise the
    ''' code from ChiudiTicketInData, or "er_chiuditicket" when no code was set.
    ''' </summary>
    Public Function ChiudiTicket(ByRef DBdata As OdbcConnection, _
                                        ByRef DbDataTran As OdbcTransaction, _
                                        Chiave As Integer, _
                                        Stato As StatoPrj, _
                                        Esito As Esito, _
                                        Nota As String, _
                                        Optional StatoChiusuraACascata As StatoPrj = Nothing) As String
        Dim Ris As String = ""
        Try

            ' ChiudiTicketInData fills this list, and it is then passed on for the current user.
            Dim ListaNotifiche As New List(Of Integer)
            Ris = ChiudiTicketInData(DBdata, DbDataTran, Chiave, Stato, Esito, Login.Utente, Date.Now, Nota, ListaNotifiche, StatoChiusuraACascata)
            ' Any non-empty code aborts before notifications are handled, and the code is kept in
            ' Ris for the return value.
            If Ris <> "" Then Throw New Exception("er_ChiudiTicketInData")

            LeggiNotificheNonBloccante(ListaNotifiche, {Login.Utente}.ToList, Nothing, 0)

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' If notification handling throws after a successful close, Ris is still "" and the
            ' generic code is returned.
            Return If(Ris <> "", Ris, "er_chiuditicket")
        End Try

    End Function

End Class
