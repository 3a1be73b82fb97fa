' Keeps the scheduling copy of tickets, stored in tm_ticket_sched and read through
' vl_ticket_sched, in step with user actions. It loads a ticket's subtree, checks whether a ticket
' is scheduled, and inserts, updates, reassigns, flags as deleted and restores rows. Most
' operations come in pairs: a public overload opens its own connection from Login.DBAziendaString
' and a transaction, calls the overload that takes DBData and DBDataTran, then commits or rolls
' back; callers already inside a transaction should use the second form. Most core overloads log
' through Utility.LogRecord and report failure as -1, False, stError or Nothing instead of
' throwing, so each wrapper turns a failed result into an exception to reach its rollback.
Imports System
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Web

Partial Public Class FunzioniTicket

#Region "Gestione Scheduling"

    ''' <summary>
    ''' Metodo che restituisce l'albero dinamico dei tickets a partire da uno specifico ticket (passato come argomento)
    ''' </summary>
    ''' <param name="DBData">connessione da utilizzare</param>
    ''' <param name="SoloAperti">True = restituisce solo tickets aperti</param>
    ''' <returns>ArrayList di tickets</returns>
    Public Function RecuperaAlberoTaskSchedulazioneDaChiaveTicket(ByRef DBData As OdbcConnection, ByVal ChiaveTicket As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            ' Passing Nothing as the transaction makes the query run outside any transaction on
            ' the given connection.
            RecuperaAlberoTaskSchedulazioneDaChiaveTicket = RecuperaAlberoTaskSchedulazioneDaChiaveTicket(DBData, Nothing, ChiaveTicket, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            ' Only reached if the delegated overload throws past its own handler, since that
            ' overload already returns Nothing on its errors.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The result starts with the requested ticket and is followed by its descendants in
    ''' depth-first order. For a root A with children B and C, where B has child D, the list is A,
    ''' B, D, C. Nothing means failure, never an empty tree.
    ''' </summary>
    Public Function RecuperaAlberoTaskSchedulazioneDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False) As ArrayList
        Try
            Dim ListaTickets As New ArrayList

            ' The ticket is looked up in the scheduling table by its original ticket key, while
            ' all further navigation uses the scheduling key objTicket.Chiave.
            Dim objTicket As TicketSched = RecuperaTicketSchedDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)

            ' A non-positive scheduling key is treated as "ticket not scheduled" and becomes an
            ' exception, so the caller receives Nothing rather than a list holding an empty
            ' ticket.
            If objTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicketSchedDaChiaveTicket_" & ChiaveTicket)

            ' Checking for children first avoids running the recursive query for leaf tickets. The
            ' same SoloAperti and RecuperaObsoleti filters are passed so the check and the later
            ' query agree.
            Dim Presenza As TelnoVan.TelnoVan.stResult = ControllaPresenzaTicketSchedDerivati(DBData, DBDataTran, objTicket.Chiave, SoloAperti, RecuperaObsoleti)

            If Presenza = TelnoVan.TelnoVan.stResult.stError Then Throw New Exception("er_ControllaPresenzaTicketSchedDerivati_" & objTicket.Chiave)

            'aggiungo il primo puntamento in lista
            ListaTickets.Add(objTicket)

            'carico l'albero dinamico
            If Presenza = TelnoVan.TelnoVan.stResult.stYes Then RecuperaAlberoTaskSchedulazioneDaChiaveTicket(DBData, DBDataTran, ListaTickets, objTicket.Chiave, SoloAperti, RecuperaObsoleti)

            ' A ticket without children yields a one-element list.
            Return ListaTickets
        Catch ex As Exception
            ' Covers both the not-found case and any error rethrown by the recursive private
            ' overload.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Errors here are logged and rethrown, so the public overload returns Nothing instead
    ''' of a partial tree.
    ''' </summary>
    Private Sub RecuperaAlberoTaskSchedulazioneDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef ListaTicket As ArrayList, ByVal ChiaveTicketPadre As Integer, ByVal SoloAperti As Boolean, Optional ByVal RecuperaObsoleti As Boolean = False)
        ' ListaTicket is the single accumulator shared by every level of recursion. Each child is
        ' appended, then its own subtree is appended before the next sibling, which produces the
        ' pre-order sequence.
        Try
            ' CHIAVEPADRE links a scheduling row to its parent's scheduling key CHIAVE, not to the
            ' original ticket key.
            Dim SQL As String = "SELECT * FROM vl_ticket_sched WHERE CHIAVEPADRE=" & ChiaveTicketPadre

            ' When UsaDittaNuovo is set, rows of the logged-in company and rows with an empty
            ' DITTA are both returned.
            If UsaDittaNuovo Then SQL &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"

            ' By default only rows whose STATO is empty or NULL are kept, matching the empty STATO
            ' written on insert.
            If RecuperaObsoleti = False Then SQL &= " AND (STATO='' OR STATO IS NULL)"

            ' With SoloAperti, rows whose STATOBASE equals 4 are left out.
            If SoloAperti Then SQL &= " AND STATOBASE <> " & 4

            ' Siblings come out by planned start, then planned end, both ascending. Ties go to the
            ' higher PRIORITA first, and that order is what the final list preserves within each
            ' level.
            SQL &= " ORDER BY DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC "

            Dim TabellaTickets As IEnumerator
            ' The enumerator's Current row is indexed by column name below, both for building the
            ' structure and for reading CHIAVE.
            TabellaTickets = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)

            'chiamata ricorsiva
            Do While TabellaTickets.MoveNext
                ' RiempiStrutturaTicketSchedulazione builds the ticket from the enumerator's
                ' current row, so it must run before MoveNext is called again.
                ListaTicket.Add(RiempiStrutturaTicketSchedulazione(TabellaTickets))
                'verifico se ci sono derivati
                Dim Presenza As TelnoVan.TelnoVan.stResult = ControllaPresenzaTicketSchedDerivati(DBData, DBDataTran, CInt(TabellaTickets.Current("CHIAVE")), SoloAperti, RecuperaObsoleti)
                ' Any failed child check aborts the whole load instead of returning a partial
                ' tree.
                If Presenza = TelnoVan.TelnoVan.stResult.stError Then Throw New Exception("er_ControllaPresenzaTicketSchedDerivati_" & TabellaTickets.Current("CHIAVE"))
                'chiamata ricorsiva
                If Presenza = TelnoVan.TelnoVan.stResult.stYes Then RecuperaAlberoTaskSchedulazioneDaChiaveTicket(DBData, DBDataTran, ListaTicket, CInt(TabellaTickets.Current("CHIAVE")), SoloAperti, RecuperaObsoleti)
            Loop

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Metodo che controlla se un ticket è presente nella schedulazione temporanea
    ''' </summary>
    Public Function ControllaPresenzaTicketInSchedTemp(ByVal ChiaveTicket As Integer) As TelnoVan.TelnoVan.stResult
        ' This overload owns its connection, opening and closing it within the call. The overloads
        ' taking DBData expect an already open connection.
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)

        Try
            DBData.Open()

            'cerco se il ticket è presente nella schedulazione temporanea
            ControllaPresenzaTicketInSchedTemp = ControllaPresenzaTicketInSchedTemp(DBData, Nothing, ChiaveTicket)

            ' An explicit close on success; the Finally block also closes the connection when an
            ' exception left it open.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' stError is distinct from stNo, so callers can tell "not scheduled" from "could not
            ' check".
            Return TelnoVan.TelnoVan.stResult.stError
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check without a transaction, for callers holding an open connection but no pending
    ''' transaction.
    ''' </summary>
    Public Function ControllaPresenzaTicketInSchedTemp(ByRef DBData As OdbcConnection, ByVal ChiaveTicket As Integer) As TelnoVan.TelnoVan.stResult
        Try
            'cerco se il ticket è presente nella schedulazione temporanea
            ControllaPresenzaTicketInSchedTemp = ControllaPresenzaTicketInSchedTemp(DBData, Nothing, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.stResult.stError
        End Try
    End Function

    ''' <summary>
    ''' Returns stYes, stNo or stError and never throws; errors are logged and mapped to stError.
    ''' </summary>
    Public Function ControllaPresenzaTicketInSchedTemp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As TelnoVan.TelnoVan.stResult
        Try
            'cerco se il ticket è presente nella schedulazione temporanea
            Dim SQL As String = "SELECT COUNT(*) FROM vl_ticket_sched WHERE CHIAVETICKET = " & ChiaveTicket

            Dim Cmd As OdbcCommand = Nothing

            ' ADO.NET requires a command on a connection with a pending local transaction to be
            ' enlisted in it, so the transaction is attached whenever one is supplied.
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(SQL, DBData)
            Else
                Cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            End If

            ' Only a count of exactly 1 gives stYes. A count of 0, or of 2 or more rows for the
            ' same CHIAVETICKET, gives stNo.
            If Cmd.ExecuteScalar = 1 Then
                Return TelnoVan.TelnoVan.stResult.stYes
            Else
                Return TelnoVan.TelnoVan.stResult.stNo
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.stResult.stError
        End Try
    End Function

    ''' <summary>
    ''' Returns the new scheduling key, or -1 when anything fails. In that case the transaction is
    ''' rolled back, so no partial row is left.
    ''' </summary>
    Public Function InserisciTicketInSchedulazione(ChiavePadre As Integer, ChiaveTicket As Integer, ChiaveTicketPadre As Integer, Stato As StatoPrj, Avanzamento As Integer, Priority As Priorita, Argomento As String, Tipo As String, Numero As String, CalcolaNumInSched As Boolean, Oggetto As String, Descrizione As String, UtenteAssegnato As String, UtenteImmissione As String, UtentiCoinvolti_OLD As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String, DataInizioPrevista As Integer, DataFinePrevista As Integer, CanUpdate As Boolean, CanDelete As Boolean, CanAssign As Boolean, CanAddSub As Boolean) As Integer
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim ChiaveTicketSchedInserito As Integer = InserisciTicketInSchedulazione(DBData, DBDataTran, ChiavePadre, ChiaveTicket, ChiaveTicketPadre, Stato, Avanzamento, Priority, Argomento, Tipo, Numero, CalcolaNumInSched, Oggetto, Descrizione, UtenteAssegnato, UtenteImmissione, UtentiCoinvolti_OLD, UtentiCoinvolti_ERED, UtentiCoinvolti_FORZ, DataInizioPrevista, DataFinePrevista, CanUpdate, CanDelete, CanAssign, CanAddSub)

            ' The core overload signals failure with -1 rather than an exception, so the check is
            ' needed to reach the rollback below.
            If ChiaveTicketSchedInserito <= 0 Then Throw New Exception("er_InserisciTicketInSchedulazione")

            DBDataTran.Commit()
            DBData.Close()

            ' The key is returned only after commit, so a positive result means the row is
            ' persisted.
            Return ChiaveTicketSchedInserito

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' DBDataTran is still Nothing if the failure happened while opening the connection or
            ' beginning the transaction, so Rollback is called only when a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The key and optional number are read and the row is written on the same transaction. The key
    ''' reads therefore see rows already inserted earlier in that transaction.
    ''' </summary>
    Public Function InserisciTicketInSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiavePadre As Integer, ChiaveTicket As Integer, ChiaveTicketPadre As Integer, Stato As StatoPrj, Avanzamento As Integer, Priority As Priorita, Argomento As String, Tipo As String, Numero As String, CalcolaNumInSched As Boolean, Oggetto As String, Descrizione As String, UtenteAssegnato As String, UtenteImmissione As String, UtentiCoinvolti_OLD As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String, DataInizioPrevista As Integer, DataFinePrevista As Integer, CanUpdate As Boolean, CanDelete As Boolean, CanAssign As Boolean, CanAddSub As Boolean) As Integer
        Try
            Dim SQL As String = ""
            Dim cmd As OdbcCommand = Nothing
            Dim Chiave As Integer = 0

            'recupero la chiave dal data base
            SQL = "SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM tm_ticket_sched"
            ' The next key is the current maximum plus one, and COALESCE yields 1 on an empty
            ' table. For example, a highest CHIAVE of 41 gives 42.
            cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            ' Appending "" turns a null scalar into an empty string. An empty result leaves Chiave
            ' at 0, which the next check rejects.
            Dim pippo As String = (cmd.ExecuteScalar & "").trim
            If pippo <> "" Then Chiave = Integer.Parse(pippo)

            If Chiave <= 0 Then Throw New Exception ("er_recuperachiave_confsoll")

            Dim Num As String = Numero

            If CalcolaNumInSched Then
                ' The generated number is built from the same MAX(CHIAVE)+1 as the key, padded on
                ' the left to six characters with "0" and prefixed with "N". For example, a next
                ' key of 42 gives N000042.
                SQL = "SELECT CONCAT('N', " & Utility.SQL_LPAD("COALESCE(MAX(CHIAVE)+1,1)", 6, "0") & ") FROM tm_ticket_sched"
                cmd = New OdbcCommand(SQL, DBData, DBDataTran)
                ' When CalcolaNumInSched is False, the caller's Numero is stored as given.
                Num = (cmd.ExecuteScalar & "").Trim

                If Num.Trim = "" Then Throw New Exception("er_CalcolaNumInSched")
            End If

            'recupero la chiave dal data base
            Dim ChiaveTicketPadreSched As Integer = 0

            ' For a child row (ChiavePadre > 0), the next key is read again and stored in
            ' ORDINECOMPLETAMENTO. Before the insert this equals Chiave on the same transaction;
            ' top-level rows store 0.
            If ChiavePadre > 0 Then ChiaveTicketPadreSched = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM tm_ticket_sched", DBData, DBDataTran).ExecuteScalar)

            ' The values are listed positionally, so adding or removing a column means changing
            ' the VALUES text and the parameter list below in the same order.
            SQL = "INSERT INTO tm_ticket_sched(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, AZIONE, CHIAVE, CHIAVEPADRE, CHIAVETICKET, CHIAVETICKETPADRE, STATOTICKET, AVANZAMENTO, PRIORITA, ARGOMENTO, TIPO, NUMERO, OGGETTO, DESCRIZIONE, UTENTEASSEGNATO, UTENTEIMMISSIONE, UTENTICOINVOLTI_OLD, UTENTICOINVOLTI_ERED, UTENTICOINVOLTI_FORZ, DATAINIZIOPREVISTA, DATAFINEPREVISTA, CANUPDATE, CANDELETE, CANASSIGN, CANADDSUB, ORDINECOMPLETAMENTO) VALUES"

            ' The new row starts not in use, with an empty PRGINUSE and STATO, the current
            ' timestamp, and AZIONE set to sr_originale. The first four markers are USERINUSE,
            ' PWUTENTE, PWPROGRAMMA and DITTA.
            SQL &= "(0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, ''," & TelnoVan.TelnoVan.StatoRecord.sr_originale & ","

            SQL &= Chiave & ","
            SQL &= ChiavePadre & ","
            SQL &= ChiaveTicket & ","
            SQL &= ChiaveTicketPadre & ","

            ' This marker is STATOTICKET, bound from Stato.Codice.
            SQL &= "?,"
            SQL &= Avanzamento & ","
            SQL &= Priority & ","

            ' These five markers are ARGOMENTO, TIPO, NUMERO, OGGETTO and DESCRIZIONE, in that
            ' order.
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"

            ' These two markers are UTENTEASSEGNATO and UTENTEIMMISSIONE.
            SQL &= "?,"
            SQL &= "?,"

            ' These three markers are UTENTICOINVOLTI_OLD, UTENTICOINVOLTI_ERED and
            ' UTENTICOINVOLTI_FORZ.
            SQL &= "?,"
            SQL &= "?,"
            SQL &= "?,"

            ' Planned dates are integers written straight into the statement, without conversion.
            SQL &= DataInizioPrevista & ","
            SQL &= DataFinePrevista & ","
            SQL &= Utility.Convert_BooleanToInt(CanUpdate) & ","
            SQL &= Utility.Convert_BooleanToInt(CanDelete) & ","
            SQL &= Utility.Convert_BooleanToInt(CanAssign) & ","
            SQL &= Utility.Convert_BooleanToInt(CanAddSub) & ","
            SQL &= ChiaveTicketPadreSched & ")"
            cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            ' ODBC binds "?" markers by position and ignores parameter names, so this order must
            ' match the markers exactly. The first value, the session id, fills USERINUSE despite
            ' being added under the name SESSIONID.
            cmd.Parameters.AddWithValue("SESSIONID", Login.SessionID & "")
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("STATOTICKET", Stato.Codice & "")
            cmd.Parameters.AddWithValue("ARGOMENTO", (Argomento & "").Trim())
            cmd.Parameters.AddWithValue("TIPO", (Tipo & "").Trim())
            cmd.Parameters.AddWithValue("NUMERO", (Num & "").Trim())
            cmd.Parameters.AddWithValue("OGGETTO", (Oggetto & "").Trim())
            ' The description is trimmed first and then URL-unescaped, so "%20" sequences at its
            ' ends survive as spaces. For example, "a%20b" is stored as "a b".
            cmd.Parameters.AddWithValue("DESCRIZIONE", System.Uri.UnescapeDataString((Descrizione & "").Trim))
            cmd.Parameters.AddWithValue("UTENTEASSEGNATO", (UtenteAssegnato & "").Trim())
            cmd.Parameters.AddWithValue("UTENTEIMMISSIONE", (UtenteImmissione & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_OLD", (UtentiCoinvolti_OLD & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_ERED", (UtentiCoinvolti_ERED & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_FORZ", (UtentiCoinvolti_FORZ & "").Trim())

            ' Anything but exactly one inserted row counts as failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTicketInSchedulazione")

            ' The caller needs this key to address the row later through Chiave in the update,
            ' assign and delete methods.
            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the update is committed. On any failure the transaction is rolled
    ''' back and False is returned.
    ''' </summary>
    Public Function ModificaTicketInSchedulazione(Chiave As Integer, ChiavePadre As Integer, ChiaveTicket As Integer, ChiaveTicketPadre As Integer, Stato As StatoPrj, Avanzamento As Integer, Priority As Priorita, Argomento As String, Tipo As String, Numero As String, CalcolaNumInSched As Boolean, Oggetto As String, Descrizione As String, UtenteAssegnato As String, UtenteImmissione As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String, DataInizioPrevista As Integer, DataFinePrevista As Integer, CanUpdate As Boolean, CanDelete As Boolean, CanAssign As Boolean, CanAddSub As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The core overload returns False instead of throwing, so the result is turned into an
            ' exception to reach the rollback.
            If Not ModificaTicketInSchedulazione(DBData, DBDataTran, Chiave, ChiavePadre, ChiaveTicket, ChiaveTicketPadre, Stato, Avanzamento, Priority, Argomento, Tipo, Numero, CalcolaNumInSched, Oggetto, Descrizione, UtenteAssegnato, UtenteImmissione, UtentiCoinvolti_ERED, UtentiCoinvolti_FORZ, DataInizioPrevista, DataFinePrevista, CanUpdate, CanDelete, CanAssign, CanAddSub) Then Throw New Exception("er_ModificaTicketInSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' The statement rewrites the audit columns, AZIONE, the parent key, state, progress, priority,
    ''' texts, assignment and planned dates of the row with key Chiave; the other columns keep their
    ''' inserted values.
    ''' </summary>
    Public Function ModificaTicketInSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, ChiavePadre As Integer, ChiaveTicket As Integer, ChiaveTicketPadre As Integer, Stato As StatoPrj, Avanzamento As Integer, Priority As Priorita, Argomento As String, Tipo As String, Numero As String, CalcolaNumInSched As Boolean, Oggetto As String, Descrizione As String, UtenteAssegnato As String, UtenteImmissione As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String, DataInizioPrevista As Integer, DataFinePrevista As Integer, CanUpdate As Boolean, CanDelete As Boolean, CanAssign As Boolean, CanAddSub As Boolean) As Boolean
        Try
            ' AZIONE is set to sr_modificato, replacing the sr_originale written on insert.
            Dim SQL As String = "UPDATE tm_ticket_sched SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, AZIONE = " & TelnoVan.TelnoVan.StatoRecord.sr_modificato & ","

            SQL &= " CHIAVEPADRE = " & ChiavePadre & ","

            SQL &= " STATOTICKET = ?,"
            SQL &= " AVANZAMENTO = " & Avanzamento & ","
            SQL &= " PRIORITA = " & Priority & ","

            SQL &= " ARGOMENTO = ?,"
            SQL &= " TIPO = ?,"
            SQL &= " OGGETTO = ?,"
            SQL &= " DESCRIZIONE = ?,"

            SQL &= " UTENTEASSEGNATO = ?,"

            SQL &= " UTENTICOINVOLTI_ERED = ?,"
            SQL &= " UTENTICOINVOLTI_FORZ = ?,"

            SQL &= " DATAINIZIOPREVISTA = " & DataInizioPrevista & ","
            SQL &= " DATAFINEPREVISTA = " & DataFinePrevista

            SQL &= " WHERE CHIAVE = " & Chiave

            ' The parameters below follow the order of the "?" markers in the SET list, as
            ' positional ODBC binding requires.
            Dim cmd As OdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("STATOTICKET", Stato.Codice & "")
            cmd.Parameters.AddWithValue("ARGOMENTO", (Argomento & "").Trim())
            cmd.Parameters.AddWithValue("TIPO", (Tipo & "").Trim())
            cmd.Parameters.AddWithValue("OGGETTO", (Oggetto & "").Trim())
            ' The description gets the same trim-then-unescape treatment as on insert, so both
            ' paths store the same text for the same input.
            cmd.Parameters.AddWithValue("DESCRIZIONE", System.Uri.UnescapeDataString((Descrizione & "").Trim))
            cmd.Parameters.AddWithValue("UTENTEASSEGNATO", (UtenteAssegnato & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_ERED", (UtentiCoinvolti_ERED & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_FORZ", (UtentiCoinvolti_FORZ & "").Trim())

            ' A missing key updates zero rows and is reported as failure.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTicketInSchedulazione_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the assignee and the two involved-user lists, in its own transaction, and
    ''' returns False after rollback on failure.
    ''' </summary>
    Public Function AssegnaTicketInSchedulazione(Chiave As Integer, UtenteAssegnato As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AssegnaTicketInSchedulazione(DBData, DBDataTran, Chiave, UtenteAssegnato, UtentiCoinvolti_ERED, UtentiCoinvolti_FORZ) Then Throw New Exception("er_AssegnaTicketInSchedulazione_" & Chiave & "_" & UtenteAssegnato)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AssegnaTicketInSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, UtenteAssegnato As String, UtentiCoinvolti_ERED As String, UtentiCoinvolti_FORZ As String) As Boolean
        Try
            ' Apart from the audit columns and AZIONE, only the three assignment columns change.
            ' This lets reassignment avoid resending every ticket field through
            ' ModificaTicketInSchedulazione.
            Dim SQL As String = "UPDATE tm_ticket_sched SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, AZIONE = " & TelnoVan.TelnoVan.StatoRecord.sr_modificato & ","

            SQL &= " UTENTEASSEGNATO = ?,"

            SQL &= " UTENTICOINVOLTI_ERED = ?,"
            SQL &= " UTENTICOINVOLTI_FORZ = ?"

            SQL &= " WHERE CHIAVE = " & Chiave

            Dim cmd As OdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("UTENTEASSEGNATO", (UtenteAssegnato & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_ERED", (UtentiCoinvolti_ERED & "").Trim())
            cmd.Parameters.AddWithValue("UTENTICOINVOLTI_FORZ", (UtentiCoinvolti_FORZ & "").Trim())

            ' Exactly one row must match Chiave; the error text carries both the key and the
            ' assignee.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AssegnaTicketInSchedulazione_" & Chiave & "_" & UtenteAssegnato)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Flags one scheduling row as deleted in its own transaction, committing only when exactly one
    ''' row was affected.
    ''' </summary>
    Public Function EliminaTicketInSchedulazione(Chiave As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaTicketInSchedulazione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaTicketInSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function EliminaTicketInSchedulazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            ' The conditions are handed to Utility.SetFlag as a collection; here the only one
            ' selects the row by CHIAVE.
            Dim SqlWhere As New Specialized.StringCollection

            SqlWhere.Add("CHIAVE =" & Chiave)

            ' The row is not removed: Utility.SetFlag is asked to write sr_cancellato into the
            ' AZIONE column of tm_ticket_sched. A result other than 1 counts as failure.
            If Utility.SetFlag(DBData, DBDataTran, "tm_ticket_sched", Integer.Parse(TelnoVan.TelnoVan.StatoRecord.sr_cancellato), "AZIONE", SqlWhere) <> 1 Then
                Throw New Exception("er_EliminaTicketInSchedulazione_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs RipristinaTicketInSchedulazione on the given key inside its own connection and
    ''' transaction, committing on True and rolling back and returning False otherwise.
    ''' </summary>
    Public Function RipristinaTicketInSchedulazione(Chiave As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' A False result is turned into an exception so that the rollback in the handler below
            ' runs.
            If Not RipristinaTicketInSchedulazione(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaTicketInSchedulazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
