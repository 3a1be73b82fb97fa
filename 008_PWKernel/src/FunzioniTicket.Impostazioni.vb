Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniAziende

Partial Public Class FunzioniTicket



#Region "Classi utilizzate"
#End Region

#Region "Campi e Proprietà"

#End Region

#Region "Funzioni e Metodi"

#Region "Contatore numero ticket"

    ''' <summary>
    ''' Brings the yearly ticket counter in line with a ticket that was confirmed or cancelled.
    ''' Errors are logged and turned into False, and the caller's transaction is left as it is, so
    ''' the caller must check the result and roll back itself.
    ''' </summary>
    Public Function SettaContatoreNumeroTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroTicket As String, ByVal Confermato As Boolean) As Boolean
        Try
            ' With no ticket number there is nothing to set. Only this session's counter lock is
            ' released, and then True is returned.
            If If(NumeroTicket, "").Trim = "" Then
                ' This overload opens and commits its own connection and transaction, so the
                ' release is not part of the caller's transaction and stays even if the caller
                ' rolls back.
                If Not Me.SbloccaContatore(False) Then Throw New Exception("er_SbloccaContatore")

                Return True
            End If

            ' The ticket number is a two-digit year followed by the counter: "2400157" gives 157.
            ' A number shorter than two characters or not numeric throws and ends in False.
            Dim NumeroTicketIntero As Integer = Integer.Parse(NumeroTicket.Remove(0, 2))
            ' The first two digits are read as a year of the current century: "24" becomes 2024.
            ' Counters are kept per year, so this picks the row for ANNO 2024.
            Dim AnnoContatore As Integer = Date.Now.Year - Date.Now.Year Mod 100 + Integer.Parse(NumeroTicket.Substring(0, 2))

            If Confermato Then

                'prima di impostare il contatore nella remota eventualità è stato messo utilizzato da un'altra procedura per inserire un ticket lo frizzo con un contorollo rapido
                Dim strsql As String = "SELECT NUMERO FROM pw_contatori WHERE CODICE='" & CodContatoreTicket & "' AND ANNO=" & AnnoContatore
                ' The company filter must match the one the counter was written with, or the read
                ' value belongs to another company.
                If Me.UsaDittaNuovo Then strsql &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') "
                strsql &= " AND (STATO='' OR STATO IS NULL)"
                Dim OdbcComm As New OdbcCommand(strsql, DBdata, DBdataTran)
                ' No matching row makes this an empty string, which the next check treats as "no
                ' counter yet".
                Dim ParzialeTicket As String = OdbcComm.ExecuteScalar & ""


                ' The counter moves only when the ticket holds the next free number: stored 156
                ' and ticket 157 sets it to 157. If another procedure has already used numbers in
                ' between, the counter is left alone, so it never goes backwards.
                If If(ParzialeTicket, "").Trim = "" OrElse (Integer.Parse(ParzialeTicket) + 1) = NumeroTicketIntero Then
                    Dim Ditta As String = If(Me.UsaDittaNuovo, Me.Login.Azienda, "")
                    ' When UsaDittaNuovo is off, the counter is written with an empty company, the
                    ' same as the rows the read above accepts.
                    If Not Me.Utility.SetNextNumber(DBdata, DBdataTran, CodContatoreTicket, NumeroTicketIntero, Ditta, AnnoContatore, "") Then Throw New Exception("er_SetNextNumber")

                Else
                    'sblocco il generatore per evitare che sia bloccato per sempre
                    Dim campiChiaveSblocco As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection

                    campiChiaveSblocco.Add("CODICE='" & CodContatoreTicket & "'")
                    campiChiaveSblocco.Add("ANNO=" & AnnoContatore)

                    '-------------------------------------------------------
                    ' RECORD LOCKING
                    '-------------------------------------------------------
                    Dim res = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, campiChiaveSblocco, "pw_contatori", Me.UsaDittaNuovo)
                    ' The counter was not moved, but the lock taken to generate the number would
                    ' otherwise stay held. It is released only if a lock exists, so a counter that
                    ' is not locked does not cause a failure.
                    If res.isLock Then
                        If Not Me.Utility.UnlockCounter(DBdata, DBdataTran, CodContatoreTicket, AnnoContatore, "", Me.UsaDittaNuovo) Then Throw New Exception("er_UnlockCounter")
                    End If
                    '-------------------------------------------------------

                End If
            Else
                'sblocco il generatore per evitare che sia bloccato per sempre
                Dim campiChiaveSblocco As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection

                ' A cancelled ticket does not advance the counter, so its number can be handed out
                ' again. Only the lock for this year's counter is released.
                campiChiaveSblocco.Add("CODICE='" & CodContatoreTicket & "'")
                campiChiaveSblocco.Add("ANNO=" & AnnoContatore)

                '-------------------------------------------------------
                ' RECORD LOCKING
                '-------------------------------------------------------
                Dim res = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, campiChiaveSblocco, "pw_contatori", Me.UsaDittaNuovo)
                If res.isLock Then
                    If Not Me.Utility.UnlockCounter(DBdata, DBdataTran, CodContatoreTicket, AnnoContatore, "", Me.UsaDittaNuovo) Then Throw New Exception("er_UnlockCounter")
                End If
                '-------------------------------------------------------
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases ticket counter locks on a connection and transaction of its own. It commits only if
    ''' the release succeeds and rolls back otherwise. The connection is always closed in Finally.
    ''' </summary>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection(Me.Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatore")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Releases the locks this login or session holds on the ticket counter, inside the caller's
    ''' transaction. The literal "SessionID" is a marker for "current session", so a real session id
    ''' with that exact text cannot be passed.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim campiChiaveSblocco As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' Every USERINUSE value that starts with the login id matches, so the locks of all
                ' sessions of that login are released together.
                campiChiaveSblocco.Add("USERINUSE LIKE'" & Me.Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    campiChiaveSblocco.Add("USERINUSE='" & Me.Login.SessionID & "'")
                Else
                    campiChiaveSblocco.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Only locks taken by the number generator on the ticket counter are touched, never
            ' locks on other counters or taken by other programs.
            campiChiaveSblocco.Add("PRGINUSE='GETNEXTNUMBER'")
            campiChiaveSblocco.Add("CODICE='" & CodContatoreTicket & "'")

            ' A failing result is turned into an exception so the catch logs it and the method
            ' returns False.
            If Not Me.Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", campiChiaveSblocco, False, "SessionID", "GETNEXTNUMBER", Me.UsaDittaNuovo) Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Db, Impostazione ticket"

    ''' <summary>
    ''' Riempie una struttura di tipo impostazione eventoticket, a partire da un record della tabella 
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaImpostazioneTicket(ByVal RigheDati As System.Collections.IEnumerator) As ImpostazioneTicket
        ' Every column goes through CStr, CBool or CInt. A null in any of them throws, and the
        ' method returns Nothing, so one bad row yields Nothing instead of a partly filled
        ' setting. PRIORITA is cast to Priorita without a range check.
        Try
            Return New ImpostazioneTicket With {.Chiave = CInt(RigheDati.Current("CHIAVE")),
                                                .Funzione = CStr(RigheDati.Current("FUNZIONE")),
                                                .Attivo = CBool(RigheDati.Current("ATTIVO")),
                                                .Priorita = CType(CInt(RigheDati.Current("PRIORITA")), Priorita),
                                                .Argomento = CStr(RigheDati.Current("ARGOMENTO")),
                                                .Tipo = CStr(RigheDati.Current("TIPO")),
                                                .CodTipoAtt = CStr(RigheDati.Current("CODTIPOATT")),
                                                .TabellaTipiAtt = CStr(RigheDati.Current("TABELLATIPIATT")),
                                                .UtenteAssegnato = CStr(RigheDati.Current("UTENTEASSEGNATO")),
                                                .GruppoAssegnato = CStr(RigheDati.Current("GRUPPOASSEGNATO")),
                                                .Oggetto = CStr(RigheDati.Current("OGGETTO")),
                                                .Descrizione = CStr(RigheDati.Current("DESCRIZIONE")),
                                                .UtentiCoinvolti = CStr(RigheDati.Current("UTENTICOINVOLTI")),
                                                .UtenteImpostazione = CStr(RigheDati.Current("UTENTE")),
                                                .GruppoImpostazione = CStr(RigheDati.Current("GRUPPO")),
                                                .CreaComeSottotask = CBool(RigheDati.Current("CREACOMESOTTOTASK")),
                                                .ArgomentoSottotask = CStr(RigheDati.Current("ARGOMENTOSOTTOTASK")),
                                                .TipoSottotask = CStr(RigheDati.Current("TIPOSOTTOTASK")),
                                                .UsaEntitaSottotask = CBool(RigheDati.Current("USAENTITASOTTOTASK")),
                                                .UsaDataSottotask = CBool(RigheDati.Current("USADATASOTTOTASK"))}
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="Chiave">Impostazione ticket da cercare</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicket(ByVal Chiave As Integer) As ImpostazioneTicket
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' The setting is read without a transaction. The connection is opened and closed here,
            ' and Finally closes it on error.
            Dim impostazione As ImpostazioneTicket = Me.RecuperaImpostazioneTicket(DBdata, Nothing, Chiave)
            DBdata.Close()

            Return impostazione
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="Chiave">Impostazione ticket da cercare</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicket(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ImpostazioneTicket
        Try
            ' The caller owns the connection, and it must already be open. It is neither opened
            ' nor closed here.
            Return Me.RecuperaImpostazioneTicket(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="DBdataTran">Transazione attiva da utilizzare. </param>
    ''' <param name="Chiave">Impostazione ticket da cercare</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ImpostazioneTicket

        Try
            ' When no row matches, the empty ImpostazioneTicket built below is returned, not
            ' Nothing. Nothing means only that an error occurred.
            Dim sqlquery As String = "SELECT * FROM dt_ticket_imp WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then
                sqlquery &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') "
            End If
            sqlquery &= " AND (STATO='' OR STATO IS NULL)"
            Dim righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sqlquery, Nothing)
            Dim struttura As New ImpostazioneTicket
            ' There is no Exit While, so when several rows match (for example one with an empty
            ' DITTA and one with the company's DITTA), the last row read wins. The query has no
            ' ORDER BY, so that order is set by the database.
            While righe.MoveNext
                struttura = Me.RiempiStrutturaImpostazioneTicket(righe)
            End While
            Return struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

     End Function

    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Seo ottetto, non verrà filtrato per gruppo assegnatario</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzione(ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "") As ImpostazioneTicket
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim impostazione As ImpostazioneTicket = Me.RecuperaImpostazioneTicketDaFunzione(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione)
            DBdata.Close()

            Return impostazione
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Seo ottetto, non verrà filtrato per gruppo assegnatario</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzione(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "") As ImpostazioneTicket
        Try
            Return Me.RecuperaImpostazioneTicketDaFunzione(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="DBdataTran">Transazione attiva da utilizzare. </param>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Seo ottetto, non verrà filtrato per gruppo assegnatario</param>
    ''' <param name="Priorita">Impostazione della priorità associata all'impostazione</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp. La ricerca viene fatta in modo di reperire l'impostazione più specifica. Ovvero se esistono due impostazioni, una che prevede il tipo e l'argomento e l'altra prevedente solo il tipo, viene ritornata solo l'impostazione che contempla sia il tipo che l'argomento</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "", Optional Priorita As Priorita = Priorita.NonVariare) As ImpostazioneTicket
        Try
            ' Null values become empty strings and single quotes are doubled before they go into
            ' the SQL text, so a value such as O'Neil stays one literal.
            Tipo = If(Tipo, "").Replace("'", "''")
            Argomento = If(Argomento, "").Replace("'", "''")
            TipoAttivita = If(TipoAttivita, "").Replace("'", "''")
            UtenteImpostazione = If(UtenteImpostazione, "").Replace("'", "''")
            GruppoImpostazione = If(GruppoImpostazione, "").Replace("'", "''")

            ' FUNZIONE is compared as a quoted string holding the enum's integer value.
            Dim sqlquery As String = "SELECT * FROM dt_ticket_imp WHERE FUNZIONE='" & CInt(Funzione) & "'"
            ' With both type and topic given, three kinds of row are accepted: the exact pair, the
            ' topic with an empty type, and the type with an empty topic. With only one given, the
            ' other must be empty in the row. With neither given, these columns are not filtered.
            If If(Tipo, "").Trim <> "" AndAlso If(Argomento, "").Trim <> "" Then
                sqlquery &= " AND ((TIPO='" & Tipo & "' AND ARGOMENTO ='" & Argomento & "')"
                sqlquery &= " OR (TIPO='' AND ARGOMENTO ='" & Argomento & "')"
                sqlquery &= " OR (TIPO='" & Tipo & "' AND ARGOMENTO =''))"
            ElseIf If(Tipo, "").Trim = "" AndAlso If(Argomento, "").Trim <> "" Then
                sqlquery &= " AND TIPO='' AND ARGOMENTO ='" & Argomento & "'"
            ElseIf If(Tipo, "").Trim <> "" AndAlso If(Argomento, "").Trim = "" Then
                sqlquery &= " AND TIPO='" & Tipo & "' AND ARGOMENTO =''"
            End If

            ' NonVariare means no filter on priority.
            If Priorita <> Priorita.NonVariare Then sqlquery &= " AND PRIORITA = " & CInt(Priorita)

            ' An empty activity type, user or group adds no filter. A non-empty value must match
            ' exactly, so a generic row with an empty UTENTE or GRUPPO is not found here.
            If If(TipoAttivita, "").Trim <> "" Then sqlquery &= " AND CODTIPOATT='" & TipoAttivita & "'"
            If If(UtenteImpostazione, "").Trim <> "" Then sqlquery &= " AND UTENTE='" & UtenteImpostazione.ToString & "'"
            If If(GruppoImpostazione, "").Trim <> "" Then sqlquery &= " AND GRUPPO='" & GruppoImpostazione.ToString & "'"

            If UsaDittaNuovo Then
                sqlquery &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') "
            End If
            sqlquery &= " AND (STATO='' OR STATO IS NULL)"

            Dim righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sqlquery, Nothing)
            ' Only the first row is used. Without an ORDER BY, the database decides which of the
            ' accepted type and topic combinations comes first.
            Dim struttura As New ImpostazioneTicket
            While righe.MoveNext
                struttura = Me.RiempiStrutturaImpostazioneTicket(righe)
                Exit While
            End While
            Return struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Seo ottetto, non verrà filtrato per gruppo assegnatario</param>
    ''' <param name="SoloAttive">Se true seleziona solo le sottoscrizioni attive, altrimenti seleziona tutte le sottoscrizioni</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "", Optional ByVal Priorita As Priorita = Priorita.NonVariare, Optional SoloAttive As Boolean = False) As ImpostazioneTicket
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            Dim impostazione As ImpostazioneTicket = Me.RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione, Priorita, SoloAttive)
            DBdata.Close()

            Return impostazione
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Se omesso, non verrà filtrato per gruppo assegnatario</param>
    ''' <param name="SoloAttive">Se true seleziona solo le sottoscrizioni attive, altrimenti seleziona tutte le sottoscrizioni</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "", Optional ByVal Priorita As Priorita = Priorita.NonVariare, Optional SoloAttive As Boolean = False) As ImpostazioneTicket
        Try
            Return Me.RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione, Priorita, SoloAttive)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna l'impostazione  desiderata dell'evento ticket
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="DBdataTran">Transazione attiva da utilizzare. </param>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <param name="Argomento">Argomento dell'evento</param>
    ''' <param name="Tipo">Tipo ticket</param>
    ''' <param name="TipoAttivita">Tipo dell'attività in oggetto al ticket</param>
    ''' <param name="UtenteImpostazione">Utente assegnatario. Se non specificato, non verrà filtrato per utente assegnatario</param>
    ''' <param name="GruppoImpostazione">Gruppo assegnatario. Se omesso, non verrà filtrato per gruppo assegnatario</param>
    ''' <param name="Priorita">Impostazione della priorità associata all'impostazione</param>
    ''' <param name="SoloAttive">Se true seleziona solo le sottoscrizioni attive, altrimenti seleziona tutte le sottoscrizioni</param>
    ''' <returns>Una struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp. La ricerca viene fatta in modo di reperire l'impostazione più specifica. Ovvero se esistono due impostazioni, una che prevede il tipo e l'argomento e l'altra prevedente solo il tipo, viene ritornata solo l'impostazione che contempla sia il tipo che l'argomento</remarks>
    Public Function RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional UtenteImpostazione As String = "", Optional GruppoImpostazione As String = "", Optional Priorita As Priorita = Priorita.NonVariare, Optional SoloAttive As Boolean = False) As ImpostazioneTicket
        Try
            ' Same quoting and null handling as RecuperaImpostazioneTicketDaFunzione. The
            ' difference is that here an empty UTENTE or GRUPPO in the row counts as a match.
            Tipo = If(Tipo, "").Replace("'", "''")
            Argomento = If(Argomento, "").Replace("'", "''")
            TipoAttivita = If(TipoAttivita, "").Replace("'", "''")
            UtenteImpostazione = If(UtenteImpostazione, "").Replace("'", "''")
            GruppoImpostazione = If(GruppoImpostazione, "").Replace("'", "''")

            Dim sqlquery As String = "SELECT * FROM dt_ticket_imp WHERE FUNZIONE='" & CInt(Funzione) & "'"
            If If(Tipo, "").Trim <> "" AndAlso If(Argomento, "").Trim <> "" Then
                sqlquery &= " AND ((TIPO='" & Tipo & "' AND ARGOMENTO ='" & Argomento & "')"
                sqlquery &= " OR (TIPO='' AND ARGOMENTO ='" & Argomento & "')"
                sqlquery &= " OR (TIPO='" & Tipo & "' AND ARGOMENTO =''))"
            ElseIf If(Tipo, "").Trim = "" AndAlso If(Argomento, "").Trim <> "" Then
                sqlquery &= " AND TIPO='' AND ARGOMENTO ='" & Argomento & "'"
            ElseIf If(Tipo, "").Trim <> "" AndAlso If(Argomento, "").Trim = "" Then
                sqlquery &= " AND TIPO='" & Tipo & "' AND ARGOMENTO =''"
            End If

            If Priorita <> Priorita.NonVariare Then sqlquery &= " AND PRIORITA = " & CInt(Priorita)
            ' ATTIVO = 1 assumes the column stores true as 1.
            If SoloAttive Then sqlquery &= " AND ATTIVO = 1"

            If If(TipoAttivita, "").Trim <> "" Then sqlquery &= " AND CODTIPOATT='" & TipoAttivita & "'"
            ' The user and group filters accept the exact value or an empty one, so a generic
            ' setting is the fallback when no specific one exists.
            If If(UtenteImpostazione, "").Trim <> "" Then sqlquery &= " AND (UTENTE='" & UtenteImpostazione.ToString & "' OR UTENTE = '')"
            If If(GruppoImpostazione, "").Trim <> "" Then sqlquery &= " AND (GRUPPO='" & GruppoImpostazione.ToString & "' OR GRUPPO = '')"

            If UsaDittaNuovo Then
                sqlquery &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') "
            End If
            sqlquery &= " AND (STATO='' OR STATO IS NULL)"

            'Ordino per utente, prima l'impostazione più specifica, cioè quella dell'utente, poi il gruppo ed infine l'impostazione generica
            sqlquery &= " ORDER BY UTENTE DESC, GRUPPO DESC"

            'Prendo solo la top 1.
            sqlquery &= Utility.SQL_Paginate(0, 1)

            ' With DESC, non-empty values sort before empty ones. Rows (U1, ''), ('', G1) and ('',
            ' '') come in that order, so a user setting always beats a group setting, even one
            ' whose group matches. The paginated query already returns one row at most.
            Dim righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sqlquery, Nothing)
            Dim struttura As New ImpostazioneTicket
            While righe.MoveNext
                struttura = Me.RiempiStrutturaImpostazioneTicket(righe)
                Exit While
            End While
            Return struttura
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna le impostazioni ticket associate ad una funzione
    ''' </summary>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <returns>Una lista di struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaListaImpostazioniTicketDaFunzione(ByVal Funzione As FunzioneImpostazione, Optional SoloAttive As Boolean = False) As Generic.List(Of ImpostazioneTicket)
        Dim DBdata As OdbcConnection = New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Same connection ownership as the other wrappers: opened here, closed here, and
            ' closed in Finally on error.
            Dim impostazione As Generic.List(Of ImpostazioneTicket) = Me.RecuperaListaImpostazioniTicketDaFunzione(DBdata, Nothing, Funzione, SoloAttive)
            DBdata.Close()

            Return impostazione
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Ritorna le impostazioni ticket associate ad una funzione
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="Funzione">Impostazione ticket da cercare</param>
    ''' <returns>Una lista di struttura ImpostazioneTicket contenente le impostazioni richieste. Nothing in caso di errori o se non viene trovato il record desiderato</returns>
    ''' <remarks>Carica le impostazioni dalla tabella dt_ticket_imp</remarks>
    Public Function RecuperaListaImpostazioniTicketDaFunzione(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, Optional SoloAttive As Boolean = False) As Generic.List(Of ImpostazioneTicket)
        Try
            ' Uses the caller's open connection without a transaction.
            Return Me.RecuperaListaImpostazioniTicketDaFunzione(DBdata, Nothing, Funzione, SoloAttive)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region

End Class
