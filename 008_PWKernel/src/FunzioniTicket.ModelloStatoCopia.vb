' Updates ticket-model rows in dt_ticket_save and its dependency table. It links a model to an
' origin ticket, merges users into a comma-separated involved-users list, changes state and
' progress, and copies a model tree together with its dependency links. Each action that has a
' wrapper overload opens its own ODBC connection and transaction, calls the overload that takes a
' connection and transaction, commits only when that call reports success, and otherwise rolls
' back. The inner overloads log exceptions and return False or -1 instead of throwing, so callers
' must check the result. When UsaDittaNuovo is set, queries also filter by Login.Azienda while
' still accepting rows with an empty company.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

#Region "Trasforma Modello in Task"

    ''' <summary>
    ''' Sets TICKETORIGINE to ChiavePadre and stamps the audit columns, inside the caller's
    ''' transaction. It never commits or rolls back itself, so a False result leaves that decision
    ''' to the caller.
    ''' </summary>
    Public Function TrasformaModelloInTask(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                           Chiave As String, ChiavePadre As String) As Boolean
        Try
            Dim SQL = "UPDATE dt_ticket_save SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " TICKETORIGINE=?"
            SQL &= " WHERE CHIAVE=?"
            ' ODBC binds ? placeholders by position, not by name, so the parameters below must be
            ' added in the same order as the placeholders. The optional DITTA value therefore goes
            ' last. Unlike the other queries here, this filter does not accept a NULL DITTA.
            If UsaDittaNuovo Then SQL &= " AND (DITTA=? OR DITTA='')"
            Dim cmdTicketPadre = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            cmdTicketPadre.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdTicketPadre.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdTicketPadre.Parameters.AddWithValue("@TICKETORIGINE", ChiavePadre)
            cmdTicketPadre.Parameters.AddWithValue("@CHIAVE", Chiave)
            If UsaDittaNuovo Then cmdTicketPadre.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Zero rows (unknown key or a row of another company) and more than one row are both
            ' treated as failure.
            If cmdTicketPadre.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_TrasformaModelloInTask_PRJ:" & Chiave & "_PADRE:" & ChiavePadre)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Utenti Coinvolti"

    ''' <summary>
    ''' The commit happens only when the inner overload returns True. A False result is turned into
    ''' an exception so that the catch block rolls back and returns False.
    ''' </summary>
    Public Function CoinvolgiPersonaSuModelloTicket(ChiaveTicket As Integer, CodUtenteDaCoinvolgere As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not CoinvolgiPersonaSuModelloTicket(DBData, DBDataTran, ChiaveTicket, CodUtenteDaCoinvolgere) Then Throw New Exception("er_CoinvolgiPersonaSuModelloTicket_" & ChiaveTicket)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' DBDataTran is still Nothing only when Open or BeginTransaction failed, in which case
            ' there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            ' On the success path the connection is already closed; this guard closes it on every
            ' failure path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the current list, appends each code from CodUtenteDaCoinvolgere that is not already in
    ''' it, and writes the list back only if it changed. Example: stored "A,B" with input "B, C,,A"
    ''' becomes "A,B,C": B is present, " C" is trimmed and added, the empty entry is skipped, and A
    ''' is present.
    ''' </summary>
    Public Function CoinvolgiPersonaSuModelloTicket(ByRef DBData As Odbc.OdbcConnection,
                                                    ByRef DBDataTran As Odbc.OdbcTransaction,
                                                    ChiaveTicket As Integer, CodUtenteDaCoinvolgere As String) As Boolean
        Try
            ' ChiaveTicket is an Integer, so it is concatenated into the SQL directly; only DITTA
            ' is bound as a parameter.
            Dim SQL = "SELECT UTENTICOINVOLTI FROM dt_ticket_save WHERE CHIAVE = " & ChiaveTicket
            If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Dim cmd = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            If UsaDittaNuovo Then cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Concatenating with "" turns a missing row or a NULL column into an empty string, so
            ' the Split calls below never see Nothing.
            Dim UtentiCoinvoltiAttuali As String = (cmd.ExecuteScalar & "").Trim
            Dim NuovoUtentiCoinvoltiAttuali As String = UtentiCoinvoltiAttuali
            If (CodUtenteDaCoinvolgere IsNot Nothing AndAlso CodUtenteDaCoinvolgere.Trim <> "") Then
                For Each pers In CodUtenteDaCoinvolgere.Split(",")
                    ' The duplicate check runs against the growing list, so a code repeated in the
                    ' input is added once. The comparison is trimmed and case-sensitive.
                    If pers IsNot Nothing AndAlso pers.Trim <> "" AndAlso Not NuovoUtentiCoinvoltiAttuali.Split(",").Select(Function(u) u.Trim).Contains(pers.Trim) Then NuovoUtentiCoinvoltiAttuali &= "," & pers.Trim
                Next
            End If
            ' Starting from an empty stored list, the first append produces ",X", and this strips
            ' the leading comma.
            If NuovoUtentiCoinvoltiAttuali IsNot Nothing AndAlso NuovoUtentiCoinvoltiAttuali.StartsWith(",") Then NuovoUtentiCoinvoltiAttuali = NuovoUtentiCoinvoltiAttuali.TrimStart(",")
            If NuovoUtentiCoinvoltiAttuali IsNot Nothing AndAlso NuovoUtentiCoinvoltiAttuali.EndsWith(",") Then NuovoUtentiCoinvoltiAttuali = NuovoUtentiCoinvoltiAttuali.TrimEnd(",")
            ' When nothing was added, no UPDATE runs, so the audit columns stay untouched and the
            ' method still returns True. If the ticket row does not exist, the UPDATE affects zero
            ' rows and the method returns False.
            If UtentiCoinvoltiAttuali.Trim <> NuovoUtentiCoinvoltiAttuali.Trim Then
                SQL = "UPDATE dt_ticket_save SET"
                SQL &= " PWDATA=CURRENT_TIMESTAMP,"
                SQL &= " PWUTENTE=?,"
                SQL &= " PWPROGRAMMA=?,"
                SQL &= " UTENTICOINVOLTI = ?"
                SQL &= " WHERE CHIAVE = " & ChiaveTicket
                If UsaDittaNuovo Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                cmd = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                cmd.Parameters.AddWithValue("@UTENTICOINVOLTI", NuovoUtentiCoinvoltiAttuali & "")
                If UsaDittaNuovo Then cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                If cmd.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_CoinvolgiPersonaSuTicket_K_" & ChiaveTicket & "_PERS_" & CodUtenteDaCoinvolgere)
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

#End Region

#Region "Cambio o Aggiornamento Stato"

    ''' <summary>
    ''' Any inner result of zero or less causes a rollback and a return value of -1; otherwise the
    ''' inner result is returned after commit.
    ''' </summary>
    Public Function CambiaStatoModelloTicket(Chiave As String, Stato As StatoPrj, Avanzamento As Integer) As Integer
        'Gestione Transazione
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Ritorno As Integer = CambiaStatoModelloTicket(DBdata, DBdataTran, Chiave, Stato, Avanzamento)
            If Ritorno <= 0 Then Throw New Exception("er_CambiaStatoModelloTicket_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reloads the record with RecuperaModelloTicket, then rewrites state, progress and audit
    ''' columns. UTENTICOINVOLTI is written back with the value just read. On success it returns
    ''' Chiave converted to Integer; any failure returns -1.
    ''' </summary>
    Public Function CambiaStatoModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                             Chiave As String, Stato As StatoPrj, Avanzamento As Integer) As Integer
        Try
            Dim Storico As TicketSave = RecuperaModelloTicket(DBdata, DBdataTran, Chiave, False)
            If Storico.Chiave <= 0 Then Throw New Exception("er_RecuperaModelloTicket_" & Chiave)
            Dim UtentiCoinvoltiAttuali As String = Storico.UtentiCoinvolti
            ' The SET clause has optional placeholders, so Parametri collects the values in
            ' placeholder order and the loop below binds them in that same order. Avanzamento is
            ' an Integer and is concatenated directly.
            Dim Parametri As New List(Of String)
            Dim SQL = "UPDATE dt_ticket_save SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            Parametri.Add(Login.Utente & "")
            SQL &= " PWPROGRAMMA=?,"
            Parametri.Add(Login.ApplicazioneDelTab & "")
            SQL &= " UTENTICOINVOLTI=?,"
            Parametri.Add(UtentiCoinvoltiAttuali & "")
            SQL &= " STATOTICKET=?,"
            Parametri.Add(Stato.Codice & "")
            SQL &= " AVANZAMENTO=" & Avanzamento
            ' Moving from a closed state to a non-closed one resets DATAAZPREVATT to 0. Any move
            ' into a closed state, including closed to closed, overwrites the closing user and
            ' stores the closing date as "yyyy-MM-dd HH:mm" text in the invariant culture.
            If Storico.StatoTicket.StatoBase = StatoBaseTicket.Chiuso AndAlso Stato.StatoBase <> StatoBaseTicket.Chiuso Then
                SQL &= ", DATAAZPREVATT=0"
            ElseIf Stato.StatoBase = StatoBaseTicket.Chiuso Then
                SQL &= ", UTENTECHIUSURA=?"
                Parametri.Add(Login.Utente & "")
                SQL &= ", DATACHIUSURA=?"
                Parametri.Add(Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture))
            End If
            SQL &= " WHERE CHIAVE=?"
            Parametri.Add(Chiave)
            If UsaDittaNuovo Then
                SQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA=?)"
                Parametri.Add(Login.Azienda & "")
            End If
            Dim cmd = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            For Each Valore In Parametri
                ' The names "@P0", "@P1" and so on are only labels; binding is positional.
                cmd.Parameters.AddWithValue("@P" & cmd.Parameters.Count, Valore)
            Next
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE dt_ticket_save " & Chiave)
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Copia Modello"

    ''' <summary>
    ''' Wraps the copy in its own transaction. A result of zero or less rolls back every row the
    ''' copy inserted and returns -1.
    ''' </summary>
    Public Function CopiaModelloTicket(Chiave As Integer,
                                       ChiaveTicketPadreCopia As Integer,
                                       SpostamentoGG As Integer,
                                       CopiaAllegati As Boolean,
                                       CopiaAllegatiFigli As Boolean,
                                       MantieniUtenteAssegnato As Boolean,
                                       UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente,
                                       GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo,
                                       CreaNuovaVersione As Boolean,
                                       Optional UsaNuovaDescrizione As Boolean = False,
                                       Optional NuovaDescrizione As String = "",
                                       Optional NoteVersione As String = "") As Integer
        'Gestione Transazione
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Ritorno As Integer = CopiaModelloTicket(DBdata, DBdataTran, Chiave, ChiaveTicketPadreCopia, SpostamentoGG,
                                                        CopiaAllegati, CopiaAllegatiFigli,
                                                        MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione,
                                                        UsaNuovaDescrizione, NuovaDescrizione, NoteVersione)
            If Ritorno <= 0 Then Throw New Exception("er_CopiaModelloTicket_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the model tree through the longer overload, which fills DictionaryConvert, then
    ''' recreates the dependency links between the copies. It returns the key produced by that inner
    ''' call.
    ''' </summary>
    Public Function CopiaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                       Chiave As Integer,
                                       ChiaveTicketPadreCopia As Integer,
                                       SpostamentoGGDate As Integer,
                                       CopiaAllegati As Boolean,
                                       CopiaAllegatiFigli As Boolean,
                                       MantieniUtenteAssegnato As Boolean,
                                       UtenteAssegnaCopiati As FunzioniPegasoWeb.StrutturaUtente,
                                       GruppoAssegnaCopiati As FunzioniPegasoWeb.StrutturaGruppo,
                                       CreaNuovaVersione As Boolean,
                                       Optional UsaNuovaDescrizione As Boolean = False,
                                       Optional NuovaDescrizione As String = "",
                                       Optional NoteVersione As String = "") As Integer
        Try
            ' The longer overload fills this dictionary, mapping each original ticket key to the
            ' key of its copy; the dependency remapping below relies on it.
            Dim DictionaryConvert As New Dictionary(Of Integer, Integer)

            Dim Ritorno As Integer = CopiaModelloTicket(DBdata, DBdataTran, Chiave, ChiaveTicketPadreCopia, SpostamentoGGDate,
                                                        CopiaAllegati, CopiaAllegatiFigli,
                                                        MantieniUtenteAssegnato, UtenteAssegnaCopiati, GruppoAssegnaCopiati, CreaNuovaVersione,
                                                        DictionaryConvert,
                                                        UsaNuovaDescrizione, NuovaDescrizione, NoteVersione)
            If Ritorno <= 0 Then Throw New Exception("er_CopiaTicket_" & Chiave)

            'Dipendenze dal padre
            Dim ListaTicket As List(Of TicketSave) = RecuperaAlberoTaskDerivatiDaModelloProject(DBdata, DBdataTran, Chiave, False, False)
            ' An empty list is not a failure; the dependency query below then covers only the root
            ' Chiave.
            If ListaTicket Is Nothing Then Throw New Exception("er_RecuperaChiaviAlberoTicket_" & Chiave)
            Dim SQL As String
            ' Selects every dependency with either end in the tree or at the root. Union adds
            ' Chiave only once even if the list already contains it. The keys are integers joined
            ' directly into the IN lists.
            SQL = "SELECT * FROM dt_ticket_save_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            SQL &= " AND ( TICKET IN (" & String.Join(",", ListaTicket.Select(Function(P) P.Chiave).Union({Chiave})) & ") "
            SQL &= " OR TICKETDIPENDENTE IN (" & String.Join(",", ListaTicket.Select(Function(P) P.Chiave).Union({Chiave})) & "))"
            ' ToList reads all old dependencies before any insert runs, so the links created in
            ' the loop are never read back into this enumeration.
            Dim DipendenzeVecchio = Utility.GetIEnumerable(DBdata, DBdataTran, SQL).Select(Function(R) RiempiStrutturaDipendenza(R)).ToList
            For Each DipVecchio In DipendenzeVecchio
                ' Only links with both ends in DictionaryConvert are remapped. A link to a ticket
                ' outside the copied tree is not copied.
                If Not DictionaryConvert.ContainsKey(DipVecchio.ChiaveTicket) OrElse Not DictionaryConvert.ContainsKey(DipVecchio.ChiaveTicketDipendente) Then Continue For
                ' InserisciDipendenzaModello reports failure through a non-empty message. That
                ' message is thrown so the whole copy returns -1 and the wrapper rolls back. The
                ' type, non-blocking and notification flags are copied unchanged.
                Dim Messaggio = InserisciDipendenzaModello(DBdata, DBdataTran,
                                                        DictionaryConvert(DipVecchio.ChiaveTicket), DictionaryConvert(DipVecchio.ChiaveTicketDipendente),
                                                        DipVecchio.Tipo, DipVecchio.NonBloccante, DipVecchio.GeneraNotifica)
                If Messaggio <> "" Then Throw New Exception(Messaggio)
            Next
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
