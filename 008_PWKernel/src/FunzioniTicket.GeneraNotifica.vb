' Works out how a ticket notification should be delivered to a user and records it.
' GeneraNotificaTicket opens the company and main ODBC connections from Login and passes them to
' an overload that takes open connections. InserisciNotificaProject either applies a forced mode
' or resolves the user's configured mode through RecuperaConfigurazioneUtenteNotifica. That lookup
' selects the best matching row of pw_ticket_notif_ut and maps it with
' RiempiStrutturaConfigurazioneNotifica. Failures are logged against Login.Utente and returned as
' Nothing, stResult.Err or False instead of being thrown.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Reads the row the enumerator is currently on, so the caller must already have called
    ''' MoveNext and got True. DBNull becomes Nothing for UTENTE, GRUPPO, ARGOMENTO and TIPOLOGIA,
    ''' and 0 for TIPOATT; CHIAVE and the four MODPRIO columns are copied with no DBNull check.
    ''' </summary>
    Public Function RiempiStrutturaConfigurazioneNotifica(RigheDati As IEnumerator) As ConfigurazioneNotifica
        Try
            Return New ConfigurazioneNotifica With {.Chiave = RigheDati.Current("CHIAVE"),
                                                    .Utente = If(DBNull.Value.Equals(RigheDati.Current("UTENTE")), Nothing, RigheDati.Current("UTENTE")),
                                                    .Gruppo = If(DBNull.Value.Equals(RigheDati.Current("GRUPPO")), Nothing, RigheDati.Current("GRUPPO")),
                                                    .Argomento = If(DBNull.Value.Equals(RigheDati.Current("ARGOMENTO")), Nothing, RigheDati.Current("ARGOMENTO")),
                                                    .Tipologia = If(DBNull.Value.Equals(RigheDati.Current("TIPOLOGIA")), Nothing, RigheDati.Current("TIPOLOGIA")),
                                                    .TipoAtt = If(DBNull.Value.Equals(RigheDati.Current("TIPOATT")), 0, CInt(RigheDati.Current("TIPOATT"))),
                                                    .ModalitaPrioBassa = RigheDati.Current("MODPRIOBASSA"),
                                                    .ModalitaPrioMedia = RigheDati.Current("MODPRIOMEDIA"),
                                                    .ModalitaPrioAlta = RigheDati.Current("MODPRIOALTA"),
                                                    .ModalitaPrioBloccante = RigheDati.Current("MODPRIOBLOCCANTE")}
        Catch ex As Exception
            ' Any failure while reading a column is logged, and the caller receives Nothing
            ' instead of an exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaConfigurazioneUtenteNotifica(DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction, Argomento As String, Tipologia As String,
                                                         Utente As String, Gruppo As String, TipoAtt As TipoAttivita, Priorita As Priorita,
                                                         ByRef Conf As ConfigurazioneNotifica) As TelnoVan.TelnoVan.stResult
        Try
            ' Reset first so that every non-Ok outcome leaves the caller's Conf as Nothing.
            Conf = Nothing
            ' Chooses the mode column for the requested priority; any value outside the four
            ' listed ones uses the blocking-priority column.
            Dim NomeColonnaPrio = Function(Prio As Priorita)
                                      Select Case Prio
                                          Case Priorita.Bassa : Return "MODPRIOBASSA"
                                          Case Priorita.Media : Return "MODPRIOMEDIA"
                                          Case Priorita.Alta : Return "MODPRIOALTA"
                                          Case Priorita.Bloccante : Return "MODPRIOBLOCCANTE"
                                          Case Else : Return "MODPRIOBLOCCANTE"
                                      End Select
                                  End Function
            ' A NULL or empty value in UTENTE, GRUPPO, ARGOMENTO or TIPOLOGIA acts as a wildcard,
            ' while TIPOATT matches only when NULL or equal. Rows whose mode for this priority is
            ' Niente are filtered out rather than chosen. The descending sort puts a named value
            ' above an empty one, and SQL_Paginate(0, 1) keeps one row. Example: for user 'rossi'
            ' in group 'G1', the rows ('rossi','') and ('','G1') both match, and the first wins
            ' because 'rossi' sorts above ''.
            Dim SQLString As String = "SELECT * FROM pw_ticket_notif_ut WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") &
                                      " AND (UTENTE IS NULL OR UTENTE = '' OR UTENTE = '" & Utility.ValidateString(Utente) & "')" &
                                      " AND (GRUPPO IS NULL OR GRUPPO = '' OR GRUPPO = '" & Utility.ValidateString(Gruppo) & "')" &
                                      " AND (ARGOMENTO IS NULL OR ARGOMENTO = '' OR ARGOMENTO = '" & Utility.ValidateString(Argomento) & "')" &
                                      " AND (TIPOLOGIA IS NULL OR TIPOLOGIA = '' OR TIPOLOGIA = '" & Utility.ValidateString(Tipologia) & "')" &
                                      " AND (" & NomeColonnaPrio(Priorita) & " <> " & ModalitaNotifica.Niente & ") " &
                                      " AND (TIPOATT IS NULL OR TIPOATT = " & TipoAtt & ")" &
                                      " ORDER BY UTENTE DESC,GRUPPO DESC,ARGOMENTO DESC,TIPOLOGIA DESC,TIPOATT DESC " & Utility.SQL_Paginate(0, 1)
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLString, Nothing)
            ' A Nothing enumerator means the query itself failed, so it is raised and reported as
            ' Err rather than NonPresente.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_RecuperaConfigurazioneUtenteNotifica")
            If RigheDati.MoveNext Then
                Conf = RiempiStrutturaConfigurazioneNotifica(RigheDati)
                Return stResult.Ok
            Else
                Return stResult.NonPresente
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Err
        End Try
    End Function

    Public Function InserisciNotificaProject(DBData As Odbc.OdbcConnection, DBDataTran As Odbc.OdbcTransaction, Oggetto As String, Body As String, Utente As String,
                                             Ticket As Ticket, TipoAtt As TipoAttivita, Optional FunzioniPegasoWeb As FunzioniPegasoWeb = Nothing,
                                             Optional ModalitaForzata As ModalitaNotifica? = Nothing, Optional DataOraNotifica As Date = Nothing,
                                             Optional TipoNotif As FunzioniPegasoWeb.TipoNotifica = FunzioniPegasoWeb.TipoNotifica.Generica) As TelnoVan.TelnoVan.stResult
        Try
            ' The mode is read and written through the indexer keyed by the ticket's priority.
            Dim Conf As New ConfigurazioneNotifica()
            If ModalitaForzata.HasValue Then
                Conf(Ticket.Priorita) = ModalitaForzata.Value
            Else
                If FunzioniPegasoWeb Is Nothing Then FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
                Dim accessi = FunzioniPegasoWeb.RecuperaListaAccessiUtente(Utente)
                If accessi Is Nothing Then Throw New Exception("er_CaricaListaGruppiDisponibili")
                ' Only the group of the user's first access entry is used; if the user has no
                ' entries, "" is passed and only wildcard group rows can match.
                Select Case RecuperaConfigurazioneUtenteNotifica(DBData, DBDataTran, Ticket.Argomento, Ticket.Tipo, Utente, If(accessi.Count > 0, accessi(0).Gruppo, ""), TipoAtt, Ticket.Priorita, Conf)
                    Case stResult.Err : Throw New Exception("er_RecuperaConfigurazioneUtenteNotifica_" & Ticket.Argomento & "_" & Ticket.Tipo & "_" & Utente & "_" & If(accessi.Count > 0, accessi(0).Gruppo, "") & "_" & TipoAtt & "_" & Ticket.Priorita)
                    ' When no configuration row matches, the default is to notify and also send an
                    ' email; on Ok the mode comes from the loaded row.
                    Case stResult.NonPresente : Conf(Ticket.Priorita) = ModalitaNotifica.NotificaEMail
                End Select
            End If
            ' Niente leaves DaInviare in place, but the check below skips the insert in that case
            ' anyway.
            Dim TipoInvio As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.DaInviare
            Select Case Conf(Ticket.Priorita)
                Case ModalitaNotifica.NotificaEMail : TipoInvio = FunzioniPegasoWeb.SendMail.DaInviare
                Case ModalitaNotifica.Notifica : TipoInvio = FunzioniPegasoWeb.SendMail.NonInviare
                Case ModalitaNotifica.Riassunto : TipoInvio = FunzioniPegasoWeb.SendMail.Riassunto
            End Select
            ' A Niente mode writes nothing and returns NonPresente, so callers can tell a
            ' suppressed notification apart from an error.
            If Conf(Ticket.Priorita) <> ModalitaNotifica.Niente Then
                ' When DataOraNotifica is not a valid date, including the default Nothing, the
                ' current time is used. The link opens the ticket in GestioneTicket, and a return
                ' value of zero or less counts as a failed insert.
                If FunzioniPegasoWeb.InserisciNotifica(DBData, DBDataTran, Oggetto, Body, Utente, If(DataOraNotifica.IsValidDate, DataOraNotifica, Date.Now), Ticket.Chiave, "GestioneTicket", "app=GestioneTicket&page=2&chiaveticket=" & Ticket.Chiave,
                                                       TipoInvio,
                                                       TipoNotif, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_" & Utente)
                Return stResult.Ok
            Else
                Return stResult.NonPresente
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Err
        End Try
    End Function


    Public Function GeneraNotificaTicket(ObjModNotif As ModelloNotifica, TipoAtt As TipoAttivita, ObjTicket As Ticket,
                                         ByRef Oggetto As String, ByRef Corpo As String, NotaAttivita As String, UtenteNotifica As String,
                                         Optional LungMaxOggetto As Integer = 70, Optional TipoMemo As String = "",
                                         Optional DifferenzaGG As TimeSpan = Nothing, Optional ObjAtt As AttivitaTicket = Nothing,
                                         Optional Approvazione As approvazioneProject = approvazioneProject.inAttesa) As Boolean
        ' The company and main connections are owned here and opened from the connection strings
        ' held by Login.
        Dim DBAziendaData As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()
            DBData.ConnectionString = Login.DBString
            DBData.Open()
            ' The work is delegated to the overload that takes open connections; a False result is
            ' turned into an exception so that it gets logged.
            If GeneraNotificaTicket(DBAziendaData, DBData,
                                    ObjModNotif, TipoAtt, ObjTicket, Oggetto, Corpo, NotaAttivita, UtenteNotifica, LungMaxOggetto,
                                    TipoMemo, DifferenzaGG, ObjAtt, Approvazione, "") = False Then Throw New Exception("er_GeneraNotificaTicket")
            DBAziendaData.Close()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes whichever connection is still open when an exception skipped the explicit
            ' Close calls above.
            If Not DBAziendaData.State = ConnectionState.Closed Then DBAziendaData.Close()
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
