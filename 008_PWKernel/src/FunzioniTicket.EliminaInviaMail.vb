' Compiled only when the SistemaOperativo constant is "LINUX", these members of FunzioniTicket
' delete tickets with everything attached to them, send assignment and involvement notifications,
' and compute a document number from a parent ticket's additional parameters. EliminaTicket does
' its row work on the caller's ODBC connection and transaction, which the caller must commit.
' Archive-side attachment and detail removal runs on a second connection that EliminaTicket opens
' and commits itself. The maintenance-check overloads pass tickets to EliminaTicket one at a time,
' and the public overload wraps them all in a single company-database transaction. Failures are
' logged through Utility.LogRecord and reported as error codes, False or Nothing rather than
' thrown to the caller.
#If SistemaOperativo = "LINUX" Then
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

#Region "Variabili"

    'Inserirle qua e vederne l'utilizzo nelle funzioni estese vb.net

#End Region

#Region "Ticket"

    ''' <summary>
    ''' Returns "" on success or an "er_..." code, and internal failures are thrown so they all
    ''' reach the Catch. Steps run in a fixed order: the ticket's children and attachments go first,
    ''' then the dt_ticket row, then references held by other tickets are repointed, and finally a
    ''' predecessor version may be reopened.
    ''' </summary>
    Public Function EliminaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, Optional ByVal ChiaveDocEliminato As Integer = 0) As String

        ' A non-positive key is rejected before any connection is opened.
        If Chiave <= 0 Then Return "er_eliminaticket"

        ' This second connection targets the archive database. Its transaction is passed only to
        ' EliminaAllegatoTicket and EliminaDettaglio and is committed independently of DBdataTran.
        Dim DBLocal As New OdbcConnection
        Dim DBLocalTran As OdbcTransaction = Nothing
        Try
            DBLocal.ConnectionString = Login.DBArchivioString
            DBLocal.Open()
            DBLocalTran = DBLocal.BeginTransaction()

            'PREPARAZIONE DATI
            Dim Ticket As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            ' RecuperaTicket signals a missing ticket with a non-positive Chiave rather than
            ' Nothing.
            If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            'Recupero argomento
            Dim Argomento As Argomento = RecuperaArgomento(DBdata, DBdataTran, Ticket.Argomento)
            If Argomento.Codice = "" Then Throw New Exception("er_RecuperaArgomento_" & Ticket.Argomento)

            'Controllo che non ci siano figli aperti
            If Ticket.OreEffettive > 0 Then Return "er_presentioreeff"
            ' Any derived ticket returned by this lookup blocks deletion. Like the effective-hours
            ' check above, this returns a plain code before anything is deleted.
            Dim ListaFigli As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, Ticket.Chiave, True, False)
            If ListaFigli.Count > 0 Then Return "er_presentifigliaperti"

            'PROCEDURA DI ELIMINAZIONE
            If EliminaTutteDipendenze(DBdata, DBdataTran, Ticket.Chiave) = False Then Throw New Exception("er_EliminaTutteDipendenze_" & Ticket.Chiave)

            'Eliminare allegati se necessario
            Dim ListaAllegati As ArrayList = RecuperaAllegatiTicket(DBdata, DBdataTran, Chiave, Nothing, FunzioniDocumentale.Pubblicazione.NonSpecificata)
            ' Each attachment is deleted with both connections and ChiaveDocEliminato forwarded,
            ' and the first failure aborts the whole procedure.
            For Each Allegato As AllegatoTicket In ListaAllegati
                If EliminaAllegatoTicket(DBdata, DBdataTran, DBLocal, DBLocalTran, Allegato.Chiave, ChiaveDocEliminato) = False Then Throw New Exception("er_EliminaAllegatoAssociato_" & Allegato.Chiave)
            Next

            'Eliminare attività se necessario
            Dim ListaAttivita As ArrayList = RecuperaListaAttivitaTicket(DBdata, DBdataTran, Chiave, False, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", Nothing, Date.MinValue)
            For Each Attivita As AttivitaTicket In ListaAttivita
                If EliminaAttivitaTicket(DBdata, DBdataTran, Attivita.Chiave) = False Then Throw New Exception("er_EliminaAttivitaAssociata_" & Attivita.Chiave)
            Next

            'Eliminare eventuali riferimenti allo scheduler
            If EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)

            'Eliminare dettagli per tipi di dettagli
            Dim ListaDettaglio As ArrayList = RecuperaListaDettagli(DBdata, DBdataTran, "dt_ticket_dett", Chiave)
            ' Details are read from and deleted against the same "dt_ticket_dett" table name, and
            ' any detail that fails to delete aborts the procedure.
            For Each Dettaglio As Dettaglio In ListaDettaglio
                If EliminaDettaglio(DBdata, DBdataTran, DBLocal, DBLocalTran, "dt_ticket_dett", Dettaglio.Chiave, ChiaveDocEliminato) = False Then Throw New Exception("er_EliminaDettaglio_" & Dettaglio.Chiave)
            Next

            'Eliminare Tabella dt_ticket_pa_gen 
            Dim ListaCampiWhere As New Specialized.StringCollection
            ListaCampiWhere.Add("CHIAVETICKET = " & Chiave)
            If UsaDittaNuovo Then ListaCampiWhere.Add(Utility.SQL_DittaStato(True, False, "DITTA", ""))
            ' Only a negative count is an error here, because zero rows is normal for a ticket
            ' without general parameters.
            Dim RigheEliminate As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_pa_gen", ListaCampiWhere, True)
            If RigheEliminate < 0 Then Throw New Exception("er_DELETE_dt_ticket_pa_gen_" & Chiave)

            'Eliminare tabella parametri aggiuntivi specifica 
            Dim NomeTabellaPA_Tipo As String = "dt_ticket_pa_" & Ticket.Tipo
            ' The type-specific parameter table is named from the ticket type, so type "ABC" gives
            ' dt_ticket_pa_ABC, and it is cleaned only when that table exists.
            If Utility.DoesTableExists(DBdata, DBdataTran, NomeTabellaPA_Tipo, True) = True Then
                Dim FunzioniPA As New FunzioniParametriAggiuntivi(Login)
                Dim ListaRecordDaEliminare As ArrayList = FunzioniPA.RecuperaListaCampoValoreParametri(DBdata, DBdataTran, NomeTabellaPA_Tipo, FunzioniParametriAggiuntivi.keyType.chiave, Chiave, UsaDittaNuovo, 0, "")
                If ListaRecordDaEliminare Is Nothing Then Throw New Exception("er_RecuperaListaCampoValoreParametri_" & NomeTabellaPA_Tipo & "_" & Chiave)
                ' Rows are deleted one at a time by the NUMRIGAVALORE read from each returned
                ' Hashtable.
                For Each DatoDaEliminare As Hashtable In ListaRecordDaEliminare
                    If FunzioniPA.EliminaParametriAgg(DBdata, DBdataTran, NomeTabellaPA_Tipo, FunzioniParametriAggiuntivi.keyType.chiave, Chiave, CInt(DatoDaEliminare("NUMRIGAVALORE"))) = False Then Throw New Exception("er_EliminaParametriAgg_" & Chiave & "_NUMRIGAVALORE_" & DatoDaEliminare("NUMRIGAVALORE"))
                Next
            End If

            'Eliminare ticket
            ListaCampiWhere = New Specialized.StringCollection
            ListaCampiWhere.Add("CHIAVE=" & Chiave)
            ' Apostrophes in Login.Azienda are doubled to keep the SQL literal intact, and rows
            ' with a NULL or empty DITTA also match the company filter.
            If UsaDittaNuovo Then ListaCampiWhere.Add("(DITTA IS NULL OR  DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            RigheEliminate = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket", ListaCampiWhere, True)
            ' Exactly one dt_ticket row must be removed, so zero or several matching rows abort
            ' the deletion.
            If RigheEliminate <> 1 Then Throw New Exception("er_EliminaTicket_" & Chiave)

            'Rimozione riferimento ricorsivo del ticket eliminato
            ListaCampiWhere = New Specialized.StringCollection
            ListaCampiWhere.Add("KTICKETORIGINERICORSIVO=" & Chiave)
            If UsaDittaNuovo Then ListaCampiWhere.Add("(DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            ' Tickets whose KTICKETORIGINERICORSIVO pointed at the deleted one get 0 written
            ' there, and a count of zero is accepted.
            Dim Aggiornati As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ticket", 0, "KTICKETORIGINERICORSIVO", ListaCampiWhere)
            If Aggiornati < 0 Then Throw New Exception("er_SetFlag_RimozioneRifRicorsivo_DellEliminato_K_" & Chiave)

            'Rimozione riferimento eventuale ripristino, verifica che chiave del figlio coincidendo con kticketoriginecopia, quindi cancellato di conseguenza
            Dim StrSql As String = "SELECT CHIAVE FROM dt_ticket WHERE KTICKETORIGINECOPIA=" & Chiave
            ' Here the company filter is bound as an ODBC positional parameter instead of being
            ' quoted inline.
            If UsaDittaNuovo Then StrSql &= " AND (DITTA IS NULL OR DITTA=? OR DITTA='')"
            Dim cmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If UsaDittaNuovo Then cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The successor copy is read before KTICKETORIGINECOPIA is rewritten below, because
            ' afterwards this filter would find nothing. ExecuteScalar gives Nothing when no row
            ' matches, and the later "= 0" test treats that the same as 0.
            Dim ChiaveFiglio As Object = cmd.ExecuteScalar
            ListaCampiWhere = New Specialized.StringCollection
            ListaCampiWhere.Add("KTICKETORIGINECOPIA=" & Chiave)
            If UsaDittaNuovo Then ListaCampiWhere.Add("(DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            ' Successor copies inherit the deleted ticket's own origin. For example, the chain 40
            ' → 50 → 60 becomes 40 → 60 when 50 is deleted.
            Aggiornati = Utility.SetFlag(DBdata, DBdataTran, "dt_ticket", Ticket.KTicketOrigineCopia, "KTICKETORIGINECOPIA", ListaCampiWhere)
            If Aggiornati < 0 Then Throw New Exception("er_SetFlag_RimozioneRifVersione_DellEliminato_K_" & Chiave)

            'Ripristino ticket padre
            ListaCampiWhere = New Specialized.StringCollection
            ListaCampiWhere.Add("TICKETORIGINE=" & Chiave)
            If UsaDittaNuovo Then ListaCampiWhere.Add("(DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            ' Tickets whose TICKETORIGINE named the deleted ticket are detached by writing 0.
            Aggiornati = Utility.SetFlag(DBdata, DBdataTran, "dt_ticket", 0, "TICKETORIGINE", ListaCampiWhere)
            If Aggiornati < 0 Then Throw New Exception("er_SetFlag_RimozioneRifVersione_DellEliminato_K_" & Chiave)

            'Ripristino versione precedente se necessario
            If (ChiaveFiglio Is DBNull.Value OrElse ChiaveFiglio = 0) AndAlso Ticket.KTicketOrigineCopia > 0 Then 'Non è presente ripristino e il ticket eliminato è una versione

                'Verifiche preliminari categoria tipologia
                Dim Tipologia As Tipologia = RecuperaTipologia(DBdata, DBdataTran, Ticket.Tipo)
                ' An empty Codice means the type was not found.
                If If(Tipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & Ticket.Tipo)

                ' The predecessor is examined only when no successor copy was found and both the
                ' deleted ticket's type and the predecessor's own type pass IsApproval. For
                ' example, deleting 50, a copy of 40, with no ticket copying 50 leads here for
                ' ticket 40.
                If IsApproval(Tipologia.Categoria) = True Then
                    'Recupero ticket padre
                    Dim TicketPadre As Ticket = RecuperaTicket(DBdata, DBdataTran, Ticket.KTicketOrigineCopia)
                    If TicketPadre.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Ticket.KTicketOrigineCopia)

                    'Controlli ticket padre
                    Tipologia = RecuperaTipologia(DBdata, DBdataTran, TicketPadre.Tipo)
                    If If(Tipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & TicketPadre.Tipo)
                    If IsApproval(Tipologia.Categoria) = True Then
                        ' Reopening happens only when the predecessor is in a closed base state
                        ' and still waiting for approval; otherwise it is left unchanged.
                        If TicketPadre.StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso TicketPadre.Approvato = approvazioneProject.inAttesa Then
                            ' The reopened state comes from the class's default property indexed
                            ' by the deleted ticket's Argomento and Tipo, not the predecessor's. A
                            ' result of zero or less counts as a failure.
                            If CambiaStatoTicket(DBdata, DBdataTran, TicketPadre.Chiave, Me(Ticket.Argomento, Ticket.Tipo).Riaperto, TicketPadre.Avanzamento, TicketPadre.TipoAvanzamento, Nothing, False, Nothing, Nothing) <= 0 Then Throw New Exception("er_RiapriUltimaVersioneTicket_" & TicketPadre.Chiave)

                            'Ripristino stato del ticket padre
                            If If(TicketPadre.Stato, "").Trim <> "" Then
                                ListaCampiWhere = New Specialized.StringCollection
                                ListaCampiWhere.Add("CHIAVE=" & TicketPadre.Chiave)
                                If UsaDittaNuovo Then ListaCampiWhere.Add("(DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
                                ' After reopening, a non-empty STATO on the predecessor is cleared
                                ' to an empty string.
                                Aggiornati = Utility.SetFlag(DBdata, DBdataTran, "dt_ticket", "", "STATO", ListaCampiWhere)
                                If Aggiornati < 0 Then Throw New Exception("er_SetFlag_RipristinaVersione_" & TicketPadre.Chiave)
                            End If
                        End If
                    End If
                End If
            End If

            ' This is reached only when every step has succeeded. Only the archive transaction is
            ' committed here; DBdataTran stays open for the caller.
            DBLocalTran.Commit()
            DBLocal.Close()

        Catch ex As Exception
            ' Only the archive work is undone here. Changes already made through DBdataTran remain
            ' until the caller rolls back after seeing the error code.
            If DBLocalTran IsNot Nothing Then DBLocalTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_eliminaticket"
        Finally
            ' This also closes the archive connection on the early returns for effective hours and
            ' open children.
            If DBLocal.State <> ConnectionState.Closed Then DBLocal.Close()
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Opens its own connection on the company database so that every ticket of the maintenance
    ''' check is deleted in one transaction, all or none. It returns True only after the commit.
    ''' </summary>
    Public Function EliminaTicketDaControlloManutenzione(ByVal ChiaveContrManuten As Integer, ByVal ContrManutenEffettuato As Boolean) As Boolean

        Dim DB As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DB.Open()
            DBTran = DB.BeginTransaction()

            ' The inner overload logs and returns False instead of throwing, so its result is
            ' turned into an exception to reach the rollback.
            If EliminaTicketDaControlloManutenzione(DB, DBTran, ChiaveContrManuten, ContrManutenEffettuato) = False Then Throw New Exception("er_EliminaTicketDaControlloManutenzione")

            DBTran.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Stops at the first ticket whose EliminaTicket call returns a non-empty code, and an empty
    ''' list returns True without deleting anything. Committing or rolling back is left to the
    ''' caller.
    ''' </summary>
    Public Function EliminaTicketDaControlloManutenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ChiaveContrManuten As Integer, ByVal ContrManutenEffettuato As Boolean) As Boolean

        Try

            Dim ListaTicket As ArrayList = RecuperaListaTicketDaControlloManutenzione(DBdata, DBdataTran, ChiaveContrManuten, ContrManutenEffettuato)
            For Each Ticket As Ticket In ListaTicket
                If EliminaTicket(DBdata, DBdataTran, Ticket.Chiave, 0) <> "" Then Throw New Exception("er_EliminaTicket_" & Ticket.Chiave)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds one subject and body for the assignment and inserts it as an e-mail notification. It
    ''' goes to the assigned user or, when no user is given, to every member of the assigned group.
    ''' Returns False after logging on any failure.
    ''' </summary>
    Public Function InviaMailAssegnazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal CodiceUtenteAssegnato As String, ByVal CodiceGruppoAssegnato As String) As Boolean

        Try

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            'Recupero informazioni ticket
            Dim Ticket As Ticket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
            If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

            Dim Tipologia As Tipologia = RecuperaTipologia(DBData, DBDataTran, Ticket.Tipo)
            If If(Tipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & Ticket.Tipo)

            'RECUPERO LINQUA DELL'UTENTE DAI PARAMETRI GESTIONE TICKET
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim LinguaAttivitaLink As String = Login.Lingua
            ' A non-blank CODLINGUAATTIVITALINK parameter overrides the login language for links
            ' and for the dictionary loaded next.
            If Parametri.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(Parametri("CODLINGUAATTIVITALINK"), "").Trim <> "" Then LinguaAttivitaLink = Parametri("CODLINGUAATTIVITALINK")
            Dim DictionaryMail As Generic.Dictionary(Of String, String) = Utility.GetDictionary(LinguaAttivitaLink, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            'FINE LINGUA

            'GENERAZIONE MAIL
            Dim Messaggio As String = ""
            Dim Oggetto As String = ""
            ' The template is picked with the current login language, not the assignee's.
            Dim ModelloNotifica As ModelloNotifica = RecuperaModelloNotificaDaParametriTicket(DBData, DBDataTran, Ticket.Argomento, Ticket.Tipo, Login.Lingua, LinguaAttivitaLink, TipoAttivita.Assegnazione, TipoAlert.Generico)
            ' Oggetto and Messaggio start empty and are filled by this call, and the same text is
            ' reused for every recipient below.
            If GeneraNotificaTicket(ModelloNotifica, TipoAttivita.Assegnazione, Ticket, Oggetto, Messaggio, "", CodiceUtenteAssegnato, 70, "", Nothing, Nothing, approvazioneProject.inAttesa) = False Then Throw New Exception("er_GeneraNotificaTicket")
            ' Approval-related text is appended to the body using the parameters and the
            ' dictionary of the chosen language.
            Messaggio &= GeneraControlliApprovazioneNotifica(DBData, DBDataTran, Ticket, Tipologia, CodiceUtenteAssegnato, Parametri, DictionaryMail)

            ' A user assignment takes precedence, and the group is used only when
            ' CodiceUtenteAssegnato is empty.
            If CodiceUtenteAssegnato <> "" Then
                ' The logged-in user never notifies themself, either directly or as a group
                ' member.
                If CodiceUtenteAssegnato <> Login.Utente Then
                    ' Only stResult.bug counts as a failure; any other result continues.
                    If InserisciNotificaProject(DBData, DBDataTran, Oggetto, Messaggio, CodiceUtenteAssegnato, Ticket, TipoAttivita.Assegnazione, FunzioniPW, ModalitaNotifica.NotificaEMail, Date.MinValue, FunzioniPegasoWeb.TipoNotifica.Generica) = stResult.bug Then Throw New Exception("er_GesitoneTicket.FunzioniTicket.InviaMailAssegnazione_InserisciNotificaProject")
                End If
            ElseIf If(CodiceGruppoAssegnato, "").Trim <> "" Then
                For Each CodUtenteGruppoAssegnato As String In FunzioniPW.RecuperaUtentiGruppo(CodiceGruppoAssegnato, "")
                    If CodUtenteGruppoAssegnato <> "" AndAlso CodUtenteGruppoAssegnato <> Login.Utente Then
                        If InserisciNotificaProject(DBData, DBDataTran, Oggetto, Messaggio, CodUtenteGruppoAssegnato, Ticket, TipoAttivita.Assegnazione, FunzioniPW, ModalitaNotifica.NotificaEMail, Date.MinValue, FunzioniPegasoWeb.TipoNotifica.Generica) = stResult.bug Then Throw New Exception("er_GesitoneTicket.FunzioniTicket.InviaMailAssegnazione_InserisciNotificaProject")
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Sends one notification to the involved user, with the template chosen in that user's
    ''' language. Returns False after logging on any failure.
    ''' </summary>
    Public Function InviaMailCoinvolgimento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal CodiceUtenteCoinvolto As String) As Boolean

        Try

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            'RECUPERO LINQUA DELL'UTENTE DAI PARAMETRI GESTIONE TICKET
            Dim Parametri As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim LinguaAttivitaLink As String = Login.Lingua
            If Parametri.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(Parametri("CODLINGUAATTIVITALINK"), "").Trim <> "" Then LinguaAttivitaLink = Parametri("CODLINGUAATTIVITALINK")
            'FINE LINGUA

            'Recupero informazioni ticket
            Dim Ticket As Ticket = RecuperaTicket(DBData, DBDataTran, ChiaveTicket)
            If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)


            ' With a blank code the empty structure is kept, so the template lookup and
            ' notification below still run using its empty Codice and Lingua.
            Dim UtenteCoinvolto As New FunzioniPegasoWeb.StrutturaUtente
            If If(CodiceUtenteCoinvolto, "").Trim <> "" Then
                UtenteCoinvolto = FunzioniPW.RecuperaUtente(CodiceUtenteCoinvolto)
                If If(UtenteCoinvolto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaUtente_" & CodiceUtenteCoinvolto)
            End If

            Dim Invio As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.DaInviare
            If If(UtenteCoinvolto.EMail, "").Trim <> "" Then Invio = FunzioniPegasoWeb.SendMail.NonInviare

            'GENERAZIONE MAIL
            Dim Messaggio As String = ""
            Dim Oggetto As String = ""
            Dim ModelloNotifica As ModelloNotifica = RecuperaModelloNotificaDaParametriTicket(DBData, DBDataTran, Ticket.Argomento, Ticket.Tipo, UtenteCoinvolto.Lingua, LinguaAttivitaLink, TipoAttivita.Coinvolgimento, TipoAlert.Generico)
            If GeneraNotificaTicket(ModelloNotifica, TipoAttivita.Coinvolgimento, Ticket, Oggetto, Messaggio, "", UtenteCoinvolto.Codice, 70, "", Nothing, Nothing, approvazioneProject.inAttesa) = False Then Throw New Exception("er_GeneraNotificaTicket_Coinvolgimento_" & Ticket.Chiave & "_" & UtenteCoinvolto.Codice)

            ' Unlike the assignment case, the notification mode is passed as Nothing.
            If InserisciNotificaProject(DBData, DBDataTran, Oggetto, Messaggio, UtenteCoinvolto.Codice, Ticket, TipoAttivita.Coinvolgimento, FunzioniPW, Nothing, Date.MinValue, FunzioniPegasoWeb.TipoNotifica.Generica) = stResult.bug Then Throw New Exception("er_GesitoneTicket.FunzioniTicket.InviaMailCoinvolgimento_InserisciNotificaProject")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Produces a number from a counter configuration after replacing each "PT" entry of type Altro
    ''' with a fixed value from the parent ticket's additional parameters. Returns "" when such a
    ''' parameter is not available and Nothing on any error.
    ''' </summary>
    Public Function RecuperaNumeroBaseDaPadre(ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ListaConf As ArrayList, ByVal ChiaveTicketPadre As Integer) As String
        Try
            Dim FP As New FunzioniPegasoWeb(Login)
            ' ArrayList.Clone is shallow, but entries are replaced rather than modified, so the
            ' caller's ListaConf keeps its original entries.
            Dim ListaConfCloned As ArrayList = CType(ListaConf.Clone(), ArrayList)
            For i As Integer = 0 To ListaConfCloned.Count - 1
                Dim Conf As FunzioniPegasoWeb.confCodici = CType(ListaConfCloned(i), FunzioniPegasoWeb.confCodici)
                If Conf.tipo = FunzioniPegasoWeb.tipoConfCodici.Altro AndAlso Conf.strTipo = "PT" Then
                    Dim Param As ParametroAggiuntivoTicket = Nothing
                    ' A bug result aborts through the Catch and KO returns "". Success turns the
                    ' entry into a fixed value segment whose length is the value's length, so a
                    ' value "A7" becomes a fixed segment of length 2.
                    Dim esito As stResult = RecuperaParametroAggAlberoTicketDaConf(DBData, DBDataTran, ChiaveTicketPadre, Conf.valore, Param)
                    If esito = stResult.bug Then
                        Throw New Exception("er_RecuperaParametroAggTicketDaConf_" & ChiaveTicketPadre & "_" & Conf.valore)
                    ElseIf esito = stResult.KO Then
                        Return ""
                    Else
                        'Param è mandatorio quindi è obbligatorio
                        ListaConfCloned(i) = New FunzioniPegasoWeb.confCodici() With {.tipo = FunzioniPegasoWeb.tipoConfCodici.valoreFisso, .valore = Param.Valore, .lunghezza = Param.Valore.Length, .lunghezzaFissa = True, .strTipo = "V"} ' Divento fisso
                    End If
                End If
            Next

            ' The counter is computed for the current calendar year.
            Dim Numero As String = FP.calcolaNumDoc_Contatore(DBData, DBDataTran, ListaConfCloned, Now.Year, False)

            ' A blank number counts as a failure.
            If If(Numero, "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_TICKET")
            Return Numero
        Catch ex As Exception
        End Try
        ' Nothing marks an exception, which keeps it distinct from the "" returned for a missing
        ' parameter.
        Return Nothing
    End Function

#End Region

End Class
#End If
