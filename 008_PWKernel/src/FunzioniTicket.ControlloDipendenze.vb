' Dependency rules between tickets of a project tree: cycle detection over a directed graph of
' ticket start/end nodes, start and close checks against unresolved dependencies, a same-tree
' membership test, and notifications to dependent activities when a project ticket's state
' satisfies their dependency. The overloads that take only a key open their own company connection
' and delegate to the overload taking connection and transaction, which does the actual query.
' Failures are logged with Utility.LogRecord and turned into stResult.Errore or
' StatoDipendenze.Errato, so callers get a result value rather than an exception.
' ControllaCompletamentoDipendenze reads dependencies through the caller's connection and
' transaction but opens two extra connections of its own for building notifications.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket
#Region "Gestione Alberatura Project"



#Region "Gestione Dipendenze"
    ''' <summary>
    ''' Returns stResult.True when the blocking dependencies of the whole tree containing
    ''' ChiaveTicket form no cycle, stResult.False when a cycle exists, and stResult.Errore when the
    ''' root, the tree or the query cannot be read. Every ticket becomes two nodes (Inizio and
    ''' Fine), and each dependency becomes one edge between those nodes.
    ''' </summary>
    Public Function ControllaCiclicitaDipendenzeAttuali(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                        ByVal ChiaveTicket As Integer) As TelnoVan.TelnoVan.stResult
        Try


            Dim GrafoDipendenze As New TelnoVan.GrafoOrientato(Of TicketInFi)
            ' Set before any AggiungiLato call, so it applies to every edge added below.
            GrafoDipendenze.InserimentoCreaNodi = True
            ' The check always covers the whole tree from its root, not only the branch of the
            ' ticket passed in; a key of 0 or less is treated as failure and ends in Errore
            ' through the Catch.
            Dim ChiaveTicketRadice As Integer = RecuperaTicketPadreOrigine(DBData, DBDataTran, ChiaveTicket).Chiave
            If ChiaveTicketRadice <= 0 Then
                Throw New Exception("er_RecuperaTicketPadreOrigine_" & ChiaveTicket)
            End If
            ' Nothing means the tree could not be read; an empty list is accepted and leaves only
            ' the root in the graph.
            Dim ListaTicketAlbero As List(Of Ticket) = RecuperaAlberoTaskDerivatiDaProject(DBData, DBDataTran, ChiaveTicketRadice, False, False)
            If ListaTicketAlbero Is Nothing Then
                Throw New Exception("er_RecuperaChiaviAlberoTicket_" & ChiaveTicketRadice)
            End If

            ' Only blocking dependencies (NONBLOCCANTE = 0) enter the graph, because non-blocking
            ' ones cannot stop a ticket and so cannot deadlock it.
            Dim SQL = "SELECT * FROM dt_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            SQL += " AND NONBLOCCANTE = 0 "
            ' Union drops duplicates, so the root is listed once even if the tree list also holds
            ' it; the list is never empty because the root is always present. Example: root 10
            ' with tree tickets 11 and 12 gives "10,11,12". A row matches when either side of the
            ' dependency belongs to the tree.
            SQL += " AND ( TICKET IN (" & String.Join(",", New List(Of Integer)({ChiaveTicketRadice}).Union(ListaTicketAlbero.Select(Function(P) P.Chiave))) & ") "
            SQL += " OR TICKETDIPENDENTE IN (" & String.Join(",", New List(Of Integer)({ChiaveTicketRadice}).Union(ListaTicketAlbero.Select(Function(P) P.Chiave))) & "))"


            ' The rows become a mutable list so the loop below can append parent-child links
            ' alongside the stored dependencies.
            Dim ListaDipendenze As List(Of Dipendenza) = (From R In Utility.GetIEnumerable(DBData, DBDataTran, SQL) Select RiempiStrutturaDipendenza(R)).ToList

            'Aggiungo nodi "artificiali" inizio/fine del Project
            'Container di tutti gli elementi (scaffold iniziale)
            GrafoDipendenze.AggiungiLato(New TicketInFi(ChiaveTicketRadice, TicketInFi.InFi.Inizio), New TicketInFi(ChiaveTicketRadice, TicketInFi.InFi.Fine))
            ' The Inizio->Fine edge inside every tree ticket is what lets a chain that leaves a
            ' ticket's end and comes back to its start show up as a cycle.
            For Each TK As Ticket In ListaTicketAlbero
                GrafoDipendenze.AggiungiLato(New TicketInFi(TK.Chiave, TicketInFi.InFi.Inizio), New TicketInFi(TK.Chiave, TicketInFi.InFi.Fine))
                'Se il ticket non è quello radice inserisce anche la relazione tra il ticket e il padre. il padre è un'attività e il ticket è l'eventuale figlio.
                If TK.TicketOrigine > 0 Then
                    ' ChiaveTicket is the child and ChiaveTicketDipendente the parent, so the
                    ' FineFine case below adds child Fine -> parent Fine.
                    ListaDipendenze.Add(New Dipendenza With {.ChiaveTicket = TK.Chiave, .ChiaveTicketDipendente = TK.TicketOrigine, .Tipo = TipoDipendenza.FineFine})
                End If
            Next
            ' Each edge runs from a node of ChiaveTicket to a node of ChiaveTicketDipendente, and
            ' the Pos variants map exactly like their base type. Example: A FineFine B plus B
            ' FineFine A gives A.Fine -> B.Fine -> A.Fine, a cycle. Types not listed here add no
            ' edge.
            For Each D As Dipendenza In ListaDipendenze
                'SS->FS, ->SF, FF & co. mutate in base alle ns regole
                Select Case D.Tipo
                    Case TipoDipendenza.FineFine
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.FineFinePos
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.FineInizio
                        'Da non verificare (presumibile va sempre bene)
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Inizio), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Fine))
                    Case TipoDipendenza.InizioFine
                        'Inverto sempre sequenza Inizio Fine
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                    Case TipoDipendenza.InizioFinePos
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Fine), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                    Case TipoDipendenza.InizioInizio
                        GrafoDipendenze.AggiungiLato(New TicketInFi(D.ChiaveTicket, TicketInFi.InFi.Inizio), New TicketInFi(D.ChiaveTicketDipendente, TicketInFi.InFi.Inizio))
                End Select
            Next
            'Assenza di cicli. Torna un array vuoto se non ci son cicli. Se no l'elenco dei nodi coinvolti
            Dim ListaCICL As New List(Of TicketInFi)
            ' Only the Boolean decides the result; the cycle nodes returned in ListaCICL are not
            ' passed back to the caller.
            Dim CiclicitaPresente As Boolean = GrafoDipendenze.ControllaPresenzaCicli(ListaCICL)
            If CiclicitaPresente Then Return stResult.False
            Return stResult.True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString and runs the check without a transaction.
    ''' The Finally closes the connection when an exception skipped the Close in the Try; State
    ''' &lt;&gt; 0 means the connection is not Closed.
    ''' </summary>
    Public Function ControllaDipendenzeInizio(ByVal Chiave As Integer) As StatoDipendenze
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ris As StatoDipendenze = ControllaDipendenzeInizio(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction; the caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function ControllaDipendenzeInizio(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As StatoDipendenze
        Try
            Return ControllaDipendenzeInizio(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        End Try
    End Function

    ''' <summary>
    ''' MIN over the NONBLOCCANTE flags of every unresolved dependency that has this ticket as
    ''' TICKETDIPENDENTE. The +0 turns the flag into a number before MIN. No rows give NULL, which
    ''' means Nessuna. A minimum of 1 means every open dependency is non-blocking, which gives
    ''' Avviso. Any other value means at least one blocks, which gives Bloccato. Example: flags
    ''' {1,0} give 0, so Bloccato; flags {1,1} give 1, so Avviso.
    ''' </summary>
    Public Function ControllaDipendenzeInizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As StatoDipendenze
        Try
            Dim Sql As String = "SELECT MIN(NONBLOCCANTE+0) FROM vl_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND TICKETDIPENDENTE=" & Chiave & " AND RISOLTA = 0"
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Ris = cmd.ExecuteScalar
            If DBNull.Value.Equals(Ris) Then Return StatoDipendenze.Nessuna
            If CInt(Ris) = 1 Then
                Return StatoDipendenze.Avviso
            Else
                Return StatoDipendenze.Bloccato
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        End Try
    End Function


    ''' <summary>
    ''' Opens its own company connection like the start variant and closes it on every path through
    ''' Finally.
    ''' </summary>
    Public Function ControllaDipendenzeChiusura(ByVal Chiave As Integer) As StatoDipendenze
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As StatoDipendenze = ControllaDipendenzeChiusura(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Function ControllaDipendenzeChiusura(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As StatoDipendenze
        Try
            Return ControllaDipendenzeChiusura(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as the start check, so for the same ticket both checks return the same
    ''' state.
    ''' </summary>
    Public Function ControllaDipendenzeChiusura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As StatoDipendenze
        Try
            Dim Sql As String
            Dim cmd As OdbcCommand
            Sql = "SELECT MIN(NONBLOCCANTE+0) FROM vl_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND TICKETDIPENDENTE=" & Chiave & " AND RISOLTA = 0"
            cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim Ris = cmd.ExecuteScalar
            If DBNull.Value.Equals(Ris) Then Return StatoDipendenze.Nessuna
            If CInt(Ris) = 1 Then
                Return StatoDipendenze.Avviso
            Else
                Return StatoDipendenze.Bloccato
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoDipendenze.Errato
        End Try
    End Function



    ''' <summary>
    ''' Returns True when ChiaveTicket2 is among the keys of the tree rooted at ChiaveTicket1's
    ''' origin, False when it is not, and Errore on failure. Modelli switches every lookup to the
    ''' template-ticket tables.
    ''' </summary>
    Public Function ControllaAppartenenzaStessoAlbero(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction,
                                                      ByVal ChiaveTicket1 As Integer, ByVal ChiaveTicket2 As Integer, ByVal Modelli As Boolean) As TelnoVan.TelnoVan.stResult
        Try
            ' Both branches below overwrite this value with the root key; a root of 0 or less
            ' aborts with Errore.
            Dim ChiaveLoggicaTicket1 As Integer = ChiaveTicket1
            If Modelli Then
                ChiaveLoggicaTicket1 = RecuperaModelloTicketPadreOrigine(DBData, DBDataTran, ChiaveTicket1, False).Chiave
                If ChiaveLoggicaTicket1 <= 0 Then
                    Throw New Exception("er_RecuperaModelloTicketPadreOrigine_" & ChiaveTicket1)
                End If
            Else
                ChiaveLoggicaTicket1 = RecuperaTicketPadreOrigine(DBData, DBDataTran, ChiaveTicket1).Chiave
                If ChiaveLoggicaTicket1 <= 0 Then
                    Throw New Exception("er_RecuperaTicketPadreOrigine_" & ChiaveTicket1)
                End If
            End If

            Dim ListaChiaviAlberoTicket As List(Of Integer)
            If Modelli Then
                ListaChiaviAlberoTicket = RecuperaChiaviAlberoModelloTicket(DBData, DBDataTran, ChiaveLoggicaTicket1, False)
                If ListaChiaviAlberoTicket Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviAlberoModelloTicket_" & ChiaveLoggicaTicket1)
                End If
            Else
                ListaChiaviAlberoTicket = RecuperaChiaviAlberoTicket(DBData, DBDataTran, ChiaveLoggicaTicket1, False)
                If ListaChiaviAlberoTicket Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviAlberoTicket_" & ChiaveLoggicaTicket1)
                End If
            End If

            ' Membership is tested only against the key list returned for the root; no separate
            ' comparison with the root key itself is made here.
            If ListaChiaviAlberoTicket.Contains(ChiaveTicket2) Then
                Return stResult.True
            Else
                Return stResult.False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' For each open dependency in which the project ticket Chiave is the origin, this notifies the
    ''' assigned user or the group of the dependent activity. A notification is sent only when
    ''' Chiave is the single unresolved origin on that side and StatoTicket and StatoApprovazione
    ''' satisfy the dependency type. StatoTicket is only read here.
    ''' </summary>
    Private Function ControllaCompletamentoDipendenze(ByVal DBdata As OdbcConnection, ByVal DBdataTran As OdbcTransaction,
                                                      ByVal Chiave As Integer, ByRef StatoTicket As StatoPrj,
                                                      ByVal StatoApprovazione As approvazioneProject) As TelnoVan.TelnoVan.stResult
        ' These connections are separate from DBdata and its transaction; template lookup and
        ' notification generation run on them, while dependency reads and InserisciNotificaProject
        ' run on the caller's transaction.
        Dim DBAziendaT As New OdbcConnection
        Dim DBCentraleT As New OdbcConnection
        Dim ModelloGenerico As ModelloNotifica
        Try

            DBAziendaT.ConnectionString = Login.DBAziendaString
            DBAziendaT.Open()
            DBCentraleT.ConnectionString = Login.DBString
            DBCentraleT.Open()


            Dim FunzUtenti As New FunzioniPegasoWeb(Login)


            Dim ParamGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim CodLinguaAttivitaLink As String = Nothing
            ' A blank parameter counts as missing, and a missing one leaves Nothing, so the If
            ' below falls back to the user's language.
            If ParamGestioneTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (ParamGestioneTicket.Item("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                CodLinguaAttivitaLink = ParamGestioneTicket.Item("CODLINGUAATTIVITALINK")
            End If

            Dim ListaDipendentiAttivita As List(Of Dipendenza) = RecuperaDipendentiProject(DBdata, DBdataTran, Chiave)
            For Each DipeAtt As Dipendenza In ListaDipendentiAttivita
                ' Dependencies whose origin is closed or which are already resolved need no
                ' notification; only the Else branch does work.
                If DipeAtt.OrigineChiuso OrElse DipeAtt.Risolta Then 'Cerco attività figlie del progetto non ancora risolte e non croate
                Else
                    'inietta la riga all ingresso della figlia
                    Dim TK As Ticket = RecuperaTicket(DBdata, DBdataTran, DipeAtt.ChiaveTicketDipendente)
                    ' A dependent activity that cannot be read aborts the whole method with
                    ' Errore, so no later dependency is processed.
                    If TK.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTicket_" & DipeAtt.ChiaveTicketDipendente)
                    End If
                    ' With neither a user nor a group assigned there is nobody to notify, so this
                    ' activity is skipped without error.
                    If String.IsNullOrWhiteSpace(TK.UtenteAssegnato) AndAlso String.IsNullOrWhiteSpace(TK.GruppoAssegnato) Then 'Non ha utenti a cui inviare una richiesta, e viene quindi escluso dalla richiesta
                        Continue For
                    End If
                    Dim ArrAttNotificaDaGenerare As New List(Of TipoAttivita)
                    Dim NumeroTicketOrig As Integer = 0 'se 1 è univoco
                    Dim NumeroTicketDest As Integer = 0 'se 1 è univoco
                    Dim ChiaveTicketOrig As Integer = 0
                    Dim ChiaveTicketDest As Integer = 0
                    Dim GeneraNotificaTicketOrig As Boolean = False
                    Dim GeneraNotificaTicketDest As Boolean = False

                    ' Every dependency pointing at the dependent activity is examined, to see
                    ' whether Chiave is the only unresolved origin on each side.
                    Dim ListaDipeAtt As List(Of Dipendenza) = RecuperaDipendenzeProject(DBdata, DBdataTran, DipeAtt.ChiaveTicketDipendente)

                    For Each Dipe As Dipendenza In ListaDipeAtt
                        ' Once both counters pass 1, neither side can be unique any more, so
                        ' scanning further is pointless.
                        If NumeroTicketOrig > 1 AndAlso NumeroTicketDest > 1 Then
                            Exit For
                        End If
                        Select Case Dipe.Tipo
                            Case TipoDipendenza.InizioInizio, TipoDipendenza.InizioFine, TipoDipendenza.InizioFinePos
                                ' The notify flag is ORed across every start-side dependency,
                                ' resolved or not, but only unresolved ones are counted. The key
                                ' kept is that of the last unresolved one, which matters only when
                                ' the count is exactly 1. Example: unresolved InizioInizio from
                                ' tickets 5 and 7 gives a count of 2, so no start notification.
                                GeneraNotificaTicketOrig = GeneraNotificaTicketOrig OrElse Dipe.GeneraNotifica
                                If Not Dipe.Risolta Then
                                    NumeroTicketOrig = NumeroTicketOrig + 1
                                    ChiaveTicketOrig = Dipe.ChiaveTicket
                                End If
                            Case TipoDipendenza.FineInizio, TipoDipendenza.FineFine, TipoDipendenza.FineFinePos
                                GeneraNotificaTicketDest = GeneraNotificaTicketDest OrElse Dipe.GeneraNotifica
                                If Not Dipe.Risolta Then
                                    NumeroTicketDest = NumeroTicketDest + 1
                                    ChiaveTicketDest = Dipe.ChiaveTicket
                                End If
                        End Select
                    Next

                    'INIZIO
                    If NumeroTicketOrig = 1 AndAlso ChiaveTicketOrig = Chiave AndAlso GeneraNotificaTicketOrig Then
                        'Notifica
                        If DipeAtt.Tipo = TipoDipendenza.InizioInizio AndAlso StatoTicket.StatoBase = StatoBaseTicket.InCorso OrElse
                                DipeAtt.Tipo = TipoDipendenza.InizioFine AndAlso StatoTicket.StatoBase = StatoBaseTicket.Chiuso OrElse
                                DipeAtt.Tipo = TipoDipendenza.InizioFinePos AndAlso StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso ((StatoTicket.Esito <> Esito.NonRisolto And StatoApprovazione = approvazioneProject.inAttesa) OrElse StatoApprovazione = approvazioneProject.Approvato) Then
                            ' AndAlso binds tighter than OrElse, so each dependency type pairs
                            ' only with its own state: InizioInizio needs InCorso, InizioFine
                            ' needs Chiuso, and InizioFinePos needs Chiuso plus either an outcome
                            ' other than NonRisolto while approval is pending, or an approved
                            ' project.
                            ArrAttNotificaDaGenerare.Add(TipoAttivita.NotificaInizioDipendenza)
                        End If
                    End If

                    'FINE
                    If NumeroTicketDest = 1 AndAlso ChiaveTicketDest = Chiave AndAlso GeneraNotificaTicketDest Then
                        'Notifica
                        If DipeAtt.Tipo = TipoDipendenza.FineInizio AndAlso StatoTicket.StatoBase = StatoBaseTicket.InCorso OrElse
                                DipeAtt.Tipo = TipoDipendenza.FineFine AndAlso StatoTicket.StatoBase = StatoBaseTicket.Chiuso OrElse
                                DipeAtt.Tipo = TipoDipendenza.FineFinePos AndAlso StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso ((StatoTicket.Esito <> Esito.NonRisolto And StatoApprovazione = approvazioneProject.inAttesa) OrElse StatoApprovazione = approvazioneProject.Approvato) Then
                            ' Same pairing on the end side: FineInizio with InCorso, FineFine with
                            ' Chiuso, and FineFinePos with Chiuso plus the same outcome and
                            ' approval condition.
                            ArrAttNotificaDaGenerare.Add(TipoAttivita.NotificaFineDipendenza)
                        End If
                    End If

                    If ArrAttNotificaDaGenerare.Count > 0 Then
                        'INIETTA LA RIGA ALLA PRIMA LAVORAZIONE
                        Dim ListaUtenti As List(Of FunzioniPegasoWeb.StrutturaUtente) = New List(Of FunzioniPegasoWeb.StrutturaUtente)
                        ' The assigned user takes precedence; the group is used only when no user
                        ' is assigned.
                        If String.IsNullOrWhiteSpace(TK.UtenteAssegnato) Then
                            'recupero gli utenti appartenenti a GruppoAssegnato e per ciascuno di loro (utente attivo e con email) invio una notifica.
                            Dim ArrUt As ArrayList = FunzUtenti.RecuperaUtentiGruppo(TK.GruppoAssegnato, "")
                            If ArrUt Is Nothing Then
                                Throw New Exception("er_RecuperaUtentiGruppo_" & TK.GruppoAssegnato)
                            End If
                            For Each Codice As String In ArrUt.Cast(Of String)()
                                ' Blank codes in the group are skipped, but any user that cannot
                                ' be read aborts the whole method with Errore.
                                If String.IsNullOrWhiteSpace(Codice) Then Continue For
                                Dim UT = FunzUtenti.RecuperaUtente(DBCentraleT, Codice)
                                If String.IsNullOrWhiteSpace(UT.Codice) Then
                                    Throw New Exception("er_RecuperaUtente")
                                End If

                                ListaUtenti.Add(UT)
                            Next

                            ' Sorting puts users of the same language next to each other, which is
                            ' what lets the language check below skip repeated generation.
                            ListaUtenti = (From L In ListaUtenti Order By L.Lingua).ToList 'in modo che le lingue da generare siano in sequenza

                        Else
                            Dim UT = FunzUtenti.RecuperaUtente(DBCentraleT, TK.UtenteAssegnato)
                            If String.IsNullOrWhiteSpace(UT.Codice) Then
                                Throw New Exception("er_RecuperaUtente")
                            End If

                            ListaUtenti.Add(UT)
                        End If

                        ' The notification codes start empty for each activity type, so start and
                        ' end notifications never share generated values.
                        For Each TipoAtt As TipoAttivita In ArrAttNotificaDaGenerare
                            Dim CodTicketsNotifica As String = ""
                            Dim CodUtenteDestinatario As String = ""
                            Dim LinguaUtentePrec As String = Nothing
                            For Each UT In ListaUtenti
                                'Per evitare di generare più volte la stessa notifica nella stessa lingua (per gruppi) se non c'è il cod lingua dell'utente in attività link
                                If LinguaUtentePrec <> UT.Lingua OrElse UT.Lingua = "" Then
                                    ' The template is chosen by the ticket's topic and type and by
                                    ' the user's language; the link language comes from the
                                    ' parameter when set, and otherwise from the user.
                                    ModelloGenerico = RecuperaModelloNotificaDaParametriTicket(DBAziendaT, TK.Argomento, TK.Tipo, UT.Lingua, If(CodLinguaAttivitaLink, UT.Lingua), TipoAtt, TipoAlert.Generico)
                                    ' Generation runs only when the language changes or is empty.
                                    ' Users who share the previous language reuse the
                                    ' CodTicketsNotifica and CodUtenteDestinatario values from the
                                    ' last generation. Example: users with languages it, it, en
                                    ' trigger two generations and three inserts.
                                    If GeneraNotificaTicket(DBAziendaT, DBCentraleT, ModelloGenerico, TipoAtt, TK, CodTicketsNotifica, CodUtenteDestinatario, "", (UT.Codice & "").Trim, 70, "", Nothing, Nothing, approvazioneProject.inAttesa, "") = False Then
                                        Throw New Exception("er_GeneraNotificaTicket_" & UT.Codice)
                                    End If
                                    LinguaUtentePrec = UT.Lingua
                                End If
                                ' One project notification is inserted per user inside the
                                ' caller's transaction; only Errore aborts, and any other result
                                ' is accepted.
                                Dim stRes As stResult = InserisciNotificaProject(DBdata, DBdataTran, CodTicketsNotifica, CodUtenteDestinatario, (UT.Codice & "").Trim, TK, TipoAtt, FunzUtenti, Nothing, DateTime.MinValue, FunzioniPegasoWeb.TipoNotifica.Generica)
                                If stRes = stResult.Errore Then
                                    Throw New Exception("er_InserisciNotificaProject_CompletamentoDipendenze")
                                End If
                            Next
                        Next
                    End If
                End If
            Next
            ' Closing here covers the success path; the Finally closes whatever an exception left
            ' open.
            DBAziendaT.Close()
            DBCentraleT.Close()
            Return stResult.True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If DBAziendaT.State <> 0 Then DBAziendaT.Close()
            If DBCentraleT.State <> 0 Then DBCentraleT.Close()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads only the row at Current, so the caller must already have positioned the enumerator on
    ''' a row. Any failure is logged and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaDettaglioOre(ByVal RigheDati As IEnumerator(Of DataRow)) As DettaglioOre
        Try
            Return RiempiStrutturaDettaglioOre(RigheDati.Current)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


End Class
