' Edits, deletes, releases and approves leave requests stored in dt_giustif_rich. Each operation
' has a wrapper and an overload that takes open connections and transactions. The wrapper opens
' the connections, starts transactions, calls the overload, then commits, or rolls back and logs
' when the overload returns False or anything throws. The overloads log their own errors and
' return False instead of throwing, so they can be combined inside a caller's larger transaction.
' Releasing marks the request Rilasciata and, when the GestioneTicket module is active, builds a
' numbered approval ticket and links it to the request; it can then approve the request at once.
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter.ReportWriter


Partial Public Class FunzioniHR

    ''' <summary>
    ''' MODIFICA RICHIESTA PERMESSO
    ''' </summary>
    Public Function ModificaRichiestaPermesso(ByVal Chiave As Integer, ByVal DataOraInizio As Date, ByVal DataOraFine As Date, ByVal Giustificativo As String, ByVal Nota As String, ByVal GiornataIntera As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached before
        ' trying a rollback.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The overload has already logged its own error; throwing here routes the failure into
            ' the rollback path, and the wrapper logs it a second time under its own message.
            If ModificaRichiestaPermesso(DBData, DBDataTran, Chiave, DataOraInizio, DataOraFine, Giustificativo, Nota, GiornataIntera) = False Then Throw New Exception("er_ModificaRichiestaPermesso_" & Chiave)

            DBDataTran.Commit()
            ' Closing inside the Try means the Finally check sees a closed connection on success
            ' and does not close it twice.
            DBData.Close()


            ModificaRichiestaPermesso = True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            ModificaRichiestaPermesso = False
        Finally
            ' Also covers an Open or BeginTransaction failure, where the connection may be open
            ' with no transaction to roll back.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' MODIFICA RICHIESTA PERMESSO
    ''' </summary>
    Public Function ModificaRichiestaPermesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataOraInizio As Date, ByVal DataOraFine As Date, ByVal Giustificativo As String, ByVal Nota As String, ByVal GiornataIntera As Boolean) As Boolean
        Dim Query As String
        Dim SQLScrittura As OdbcCommand

        Try

            ' The audit user and program are bound through ODBC positional "?" markers, so the two
            ' AddWithValue calls below must stay in this order; the "@" names are ignored by the
            ' ODBC provider.
            Query = " UPDATE dt_giustif_rich SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            ' Appending "" turns a Nothing argument into an empty string before Trim, and the code
            ' then goes through ValidateString with StrictWRQuotes before being placed between
            ' quotes.
            Query &= " CODGIUSTIF = '" & Utility.ValidateString((Giustificativo & "").Trim, MatchType.StrictWRQuotes) & "',"
            ' A fixed pattern with the invariant culture gives a "yyyy-MM-dd HH:mm:ss" literal
            ' whatever the thread culture, so day and month cannot swap and localized separators
            ' cannot appear.
            Query &= " DATAINIZIO = '" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Query &= " DATAFINE = '" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' The flag is written as the integer from Convert_BooleanToInt rather than a boolean
            ' literal.
            Query &= " GIORNATAINTERA = " & CStr(Utility.Convert_BooleanToInt(GiornataIntera)) & ","
            Query &= " NOTA = '" & Utility.ValidateString((Nota & "").Trim, MatchType.StrictWRQuotes) & "'"
            ' Chiave is an Integer, so it is concatenated without quotes.
            Query &= " WHERE CHIAVE = " & Chiave

            SQLScrittura = New OdbcCommand(Query, DBData, DBDataTran)
            SQLScrittura.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            SQLScrittura.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")
            ' Exactly one row must change: zero means no request with that key, more than one
            ' means the key matched several rows, and both end in False so the wrapper rolls back.
            If SQLScrittura.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRichiestaPermesso_" & Chiave)

            ModificaRichiestaPermesso = True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Returning False instead of rethrowing lets a caller that owns the transaction decide
            ' whether to roll back.
            ModificaRichiestaPermesso = False
        End Try
    End Function

    ''' <summary>
    ''' ELIMINA RICHIESTA PERMESSO
    ''' </summary>
    Public Function EliminaRichiestaPermesso(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ' One transaction per delete, so a failed delete leaves the table untouched.
            DBDataTran = DBData.BeginTransaction

            If EliminaRichiestaPermesso(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaRichiestaPermesso_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()


            EliminaRichiestaPermesso = True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            EliminaRichiestaPermesso = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' ELIMINA RICHIESTA PERMESSO
    ''' </summary>
    Public Function EliminaRichiestaPermesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            ' The condition is the plain text "CHIAVE=n". The delete counts as successful only
            ' when exactly one row is removed, for the same reasons as the update's row check.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_giustif_rich", New StringCollection From {"CHIAVE=" & CStr(Chiave)}) <> 1 Then Throw New Exception("er_EliminaRichiestaPermesso_" & Chiave)

            EliminaRichiestaPermesso = True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            EliminaRichiestaPermesso = False
        End Try
    End Function

    ''' <summary>
    ''' RILASCIA RICHIESTA PERMESSO (aggiorna stato approvazione a Rilasciata)
    ''' </summary>
    ''' <param name="Chiave">chiave della richiesta permesso</param>
    ''' <param name="KTicketVersionePrecedente">ticket da trasformare in normale ticket e assegnare quanto legato alla richiesta al dipendente che ha rilasciato la richiesta di permesso
    ''' oppure 0 se deve scegliere l'operatore al momento del rilascio della richiesta di permesso
    ''' </param>
    Public Function RilasciaRichiestaPermesso(ByVal Chiave As Integer, ByVal KTicketVersionePrecedente As Integer) As Boolean
        ' The release touches three transactions: company data, and two separate ones on the
        ' system database. A fourth connection, DBDataRead, is used for lookups and has no
        ' transaction.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Dim DBAuth As New OdbcConnection
        Dim DBAuthTran As OdbcTransaction = Nothing

        Try
            ' DBDataRead is used by the overload for lookups (argomento, tipologia, employee data,
            ' giustificativo) that run outside the DBData transaction.
            DBDataRead.ConnectionString = Me.Login.DBAziendaString
            DBDataRead.Open()
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBSys.ConnectionString = Me.Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            ' DBAuth opens the same DBString as DBSys but on its own connection with its own
            ' transaction, handed to the approval step.
            DBAuth.ConnectionString = Me.Login.DBString
            DBAuth.Open()
            DBAuthTran = DBAuth.BeginTransaction

            If RilasciaRichiestaPermesso(DBSys, DBSysTran, DBDataRead, DBData, DBDataTran, DBAuth, DBAuthTran, Chiave, KTicketVersionePrecedente) = False Then Throw New Exception("er_RilasciaRichiestaPermesso_" & Chiave)

            ' The commits are independent, so a failure in a later one leaves earlier ones
            ' committed. Setting each variable to Nothing after its commit keeps the Catch from
            ' rolling back a transaction that has already finished.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBSysTran.Commit()
            DBSysTran = Nothing
            DBAuthTran.Commit()
            DBData.Close()
            DBSys.Close()
            DBAuth.Close()
            DBDataRead.Close()


            RilasciaRichiestaPermesso = True
        Catch ex As Exception
            ' Rolls back whatever transactions are still pending; the order matches the order of
            ' the commits.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            If DBSysTran IsNot Nothing Then
                DBSysTran.Rollback()
            End If
            If DBAuthTran IsNot Nothing Then
                DBAuthTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RilasciaRichiestaPermesso = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
            If DBAuth.State <> ConnectionState.Closed Then
                DBAuth.Close()
            End If
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' RILASCIA RICHIESTA PERMESSO (aggiorna stato approvazione a Rilasciata)
    ''' </summary>
    ''' <param name="Chiave">chiave della richiesta permesso</param>
    ''' <param name="KTicketVersionePrecedente">ticket da trasformare in normale ticket e assegnare quanto legato alla richiesta al dipendente che ha rilasciato la richiesta di permesso
    ''' oppure 0 se deve scegliere l'operatore al momento del rilascio della richiesta di permesso
    ''' </param>
    Public Function RilasciaRichiestaPermesso(ByRef DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DBAuth As OdbcConnection, ByVal DBAuthTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KTicketVersionePrecedente As Integer) As Boolean
        Dim Parametri As Dictionary(Of String, String)
        ' This local Login is a clone that shadows Me.Login, so changing Utente below never alters
        ' the shared login. The approval check near the end also reads this local copy, not
        ' Me.Login.
        Dim Login As StrutturaLogin = Me.Login.Clone
        ' FunPegasoWeb is built from Me.Login, so its calls use the original user even after the
        ' local Login is switched.
        Dim FunPegasoWeb As New FunzioniPegasoWeb(Me.Login)
        Dim RichPermesso As RichiestaPermesso
        Dim condWhere As StringCollection

        Try
            ' Parametri holds the HR_GestDipendenti settings read through the system transaction;
            ' LISTAUTENTIHR and the two PRJAPPROVAZIONE keys are read from it.
            Parametri = Utility.GetParameters(DBSys, DBSysTran, "HR_GestDipendenti")

            'leggo la richiesta permesso
            RichPermesso = RecuperaRichiestaPermesso(DBData, DBDataTran, Chiave)
            ' RecuperaRichiestaPermesso signals "not found" with a non-positive Chiave rather than
            ' an exception.
            If RichPermesso.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermesso_" & Chiave)

            'aggiorno lo stato della richiesta a Rilasciata
            condWhere = New StringCollection From {"CHIAVE=" & Chiave}
            ' condWhere is kept and reused when the ticket key is written back to the same request
            ' row.
            If Utility.SetFlag(DBData, DBDataTran, "dt_giustif_rich", Approvazione.Rilasciata, "STATOAPPROVAZIONE", condWhere) <> 1 Then Throw New Exception("er_CambiaStatoApprovazione_Rilasciato_" & Chiave)

            Dim parGestTicket As Dictionary(Of String, String) = Utility.GetParameters(DBSys, DBSysTran, "GestioneTicket")
            Dim UsaDitta As Boolean = True
            ' USADITTA defaults to True when absent or blank. Boolean.Parse accepts only
            ' "True"/"False" (any case), so any other value throws and aborts the whole release.
            If parGestTicket.ContainsKey("USADITTA") AndAlso parGestTicket("USADITTA") <> "" Then UsaDitta = Boolean.Parse(parGestTicket("USADITTA"))
            ' With USADITTA on, the module check and the ticket functions are scoped to the
            ' current company; otherwise an empty company code is passed.
            Dim DittaGestTicket As String = If(UsaDitta, Login.Azienda, "")
            Dim valParam As String = ""
            If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then
                valParam = (Parametri("LISTAUTENTIHR") & "").Trim
            End If
            ' Split always returns at least one element, so a blank LISTAUTENTIHR gives a list
            ' holding one empty string, and "a,b" gives {"a","b"}. The entries are not trimmed.
            Dim ListaAddetti As New List(Of String)(valParam.Split(","))

            ' The whole ticket branch runs only when the GestioneTicket module is enabled;
            ' otherwise the code goes straight to the auto-approval check.
            If FunPegasoWeb.ControllaUtilizzoModulo(DBSys, DBSysTran, "GestioneTicket", "", "", DittaGestTicket) = True Then
                'se GestioneTicket è attivo
                Dim FunzTicket As New FunzioniTicket(Me.Login, UsaDitta)
                ' When replacing an earlier ticket version, ticket operations run as the user
                ' linked to the requesting employee instead of the logged-in user.
                If KTicketVersionePrecedente > 0 Then

                    'recupero l'utente collegato al dipendente che sta rilasciando la richiesta di permesso
                    Login = Login.Clone
                    Dim UtenteDipendente As FunzioniPegasoWeb.StrutturaUtente = New FunzioniPegasoWeb.StrutturaUtente
                    Dim listaUte As ArrayList = FunPegasoWeb.RecuperaUtenteDaElementoCollegato(DBSys, DBSysTran, (RichPermesso.Dipendente & "").Trim, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
                    If listaUte Is Nothing Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_Dipendente_" & (RichPermesso.Dipendente & "").Trim)
                    ' Only the first linked user is used. If there is none, the newly created
                    ' StrutturaUtente stays, and its Codice becomes the user of the cloned login.
                    If listaUte.Count > 0 Then UtenteDipendente = listaUte(0)
                    Login.Utente = UtenteDipendente.Codice
                    FunzTicket = New FunzioniTicket(Login, UsaDitta)
                End If

                Dim CodArgomento As String = ""
                Dim KTipoTicket As String = ""
                ' Both settings are required once the module is active; a missing or blank one
                ' aborts the release.
                If Parametri.ContainsKey("ARGOMENTOPRJAPPROVAZIONE") AndAlso (Parametri("ARGOMENTOPRJAPPROVAZIONE") & "").Trim <> "" Then
                    CodArgomento = (Parametri("ARGOMENTOPRJAPPROVAZIONE") & "").Trim
                Else
                    Throw New Exception("er_ARGOMENTOPRJAPPROVAZIONE")
                End If
                If Parametri.ContainsKey("TIPOPRJAPPROVAZIONE") AndAlso (Parametri("TIPOPRJAPPROVAZIONE") & "").Trim <> "" Then
                    KTipoTicket = (Parametri("TIPOPRJAPPROVAZIONE") & "").Trim
                Else
                    Throw New Exception("er_TIPOPRJAPPROVAZIONE")
                End If
                ' Argomento and Tipologia report "not found" through an empty Codice, which is
                ' checked right after each lookup.
                Dim Argomento As FunzioniTicket.Argomento = FunzTicket.RecuperaArgomento(DBDataRead, CodArgomento)
                If (Argomento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaArgomento_" & CodArgomento)
                Dim Tipologia As FunzioniTicket.Tipologia = FunzTicket.RecuperaTipologia(DBDataRead, KTipoTicket)
                If (Tipologia.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & KTipoTicket)

                Dim tipoDoc As String = "TICKET"
                ' Looks for number-series keys configured for TICKET documents of this tipologia,
                ' and falls back to the generic series (empty code) when none are set.
                Dim listaCodicePerNumeratore As ArrayList = parolaChiavePerConfigurazioneNumDoc(DBData, DBDataTran, tipoDoc, Tipologia.Codice)
                If listaCodicePerNumeratore.Count <= 0 Then listaCodicePerNumeratore = parolaChiavePerConfigurazioneNumDoc(DBData, DBDataTran, tipoDoc, "")
                ' Computes the next document number for the current year. The counter itself is
                ' only saved by SettaContatoreNumeroDoc at the end of the branch, inside the same
                ' transaction.
                Dim NumDoc As String = FunPegasoWeb.calcolaNumDoc_Contatore(DBData, DBDataTran, listaCodicePerNumeratore, Date.Now.Year, True)
                If (NumDoc & "").Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_" & tipoDoc)

                Dim DatiDipendente As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBDataRead, (RichPermesso.Dipendente & "").Trim)
                If (DatiDipendente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & (RichPermesso.Dipendente & "").Trim)
                Dim Giustificativo As AnagraficaGiustif = RecuperaAnagraficaGiustif(DBDataRead, (RichPermesso.CodGiustif & "").Trim)
                If (Giustificativo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & (RichPermesso.CodGiustif & "").Trim)

                Dim Oggetto As String = "Approvazione permesso " & DatiDipendente.Nome & " " & DatiDipendente.Cognome
                ' Caps the subject at 100 characters; the length test uses the trimmed text while
                ' the cut applies to the untrimmed one.
                If (Oggetto & "").Trim.Length > 100 Then
                    Oggetto = Oggetto.Substring(0, 100)
                End If

                ' Names, giustificativo and note are HTML-encoded before going into the markup;
                ' the date parts come from FormatDateTime and are inserted as they are.
                Dim Descrizione As String = "Richiesta di permesso di <b>" & System.Net.WebUtility.HtmlEncode(DatiDipendente.Nome & " " & DatiDipendente.Cognome) & "</b><br/>"
                Descrizione &= "<table>"
                Descrizione &= "<tr><td><b>Giustificativo</b></td><td>" & System.Net.WebUtility.HtmlEncode((Giustificativo.Codice & "").Trim & " - " & (Giustificativo.Descrizione & "").Trim) & "</td></tr>"
                Descrizione &= "<tr><td><b>Periodo</b></td><td>" & Utility.FormatDateTime(RichPermesso.DataInizio, "dd/MM/yyyy")
                ' Different days give "dd/MM/yyyy - dd/MM/yyyy" with no times. The same day gives
                ' one date followed by "HH:mm - HH:mm".
                If RichPermesso.DataInizio.Date <> RichPermesso.DataFine.Date Then
                    Descrizione &= " - " & Utility.FormatDateTime(RichPermesso.DataFine, "dd/MM/yyyy")
                Else
                    Descrizione &= " " & Utility.FormatDateTime(RichPermesso.DataInizio, "HH:mm") & " - " & Utility.FormatDateTime(RichPermesso.DataFine, "HH:mm")
                End If
                Descrizione &= "</td></tr>"
                If (RichPermesso.Nota & "").Trim <> "" Then
                    Descrizione &= "<tr><td><b>Nota</b></td><td>" & System.Net.WebUtility.HtmlEncode((RichPermesso.Nota & "").Trim) & "</td></tr>"
                End If
                Descrizione &= "</table>"

                ' yyyyMMdd as an eight-digit integer, so numeric order matches calendar order.
                Dim DallaData As Integer = CInt(Utility.FormatDateTime(RichPermesso.DataInizio, "yyyyMMdd"))
                Dim AllaData As Integer = CInt(Utility.FormatDateTime(RichPermesso.DataFine, "yyyyMMdd"))

                Dim KTicket As String = FunzTicket.InserisciTicket(DBData, DBDataTran, NumDoc, FunzioniTicket.Priorita.Bassa, CodArgomento, KTipoTicket, Oggetto,
                                                                   Descrizione, "", "", "", 0, "", 0, False, 0, AllaData, DallaData, 0, 0, 0, "", FunzioniTicket.Ricorsivo.Nessuno,
                                                                   0, 0.0, 0.0, False, False, FunzioniTicket.TipoAvanzamento.Manuale)
                ' The key comes back as a string; a non-positive value means the insert failed,
                ' and a non-numeric one throws in CDbl, which also ends in the Catch.
                If CDbl(KTicket) <= 0 Then Throw New Exception("er_InserisciTicket")

                Dim Utente As FunzioniPegasoWeb.StrutturaUtente = New FunzioniPegasoWeb.StrutturaUtente
                ' Utente is the user linked to the request's Responsabile. It keeps its default
                ' value when the request has no Responsabile or nobody is linked.
                If (RichPermesso.Responsabile & "").Trim <> "" Then
                    Dim listaUte As ArrayList = FunPegasoWeb.RecuperaUtenteDaElementoCollegato(DBSys, DBSysTran, (RichPermesso.Responsabile & "").Trim, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
                    If listaUte Is Nothing Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_Dipendente_" & (RichPermesso.Responsabile & "").Trim)
                    If listaUte.Count > 0 Then Utente = listaUte(0)
                End If
                Dim TicketVecchio As FunzioniTicket.Ticket = New FunzioniTicket.Ticket
                ' Responsabili is the same list object as ListaAddetti, not a copy, so AddRange
                ' below also grows ListaAddetti until Distinct creates a new list.
                Dim Responsabili As List(Of String) = ListaAddetti
                Dim Coinvolti As List(Of String) = New List(Of String) From {Utente.Codice}
                If KTicketVersionePrecedente > 0 Then
                    'recupero il vecchio ticket
                    TicketVecchio = FunzTicket.RecuperaTicket(DBData, DBDataTran, KTicketVersionePrecedente)
                    If TicketVecchio.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & KTicketVersionePrecedente)
                    ' UtentiCoinvolti is comma-separated; the old ticket's users are added both as
                    ' responsibles and as involved users of the new ticket.
                    Dim nuoviUtenti As List(Of String) = New List(Of String)(TicketVecchio.UtentiCoinvolti.Split(","))
                    Responsabili.AddRange(nuoviUtenti)
                    Coinvolti.AddRange(nuoviUtenti)
                    'trasformo il vecchio ticket in task legandolo al nuovo ticket
                    If FunzTicket.TrasformaInTask(DBData, DBDataTran, KTicketVersionePrecedente, KTicket) = False Then Throw New Exception("er_TrasformaInTask_" & KTicketVersionePrecedente)
                End If

                'inserisco gli altri Responsabili coinvolti sul ticket di approvazione
                Dim listaResp As List(Of String) = CalcolaResponsabiliCoinvoltiSuRichiesta(DBData, DBDataTran, RichPermesso.Dipendente, RichPermesso.Responsabile)
                If listaResp Is Nothing Then Throw New Exception("er_CalcolaResponsabiliCoinvoltiSuRichiesta_" & RichPermesso.Dipendente)
                If listaResp.Count > 0 Then Responsabili.AddRange(listaResp)

                'escludo l'utente collegato al responsabile
                Responsabili = Responsabili.Distinct.ToList
                Responsabili.Remove(Utente.Codice)

                'assegno sempre il ticket al Responsabile
                Dim Ticket As FunzioniTicket.Ticket = FunzTicket.RecuperaTicket(DBData, DBDataTran, KTicket)
                If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & KTicket)
                If FunzTicket.AssegnaECoinvolgiSuTicket(DBData, DBDataTran, CStr(Ticket.Chiave), Utente.Codice, "", Responsabili, Ticket.StatoTicket, True, Coinvolti, "") = False Then Throw New Exception("er_AssegnaECoinvolgiSuTicket_" & Ticket.Chiave)

                'svuoto gli utenti coinvolti sui ticket precedenti della catena
                Dim sql As String = ""
                Dim chiaveVecchioTicket As Integer = KTicketVersionePrecedente
                ' Walks the chain forward from the previous version. Each step clears
                ' UTENTICOINVOLTI on the current ticket, then moves to the ticket whose
                ' TICKETORIGINE points at it. For example, 10 then 11 (origin 10) then stop when
                ' no ticket has origin 11. With no previous version the loop does not run.
                Do While chiaveVecchioTicket > 0
                    If Utility.SetFlag(DBData, DBDataTran, "dt_ticket", "", "UTENTICOINVOLTI", New StringCollection From {"CHIAVE = " & chiaveVecchioTicket}) <> 1 Then Throw New Exception("er_SetFlag_" & chiaveVecchioTicket)
                    sql = "SELECT CHIAVE FROM dt_ticket WHERE TICKETORIGINE = " & chiaveVecchioTicket
                    Dim sqlComm As New OdbcCommand(sql, DBData, DBDataTran)
                    ' ExecuteScalar returns only the first column of the first row, so if several
                    ' tickets share the same origin only one of them is followed.
                    Dim objRis As Object = sqlComm.ExecuteScalar
                    If objRis Is Nothing OrElse objRis Is DBNull.Value Then
                        chiaveVecchioTicket = 0
                    Else
                        chiaveVecchioTicket = CInt(objRis)
                    End If
                Loop

                'lego il Project alla Richiesta di Permesso
                If Utility.SetFlag(DBData, DBDataTran, "dt_giustif_rich", Ticket.Chiave, "CHIAVETICKET", condWhere) <> 1 Then Throw New Exception("er_LegaProject_" & Chiave)

                'setto il nuovo numeratore se configurato
                If FunPegasoWeb.SettaContatoreNumeroDoc(DBData, DBDataTran, NumDoc, Date.Now.Year, listaCodicePerNumeratore) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")
            End If

            ' se l'utente collegato al dipendente è il responsabile, allora approvo il tutto in automatico senza sottoporlo alla sua approvazione
            Dim CodDipLegato As String = ""
            ' Uses the local Login, so when a previous ticket version exists this looks at the
            ' employee's own user, otherwise at the logged-in user.
            Dim listaDipLegati As ArrayList = FunPegasoWeb.RecuperaElementiLegatiAUtente(DBSys, DBSysTran, Login.Azienda, Login.Utente, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
            If listaDipLegati Is Nothing Then Throw New Exception("er_RecuperaElementiLegatiAUtente_" & Login.Utente)
            If listaDipLegati.Count > 0 Then CodDipLegato = listaDipLegati(0)
            ' Without a linked employee, Dipendente keeps its default fields and
            ' listaDipResponsabile stays empty.
            Dim Dipendente As DatiHrDipendente = New DatiHrDipendente, listaDipResponsabile As New ArrayList
            If (CodDipLegato & "").Trim <> "" Then
                Dipendente = PrelevaAnagraficaDatiHR(DBDataRead, CodDipLegato)
                If (Dipendente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodDipLegato)
                listaDipResponsabile = RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBDataRead, (CodDipLegato & "").Trim)
                If listaDipResponsabile Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & (CodDipLegato & "").Trim)
            End If

            ' Applies when the requester is somewhere in the linked employee's subordinate tree,
            ' or is the linked employee; codes are compared trimmed.
            If listaDipResponsabile.Contains((RichPermesso.Dipendente & "").Trim) OrElse (RichPermesso.Dipendente & "").Trim = (Dipendente.Codice & "").Trim Then

                'controllo se nell'anagrafica del dipendente non è impostato l'invio del Project verso il responsabile; oppure è impostato l'invio ma il project è verso se stesso
                Dim DaApprovare As Boolean = (Dipendente.ApprovazionePermessi = PermessoApprovazione.No _
                                               OrElse (Dipendente.ApprovazionePermessi <> PermessoApprovazione.No AndAlso Dipendente.Responsabile = "")) OrElse (Dipendente.ApprovazionePermessi <> PermessoApprovazione.No AndAlso (Dipendente.Codice & "").Trim = (RichPermesso.Responsabile & "").Trim)

                If DaApprovare Then
                    ' Reuses the caller's connections and transactions, so the automatic approval
                    ' commits or rolls back together with the release.
                    If CambiaStatoApprovazioneRichiesta(DBDataRead, DBData, DBDataTran, DBSys, DBSysTran, DBAuth, DBAuthTran, RichPermesso.Chiave, Approvazione.Approvata, "") = False Then Throw New Exception("er_CambiaStatoApprovazioneRichiesta_ApprovazioneAutomatica_" & RichPermesso.Chiave)
                End If
            End If

            RilasciaRichiestaPermesso = True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RilasciaRichiestaPermesso = False
        End Try
    End Function

    ''' <summary>
    ''' Opens the same four connections as the release wrapper and delegates to the
    ''' connection-taking overload with the outcome and note. It commits the three transactions in
    ''' order, or rolls back whichever are still pending on failure.
    ''' </summary>
    Public Function CambiaStatoApprovazioneRichiesta(ByVal Chiave As Integer, ByVal Esito As Approvazione, ByVal Nota As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Dim DBAuth As New OdbcConnection
        Dim DBAuthTran As OdbcTransaction = Nothing

        Try
            DBDataRead.ConnectionString = Me.Login.DBAziendaString
            DBDataRead.Open()
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBSys.ConnectionString = Me.Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            DBAuth.ConnectionString = Me.Login.DBString
            DBAuth.Open()
            DBAuthTran = DBAuth.BeginTransaction

            If CambiaStatoApprovazioneRichiesta(DBDataRead, DBData, DBDataTran, DBSys, DBSysTran, DBAuth, DBAuthTran, Chiave, Esito, Nota) = False Then Throw New Exception("er_CambiaStatoApprovazioneRichiesta_" & Chiave)

            ' As in the release wrapper, each committed transaction is set to Nothing so a later
            ' failure does not try to roll it back.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBSysTran.Commit()
            DBSysTran = Nothing
            DBAuthTran.Commit()
            DBData.Close()
            DBSys.Close()
            DBAuth.Close()
            DBDataRead.Close()


            CambiaStatoApprovazioneRichiesta = True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            If DBSysTran IsNot Nothing Then
                DBSysTran.Rollback()
            End If
            If DBAuthTran IsNot Nothing Then
                DBAuthTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            CambiaStatoApprovazioneRichiesta = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
            If DBAuth.State <> ConnectionState.Closed Then
                DBAuth.Close()
            End If
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function

End Class
