' Loads ticket states and their default configurations from the company database into shared
' caches, and applies automatic actions to tickets. The constructor fills the state cache first
' and the default-state cache second. That order matters because each default row is built by
' resolving its state codes through StatiTicket. Both caches are keyed by the company code when
' UsaDittaNuovo is set, or by an empty key otherwise, so instances for the same company share one
' load. TrovaEApplicaAzione picks the most specific matching action row and hands it to
' ApplicaAzione. ApplicaAzione logs an activity, reassigns the ticket and changes its state, all
' inside the caller's connection and transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Enumerators
Imports TelnoVan.Strutture

Partial Public Class FunzioniTicket

#Region "Ticket_Sub"

    Public Const NomeTabPAGenerici As String = "dt_ticket_pa"
    Public Const CodContatoreTicket As String = "TICKET"
    Public Const CodContatoreModelli As String = "TICKET_MOD"
    ' Codice campo parametro aggiuntivo commessa
    Public Const P_PAggCommessa As String = "CODICECONFCOMMESSA"
    Public Const P_PAggSpedCommessa As String = "CODICECONFSPEDCOMMESSA"
    Public Const MaxLivelli As Integer = 7   ' numero massimo di livelli

    ''' <summary>
    ''' Chooses the cache key and the DITTA filter: True means per-company rows plus rows with empty
    ''' or null DITTA, False means one unfiltered set under the empty key.
    ''' </summary>
    Public ReadOnly UsaDittaNuovo As Boolean
    ''' <summary>
    ''' Shared across all instances: outer key is the company code (or empty), inner key is the
    ''' state code.
    ''' </summary>
    Private Shared _StatiTicket As Dictionary(Of String, Dictionary(Of String, StatoPrj))
    ''' <summary>
    ''' Shared across all instances: outer key as for _StatiTicket, inner key is the (Argomento,
    ''' Tipo) pair of each default-state row.
    ''' </summary>
    Private Shared _StatiDefTicket As Dictionary(Of String, Dictionary(Of Tuple(Of String, String), ConfDefStati))

    Public ReadOnly Property StatiTicket As Dictionary(Of String, StatoPrj)
        Get
            ' Returns Nothing when the load for this key failed or has not run, so lookups through
            ' it then fail.
            If _StatiTicket.ContainsKey(If(UsaDittaNuovo, Login.Azienda, "")) Then Return _StatiTicket(If(UsaDittaNuovo, Login.Azienda, ""))
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Resolves defaults from most to least specific: exact (Arg, Tipo), then (Arg, ""), then ("",
    ''' ""). For example, Arg "HW" with Tipo "X" and only rows ("HW","") and ("","") configured
    ''' resolves to ("HW",""). If none of the three keys exists, the dictionary indexer throws
    ''' KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property StatiDefTicket(Arg As String, Tipo As String) As ConfDefStati
        Get
            Dim StatoDefault As New ConfDefStati
            Dim DsDefByDitta As Dictionary(Of Tuple(Of String, String), ConfDefStati) = Nothing
            ' No cache entry for this company key means the load failed or never ran; callers then
            ' get Nothing.
            If Not _StatiDefTicket.TryGetValue(If(UsaDittaNuovo, Login.Azienda, ""), DsDefByDitta) Then Return Nothing
            If Not DsDefByDitta.TryGetValue(Tuple.Create(Arg, Tipo), StatoDefault) Then
                ' Altrimenti cerco configurazioni generiche
                If Not DsDefByDitta.TryGetValue(Tuple.Create(Arg, ""), StatoDefault) Then
                    ' Se non lo trovo prova con default generico
                    StatoDefault = DsDefByDitta(Tuple.Create("", ""))
                End If
            End If
            Return StatoDefault
        End Get
    End Property

    Public ReadOnly Property StatoDefBozza(Arg As String, Tipo As String) As StatoPrj
        Get
            ' Each StatoDef* property below reads one field of the resolved ConfDefStati, so all
            ' of them share the fallback chain of StatiDefTicket.
            Return StatiDefTicket(Arg, Tipo).Definizione
        End Get
    End Property

    Public ReadOnly Property StatoDefInAttesa(Arg As String, Tipo As String) As StatoPrj
        Get
            Return StatiDefTicket(Arg, Tipo).Pausa
        End Get
    End Property

    Public ReadOnly Property StatoDefInCorso(Arg As String, Tipo As String) As StatoPrj
        Get
            Return StatiDefTicket(Arg, Tipo).InCorso
        End Get
    End Property

    Public ReadOnly Property StatoDefChiuso(Arg As String, Tipo As String) As StatoPrj
        Get
            Return StatiDefTicket(Arg, Tipo).Chiuso
        End Get
    End Property

#End Region

    ''' <summary>
    ''' An explicit UsaDittaValue wins; otherwise the GestioneTicket parameter USADITTA is read, and
    ''' a missing or non-boolean value leaves the flag True.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin, Optional UsaDittaValue As Boolean? = Nothing)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        If UsaDittaValue.HasValue Then
            UsaDittaNuovo = UsaDittaValue.Value
        Else
            ' Appending "" turns a null parameter value into a string so TryParse can run instead
            ' of failing on Nothing.
            If Not Boolean.TryParse(Utility.GetParameter("USADITTA", Nothing, "GestioneTicket", True) & "", UsaDittaNuovo) Then UsaDittaNuovo = True
        End If
        ' Must precede RiempiStatiDefTicket, whose rows are resolved through StatiTicket.
        Call RiempiStatiTicket()
        Call RiempiStatiDefTicket()
    End Sub

#Region "Stati"

    ''' <summary>
    ''' Loads an_ticket_stati once per cache key; later instances for the same key skip the query.
    ''' </summary>
    Private Sub RiempiStatiTicket()
        Using DBData As New OdbcConnection(Login.DBAziendaString)
            Try
                If _StatiTicket Is Nothing Then _StatiTicket = New Dictionary(Of String, Dictionary(Of String, StatoPrj))
                ' Already cached for this company key: nothing to load.
                If _StatiTicket.ContainsKey(If(UsaDittaNuovo, Login.Azienda, "")) Then Exit Sub
                Dim StatoPrj As StatoPrj
                Dim DsStatiPrj As New Dictionary(Of String, StatoPrj)
                DBData.Open()
                ' Apostrophes in the company code are doubled so the value stays a single SQL
                ' literal.
                For Each Riga As DataRow In Utility.GetIEnumerable(DBData, "SELECT * FROM an_ticket_stati " & If(UsaDittaNuovo, " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')", ""))
                    StatoPrj = New StatoPrj(Riga)
                    ' Dictionary.Add throws on a repeated state code; the catch below then logs it
                    ' and the cache entry for this key is not written.
                    DsStatiPrj.Add(StatoPrj.Codice, StatoPrj)
                Next
                DBData.Close()
                ' Stored only after every row loaded, so a failed load leaves no partial entry and
                ' the next instance retries.
                _StatiTicket(If(UsaDittaNuovo, Login.Azienda, "")) = DsStatiPrj
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as RiempiStatiTicket, for an_ticket_stati_default rows keyed by (Argomento,
    ''' Tipo).
    ''' </summary>
    Private Sub RiempiStatiDefTicket()
        Using DBData As New OdbcConnection(Login.DBAziendaString)
            Try
                If _StatiDefTicket Is Nothing Then _StatiDefTicket = New Dictionary(Of String, Dictionary(Of Tuple(Of String, String), ConfDefStati))
                If _StatiDefTicket.ContainsKey(If(UsaDittaNuovo, Login.Azienda, "")) Then Exit Sub
                Dim ConfStatoPrj As ConfDefStati
                Dim DsConfStatoPrj As New Dictionary(Of Tuple(Of String, String), ConfDefStati)
                DBData.Open()
                For Each Riga As DataRow In Utility.GetIEnumerable(DBData, "SELECT * FROM an_ticket_stati_default " & If(UsaDittaNuovo, " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')", ""))
                    ' Resolves each state code through StatiTicket, so the state cache for this
                    ' key must already be filled.
                    ConfStatoPrj = RiempiStrutturaConfDefStati(Riga)
                    ' Two rows with the same Argomento and Tipo make Add throw; the load is then
                    ' logged and not cached.
                    DsConfStatoPrj.Add(Tuple.Create(ConfStatoPrj.Argomento, ConfStatoPrj.Tipo), ConfStatoPrj)
                Next
                DBData.Close()
                _StatiDefTicket(If(UsaDittaNuovo, Login.Azienda, "")) = DsConfStatoPrj
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
            End Try
        End Using
    End Sub

    Private Shared _AggiornamentoStati As Boolean = False
    ''' <summary>
    ''' Drops only the current company key and reloads both caches in dependency order; other
    ''' companies' entries stay cached.
    ''' </summary>
    Public Sub RefreshStati()
        Try
            ' The shared flag keeps a second call from starting another reload while one is in
            ' progress.
            If _AggiornamentoStati Then Exit Sub
            _AggiornamentoStati = True
            ' Visto che tabelle piccole e non modificate frequentemente, svuoto e ricarico sempre (così recupero anche dati nuovi)
            If _StatiDefTicket IsNot Nothing Then _StatiDefTicket.Remove(If(UsaDittaNuovo, Login.Azienda, ""))
            If _StatiTicket IsNot Nothing Then _StatiTicket.Remove(If(UsaDittaNuovo, Login.Azienda, ""))
            Call RiempiStatiTicket()
            Call RiempiStatiDefTicket()
            _AggiornamentoStati = False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Gestione Azione Automatica"

    ''' <summary>
    ''' Maps one an_ticket_azioni row to an AzioneAutomatica; returns Nothing on any conversion or
    ''' lookup error after logging it.
    ''' </summary>
    Public Function RiempiStrutturaAzioneAutomatica(RigaDB As DataRow) As AzioneAutomatica
        Try
            Dim Result As New AzioneAutomatica
            Result.Chiave = RigaDB("CHIAVE")
            Result.Ditta = RigaDB("DITTA")
            ' Any non-empty STATO marks the action as cancelled.
            Result.Annullata = RigaDB("STATO") & "" <> ""
            Result.Argomento = RigaDB("ARGOMENTO")
            Result.AzioneOrigine = RigaDB("AZIONEORIGINE")
            Result.Tipo = RigaDB("TIPOLOGIA")
            ' Empty state columns give Nothing; a code not present in the cache throws and ends in
            ' the catch.
            Result.StatoOrigine = If(RigaDB("STATOORIGINE") & "" <> "", StatiTicket(RigaDB("STATOORIGINE")), Nothing)
            Result.UtenteAssegnato = RigaDB("UTENTEASSEGNATO")
            Result.GruppoAssegnato = RigaDB("GRUPPOASSEGNATO")
            Result.UtentiCoinvolti = RigaDB("UTENTICOINVOLTI")
            Result.NuovoStato = If(RigaDB("NUOVOSTATO") & "" <> "", StatiTicket(RigaDB("NUOVOSTATO")), Nothing)
            Result.MaxRipetizioni = RigaDB("MAXRIPETIZIONI")
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True both when one action was applied and when none matched; False only on errors.
    ''' </summary>
    Public Function TrovaEApplicaAzione(DBData As OdbcConnection, DBDataTran As OdbcTransaction, Prj As Ticket, AzioneOrigine As AutoAzioneOrigineTicket) As Boolean
        Try
            ' Empty or null ARGOMENTO, TIPOLOGIA and STATOORIGINE act as wildcards. Sorting each
            ' column descending puts non-empty values ahead of empty strings, so the most specific
            ' row comes first. For example, rows ("HW","","OPEN") and ("","","OPEN") both match a
            ' ticket "HW" in state "OPEN", and the first one wins.
            Dim query As String = _
                "SELECT * FROM an_ticket_azioni" & _
                " WHERE " & Utility.SQL_DittaStato(Me.UsaDittaNuovo, True, "DITTA", "") & " AND (ARGOMENTO    IS NULL OR ARGOMENTO    = '' OR ARGOMENTO    = '" & Replace(Prj.Argomento, "'", "''") & "'         )" & _
                " AND (TIPOLOGIA    IS NULL OR TIPOLOGIA    = '' OR TIPOLOGIA    = '" & Replace(Prj.Tipo, "'", "''") & "'              )" & _
                " AND (STATOORIGINE IS NULL OR STATOORIGINE = '' OR STATOORIGINE = '" & Replace(Prj.StatoTicket.Codice, "'", "''") & "') AND AZIONEORIGINE = " & CInt(AzioneOrigine) &
                " ORDER BY ARGOMENTO DESC, TIPOLOGIA DESC, STATOORIGINE DESC" & Utility.SQL_Paginate(0, 1)

            For Each Riga As DataRow In Utility.GetIEnumerable(DBData, DBDataTran, query)
                Dim Azione As AzioneAutomatica = RiempiStrutturaAzioneAutomatica(Riga)
                ' A key of zero or less means the row mapping did not produce a usable action.
                If Azione.Chiave <= 0 Then Throw New Exception("er_RiempiStrutturaAzioneAutomatica")
                If Not ApplicaAzione(DBData, DBDataTran, Azione, Prj) Then Throw New Exception("er_ApplicaAzione_" & Azione.Chiave & "_" & Prj.Chiave)
                ' Ne trovo solo una
                Exit For
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: repetition check, activity record, optional reassignment,
    ''' optional state change. Any failure throws and returns False, leaving rollback of DBDataTran
    ''' to the caller.
    ''' </summary>
    Public Function ApplicaAzione(DBData As OdbcConnection, DBDataTran As OdbcTransaction, Azione As AzioneAutomatica, Prj As Ticket) As Boolean
        Try
            If Azione.Chiave <= 0 Then Throw New Exception("er_azioneautoticket_" & Azione.Chiave)

            ' Controllo ripetitività
            ' Cerco tutte le attività di tipo LineaGenerica (TipoRiferimento = AzioneAutomatica), con stato annullata vuoto, per quel ticket
            ' e che contengono la chiave della Azione.
            If Azione.MaxRipetizioni > 0 Then
                ' Counts non-cancelled generic activities on this ticket that reference this
                ' action. Each application inserts one such activity below, so the count equals
                ' past applications.
                Dim QueryRipetizioni As String = _
                    "SELECT COALESCE(COUNT(*),0) FROM dt_ticket_att WHERE " & _
                    "(STATO IS NULL OR STATO = '') " & _
                    " AND CHIAVETICKET = " & Prj.Chiave & _
                    " AND TIPO = " & TipoAttivita.Att_LineaGenerica & _
                    " AND TIPORIFERIMENTO = " & TipoRiferimentoAttivita.AzioneAutomatica & _
                    " AND CHIAVETESTATARIFERIMENTO = " & Azione.Chiave
                Dim Ripetizioni As Integer
                Using cmdNumRipetizioni As OdbcCommand = New OdbcCommand(QueryRipetizioni, DBData, DBDataTran)
                    Ripetizioni = cmdNumRipetizioni.ExecuteScalar
                End Using
                ' Se raggiunta massimo ripetizione
                If Ripetizioni >= Azione.MaxRipetizioni Then
                    Return True
                End If
            End If

            ' Records the application as a generic activity referencing the action key. State,
            ' priority and assignee are passed unchanged as both old and new values.
            If InserisciAttivitaTicket(DBData, DBDataTran, Prj.Chiave, Login.Utente, DateTime.Now, "", TipoAttivita.Att_LineaGenerica, Prj.UtenteAssegnato, Prj.UtenteAssegnato, Prj.GruppoAssegnato, Prj.StatoTicket, Prj.StatoTicket, Prj.Avanzamento, Esito.Indefinito, Nothing, TipoRiferimentoAttivita.AzioneAutomatica, Azione.Chiave, 0, 0, Prj.Priorita, Prj.Priorita, approvazioneProject.inAttesa, Nothing) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket_" & Prj.Chiave)

            ' Se c'è almeno una condizione di assegnazione cerco coinvolgi e assegna ticket
            If Not String.IsNullOrWhiteSpace(Azione.UtenteAssegnato) OrElse
                Not String.IsNullOrWhiteSpace(Azione.GruppoAssegnato) OrElse
                Not String.IsNullOrWhiteSpace(Azione.UtentiCoinvolti) Then

                ' Blank action fields keep the ticket's current assignee and group.
                Dim uAs As String = If(Not String.IsNullOrWhiteSpace(Azione.UtenteAssegnato), Azione.UtenteAssegnato, Prj.UtenteAssegnato)
                Dim gAs As String = If(Not String.IsNullOrWhiteSpace(Azione.GruppoAssegnato), Azione.GruppoAssegnato, Prj.GruppoAssegnato)

                ' Merges the ticket's involved users with the action's and drops blanks; Union
                ' removes duplicates, so "a,b" plus "b,c" gives a, b, c.
                Dim uCoinvolti As IEnumerable(Of String) = Prj.UtentiCoinvolti.Split(CType(",", Char)).Union((Azione.UtentiCoinvolti & "").Split(CType(",", Char))).Where(AddressOf TelnoVan.Extensions.StringIsNotNullOrWhiteSpace)

                If Not AssegnaECoinvolgiSuTicket(DBData, DBDataTran, Prj.Chiave, uAs, gAs, uCoinvolti, Prj.StatoTicket, True, New String() {}, "", Nothing, Nothing) Then Throw New Exception("er_AssegnaECoinvolgiSuTicket_" & Prj.Chiave)
            End If

            ' Cambio stato aperto/progresso e annullamento. NB: Condizione pleonastica.
            If Not String.IsNullOrEmpty(Azione.NuovoStato.Codice) AndAlso Azione.NuovoStato.Codice <> Azione.StatoOrigine.Codice Then
                ' Cambio stato, in AzioneOrigine di cambio stato NON metto nulla anche senza facoltatività.
                If CambiaStatoTicket(DBData, DBDataTran, Prj.Chiave, Azione.NuovoStato, Prj.Avanzamento, Prj.TipoAvanzamento, Nothing, False, Nothing, Nothing) <= 0 Then Throw New Exception("er_CambiaStatoTicket_" & Prj.Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Struttura"

    ''' <summary>
    ''' Opens its own connection for callers that have none; Finally closes it even when the query
    ''' fails.
    ''' </summary>
    Public Function RecuperaStatiPrj(StatoBase As StatoBaseTicket) As List(Of StatoPrj)
        Using DBData As New OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                Dim Result = RecuperaStatiPrj(DBData, Nothing, StatoBase)
                DBData.Close()
                Return Result
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaStatiPrj(ByRef DBdata As OdbcConnection, StatoBase As StatoBaseTicket) As List(Of StatoPrj)
        Try
            Return RecuperaStatiPrj(DBdata, Nothing, StatoBase)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every state with the given base state, filtered by company as in the cache load. The
    ''' query bypasses the cache, so it reflects rows added since loading.
    ''' </summary>
    Public Function RecuperaStatiPrj(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, StatoBase As StatoBaseTicket) As List(Of StatoPrj)
        Try
            Dim Result As New List(Of StatoPrj)
            Dim Query As String = "SELECT * FROM an_ticket_stati WHERE STATOBASE =" & CInt(StatoBase)
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            For Each RigaDB As DataRow In Utility.GetIEnumerable(DBdata, DBdataTran, Query)
                Result.Add(New StatoPrj(RigaDB))
            Next
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returned as Object but always a ConfDefStati or Nothing. Each state column must hold a code
    ''' present in StatiTicket, otherwise the lookup throws and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaConfDefStati(RigaDB As DataRow) As Object
        Try
            Return New ConfDefStati With {
                .Ditta = RigaDB("DITTA"),
                .Annullato = RigaDB("STATO") & "" <> "",
                .Argomento = RigaDB("ARGOMENTO"),
                .Tipo = RigaDB("TIPO"),
                .Definizione = StatiTicket(RigaDB("DEFINIZIONE")),
                .Nuovo = StatiTicket(RigaDB("NUOVO")),
                .Assegnato = StatiTicket(RigaDB("ASSEGNATO")),
                .Pausa = StatiTicket(RigaDB("PAUSA")),
                .InCorso = StatiTicket(RigaDB("INCORSO")),
                .Chiuso = StatiTicket(RigaDB("CHIUSO")),
                .ChiusoEsitoPos = StatiTicket(RigaDB("CHIUSOESITOPOS")),
                .ChiusoEsitoNeg = StatiTicket(RigaDB("CHIUSOESITONEG")),
                .Riaperto = StatiTicket(RigaDB("RIAPERTO"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and closes it in Finally, mirroring RecuperaStatiPrj.
    ''' </summary>
    Public Function RecuperaStatiDefault() As List(Of ConfDefStati)
        Using DBData As New OdbcConnection
            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                Dim Result = RecuperaStatiDefault(DBData, Nothing)
                DBData.Close()
                Return Result
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Using
    End Function

    Public Function RecuperaStatiDefault(ByRef DBdata As OdbcConnection) As List(Of ConfDefStati)
        Try
            Return RecuperaStatiDefault(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the defaults fresh from the database rather than from _StatiDefTicket; state codes
    ''' still resolve through the cached StatiTicket.
    ''' </summary>
    Public Function RecuperaStatiDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As List(Of ConfDefStati)
        Try
            Dim Result As New List(Of ConfDefStati)
            Dim Query As String = "SELECT * FROM an_ticket_stati_default "
            If UsaDittaNuovo Then Query &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            For Each RigaDB As DataRow In Utility.GetIEnumerable(DBdata, DBdataTran, Query)
                ' A row that fails to map adds Nothing to the list instead of stopping the loop.
                Result.Add(RiempiStrutturaConfDefStati(RigaDB))
            Next
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
