' Updates ticket rows in dt_ticket over a shared ODBC connection and transaction, and records the
' side effects of each change. ModificaTicket does most of the work. It reads the stored ticket
' and writes the new values. When something differs, it refreshes hour totals, clears the
' scheduling tree and logs activities. It then moves the parent and the derived tickets so their
' planned dates stay nested, calling itself for each of them.
' AggiornaChiaveControlloManutenzioneSuTicket and ModificaAzioniTicket each come as a pair: one
' overload opens its own connection and transaction, committing on success and rolling back on
' failure, and the other runs the UPDATE inside the caller's connection. Every UPDATE built in
' this file sets the same audit columns and, when UsaDittaNuovo is set, limits rows to the current
' company or to rows with a blank DITTA.
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports TelnoVan.TelnoVan
Imports System.Web.HttpUtility
Imports System.Data.Odbc

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the ticket key on success and -1 on any failure. Errors are logged and swallowed, so
    ''' callers must test for a result &lt;= 0 and roll back their own transaction; this method
    ''' never commits or rolls back. DataFinePrevista precedes DataInizioPrevista in the parameter
    ''' list, so positional calls must pass the end date before the start date. KFiglioModificato
    ''' names a derived ticket that must not be moved again; the recursive parent update uses it so
    ''' it does not push dates back onto the child that caused it.
    ''' </summary>
    Public Function ModificaTicket(ByRef DBdata As OdbcConnection,
                                   ByRef DBdataTran As OdbcTransaction,
                                   ByVal Chiave As String,
                                   ByVal Priorita As Priorita,
                                   ByVal Argomento As String,
                                   ByVal Tipo As String,
                                   ByVal Oggetto As String,
                                   ByVal Descrizione As String,
                                   ByVal GruppoAssegnato As String,
                                   ByVal Impianto As String,
                                   ByVal CodiceElemento As String,
                                   ByVal CodiceProdotto As String,
                                   ByVal ChiaveLotto As Integer,
                                   ByVal Reparto As String,
                                   ByVal DataAzCorprev As Integer,
                                   ByVal DataAzPrevAtt As Integer,
                                   ByVal ChiaveContrManuten As Integer,
                                   ByVal ContrManutenEffettuato As Boolean,
                                   ByVal ChiaveTicketOrigine As String,
                                   ByVal Approvato As approvazioneProject,
                                   ByVal DataFinePrevista As Integer,
                                   ByVal DataInizioPrevista As Integer,
                                   ByVal ListaGGLavorativiConfAlert As String,
                                   ByVal Ricorsivo As Ricorsivo,
                                   ByVal OreTeoriche As Decimal,
                                   ByVal OreEffettive As Decimal,
                                   ByVal OreTeoricheDerivate As Decimal,
                                   ByVal OreEffettiveDerivate As Decimal,
                                   ByVal Milestone As Boolean,
                                   ByVal ConteggioOreManuale As Boolean,
                                   ByVal TipoAvanzamento As TipoAvanzamento,
                                   Optional ByVal KFiglioModificato As Integer = 0) As Integer
        ' Holds the values as stored before this update. Every later comparison is made against
        ' this snapshot, including the ones that decide whether to log activities, clear
        ' scheduling or move related tickets.
        Dim DatiTicket As Ticket
        Try
            Dim parameters As Dictionary(Of String, String)
            parameters = Utility.GetParameters("GestioneTicket", "", True)

            ''Lettura Ticket
            DatiTicket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            ' A key of zero or below means the read found no ticket, so the update stops here and
            ' the caller gets -1.
            If DatiTicket.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTicket_" & Chiave)
            End If

            ' The current user is appended to the comma-separated list of involved users when not
            ' already in it, e.g. "u1,u2" edited by "u3" becomes "u1,u2,u3". The match is exact
            ' per item, so a name stored with a space after the comma counts as absent and is
            ' added again.
            Dim utentiCoinvolti As String = DatiTicket.UtentiCoinvolti
            If (Array.IndexOf(utentiCoinvolti.Split(","c), Login.Utente) < 0) Then utentiCoinvolti += "," & Login.Utente

            'Se non attivo il conteggio ore manuale mantengo il conteggio ore calcolato
            If Not ConteggioOreManuale AndAlso DatiTicket.ConteggioOreManuale Then
                ' When manual counting is being switched off, the effective hours passed in are
                ' replaced by the total recorded in dt_ticket_ore for this ticket. Only rows with
                ' a null or empty STATO count; their minutes are summed and divided by 60, and
                ' COALESCE gives 0 when no row matches.
                OreEffettive = New Odbc.OdbcCommand("SELECT COALESCE(SUM(MINUTITOTALI)/60,0) " &
                                                    "FROM dt_ticket_ore ore " &
                                                    "WHERE (ore.STATO IS NULL OR ore.STATO = '') " _
                                                    & If(UsaDittaNuovo, " AND (ore.DITTA IS NULL OR ore.DITTA = '' OR ore.DITTA = '" & Login.Azienda & "')", "") _
                                                    & " AND ore.CHIAVETICKET = " & CInt(Chiave), DBdata, DBdataTran).ExecuteScalar()
            End If

            ' The calendar helper is used only later, to compute working hours for each derived
            ' ticket after its dates are moved.
            Dim cal As New FunzioniCalendario(Login)

            Dim myCommand As Data.Odbc.OdbcCommand
            ' The UPDATE mixes values written inline with ? placeholders. ODBC binds placeholders
            ' by position, not by name, so the AddWithValue calls below must stay in the same
            ' order as the ? marks in this text.
            Dim myQuery As String = "UPDATE dt_ticket SET"
            myQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            myQuery &= " PWUTENTE='" & Login.Utente & "',"
            myQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            myQuery &= " PRIORITA='" & Priorita & "',"
            myQuery &= " ARGOMENTO=?,"
            myQuery &= " TIPO=?,"
            myQuery &= " OGGETTO='" & Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.SqlInjection) & "',"
            ' Descrizione arrives URI-escaped and is unescaped before it is stored. The change
            ' check further down unescapes it again so it compares with the stored text.
            myQuery &= " DESCRIZIONE='" & Utility.ValidateString(Uri.UnescapeDataString(Descrizione), TelnoVan.TelnoVan.MatchType.SqlInjection) & "',"
            myQuery &= " UTENTICOINVOLTI=?,"
            myQuery &= " GRUPPOASSEGNATO=?,"
            myQuery &= " DATAAZCORPREV=" & DataAzCorprev & ","
            myQuery &= " DATAAZPREVATT=" & DataAzPrevAtt & ","
            myQuery &= " IMPIANTO=?,"
            myQuery &= " CODICEELEMENTO=?,"
            myQuery &= " CODICEPRODOTTO=?,"
            myQuery &= " CHIAVELOTTO=" & ChiaveLotto & ","
            myQuery &= " REPARTO=?,"
            myQuery &= " CHIAVECONTRMANUTEN=" & ChiaveContrManuten & ","
            myQuery &= " CONTRMANUTENEFFETTUATO=" & Utility.Convert_BooleanToInt(ContrManutenEffettuato) & ","
            ' ChiaveTicketOrigine is a string converted with CInt, so a non-numeric value throws
            ' and the method returns -1.
            myQuery &= " TICKETORIGINE=" & CInt(ChiaveTicketOrigine) & ","
            myQuery &= " APPROVATO=" & Approvato & ","
            myQuery &= " DATAFINEPREVISTA = " & DataFinePrevista & ","
            myQuery &= " DATAINIZIOPREVISTA = " & DataInizioPrevista & ","
            myQuery &= " LISTAGGLAVORATIVICONFALERT =?,"
            myQuery &= " RICORSIVO = " & Ricorsivo & ","
            myQuery &= " MILESTONE = " & Utility.Convert_BooleanToInt(Milestone) & ","
            myQuery &= " TIPOAVANZAMENTO = " & TipoAvanzamento & ","
            myQuery &= " CONTEGGIOOREMANUALE = " & Utility.Convert_BooleanToInt(ConteggioOreManuale)
            ' Chiave is a string; CInt raises for a non-numeric key, which ends in the catch
            ' block.
            myQuery &= " WHERE CHIAVE=" & CInt(Chiave)

            ' With the company setting on, only the current company's row or a row with a blank
            ' DITTA can match. A ticket of another company is left unchanged and fails the
            ' row-count check below.
            If UsaDittaNuovo = True Then
                myQuery &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            End If

            myCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata, DBdataTran)
            ' These nine values fill the ? marks in this sequence: ARGOMENTO, TIPO,
            ' UTENTICOINVOLTI, GRUPPOASSEGNATO, IMPIANTO, CODICEELEMENTO, CODICEPRODOTTO, REPARTO,
            ' LISTAGGLAVORATIVICONFALERT. Appending "" turns Nothing into an empty string.
            myCommand.Parameters.AddWithValue("ARGOMENTO", Argomento & "")
            myCommand.Parameters.AddWithValue("TIPO", Tipo & "")
            myCommand.Parameters.AddWithValue("UTENTICOINVOLTI", utentiCoinvolti & "")
            myCommand.Parameters.AddWithValue("GRUPPOASSEGNATO", GruppoAssegnato & "")
            myCommand.Parameters.AddWithValue("IMPIANTO", Impianto & "")
            myCommand.Parameters.AddWithValue("CODICEELEMENTO", CodiceElemento & "")
            myCommand.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            myCommand.Parameters.AddWithValue("REPARTO", Reparto & "")
            myCommand.Parameters.AddWithValue("LISTAGGLAVORATIVICONFALERT", ListaGGLavorativiConfAlert & "")
            ' Exactly one row must change. Zero rows (wrong key or company) or more than one ends
            ' the method with -1.
            If myCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception
            End If

            'Aggiorno solo qualora ci siano cambiamenti
            If (DatiTicket.OreEffettive <> OreEffettive) OrElse (DatiTicket.OreEffettiveDerivate <> OreEffettiveDerivate) OrElse (DatiTicket.OreTeoriche <> OreTeoriche) OrElse (DatiTicket.OreTeoricheDerivate <> OreTeoricheDerivate) Then
                ' Hours are written through a separate routine after the main UPDATE. A False
                ' result aborts the whole update with -1.
                If Not AggiornaOreTeoricheEffettiveTicket(DBdata, DBdataTran, Chiave, OreTeoriche, OreEffettive, OreTeoricheDerivate, OreEffettiveDerivate) Then
                    Throw New Exception("er_AggiornaOreTeoricheEffettiveTicket_" & Chiave)
                End If
            End If

            'modifica modugest att. 0020567
            'Lettura delle notifiche dell'utente
            LeggiNotificheNonBloccante(New List(Of Integer) From {Chiave}, New List(Of String) From {Login.Utente}, Nothing, 0)

            'Controllo se si è cambiato priorità se sì la reinserisco negli attesa
            'Cancello da schedulazione l'albero completo in attesa, poi scriverò attività
            If DatiTicket.Priorita <> Priorita OrElse
                DatiTicket.Argomento <> Argomento OrElse
                DatiTicket.Tipo <> Tipo OrElse
                DatiTicket.Oggetto <> Oggetto OrElse
                DatiTicket.Descrizione <> Uri.UnescapeDataString(Descrizione) OrElse
                DatiTicket.UtentiCoinvolti <> utentiCoinvolti OrElse
                DatiTicket.GruppoAssegnato <> GruppoAssegnato OrElse
                DatiTicket.DataAzCorPrev <> DataAzCorprev OrElse
                DatiTicket.DataAzPrevAtt <> DataAzPrevAtt OrElse
                DatiTicket.Impianto <> Impianto OrElse
                DatiTicket.CodiceElemento <> CodiceElemento OrElse
                DatiTicket.CodiceProdotto <> CodiceProdotto OrElse
                DatiTicket.ChiaveLotto <> ChiaveLotto OrElse
                DatiTicket.Reparto <> Reparto OrElse
                DatiTicket.ChiaveContrManuten <> ChiaveContrManuten OrElse
                DatiTicket.ContrManutenEffettuato <> ContrManutenEffettuato OrElse
                DatiTicket.TicketOrigine <> ChiaveTicketOrigine OrElse
                DatiTicket.Approvato <> Approvato OrElse
                DatiTicket.DataFinePrevista <> DataFinePrevista OrElse
                DatiTicket.DataInizioPrevista <> DataInizioPrevista OrElse
                DatiTicket.ListaGGLavorativiConfAlert <> ListaGGLavorativiConfAlert OrElse
                DatiTicket.Ricorsivo <> Ricorsivo OrElse
                DatiTicket.Milestone <> Milestone OrElse
                DatiTicket.TipoAvanzamento <> TipoAvanzamento OrElse
                DatiTicket.ConteggioOreManuale <> ConteggioOreManuale Then
                    ' Any difference in the fields compared above removes this ticket's whole
                    ' scheduling tree. The comparison uses the enlarged user list, so merely
                    ' adding the current user counts as a change. The four hour totals are not
                    ' part of this check.
                    If Not EliminaAlberoTicketDaSchedulazione(DBdata, DBdataTran, Chiave) Then
                        Throw New Exception("er_EliminaAlberoTicketDaSchedulazione_" & Chiave)
                    End If
                End If

            'nelle attività
            Dim ParametriPortale As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim CodiceLinguaInvioMail As String = Login.Lingua
            ' Activity texts use the user's own language unless the GestioneTicket parameter
            ' CODLINGUAATTIVITALINK holds a non-blank code, which then applies to every activity
            ' written here.
            If ParametriPortale.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (ParametriPortale("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                CodiceLinguaInvioMail = ParametriPortale("CODLINGUAATTIVITALINK")
            End If
            ' The dictionary is read from the GestioneTicket Dictionary folder under the root
            ' path. Its entries supply the labels of the activity texts built below.
            Dim DizLingua As Dictionary(Of String, String) = Utility.GetDictionary(CodiceLinguaInvioMail, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            ''inserisco l'attività di VARIAZIONE DI PRIORITA'
            If DatiTicket.Priorita <> Priorita Then
                'ho cambiato priorità rip
                If InserisciAttivitaTicket(DBdata, DBdataTran, Chiave, Login.Utente, Date.Now, "", TipoAttivita.CambioPriorita, DatiTicket.UtenteAssegnato, DatiTicket.UtenteAssegnato,
                                            GruppoAssegnato, DatiTicket.StatoTicket, DatiTicket.StatoTicket, DatiTicket.Avanzamento,
                                            Esito.NessunEsito, DizLingua, TipoRiferimentoAttivita.Nessuno, 0, 0, 0,
                                            DatiTicket.Priorita, Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then
                    ' A priority change is logged with the old and new priority, and with assignee
                    ' and state passed unchanged. A failed insert (key <= 0) aborts the whole
                    ' update.
                    Throw New Exception("er_InserisciAttivita_" & Chiave)
                End If
            End If
            ' Changing either planned date triggers three steps in order: log the change, update
            ' the parent if the new period overflows it, then move every derived ticket.
            If DatiTicket.DataInizioPrevista <> DataInizioPrevista OrElse DatiTicket.DataFinePrevista <> DataFinePrevista Then
                Dim DescrAttivita As String = ""
                ' Each label comes from the dictionary and falls back to its own key when missing,
                ' so every part of the text always gets some label.
                If DizLingua.ContainsKey("havariatodatecompletamentoprev") Then
                    DescrAttivita += DizLingua("havariatodatecompletamentoprev")
                Else
                    DescrAttivita += "havariatodatecompletamentoprev"
                End If
                DescrAttivita += " "
                If DizLingua.ContainsKey("indata") Then
                    DescrAttivita += DizLingua("indata")
                Else
                    DescrAttivita += "indata"
                End If
                ' The activity text is HTML, hence the &nbsp; separators. The current date is
                ' always written as dd/MM/yyyy, whatever the language.
                DescrAttivita += " " + Date.Now.ToString("dd/MM/yyyy") + "&nbsp;&nbsp;"
                If DizLingua.ContainsKey("nuovivalori") Then
                    DescrAttivita += DizLingua("nuovivalori")
                Else
                    DescrAttivita += "nuovivalori"
                End If
                DescrAttivita += ": &nbsp;"
                If DizLingua.ContainsKey("datainizioprevista") Then
                    DescrAttivita += DizLingua("datainizioprevista")
                Else
                    DescrAttivita += "datainizioprevista"
                End If
                ' The date is appended only when Utility.IsDate accepts it. It is then read as
                ' yyyyMMdd and rewritten as dd/MM/yyyy; otherwise only the label appears.
                If Utility.IsDate(DataInizioPrevista.ToString) Then
                    DescrAttivita += ": " + Date.ParseExact(DataInizioPrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                DescrAttivita += "&nbsp;"
                If DizLingua.ContainsKey("datafineprevista") Then
                    DescrAttivita += DizLingua("datafineprevista")
                Else
                    DescrAttivita += "datafineprevista"
                End If
                If Utility.IsDate(DataFinePrevista.ToString) Then
                    DescrAttivita += ": " + Date.ParseExact(DataFinePrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                ' Unlike the priority activity, this one passes the new priority as both the old
                ' and the new value.
                If InserisciAttivitaTicket(DBdata, DBdataTran, Chiave, Login.Utente, Date.Now, DescrAttivita, TipoAttivita.VariazionePeriodoCompletamentoPrevisto, DatiTicket.UtenteAssegnato, DatiTicket.UtenteAssegnato, GruppoAssegnato, DatiTicket.StatoTicket, DatiTicket.StatoTicket, DatiTicket.Avanzamento, Esito.NessunEsito, DizLingua, TipoRiferimentoAttivita.Nessuno, 0, 0, 0, Priorita, Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then
                    Throw New Exception("er_InserisciAttivita_" & Chiave)
                End If
                'Ha previsto modifiche nel padre e nei figli
                'Controllo le date del ticket padre
                Dim DataInizioPrevistaPadre As Date = Date.MinValue
                ' These two variables first carry the parent's new period and are later reused for
                ' this ticket's own new period.
                Dim DataFinePrevistaPadre As Date = Date.MinValue
                ' Only a ticket with a parent key above zero checks its parent.
                If DatiTicket.TicketOrigine > 0 Then

                    Dim TicketPadre As Ticket = RecuperaTicket(DBdata, DBdataTran, DatiTicket.TicketOrigine)
                    If TicketPadre.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTicket_" & DatiTicket.TicketOrigine)
                    End If
                    Dim DataInizioPadre As Integer = 0
                    Dim DataFinePadre As Integer = 0
                    ' ControllaSforoDatePadreFiglio gets the parent's stored period and this
                    ' ticket's new one. When it returns True, the values it leaves in
                    ' DataInizioPadre and DataFinePadre become the parent's new dates.
                    If ControllaSforoDatePadreFiglio(TicketPadre.DataInizioPrevista, TicketPadre.DataFinePrevista, DataInizioPrevista, DataFinePrevista, DataInizioPadre, DataFinePadre) Then
                        'Se sfora il padre lo modifico
                        'Se il padre è milestone non lo modifico ma blocco il salvataggio
                        If TicketPadre.Milestone Then
                            ' The error key is only logged; the caller just sees -1.
                            Throw New Exception("er_padre_milestone")
                        End If

                        ' A parent date that Utility.IsDate rejects stays Date.MinValue. MinValue
                        ' formatted as yyyyMMdd is "00010101", which parses to the integer 10101
                        ' in the recursive call.
                        If Utility.IsDate(DataInizioPadre) Then
                            DataInizioPrevistaPadre = Date.ParseExact(DataInizioPadre, "yyyyMMdd", New DateTimeFormatInfo)
                        End If
                        If Utility.IsDate(DataFinePadre) Then
                            DataFinePrevistaPadre = Date.ParseExact(DataFinePadre, "yyyyMMdd", New DateTimeFormatInfo)
                        End If

                        'Modifico il ticket
                        If ModificaTicket(DBdata, DBdataTran, TicketPadre.Chiave,
                            TicketPadre.Priorita,
                            TicketPadre.Argomento,
                            TicketPadre.Tipo,
                            TicketPadre.Oggetto,
                            TicketPadre.Descrizione,
                            TicketPadre.GruppoAssegnato,
                            TicketPadre.Impianto,
                            TicketPadre.CodiceElemento,
                            TicketPadre.CodiceProdotto,
                            TicketPadre.ChiaveLotto,
                            TicketPadre.Reparto,
                            TicketPadre.DataAzCorPrev,
                            TicketPadre.DataAzPrevAtt,
                            TicketPadre.ChiaveContrManuten,
                            TicketPadre.ContrManutenEffettuato,
                            TicketPadre.TicketOrigine,
                            TicketPadre.Approvato,
                            Integer.Parse(DataFinePrevistaPadre.ToString("yyyyMMdd")),
                            Integer.Parse(DataInizioPrevistaPadre.ToString("yyyyMMdd")),
                            TicketPadre.ListaGGLavorativiConfAlert,
                            TicketPadre.Ricorsivo, TicketPadre.OreTeoriche, TicketPadre.OreEffettive, TicketPadre.OreTeoricheDerivate, TicketPadre.OreEffettiveDerivate, TicketPadre.Milestone, TicketPadre.ConteggioOreManuale, TicketPadre.TipoAvanzamento, Chiave
                            ) <= 0 Then

                            ' The parent is saved by a recursive call with all its stored fields,
                            ' replacing only the two dates. This ticket's key goes in as
                            ' KFiglioModificato, so the parent's own pass over its children skips
                            ' this ticket. A result <= 0 aborts this update too.
                            Throw New Exception("er_ModificaTicket_" & TicketPadre.Chiave)
                        End If
                    End If
                End If

                ' From here the variables hold this ticket's own new period, which acts as the
                ' limit for the derived tickets. An invalid date leaves MinValue, which disables
                ' the matching clamp below.
                DataInizioPrevistaPadre = Date.MinValue
                DataFinePrevistaPadre = Date.MinValue

                If Utility.IsDate(DataInizioPrevista.ToString) Then
                    DataInizioPrevistaPadre = Date.ParseExact(DataInizioPrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                End If
                If Utility.IsDate(DataFinePrevista.ToString) Then
                    DataFinePrevistaPadre = Date.ParseExact(DataFinePrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                End If

                'Modifico i ticket figli
                Dim ElencoFigli As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, DatiTicket.Chiave, True, False)
                ' Each derived ticket is moved and saved in turn. A failure on one of them throws,
                ' leaving the ones already saved inside the caller's transaction.
                For Each TicketFiglio In ElencoFigli
                    ' The child that started this call through the parent update is skipped,
                    ' because its dates are the ones that moved this ticket.
                    If (KFiglioModificato > 0) AndAlso TicketFiglio.Chiave = KFiglioModificato Then
                        Continue For
                    End If

                    Dim DataInizioPrevistaFiglio As DateTime = Date.MinValue
                    Dim DataFinePrevistaFiglio As DateTime = Date.MinValue

                    ' A child without a positive, valid start and end date is left untouched.
                    If TicketFiglio.DataInizioPrevista > 0 AndAlso Utility.IsDate(TicketFiglio.DataInizioPrevista.ToString) Then
                        DataInizioPrevistaFiglio = Date.ParseExact(TicketFiglio.DataInizioPrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                    Else
                        Continue For
                    End If
                    If TicketFiglio.DataFinePrevista > 0 AndAlso Utility.IsDate(TicketFiglio.DataFinePrevista.ToString) Then
                        DataFinePrevistaFiglio = Date.ParseExact(TicketFiglio.DataFinePrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                    Else
                        Continue For
                    End If

                    'calcolo di quanto è stato anticipato/posticipato e lo sposto dall'altra singola data nella stessa misura
                    If DataInizioPrevistaPadre <> Date.MinValue AndAlso DatiTicket.DataInizioPrevista > 0 AndAlso Utility.IsDate(DatiTicket.DataInizioPrevista.ToString) Then
                        ' Both child dates move by the number of days this ticket's start moved,
                        ' keeping the child's offset. For example, if the start moves from day 10
                        ' to day 15, a child planned for days 12 to 19 becomes days 17 to 24.
                        ' Nothing moves when this ticket's old start was missing or invalid.
                        Dim DiffDate As TimeSpan = DataInizioPrevistaPadre.Subtract(Date.ParseExact(DatiTicket.DataInizioPrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo))
                        If DiffDate.TotalDays <> 0 Then
                            DataInizioPrevistaFiglio = DataInizioPrevistaFiglio.AddDays(DiffDate.TotalDays)
                            DataFinePrevistaFiglio = DataFinePrevistaFiglio.AddDays(DiffDate.TotalDays)
                        End If
                    End If

                    'Controllo se sfora fuori limite
                    If DataInizioPrevistaPadre <> Date.MinValue AndAlso DataInizioPrevistaFiglio < DataInizioPrevistaPadre Then
                        ' The shifted child is then clamped inside this ticket's new period; a
                        ' bound that is MinValue is not enforced.
                        DataInizioPrevistaFiglio = DataInizioPrevistaPadre
                    End If
                    If DataFinePrevistaPadre <> Date.MinValue AndAlso DataFinePrevistaFiglio > DataFinePrevistaPadre Then
                        ' Clamping the end can shorten the child, which the next step tries to
                        ' undo.
                        DataFinePrevistaFiglio = DataFinePrevistaPadre
                    End If
                    'Ora controllo i compacter 46570
                    Dim NewDataFinePrevista = Date.ParseExact(TicketFiglio.DataFinePrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo)
                    ' DifferenzaOriginale is the child's stored duration. DifferenzaFatta is its
                    ' duration after shifting and clamping.
                    Dim DifferenzaOriginale As TimeSpan = NewDataFinePrevista.Subtract(Date.ParseExact(TicketFiglio.DataInizioPrevista.ToString, "yyyyMMdd", New DateTimeFormatInfo))
                    Dim DifferenzaFatta = DataFinePrevistaFiglio.Subtract(DataInizioPrevistaFiglio)
                    ' If the child got shorter, the trial start moves earlier by the shortfall
                    ' while the end stays put. Continuing the example with this ticket ending on
                    ' day 20, days 17 to 24 are clamped to 17 to 20, three days instead of seven,
                    ' so the trial start is 17 - 4 = 13.
                    If DifferenzaFatta < DifferenzaOriginale Then
                        'Controllo dalla fine
                        Dim DataProva = DataInizioPrevistaFiglio.AddDays(DataFinePrevistaFiglio.Subtract(DataInizioPrevistaFiglio).TotalDays - DifferenzaOriginale.TotalDays)
                        ' If the trial start lies after this ticket's start, the child takes it
                        ' and gets its original length back. If it lies before, the child starts
                        ' at this ticket's start and its end is raised to at least that day. If it
                        ' equals this ticket's start, neither branch runs and the shortened period
                        ' is kept.
                        If DataProva > DataInizioPrevistaPadre Then
                            'se va bene o va bene o devo modificare inizio con quella fine - devo controllare anche il limite inferiore
                            DataInizioPrevistaFiglio = DataInizioPrevistaFiglio.AddDays(DataFinePrevistaFiglio.Subtract(DataInizioPrevistaFiglio).TotalDays - DifferenzaOriginale.TotalDays)
                        ElseIf DataProva < DataInizioPrevistaPadre Then
                            'Anticipo inizio e fine alla data di inizio
                            DataInizioPrevistaFiglio = DataInizioPrevistaPadre
                            If DataFinePrevistaFiglio < DataInizioPrevistaFiglio Then
                                DataFinePrevistaFiglio = DataInizioPrevistaFiglio
                            End If
                        End If


                    End If


                    Dim OreTeoriche_ As Decimal = 0D
                    ' The child's theoretical hours are recomputed from the calendar as working
                    ' hours between its new dates. They stay 0 when either date is MinValue.
                    If DataInizioPrevistaFiglio > Date.MinValue AndAlso DataFinePrevistaFiglio > Date.MinValue Then
                        OreTeoriche_ = cal.RecuperaHHLavorativeTraDate(DataInizioPrevistaFiglio, DataFinePrevistaFiglio, False)
                    End If
                    'modifico
                    If ModificaTicket(DBdata, DBdataTran, TicketFiglio.Chiave,
                        TicketFiglio.Priorita,
                        TicketFiglio.Argomento,
                        TicketFiglio.Tipo,
                        TicketFiglio.Oggetto,
                        TicketFiglio.Descrizione,
                        TicketFiglio.GruppoAssegnato,
                        TicketFiglio.Impianto,
                        TicketFiglio.CodiceElemento,
                        TicketFiglio.CodiceProdotto,
                        TicketFiglio.ChiaveLotto,
                        TicketFiglio.Reparto,
                        TicketFiglio.DataAzCorPrev,
                        TicketFiglio.DataAzPrevAtt,
                        TicketFiglio.ChiaveContrManuten,
                        TicketFiglio.ContrManutenEffettuato,
                        TicketFiglio.TicketOrigine,
                        TicketFiglio.Approvato,
                        Integer.Parse(DataFinePrevistaFiglio.ToString("yyyyMMdd")),
                        Integer.Parse(DataInizioPrevistaFiglio.ToString("yyyyMMdd")),
                        TicketFiglio.ListaGGLavorativiConfAlert,
                        Ricorsivo, OreTeoriche_,
                        TicketFiglio.OreEffettive, TicketFiglio.OreTeoricheDerivate, TicketFiglio.OreEffettiveDerivate, TicketFiglio.Milestone, TicketFiglio.ConteggioOreManuale, TicketFiglio.TipoAvanzamento, TicketFiglio.Chiave
                        ) <= 0 Then
                        ' The child is saved with all its stored fields except the new dates and
                        ' hours, but with this ticket's Ricorsivo value and its own key as
                        ' KFiglioModificato. A result <= 0 aborts the whole update with -1.
                        Throw New Exception("er_ModificaTicket_" & TicketFiglio.Chiave)
                    End If

                Next

            Else
                ' When neither date changed, only a change of Ricorsivo is passed down, and only
                ' to the direct derived tickets. This uses a plain UPDATE instead of a recursive
                ' call, so no activities are logged and no scheduling is cleared for them.
                If DatiTicket.Ricorsivo <> Ricorsivo Then
                    Dim ElencoFigli As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, DatiTicket.Chiave, True, False)
                    For Each TicketFiglio In ElencoFigli
                        myQuery = "UPDATE dt_ticket SET"
                        myQuery &= " PWDATA=CURRENT_TIMESTAMP,"
                        myQuery &= " PWUTENTE='" & Login.Utente & "',"
                        myQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                        myQuery &= " RICORSIVO = " & Ricorsivo
                        myQuery &= " WHERE CHIAVE=" & TicketFiglio.Chiave

                        If UsaDittaNuovo = True Then
                            myQuery &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
                        End If

                        ' The command is built without a transaction when none was given.
                        If DBdataTran Is Nothing Then
                            myCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata)
                        Else
                            myCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata, DBdataTran)
                        End If
                        ' Each derived ticket must match exactly one row under the key and company
                        ' filter; otherwise the whole method returns -1.
                        If myCommand.ExecuteNonQuery() <> 1 Then
                            Throw New Exception
                        End If

                    Next
                End If

            End If

            ' Chiave is a string and is converted implicitly to the Integer result.
            Return Chiave
        Catch ex As Exception
            ' Every failure, including those of nested calls, is logged for the current user and
            ' reported only through the -1 result. Nothing is rolled back here.
            Utility.LogRecord(ex, Login.Utente)
            ModificaTicket = -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the transactional overload inside its own connection and transaction: on success it
    ''' commits and returns True, otherwise it rolls back, logs and returns False. The Finally block
    ''' closes the connection in every case.
    ''' </summary>
    Public Function AggiornaChiaveControlloManutenzioneSuTicket(ByVal OldChiave As Integer, ByVal NewChiave As Integer) As Boolean
        Dim DBdata As OdbcConnection = New Data.Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            ' The transaction starts before the update so that a failure can be rolled back in the
            ' catch block.
            DBdataTran = DBdata.BeginTransaction
            If Not AggiornaChiaveControlloManutenzioneSuTicket(DBdata, DBdataTran, OldChiave, NewChiave) Then
                Throw New Exception("er_AggiornaChiaveControlloManutenzioneSuTicket_OldK_" & OldChiave & "_NewK_" & NewChiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction was reached; a failure in Open leaves
            ' DBdataTran as Nothing.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Aggiorna la chiave del contratto manutenzione nei ticket che hanno uno uguale
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="OldChiave">Chiave vecchia da cambiare</param>
    ''' <param name="NewChiave">Chiave nuova da mettere</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaChiaveControlloManutenzioneSuTicket(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal OldChiave As Integer,
                                                                ByVal NewChiave As Integer) As Boolean

        ' The update touches every ticket whose maintenance key equals OldChiave, possibly none,
        ' and also marks the check as done on each of them.
        Try
            Dim myQuery As String = "UPDATE dt_ticket SET"
            myQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            myQuery &= " PWUTENTE='" & Login.Utente & "',"
            myQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            myQuery &= " CHIAVECONTRMANUTEN=" & NewChiave & ","
            myQuery &= " CONTRMANUTENEFFETTUATO=" & 1 'Lo setto come controllato

            ' A call with equal old and new keys still rewrites the audit columns and the done
            ' flag on all matching rows.
            myQuery &= " WHERE CHIAVECONTRMANUTEN=" & OldChiave

            If UsaDittaNuovo = True Then
                myQuery &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            End If

            Dim myCommand As Odbc.OdbcCommand = Nothing
            ' Works both inside a caller's transaction and without one.
            If DBdataTran Is Nothing Then
                myCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata)
            Else
                myCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata, DBdataTran)
            End If

            ' Only a negative row count fails, so zero matching tickets still returns True.
            If myCommand.ExecuteNonQuery() < 0 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as above for the actions update: its own connection and transaction,
    ''' commit on True, and rollback, log and False on any failure.
    ''' </summary>
    Public Function ModificaAzioniTicket(ByVal Chiave As String,
                                         ByVal AzionePreventiva As String,
                                         ByVal UserAzprev As String,
                                         ByVal DataAzPrevprev As Integer,
                                         ByVal DataAzPrevAtt As Integer,
                                         ByVal DataAzprevVer As Integer,
                                         ByVal AzioneCorrettiva As String,
                                         ByVal UserAzCor As String,
                                         ByVal DataAzCorPrev As Integer,
                                         ByVal DataAzCorAtt As Integer,
                                         ByVal DataAzCorVer As Integer) As Boolean
        Dim DBdata As OdbcConnection = New Data.Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            ' The transaction starts before the update so that a failure in it can be undone in
            ' the catch block.
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaAzioniTicket(DBdata, DBdataTran, Chiave, AzionePreventiva, UserAzprev, DataAzPrevprev, DataAzPrevAtt, DataAzprevVer, AzioneCorrettiva, UserAzCor, DataAzCorPrev, DataAzCorAtt, DataAzCorVer) Then
                Throw New Exception("er_ModificaAzioniTicket_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function ModificaAzioniTicket(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal Chiave As String,
                                         ByVal AzionePreventiva As String,
                                         ByVal UserAzprev As String,
                                         ByVal DataAzPrevPrev As Integer,
                                         ByVal DataAzPrevAtt As Integer,
                                         ByVal DataAzprevVer As Integer,
                                         ByVal AzioneCorrettiva As String,
                                         ByVal UserAzCor As String,
                                         ByVal DataAzCorPrev As Integer,
                                         ByVal DataAzCorAtt As Integer,
                                         ByVal DataAzCorVer As Integer) As Boolean

        Try

            ' Writes the preventive and corrective action fields of one ticket. The two action
            ' texts are inlined after ValidateString, the two user names go through placeholders,
            ' and the date integers are written as given.
            Dim myQuery As String = "UPDATE dt_ticket SET"
            myQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            myQuery &= " PWUTENTE='" & Login.Utente & "',"
            myQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            myQuery &= " AZIONEPREVENTIVA='" & Utility.ValidateString(AzionePreventiva & "", TelnoVan.TelnoVan.MatchType.SqlInjection) & "',"
            myQuery &= " USERAZPREV=?,"
            myQuery &= " DATAAZPREVPREV=" & DataAzPrevPrev & ","
            myQuery &= " DATAAZPREVATT=" & DataAzPrevAtt & ","
            myQuery &= " DATAAZPREVVER=" & DataAzprevVer & ","
            myQuery &= " AZIONECORRETTIVA='" & Utility.ValidateString(AzioneCorrettiva & "", TelnoVan.TelnoVan.MatchType.SqlInjection) & "',"
            myQuery &= " USERAZCOR=?,"
            myQuery &= " DATAAZCORPREV=" & DataAzCorPrev & ","
            myQuery &= " DATAAZCORATT=" & DataAzCorAtt & ","
            myQuery &= " DATAAZCORVER=" & DataAzCorVer
            ' CInt fails on a non-numeric key, so the method returns False.
            myQuery &= " WHERE CHIAVE=" & CInt(Chiave)

            If UsaDittaNuovo = True Then
                myQuery &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            End If

            Dim myCommand As Data.Odbc.OdbcCommand = New Data.Odbc.OdbcCommand(myQuery, DBdata, DBdataTran)
            ' The two placeholders are positional, so USERAZPREV must be added before USERAZCOR to
            ' match the query text.
            myCommand.Parameters.AddWithValue("USERAZPREV", UserAzprev & "")
            myCommand.Parameters.AddWithValue("USERAZCOR", UserAzCor & "")
            ' Exactly one ticket must be updated. A missing key or another company's ticket makes
            ' the method return False.
            If myCommand.ExecuteNonQuery() <> 1 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
