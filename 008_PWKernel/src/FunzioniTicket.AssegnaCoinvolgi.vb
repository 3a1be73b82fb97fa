' Assigns tickets to a user or group and maintains each ticket's comma-separated list of involved
' users in the UTENTICOINVOLTI column of dt_ticket, writing through ODBC connections and
' transactions supplied by the caller. AssegnaTicket updates one ticket's assignment, state and
' involved list, mails the assignee and the newly involved users, then copies the involved users
' down to the project's task tree. CambiaCoinvoltiSuTicket adds and removes involved users,
' records the change as a ticket activity and recurses into derived tickets. The
' AssegnaECoinvolgiSuTicket entry points open the connections, and in one case the transaction,
' and then delegate. Every method catches its own exceptions, logs them and returns False, so
' callers must check the result and roll back when they own the transaction.
Imports TelnoVan.FunzioniXml
Imports TelnoVan.TelnoVan
Imports TelnoVan.FunzioniLog

Partial Public Class FunzioniTicket


    ''' <summary>
    ''' Returns True only when all of these hold: the ticket exists, a named user exists, the
    ''' dependency check does not report ERRORE, the ticket update and every task update each touch
    ''' exactly one row, and the scheduling tree is removed. Mail failures are only logged.
    ''' DBdataTran is never committed or rolled back here, so on False the caller must undo any
    ''' partial writes.
    ''' </summary>
    Public Function AssegnaTicket(ByRef DBdata As Odbc.OdbcConnection,
                                  ByRef DBdataTran As Odbc.OdbcTransaction,
                                  ByRef DbSys As Odbc.OdbcConnection,
                                  Chiave As String,
                                  Utente As String,
                                  Gruppo As String,
                                  UtentiDaCoinvolgere As String,
                                  StatoTicket As StatoPrj) As Boolean
        Try
            Dim T As Ticket = Me.RecuperaTicket(DBdata, DBdataTran, Chiave)
            ' A non-positive Chiave on the returned ticket is treated as not found.
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim Fpw As New FunzioniPegasoWeb(Me.Login)

            Dim Struttura As New FunzioniPegasoWeb.StrutturaUtente
            ' A blank Utente skips this check and means the ticket goes to a group or to nobody. A
            ' non-blank Utente must resolve to a user record with a non-blank code in the system
            ' database.
            If Not String.IsNullOrWhiteSpace(Utente) _
                AndAlso String.IsNullOrWhiteSpace(Fpw.RecuperaUtente(DbSys, Utente).Codice) _
                Then
                Throw New Exception("er_RecuperaUtente_" & Utente)
            End If

            'Ricavo gli utenti coinvolti già presenti
            Dim UtentiGiaCoinvolti As List(Of String) = (From U As String In T.UtentiCoinvolti.Split(",") Where Not String.IsNullOrWhiteSpace(U)).ToList

            'Aggiungo il nuovo utente assegnato
            Dim NuovaListaUtentiCoinvolti As List(Of String) = (From U As String In UtentiGiaCoinvolti Select U).Union(From U As String In UtentiDaCoinvolgere.Split(",") Where Not String.IsNullOrWhiteSpace(U)).ToList
            ' Union already removes duplicates between the stored and requested users, and the
            ' acting user and the assignee are then appended if they are absent. Example: stored
            ' "a,b", requested "b,c", acting user d and assignee a give a,b,c,d.
            If Not NuovaListaUtentiCoinvolti.Contains(Me.Login.Utente) Then NuovaListaUtentiCoinvolti.Add(Me.Login.Utente)
            If Not NuovaListaUtentiCoinvolti.Contains(Utente) Then NuovaListaUtentiCoinvolti.Add(Utente)

            ' Holds only the users that were not stored before: c,d in the example above. It
            ' drives the involvement mails further down.
            Dim NuoviUtentiCoinvolti As List(Of String) = NuovaListaUtentiCoinvolti.Except(UtentiGiaCoinvolti).ToList

            Dim AttivaDatainizioGest As Boolean = False
            ' The management start date is written only once: when it is still zero or negative
            ' and the new state is in progress, as the DATAINIZIOGEST clause below shows.
            If T.DataInzioGestione <= 0 Then AttivaDatainizioGest = True

            ' Only an ERRORE result stops the assignment; any other result lets it go ahead.
            If Me.ControllaCompletamentoDipendenze(DBdata, DBdataTran, Chiave, StatoTicket, T.Approvato) = stResult.ERRORE Then
                Throw New Exception("er_ControllaCompletamentodipendenze_" & Chiave)
            End If

            Dim Parametri As New List(Of Odbc.OdbcParameter)
            Dim Sql As String
            Sql = "UPDATE dt_ticket SET"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Parametri.Add(New Odbc.OdbcParameter("PWUTENTE", Me.Login.Utente & ""))
            Sql &= " PWPROGRAMMA=?,"
            Parametri.Add(New Odbc.OdbcParameter("PWPROGRAMMA", Me.Login.ApplicazioneDelTab & ""))
            ' User and group assignment exclude each other. A user wins and clears the group;
            ' otherwise a non-blank, trimmed group clears the user; otherwise both are cleared.
            If Utente <> "" Then
                Sql &= " UTENTEASSEGNATO=?,"
                Parametri.Add(New Odbc.OdbcParameter("UTENTEASSEGNATO", Utente))
                Sql &= " GRUPPOASSEGNATO='',"
            ElseIf (Gruppo & "").Trim <> "" Then
                Sql &= " UTENTEASSEGNATO='',"
                Sql &= " GRUPPOASSEGNATO=?,"
                Parametri.Add(New Odbc.OdbcParameter("GRUPPOASSEGNATO", (Gruppo).Trim))
            Else
                Sql &= " UTENTEASSEGNATO='',"
                Sql &= " GRUPPOASSEGNATO='',"
            End If
            Sql &= " STATOTICKET=?,"
            Parametri.Add(New Odbc.OdbcParameter("STATOTICKET", StatoTicket.Codice & ""))
            ' An in-progress state sets GIAINIZIATO, and a closed state sets both GIAINIZIATO and
            ' GIACHIUSO. Other states leave the flags as they are, so this statement never resets
            ' them.
            If StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                Sql &= " GIAINIZIATO=1,"
            ElseIf StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                Sql &= " GIAINIZIATO=1,"
                Sql &= " GIACHIUSO=1,"
            End If
            Sql &= " UTENTICOINVOLTI=?,"
            Parametri.Add(New Odbc.OdbcParameter("UTENTICOINVOLTI", String.Join(",", NuovaListaUtentiCoinvolti)))
            ' The assignment time is embedded as a quoted, invariant-culture literal accurate to
            ' the minute. DATAINIZIOGEST is written as an unquoted eight-digit yyyyMMdd number.
            Sql &= " DATAASSEGNAZIONE='" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'"
            If AttivaDatainizioGest AndAlso StatoTicket.StatoBase = StatoBaseTicket.InCorso Then
                Sql &= ", DATAINIZIOGEST=" & Date.Now.ToString("yyyyMMdd")
            End If
            ' CInt throws for a non-numeric Chiave, and that exception lands in the Catch. With
            ' UsaDittaNuovo the row must belong to the login company or have an empty DITTA.
            Sql &= " WHERE CHIAVE=" & CInt(Chiave)
            If Me.UsaDittaNuovo Then
                Sql &= " AND (DITTA=? OR DITTA='')"
                Parametri.Add(New Odbc.OdbcParameter("DITTA", Me.Login.Azienda & ""))
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddRange(Parametri.ToArray)

            ' Exactly one row must change. Zero rows, from a wrong key or company, or more than
            ' one row aborts the operation before any mail is sent.
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE_dt_ticket_" & Chiave)
            End If

            ' Draft tickets send no mail at all. AndAlso binds tighter than OrElse, so the
            ' assignment mail goes out in two cases: the assignee changed to someone other than
            ' the acting user, or the trimmed group changed.
            If StatoTicket.StatoBase <> StatoBaseTicket.Bozza Then
                If T.UtenteAssegnato <> Utente AndAlso Utente <> Me.Login.Utente _
                    OrElse
                    (T.GruppoAssegnato & "").Trim <> (Gruppo & "").Trim Then
                    If Not InviaMailAssegnazione(DBdata, DBdataTran, T.Chiave, Utente, Gruppo) Then
                        Utility.LogRecord("ticket", "er_InviaMailAssegnazione_" & Chiave, LogLevel.E)
                    End If
                End If

                Dim ListaParametri As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")

                'Invio mail a chi è stato coinvolto
                For Each UtenteNuovo As String In NuoviUtentiCoinvolti
                    ' The new assignee and the acting user get no involvement mail, even when they
                    ' are new to the list.
                    If UtenteNuovo = Utente OrElse UtenteNuovo = Me.Login.Utente Then Continue For

                    If Not InviaMailCoinvolgimento(DBdata, DBdataTran, T.Chiave, UtenteNuovo) Then
                        Utility.LogRecord("ticket", "er_InviaMailCoinvolgimento_" & Chiave, LogLevel.E)
                    End If
                Next
            End If

            'Se è un progetto deve aggiornare tutti i task con i nuovi utenti coinvolti
            Dim ListaTask As List(Of Ticket) = Me.RecuperaAlberoTaskDerivatiDaProject(DBdata, DBdataTran, Chiave, False, False)
            ' Each task under the project gains every user from the new list that it lacks. Users
            ' are only added here, never removed, and only tasks that changed are written.
            For Each TaskDetinazone As Ticket In ListaTask
                Dim UtentiCoinvoltiTaskDetinazone As List(Of String) = (From U As String In TaskDetinazone.UtentiCoinvolti.Split(",") Where Not String.IsNullOrWhiteSpace(U)).ToList
                Dim Variati As Boolean = False

                'Gli aggiungo se non ci sono
                For Each UtenteNuovo As String In NuovaListaUtentiCoinvolti
                    If Not UtentiCoinvoltiTaskDetinazone.Contains(UtenteNuovo) Then
                        Variati = True
                        UtentiCoinvoltiTaskDetinazone.Add(UtenteNuovo)
                    End If
                Next

                If Variati Then
                    Parametri = New List(Of Odbc.OdbcParameter)
                    Sql = "UPDATE dt_ticket SET"
                    Sql &= " PWDATA=CURRENT_TIMESTAMP,"
                    Sql &= " PWUTENTE=?,"
                    Parametri.Add(New Odbc.OdbcParameter("PWUTENTE", Me.Login.Utente & ""))
                    Sql &= " PWPROGRAMMA=?,"
                    Parametri.Add(New Odbc.OdbcParameter("PWPROGRAMMA", Me.Login.ApplicazioneDelTab & ""))
                    Sql &= " UTENTICOINVOLTI=?"
                    Parametri.Add(New Odbc.OdbcParameter("UTENTICOINVOLTI", String.Join(",", UtentiCoinvoltiTaskDetinazone)))
                    Sql &= " WHERE CHIAVE=" & TaskDetinazone.Chiave
                    If Me.UsaDittaNuovo Then
                        ' This company filter also accepts a NULL DITTA, unlike the filter on the
                        ' main ticket update.
                        Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                        Parametri.Add(New Odbc.OdbcParameter("DITTA", Me.Login.Azienda & ""))
                    End If

                    If DBdataTran Is Nothing Then
                        DbCommand = New Odbc.OdbcCommand(Sql, DBdata)
                    Else
                        DbCommand = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                    End If
                    DbCommand.Parameters.AddRange(Parametri.ToArray)

                    ' A task update that does not hit exactly one row aborts the operation. The
                    ' earlier writes are left for the caller's transaction to roll back.
                    If DbCommand.ExecuteNonQuery <> 1 Then
                        Throw New Exception("er_update_dt_ticket_" & TaskDetinazone.Chiave)
                    End If
                End If
            Next

            ' Runs after all the writes, and a failure here also makes the method return False.
            If Not Me.EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            Return True
        Catch er As Exception
            ' Every failure path ends here: the error is logged under the acting user and reported
            ' as False.
            Utility.LogRecord(er, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers without a system connection. It opens one from Login.DBString for the
    ''' length of the call, and the Finally block closes it even when the inner call fails.
    ''' </summary>
    Public Function CambiaCoinvoltiSuTicket(ByRef DBdata As Odbc.OdbcConnection,
                                            ByRef DBdataTran As Odbc.OdbcTransaction,
                                            Chiave As Integer,
                                            NuoviUtentiE As IEnumerable(Of String),
                                            UtentiRimossiE As IEnumerable(Of String),
                                            ForzaCambiSuFigli As Boolean,
                                            UtentiEscludinotifiche As IEnumerable(Of String),
                                            ListaParametri As Dictionary(Of String, String),
                                            Language As Dictionary(Of String, String)) As Boolean
        Dim DbSys As New Odbc.OdbcConnection
        Try
            DbSys.ConnectionString = Me.Login.DBString
            DbSys.Open()

            If Not Me.CambiaCoinvoltiSuTicket(DBdata, DBdataTran, DbSys, Chiave, NuoviUtentiE, UtentiRimossiE, ForzaCambiSuFigli, UtentiEscludinotifiche, ListaParametri, Language) Then Throw New Exception("er_CambiaCoinvoltiSuTicket_" & Chiave)

            DbSys.Close()
            Return True
        Catch er As Exception
            Utility.LogRecord(er, Me.Login.Utente)
            Return False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the involved list as the stored users, minus the removed ones, plus the added
    ''' ones, plus the current assignee, plus the origin's involved users when the ticket derives
    ''' from another. It then writes the list, mails the new users, logs the change as an activity
    ''' and recurses into the derived tickets.
    ''' </summary>
    Public Function CambiaCoinvoltiSuTicket(ByRef DBdata As Odbc.OdbcConnection,
                                            ByRef DBdataTran As Odbc.OdbcTransaction,
                                            ByRef DbSys As Odbc.OdbcConnection,
                                            Chiave As Integer,
                                            NuoviUtentiE As IEnumerable(Of String),
                                            UtentiRimossiE As IEnumerable(Of String),
                                            ForzaCambiSuFigli As Boolean,
                                            UtentiEscludinotifiche As IEnumerable(Of String),
                                            ListaParametri As Dictionary(Of String, String),
                                            Language As Dictionary(Of String, String)) As Boolean
        Try
            Dim DbSysUtenti As Odbc.OdbcConnection = DbSys

            Dim T As Ticket = Me.RecuperaTicket(DBdata, DBdataTran, Chiave)
            If T.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            'Ricavo gli utenti coinvolti già presenti ed aggiungo e tolgo le persone selezionate
            Dim UtentiCoinvoltiE As IEnumerable(Of String) = T.UtentiCoinvolti.Split(",").Except(UtentiRimossiE).Union(NuoviUtentiE).Union({T.UtenteAssegnato})

            'Controllo che non ci siano utenti null dovuti al fatto che il campo di CoinvolgiSu aveva una virgola finale
            UtentiCoinvoltiE = From U As String In UtentiCoinvoltiE Where Not String.IsNullOrWhiteSpace(U)

            ' A derived ticket always inherits its origin's involved users, so removing one of
            ' those users here has no effect while that user stays on the origin.
            If T.TicketOrigine > 0 Then
                Dim Origine As Ticket = Me.RecuperaTicket(DBdata, DBdataTran, T.TicketOrigine)
                If Origine.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & T.TicketOrigine)
                Else
                    UtentiCoinvoltiE = UtentiCoinvoltiE.Union(From U As String In Origine.UtentiCoinvolti.Split(",") Where Not String.IsNullOrWhiteSpace(U))
                End If
            End If

            ' Both sets are compared against the raw stored split. Example: stored "a,b", removed
            ' {b}, added {c} and assignee d give a,c,d, so the new users are c,d and the cancelled
            ' user is b.
            Dim NuoviUtentiCoinvolti As IEnumerable(Of String) = UtentiCoinvoltiE.Except(T.UtentiCoinvolti.Split(","))
            Dim VecchiUtentiCancellati As IEnumerable(Of String) = T.UtentiCoinvolti.Split(",").Except(UtentiCoinvoltiE)


            ' Nothing changed, so the method returns before it writes, mails, logs an activity or
            ' visits derived tickets.
            If NuoviUtentiCoinvolti.Count = 0 AndAlso VecchiUtentiCancellati.Count = 0 Then Return True

            Dim Parametri As New List(Of Odbc.OdbcParameter)
            Dim Sql As String = "UPDATE dt_ticket SET"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Parametri.Add(New Odbc.OdbcParameter("PWUTENTE", Me.Login.Utente & ""))
            Sql &= " PWPROGRAMMA=?,"
            Parametri.Add(New Odbc.OdbcParameter("PWPROGRAMMA", Me.Login.ApplicazioneDelTab & ""))
            Sql &= " UTENTICOINVOLTI = ?"
            Parametri.Add(New Odbc.OdbcParameter("UTENTICOINVOLTI", String.Join(",", (From a As String In UtentiCoinvoltiE Select Utility.ValidateString(a)))))
            ' Chiave is an Integer in this overload, so the concatenated key is always numeric.
            Sql &= " WHERE CHIAVE = " & Chiave
            If Me.UsaDittaNuovo Then
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                Parametri.Add(New Odbc.OdbcParameter("DITTA", Me.Login.Azienda & ""))
            End If

            ' Unlike AssegnaTicket, this passes the transaction argument even when it is Nothing.
            Dim DbCommand As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            DbCommand.Parameters.AddRange(Parametri.ToArray)
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_CoinvolgiPersonaSuTicket_K_" & Chiave & "_PERS_" & String.Join(",", UtentiCoinvoltiE))
            End If

            ' Loaded at most once and passed down the recursion, so derived tickets reuse it.
            If ListaParametri Is Nothing Then ListaParametri = Utility.GetParameters("GestioneTicket")

            Dim Utente As String
            'Invio mail a chi è stato coinvolto
            For Each Utente In NuoviUtentiCoinvolti
                ' UtentiEscludinotifiche must not be Nothing. It carries the users already
                ' notified higher up the recursion.
                If UtentiEscludinotifiche.Contains(Utente) OrElse Login.Utente = Utente Then Continue For
                If Not InviaMailCoinvolgimento(DBdata, DBdataTran, T.Chiave, Utente) Then
                    Utility.LogRecord("ticket", "er_InviaMailCoinvolgimento_" & Chiave, LogLevel.E)
                End If
            Next

            Dim Fpw As New FunzioniPegasoWeb(Me.Login)
            ' Without a supplied dictionary, the labels come from the GestioneTicket dictionary in
            ' the login language, or in the FORZALINGUAGESTIONE language when that parameter is
            ' non-blank. The dictionary resolved here is passed on to the derived tickets.
            If Language Is Nothing Then
                Dim LinguaGestione As String = Me.Login.Lingua
                If ListaParametri.ContainsKey("FORZALINGUAGESTIONE") AndAlso (ListaParametri("FORZALINGUAGESTIONE") & "").Trim <> "" Then
                    LinguaGestione = ListaParametri("FORZALINGUAGESTIONE")
                End If
                Language = Utility.GetDictionary(LinguaGestione, Me.Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            End If

            Dim OggettoMailCosaCambiato As String = ""
            ' Builds the HTML activity text: a label, then one "- Nome Cognome" line per user,
            ' with a blank line between the added and removed sections. A missing label falls back
            ' to its own key.
            If NuoviUtentiCoinvolti.Count > 0 Then
                OggettoMailCosaCambiato &= If(Language.ContainsKey("nuoviutenticoinvolti"), Language("nuoviutenticoinvolti"), "nuoviutenticoinvolti")
                OggettoMailCosaCambiato &= "<br/>"
                OggettoMailCosaCambiato &= String.Join("<br/>", From a As FunzioniPegasoWeb.StrutturaUtente In (From a As String In NuoviUtentiCoinvolti Select Fpw.RecuperaUtente(DbSysUtenti, a)) Select "- " & a.Nome & " " & a.Cognome)
            End If

            If VecchiUtentiCancellati.Count > 0 Then
                If OggettoMailCosaCambiato <> "" Then OggettoMailCosaCambiato &= "<br/><br/>"
                OggettoMailCosaCambiato &= If(Language.ContainsKey("utentirimossi"), Language("utentirimossi"), "utentirimossi")
                OggettoMailCosaCambiato &= "<br/>"
                OggettoMailCosaCambiato &= String.Join("<br/>", From a As FunzioniPegasoWeb.StrutturaUtente In (From a As String In VecchiUtentiCancellati Select Fpw.RecuperaUtente(DbSysUtenti, a)) Select "- " & a.Nome & " " & a.Cognome)
            End If

            ' Records an activity with the code marked cambioCoinvolgimento, keeping assignee,
            ' group, state, progress and priority the same on both sides. Not applies to the whole
            ' comparison, so a non-positive result aborts.
            If Not InserisciAttivitaTicket(DBdata, DBdataTran, T.Chiave,
                                           Login.Utente, Date.Now,
                                           OggettoMailCosaCambiato, 24, 'cambioCoinvolgimento
                                           T.UtenteAssegnato, T.UtenteAssegnato, T.GruppoAssegnato, T.StatoTicket, T.StatoTicket, T.Avanzamento,
                                           0, Nothing, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, T.Priorita, T.Priorita, approvazioneProject.inAttesa, Nothing
                                           ) > 0 Then
                Throw New Exception("er_InsAttivita")
            End If

            If Not Me.EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            ' Derived tickets always receive the added users, but removals reach them only with
            ' ForzaCambiSuFigli. The users just notified join the exclusion list, so a child
            ' ticket does not mail them again.
            Dim Derivati As List(Of Ticket) = Me.RecuperaListaTicketDerivati(DBdata, DBdataTran, Chiave, False, False)
            If Derivati Is Nothing Then
                Throw New Exception("er_RecuperaListaTicketDerivati_" & Chiave)
            Else
                For Each Derivato As Ticket In Derivati
                    Me.CambiaCoinvoltiSuTicket(DBdata, DBdataTran, DbSys, Derivato.Chiave, NuoviUtentiCoinvolti, If(ForzaCambiSuFigli, VecchiUtentiCancellati, New String() {}), ForzaCambiSuFigli, UtentiEscludinotifiche.Union(NuoviUtentiCoinvolti), ListaParametri, Language)
                Next
            End If

            Return True
        Catch er As Exception
            Utility.LogRecord(er, Me.Login.Utente)
            Return False
        End Try
    End Function

#Region "Transazionale"
    'Assegna e coinvolgi persone su ticket    
    Public Function AssegnaECoinvolgiSuTicket(Chiave As String,
                                              Utente As String,
                                              Gruppo As String,
                                              NuoviUtentiCoinvolti As IEnumerable(Of String),
                                              StatoTicket As StatoPrj,
                                              ForzaSuFigli As Boolean,
                                              UtentiEscludinotifiche As IEnumerable(Of String),
                                              Nota As String,
                                              Optional ListaParametri As Dictionary(Of String, String) = Nothing,
                                              Optional Language As Dictionary(Of String, String) = Nothing) As Boolean
        ' Owns the whole unit of work. It opens the company database, begins a transaction, opens
        ' the system database and delegates to the overload that takes all three. It commits only
        ' on success, and any failure, including False from the delegate, rolls back.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DbSys As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            DbSys.ConnectionString = Me.Login.DBString
            DbSys.Open()

            If Not Me.AssegnaECoinvolgiSuTicket(DBdata, DBdataTran, DbSys, Chiave, Utente, Gruppo, NuoviUtentiCoinvolti, StatoTicket, ForzaSuFigli, UtentiEscludinotifiche, Nota, ListaParametri, Language) Then Throw New Exception("er_AssegnaECoinvolgiSuTicket_" & Chiave)
            ' The system connection is closed before the commit; it is outside the transaction.
            DbSys.Close()
            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch er As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(er, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function
#End Region
#Region "NonTransazionale"
    'Assegna e coinvolgi persone su ticket    
    Public Function AssegnaECoinvolgiSuTicket(ByRef DBdata As Odbc.OdbcConnection,
                                              ByRef DBdataTran As Odbc.OdbcTransaction,
                                              Chiave As String,
                                              Utente As String,
                                              Gruppo As String,
                                              NuoviUtentiCoinvolti As IEnumerable(Of String),
                                              StatoTicket As StatoPrj,
                                              ForzaSuFigli As Boolean,
                                              UtentiEscludinotifiche As IEnumerable(Of String),
                                              Nota As String,
                                              Optional ListaParametri As Dictionary(Of String, String) = Nothing,
                                              Optional Language As Dictionary(Of String, String) = Nothing) As Boolean
        ' Works inside the caller's connection and transaction and never commits or rolls back.
        ' Only the system connection is opened and closed here.
        Dim DbSys As New Odbc.OdbcConnection
        Try
            DbSys.ConnectionString = Me.Login.DBString
            DbSys.Open()

            If Not Me.AssegnaECoinvolgiSuTicket(DBdata, DBdataTran, DbSys, Chiave, Utente, Gruppo, NuoviUtentiCoinvolti, StatoTicket, ForzaSuFigli, UtentiEscludinotifiche, Nota, ListaParametri, Language) Then Throw New Exception("er_AssegnaECoinvolgiSuTicket_" & Chiave)
            DbSys.Close()

            Return True
        Catch er As Exception
            Utility.LogRecord(er, Me.Login.Utente)
            Return False
        Finally
            If DbSys.State <> ConnectionState.Closed Then DbSys.Close()
        End Try
    End Function
#End Region

End Class
