' Builds the mobile view of a ticket as a Progetto: recuperaProject loads the ticket, its origin
' ticket, topic and type, the colour and icon of the topic, the filtered activities from
' recuperaAttivitaProject, custom fields mapped through ConvTipoPagg, the attachment count and one
' level of child tickets as tasks. Every query runs on the same ODBC connection and transaction
' passed in by the caller, and Me.Login supplies the company, user and group used in filters.
' recuperaProject and recuperaAttivitaProject log any failure and return Nothing, so callers must
' test for Nothing. controllaAbilitazioneTicket and caricaFiltroUtenteProject apply the user's
' rights to one ticket in memory and to ticket lists in SQL respectively, while
' CalcolaTempoApertura and FormatHours turn working time since opening into display text.
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports PWKernel
Imports TelnoVan.Extensions
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.PegasoMobile

Partial Public Class PegasoMobile
    Implements IActivityReport
    Implements ICommercialComplaintsAPI
    Implements IHumanResourcesAPI
    Implements IPegasoMobile

#Region "Variabili"


#End Region


#Region "Funzioni e Subroutine Private"

    ''' <summary>
    ''' Any missing piece (ticket, origin ticket, topic, type, activities, custom fields, child
    ''' tickets) raises an exception that the Catch at the end turns into a logged error and a
    ''' Nothing result. Callers therefore get either a complete project or Nothing, never a partial
    ''' one. HashUtenti and HashGruppi are only handed on to the Progetto constructor for the root
    ''' and for every task.
    ''' </summary>
    Private Function recuperaProject(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, _
                                        ByVal Chiave As Integer, _
                                        ByVal HashUtenti As Generic.Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente), _
                                        ByVal HashGruppi As Generic.Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)) As TelnoVanWS.PegasoMobile.Progetto
        Try
            Dim ObjFunzioniTK As PWKernel.FunzioniTicket
            ' Both helpers are built from Me.Login, so every lookup below runs in the company and
            ' user context of the current session.
            ObjFunzioniTK = New PWKernel.FunzioniTicket(Me.Login)
            Dim ObjFunzioniPW As PWKernel.FunzioniPegasoWeb
            ObjFunzioniPW = New PWKernel.FunzioniPegasoWeb(Me.Login)

            '--Recupero Ticket
            Dim ObjTicket As PWKernel.FunzioniTicket.Ticket
            ObjTicket = ObjFunzioniTK.RecuperaTicket(DBData, DBDataTran, Chiave)
            ' A key of zero or less means the ticket was not found; the key is put into the
            ' message so the log shows which ticket failed.
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            '--Recupero Oggetto da Ticket Origine
            Dim ObjTicketOrig As PWKernel.FunzioniTicket.Ticket = Nothing
            ' The origin ticket is looked up only when TicketOrigine is positive; otherwise
            ' ObjTicketOrig keeps the Nothing it was declared with.
            If ObjTicket.TicketOrigine > 0 Then
                ObjTicketOrig = ObjFunzioniTK.RecuperaTicket(DBData, DBDataTran, ObjTicket.TicketOrigine)
                If ObjTicketOrig.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ObjTicket.TicketOrigine)
            End If

            '--Recupero Argomento e Tipo da Ditta vera del ticket
            Dim ObjArgomento As PWKernel.FunzioniTicket.Argomento
            ObjArgomento = ObjFunzioniTK.RecuperaArgomento(DBData, DBDataTran, ObjTicket.Argomento)
            ' If(…, "") turns a Nothing code into an empty string, so both a missing record and a
            ' blank code count as a failed lookup.
            If If(ObjArgomento.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaArgomento_" & ObjTicket.Argomento)

            Dim ObjTipologia As PWKernel.FunzioniTicket.Tipologia
            ObjTipologia = ObjFunzioniTK.RecuperaTipologia(DBData, DBDataTran, ObjTicket.Tipo)
            If If(ObjTipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & ObjTicket.Argomento)

            '--Calcolo il colore dell'Argomento ed Icona dell'argomento
            Dim Query As String = ""
            Dim Cmd As Data.Odbc.OdbcCommand = Nothing
            Dim Colore As String = ""
            ' Colour and icon are queried only for positive codes; otherwise they stay empty
            ' strings. Concatenating ExecuteScalar with "" turns a Nothing result, when no row
            ' matches, into an empty string.
            If ObjArgomento.Colore > 0 Then
                ' The code number is appended as an integer, and the DITTA condition comes from
                ' Utility.SQL_DittaStato according to UsaDittaNuovo.
                Query = "SELECT CODCOLORE FROM pw_color WHERE " & Utility.SQL_DittaStato(ObjFunzioniTK.UsaDittaNuovo, True, "DITTA") & " AND CODICE = " & ObjArgomento.Colore
                Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
                Colore = Cmd.ExecuteScalar & ""
            End If

            Dim Icona As String = ""
            If ObjArgomento.Icona > 0 Then
                Query = "SELECT CODSTILE FROM pw_icon_big WHERE " & Utility.SQL_DittaStato(ObjFunzioniTK.UsaDittaNuovo, True, "DITTA") & " AND CODICE = " & ObjArgomento.Icona
                Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
                Icona = Cmd.ExecuteScalar & ""
            End If

            '--Recupero attività del Ticket
            Dim ListaAttivita As Generic.List(Of PWKernel.FunzioniTicket.AttivitaTicket)
            ' Both optional arguments are left out, so ElementsToLoad is 0 and the whole filtered
            ' list comes back without trimming.
            ListaAttivita = recuperaAttivitaProject(DBData, DBDataTran, ObjTicket.Chiave, , )
            If ListaAttivita Is Nothing Then Throw New Exception("er_recuperaAttivitaProject_" & ObjTicket.Chiave)

            Dim RitornoProject As TelnoVanWS.PegasoMobile.Progetto
            ' Only the root project receives the activity list; the tasks built further down pass
            ' Nothing in its place. Open time and state changes are computed at this moment for
            ' this ticket alone.
            RitornoProject = New TelnoVanWS.PegasoMobile.Progetto(ObjTicket, _
                                                                    ObjTicketOrig.Oggetto, _
                                                                    CalcolaTempoApertura(DBData, DBDataTran, ObjTicket.DataImmissione), _
                                                                    AnalizzaCambiStato(DBData, DBDataTran, ObjTicket), _
                                                                    ObjArgomento, _
                                                                    Colore, Icona, ObjTipologia, _
                                                                    HashUtenti, _
                                                                    HashGruppi, _
                                                                    ListaAttivita)

            '--Recupero Custom Field
            '------------------------
            Dim ListaCampiAggiuntivi As Generic.List(Of PWKernel.FunzioniTicket.ParametroAggiuntivoTicket)
            ' A Nothing list means the kernel call failed; the WSDescException thrown here is
            ' still caught by the generic Catch below, so the method returns Nothing like every
            ' other failure.
            ListaCampiAggiuntivi = ObjFunzioniTK.RecuperaListaParametriAggGenTicket(DBData, DBDataTran, ObjTicket.Chiave)
            If ListaCampiAggiuntivi Is Nothing Then
                Throw TelnoVanWS.WSDescException.GenericError("er RecuperaListaParametriAggGenTicket {0}", ObjTicket.Chiave)
            End If
            ' Each custom field becomes one PAggProgetto, and its configured type code is
            ' translated by ConvTipoPagg, so an unknown code is sent as stringa.
            For Each ParAgg As PWKernel.FunzioniTicket.ParametroAggiuntivoTicket In ListaCampiAggiuntivi
                RitornoProject.additionalValues.Add(New TelnoVanWS.PegasoMobile.PAggProgetto() With {
                                                    .code = ParAgg.Nome,
                                                    .description = ParAgg.Descrizione,
                                                    .value = ParAgg.Valore,
                                                    .valueDescription = ParAgg.DescValore,
                                                    .type = ConvTipoPagg(ParAgg.Conf.Tipo)
                                                                    })
            Next

            '--Valorizzo Matricola Macchina su Project
            RitornoProject.activityReportWorkOrder = CalcolaValoreMatricolaPerRapportino(DBData, DBDataTran, ObjTicket, RitornoProject, ListaCampiAggiuntivi)

            ' Counts the attachment rows of the ticket. With UsaDittaNuovo, rows whose DITTA is
            ' null, empty or equal to the login company are counted, and the company is quoted by
            ' doubling apostrophes.
            Query = "SELECT COUNT(*) FROM dt_ticket_all WHERE CHIAVETICKET=" & ObjTicket.Chiave
            If ObjFunzioniTK.UsaDittaNuovo Then
                Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            End If
            Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
            Dim so As Object = Cmd.ExecuteScalar
            Dim SI As Integer = Nothing
            ' nrOfAttachments is set only when the scalar is neither Nothing nor DBNull and its
            ' text parses as an integer; for example a count of 3 becomes "3" and then 3.
            ' Otherwise the field keeps its default.
            If ((so IsNot Nothing)) AndAlso ((so IsNot DBNull.Value)) AndAlso ((Integer.TryParse(CType(so, String), SI))) _
            Then
                RitornoProject.nrOfAttachments = Integer.Parse(so)
            End If

            '--Listo task legati al ticket
            Dim Figli As Generic.List(Of PWKernel.FunzioniTicket.Ticket)
            ' Direct children of the ticket become tasks. Their own children are loaded only to be
            ' counted, so the tree sent to the client is two levels deep.
            Figli = ObjFunzioniTK.RecuperaListaTicketDerivati(DBData, DBDataTran, ObjTicket.Chiave)
            If Figli Is Nothing Then Throw New Exception("er_RecuperaListaTicketDerivati " & ObjTicket.Chiave)
            For Each Task As PWKernel.FunzioniTicket.Ticket In Figli
                ' Incremented once per direct child, so at the end nrOfTasks equals Figli.Count.
                RitornoProject.nrOfTasks += 1

                Dim FigliLivello2 As Generic.List(Of PWKernel.FunzioniTicket.Ticket)
                FigliLivello2 = ObjFunzioniTK.RecuperaListaTicketDerivati(DBData, DBDataTran, Task.Chiave)
                If FigliLivello2 Is Nothing Then Throw New Exception("er_RecuperaListaTicketDerivati Livello2 " & Task.Chiave)
                ' ObjArgomento and ObjTipologia are overwritten for each task; this does no harm
                ' because the root Progetto was already built from the earlier values.
                ObjArgomento = ObjFunzioniTK.RecuperaArgomento(DBData, DBDataTran, Task.Argomento)
                If If(ObjArgomento.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaArgomento_" & Task.Argomento)

                ObjTipologia = ObjFunzioniTK.RecuperaTipologia(DBData, DBDataTran, Task.Tipo)
                If If(ObjTipologia.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & Task.Argomento)

                '--Calcolo il colore dell'Argomento ed Icona dell'argomento
                Colore = ""
                ' Colore was reset to empty just above, so a task whose topic has no colour does
                ' not carry over the previous task's or the root's colour.
                If ObjArgomento.Colore > 0 Then
                    Query = "SELECT CODCOLORE FROM pw_color WHERE " & Utility.SQL_DittaStato(ObjFunzioniTK.UsaDittaNuovo, True, "DITTA") & " AND CODICE = " & ObjArgomento.Colore
                    Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
                    Colore = Cmd.ExecuteScalar & ""
                End If

                ' Resetting Icona does the same for the icon.
                Icona = ""
                If ObjArgomento.Icona > 0 Then
                    Query = "SELECT CODSTILE FROM pw_icon_big WHERE " & Utility.SQL_DittaStato(ObjFunzioniTK.UsaDittaNuovo, True, "DITTA") & " AND CODICE = " & ObjArgomento.Icona
                    Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
                    Icona = Cmd.ExecuteScalar & ""
                End If

                '--Task e progetto sono stessa classe
                Dim ProgettoTask As TelnoVanWS.PegasoMobile.Progetto
                ' A task uses the same Progetto class as the root. The root ticket's Oggetto is
                ' passed as its origin object, and Nothing is passed for activities, so tasks
                ' carry no activity list.
                ProgettoTask = New TelnoVanWS.PegasoMobile.Progetto(Task,
                                                                        ObjTicket.Oggetto,
                                                                        CalcolaTempoApertura(DBData, DBDataTran, Task.DataImmissione),
                                                                        AnalizzaCambiStato(DBData, DBDataTran, Task),
                                                                        ObjArgomento,
                                                                        Colore, Icona, ObjTipologia,
                                                                        HashUtenti,
                                                                        HashGruppi,
                                                                        Nothing)

                'TASK
                ProgettoTask.nrOfTasks = FigliLivello2.Count

                ' Same attachment count and company filter as for the root, applied to the task's
                ' key.
                Query = "SELECT COUNT(*) FROM dt_ticket_all WHERE CHIAVETICKET=" & Task.Chiave
                If ObjFunzioniTK.UsaDittaNuovo Then
                    Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
                End If
                Cmd = New Data.Odbc.OdbcCommand(Query, DBData, DBDataTran)
                so = Cmd.ExecuteScalar
                If ((so IsNot Nothing)) AndAlso ((so IsNot DBNull.Value)) AndAlso _
                   ((Integer.TryParse(CType(so, String), SI))) _
                   Then
                    ' Same parse guard as for the root: an unreadable count leaves the task's
                    ' nrOfAttachments at its default.
                    ProgettoTask.nrOfAttachments = Integer.Parse(so)
                End If

                '--Aggiungo il Task alla lista del progetto
                RitornoProject.tasks.Add(ProgettoTask)
            Next

            ' Reached only if every lookup for the root and all tasks succeeded.
            Return RitornoProject

        Catch ex As Exception
            ' The exception is logged and swallowed; the Nothing result is the only failure signal
            ' the caller gets.
            Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the project's work-order value only when Login.Azienda equals the company code in the
    ''' test; every other company gets Nothing. The value of the custom field named MATRICOLA comes
    ''' first, and the MACCHINA field is used when MATRICOLA is empty as judged by the IsEmpty
    ''' extension.
    ''' </summary>
    Private Function CalcolaValoreMatricolaPerRapportino(DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction, ObjTicket As PWKernel.FunzioniTicket.Ticket, Project As Progetto, PAgg As List(Of PWKernel.FunzioniTicket.ParametroAggiuntivoTicket)) As String
        Dim result As String = Nothing

        If (Login.Azienda = "CHRI") Then
            result = PAgg.FirstOrDefault(Function(P) P.Nome = "MATRICOLA").Valore
            If (result.IsEmpty()) Then
                result = PAgg.FirstOrDefault(Function(P) P.Nome = "MACCHINA").Valore
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Maps a custom-field type code from configuration to the client's TipoPAgg; for example "rx"
    ''' gives images and "y" gives intero. Any code not listed, Nothing included, falls to Case Else
    ''' and becomes stringa, the same as "s".
    ''' </summary>
    Private Shared Function ConvTipoPagg(valore As String) As TipoPAgg
        Select Case valore
            Case "s", "sp", "rs", "c" : Return TipoPAgg.stringa
            Case "i", "y" : Return TipoPAgg.intero
            Case "d" : Return TipoPAgg.decimale
            Case "ti", "b" : Return TipoPAgg.booleano
            Case "rm", "rx" : Return TipoPAgg.images
            Case "dt" : Return TipoPAgg.data
            Case "t" : Return TipoPAgg.time
            Case "di" : Return TipoPAgg.dinamico
            Case "cl" : Return TipoPAgg.calc
            Case Else : Return TipoPAgg.stringa
        End Select
    End Function

    ''' <summary>
    ''' Returns the activities shown for a ticket, sorted oldest first. When ElementsToLoad is
    ''' positive and smaller than the list, only the newest ElementsToLoad are kept and
    ''' TotalElements receives the full count; otherwise TotalElements is left as the caller passed
    ''' it.
    ''' </summary>
    Private Function recuperaAttivitaProject(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                ByVal ChiaveTicket As Integer, _
                                                Optional ByVal ElementsToLoad As Integer = 0, _
                                                Optional ByRef TotalElements As Integer = 0) As Generic.List(Of FunzioniTicket.AttivitaTicket)
        Try
            Dim ObjFunzioniTK As FunzioniTicket
            ObjFunzioniTK = New FunzioniTicket(Me.Login)

            'Carico elenco attività da mostrare nella griglia
            Dim ListaTK As ArrayList
            Dim ListaParConfigura As Generic.Dictionary(Of String, String)
            ' The GestioneTicket parameters supply TIPIATTPRINC, the comma-separated list of main
            ' activity types.
            ListaParConfigura = Utility.GetParameters("GestioneTicket", "", True)

            Dim ListaTipiLavoro As Generic.List(Of String)
            ListaTipiLavoro = New Generic.List(Of String)

            ' Without the parameter, or with a blank value, ListaTipiLavoro stays empty, and the
            ' filter below then keeps only activities that opened the ticket.
            If ((ListaParConfigura.ContainsKey("TIPIATTPRINC"))) AndAlso ((Not (If(ListaParConfigura("TIPIATTPRINC"), "").Trim = ""))) _
            Then
                ' Blank entries are dropped after the split; for example "A,B,,C" yields A, B and
                ' C.
                ListaTipiLavoro = New Generic.List(Of String)(If(ListaParConfigura("TIPIATTPRINC"), "").Trim.Split(","c).Where(Function(s) (Not String.IsNullOrWhiteSpace(s))))
            End If

            '--Cerco attività del progetto
            ListaTK = ObjFunzioniTK.RecuperaListaAttivitaTicket(DBData, DBDataTran, ChiaveTicket, False, _
                                                                False, _
                                                                FunzioniCommenti.ModalitaRestituzioneNota.SoloPrimaNota, _
                                                                "DESC", _
                                                                Nothing, _
                                                                Nothing)
            ' A Nothing list from the kernel means failure; the Catch logs it and returns Nothing.
            If ListaTK Is Nothing Then Throw New Exception("er_RecuperaListaAttivitaTicket_" & ChiaveTicket)

            Dim ListaAttivita As Generic.List(Of FunzioniTicket.AttivitaTicket)

            ' Keeps an activity if it opened the ticket, or if its type is among the main types
            ' and it is not the closing activity. The kernel was asked for "DESC" order, but the
            ' Sort that follows sets the final order by Data ascending.
            ListaAttivita = (From Att In (ListaTK.Cast(Of FunzioniTicket.AttivitaTicket)()) _
                            Where Att.AttivitaInizialeSegnalazione _
                                        OrElse _
                                        (ListaTipiLavoro.Contains(Att.TipoAttivita) AndAlso Not Att.AttivitaChiusuraTicket) _
                            Select Att).ToList

            '--Ordino lista attività
            ListaAttivita.Sort(Function(a, b) a.Data.CompareTo(b.Data))

            '--Se la lista attività supera il numero max di attività visualizzabili nella griglia
            ' prendo le ultime
            If ElementsToLoad > 0 AndAlso _
                    ListaAttivita.Count > 0 AndAlso _
                    ListaAttivita.Count > ElementsToLoad Then
                '--Gestisco il numero totale degli elementi
                TotalElements = ListaAttivita.Count
                ' With the list sorted ascending, the newest items are at the end. For example, 12
                ' activities with ElementsToLoad 5 give FromEl 7 and Count 5, so items 7 to 11 are
                ' kept.
                Dim FromEl As Integer = Math.Max(ListaAttivita.Count - ElementsToLoad, 0)
                Dim Count As Integer = Math.Min(ListaAttivita.Count, ElementsToLoad)

                ListaAttivita = ListaAttivita.GetRange(FromEl, Count)
            End If

            Return ListaAttivita

        Catch ex As Exception
            Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decides whether CodiceUtente may perform Operazione on ObjTicket, testing the rules in order
    ''' and returning at the first one that matches. A ticket with a non-empty Stato counts as
    ''' closed and is always refused before any other check.
    ''' </summary>
    Private Function controllaAbilitazioneTicket(Operazione As OperazioniMobile,
                                                 ListaParametriTicket As Generic.Dictionary(Of String, String),
                                                 GestisciTicket As Boolean,
                                                 ObjTicket As PWKernel.FunzioniTicket.Ticket,
                                                 CodiceUtente As String,
                                                 HashUtenti As Generic.Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente)
                                                 ) As Boolean

        '--Il ticket è chiuso
        If ObjTicket.Stato <> "" Then Return False

        ' CHIUSURATICKETESCLUSIVA names the one user allowed to close tickets; when it is absent
        ' or empty, chiusuraTicket stays "" and matches no user code except an empty one.
        Dim chiusuraTicket As String
        chiusuraTicket = ""
        If ListaParametriTicket.ContainsKey("CHIUSURATICKETESCLUSIVA") AndAlso ListaParametriTicket("CHIUSURATICKETESCLUSIVA") <> "" _
        Then
            chiusuraTicket = ListaParametriTicket("CHIUSURATICKETESCLUSIVA")
        End If

        '--Gestione completa oppure tecnico abilitato in esclusiva alla chiusura del ticket
        If GestisciTicket OrElse chiusuraTicket.Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) Then
            ' Full ticket management, or being the exclusive closing user, grants every operation
            ' without the per-ticket checks.
            Return True
        End If

        ' Editing an activity is narrower than the other operations: only the assigned user
        ' qualifies. Creator, involved users, managers and group give no right here.
        If (Operazione = OperazioniMobile.ModificaAttivitaTicket) _
            Then
            '--Sono abilitato solo se sono l'utente assegnato del ticket
            If ObjTicket.UtenteAssegnato.Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) Then Return True
        Else
            '--Utente immissione, utente assegnato o utente coinvolto
            If ObjTicket.UtenteImmissione.Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) _
               OrElse _
               ObjTicket.UtenteAssegnato.Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) _
               OrElse _
               ObjTicket.UtentiCoinvolti.Split(","c).Contains(CodiceUtente) _
                Then
                ' The creator and assigned user are compared ignoring case, while UtentiCoinvolti
                ' is split on commas and matched with Contains, which compares exactly.
                Return True
            End If

            '--Responsabile dell'utente immissione
            Dim UtenteImmissione As PWKernel.FunzioniPegasoWeb.StrutturaUtente
            ' Managers are looked up in HashUtenti by user code; a user code not in the dictionary
            ' leaves the structure as Nothing.
            UtenteImmissione = Nothing
            If HashUtenti.ContainsKey(ObjTicket.UtenteImmissione) Then UtenteImmissione = HashUtenti(ObjTicket.UtenteImmissione)
            ' Grants access when CodiceUtente is recorded as the manager (Responsabile) of the
            ' ticket's creator; a Nothing Responsabile is read as "" and matches no user.
            If If(UtenteImmissione.Responsabile, "").Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) Then Return True

            '--Responsabile dell'utente assegnato
            Dim UtenteAssegnato As PWKernel.FunzioniPegasoWeb.StrutturaUtente
            UtenteAssegnato = Nothing
            ' Only a non-empty assigned user is looked up, so an unassigned ticket has no manager
            ' to compare.
            If ObjTicket.UtenteAssegnato <> "" AndAlso HashUtenti.ContainsKey(ObjTicket.UtenteAssegnato) Then UtenteAssegnato = HashUtenti(ObjTicket.UtenteAssegnato)
            ' The same manager test, applied to the assigned user.
            If If(UtenteAssegnato.Responsabile, "").Equals(CodiceUtente, StringComparison.InvariantCultureIgnoreCase) Then Return True

            '--Gruppo assegnato
            If Login.Gruppo <> "" AndAlso ObjTicket.GruppoAssegnato.Equals(Login.Gruppo, StringComparison.InvariantCultureIgnoreCase) Then Return True
        End If

        ' Reached when no rule matched, including an activity edit by anyone other than the
        ' assigned user.
        Return False
    End Function

    ''' <summary>
    ''' Returns a SQL fragment that starts with " AND", meant to be appended to a WHERE clause on
    ''' the ticket table; when Gestisci is true it returns "" and the list is not filtered. A ticket
    ''' is visible if the login user created it, CodiceUtente appears in UTENTICOINVOLTI, it is
    ''' assigned to the login group, or its topic or type lists the user among those who see all or
    ''' who manage exclusively. Topics and types with a non-empty exclusive list that does not
    ''' contain the user are then excluded.
    ''' </summary>
    Private Function caricaFiltroUtenteProject(Gestisci As Boolean, CodiceUtente As String) As String

        '--IMPORTANTE
        'per gestire il coinvolgimento per argomenti/tipologie/gruppi filtro anche per codice gruppi 
        ' 1)Se sono coinvolto tramite codice gruppo devo comunque filtrare attraverso colonna utenticoinvolti nella tabella ticket 
        'perchè devo vedere solo gli argomenti/tipologie comunque legati all'utente
        ' 2)Se sono legato al ticket per codice gruppo e a un'argomento/tipologia che vede tutto il gruppo allora vedo solo
        ' gli utenti che riconducono a questo gruppo
        'e quindi devo avere anche l'or con l'elenco utenti di codice gruppo assegnato

        'COINVOLTO SU TICKET - ARGOMENTO/TIPOLOGIA - GRUPPO ASSEGNATO
        If (Gestisci) Then
            ' No extra condition for users with full management.
            Return ""
        Else
            ' Apostrophes are doubled before the code is placed inside SQL string literals and
            ' LIKE patterns; the login user and group are quoted the same way inline.
            CodiceUtente = Replace(CodiceUtente, "'", "''")
            Return " AND (   " &
                        "(UTENTEIMMISSIONE='" & Replace(Me.Login.Utente, "'", "''") & "' OR UTENTICOINVOLTI LIKE '%" & CodiceUtente & "%'" & If(Login.Gruppo = "", "", " OR GRUPPOASSEGNATO='" & Replace(Login.Gruppo, "'", "''") & "'") & ") " &
                        "  OR ARGOMENTO IN (SELECT an_ticket_argo.CODICE FROM an_ticket_argo WHERE an_ticket_argo.UTENZEVISUALIZZAALL LIKE '%" & CodiceUtente & "%') " &
                        "  OR TIPO IN (SELECT an_ticket_tipologia.CODICE FROM an_ticket_tipologia WHERE an_ticket_tipologia.UTENZEVISUALIZZAALL LIKE '%" & CodiceUtente & "%') " &
                        "  OR ARGOMENTO IN (SELECT an_ticket_argo.CODICE FROM an_ticket_argo WHERE an_ticket_argo.UTENZEGESTIONEESCLUSIVA LIKE '%" & CodiceUtente & "%') " &
                        "   OR TIPO IN (SELECT an_ticket_tipologia.CODICE FROM an_ticket_tipologia WHERE an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA LIKE '%" & CodiceUtente & "%') " &
                    ") " &
                    "AND ARGOMENTO NOT IN ( " &
                             "  SELECT an_ticket_argo.CODICE FROM an_ticket_argo " &
                             "  WHERE an_ticket_argo.UTENZEGESTIONEESCLUSIVA NOT LIKE '' " &
                             "  AND an_ticket_argo.UTENZEGESTIONEESCLUSIVA NOT LIKE '%" & CodiceUtente & "%' " &
                            ") " &
                    " AND TIPO NOT IN ( " &
                             "  SELECT an_ticket_tipologia.CODICE FROM an_ticket_tipologia " &
                             "  WHERE an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA NOT LIKE '' " &
                             "  AND an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA NOT LIKE '%" & CodiceUtente & "%' ) "
        End If
    End Function

#End Region


#Region "Funzioni Comuni"

    ''' <summary>
    ''' Formats a duration with days, hours and minutes separated by non-breaking spaces
    ''' (ChrW(160)). Days appear only when TotalDays exceeds 1 and hours only when TotalHours
    ''' exceeds 1. For example 1 day 3 h 20 min gives "1gg 3h 20m", 1 h 30 min gives "1h 30m" and 45
    ''' min gives "45m". Because %h is the hours component, hours never exceed 23 once days are
    ''' shown.
    ''' </summary>
    Private Function FormatHours(ByVal TS As TimeSpan) As String
        Try
            ' A formatting error is caught and gives an empty string rather than an exception.
            Return TS.ToString((If(TS.TotalDays > 1, "%d""gg" & ChrW(160) & """", "") & If(TS.TotalHours > 1, "%h""h" & ChrW(160) & """", "")) & "%m""m""")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives the working time from Data to now, measured by the calendar helper, as text from
    ''' FormatHours. Any failure returns "", so the project still gets built with an empty open-time
    ''' value.
    ''' </summary>
    Private Function CalcolaTempoApertura(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByVal Data As DateTime)
        Try
            Dim ObjFunzioniCR As FunzioniCalendario
            ObjFunzioniCR = New FunzioniCalendario(Me.Login)

            Dim TempoApertura As TimeSpan
            TempoApertura = ObjFunzioniCR.RecuperaHHLavorativeTraDateOra(DBData, DBDataTran, Data, Date.Now)
            ' TimeSpan.MinValue is how the calendar helper signals failure; it is raised here so
            ' the Catch turns it into "".
            If TempoApertura = TimeSpan.MinValue Then Throw New Exception("er_RecuperaHHLavorativeTraDateOra")

            Return FormatHours(TempoApertura)

        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
