' Stores and changes work-report data through ODBC and works out which actions a user may take on
' a report, its hour rows and its materials. Hour rows are written to dt_rapportini_ore and the
' header lives in dt_rapportini_head; deleting a report also clears dt_rapportini_all,
' dt_rapportini_mat and dt_rapportini_ore. Each overload without a connection opens one from
' Login.DBAziendaString, starts a transaction and calls the overload that takes the connection. A
' False result from that overload is turned into an exception so the wrapper rolls back; otherwise
' it commits. The permission functions chain together: the header flags from
' RecuperaAzioniRapportino are passed into the hour-row and material functions.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniRapportini

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and returns the new CHIAVE, or -1 after
    ''' logging any failure, so the caller must check for -1 and roll back itself.
    ''' </summary>
    Public Function InserisciOraRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal Data As Integer, ByVal Operatore As String, ByVal OraInizio As TimeSpan, ByVal OraFine As TimeSpan, ByVal MinutiLavorati As Integer, ByVal MinutiViaggio As Integer, ByVal DistanzaViaggio As Integer, ByVal Nota As String, ByVal Tipo As TipoRapportino, ByVal Urgenza As Boolean, ByVal Garanzia As Boolean, ByVal ChiaveTicket As Integer, ByVal OmaggioUscita As Boolean, ByVal AttivConcl As Boolean) As Integer
        Try
            ' COALESCE gives 1 on an empty table; otherwise the key is the current maximum plus
            ' one, e.g. a maximum of 41 gives 42.
            Dim MaxKey As Integer = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_rapportini_ore", DBdata, DBdataTran).ExecuteScalar

            Dim SQLQuery As String
            ' Values are appended in the same order as the column list, so adding a column means
            ' changing both places; the lock fields start as 0 and '' and STATO starts empty.
            SQLQuery = "INSERT INTO dt_rapportini_ore(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,
                    CHIAVE,CHIAVERAPPORTINO,DATA,OPERATORE,ORAINIZIO,ORAFINE,MINUTILAVORATI,
                    MINUTIVIAGGIO,MINUTITOTALE,DISTANZAVIAGGIO,CHIAVEOFFERTA,CHIAVERIGAOFFERTA,NOTA,
                    TIPO, URGENZA, GARANZIA, CHIAVETICKET, OMAGGIOUSCITA, ATTIVCONCL)
                    " &
                         "VALUES  (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            SQLQuery &= MaxKey & ","
            SQLQuery &= ChiaveRapportino & ","
            SQLQuery &= Data & ","
            SQLQuery &= "'" & Utility.ValidateSQL(Operatore) & "',"
            ' The "hh" format keeps only the hours part of the TimeSpan, so 08:30 is written as
            ' '08:30' and any whole days are dropped.
            SQLQuery &= "'" & OraInizio.ToString("hh\:mm") & "',"
            SQLQuery &= "'" & OraFine.ToString("hh\:mm") & "',"
            SQLQuery &= MinutiLavorati & ","
            SQLQuery &= MinutiViaggio & ","
            ' In VB the & operator binds more loosely than +, so the sum is worked out first: 90
            ' worked plus 30 travel minutes gives MINUTITOTALE 120.
            SQLQuery &= MinutiLavorati + MinutiViaggio & ","
            SQLQuery &= DistanzaViaggio & ","
            ' New rows always get 0 for CHIAVEOFFERTA and CHIAVERIGAOFFERTA;
            ' RecuperaAzioniOraRapportino makes a row view-only once CHIAVERIGAOFFERTA is above 0.
            SQLQuery &= "0,"
            SQLQuery &= "0,"
            ' A Nothing note becomes an empty string before it is validated.
            SQLQuery &= "'" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.Comment) & "',"
            ' The TipoRapportino enum is stored as its integer value.
            SQLQuery &= CInt(Tipo) & ","
            SQLQuery &= Utility.Convert_BooleanToInt(Urgenza) & ","
            SQLQuery &= Utility.Convert_BooleanToInt(Garanzia) & ","
            SQLQuery &= ChiaveTicket & ","
            SQLQuery &= Utility.Convert_BooleanToInt(OmaggioUscita) & ","
            SQLQuery &= Utility.Convert_BooleanToInt(AttivConcl)
            SQLQuery &= ");"
            Dim Comando As OdbcCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Any count other than one goes to the Catch, which logs it and returns -1.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If

            Return MaxKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone version that owns its own connection and transaction: it commits only when the
    ''' inner overload returns True.
    ''' </summary>
    Public Function ModificaTestataRapportino(ByVal Chiave As Integer, ByVal Data As Integer, ByVal Cliente As String, ByVal OperatoriCoinvolti As List(Of String), ByVal Note As String, ByVal Matricola As String, ByVal NoteAggiuntive As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaTestataRapportino(DBdata, DBdataTran, Chiave, Data, Cliente, OperatoriCoinvolti, Note, Matricola, NoteAggiuntive) Then Throw New Exception("Er_Edit")
            DBdataTran.Commit()

            ' Closing here is safe alongside Finally, which only closes when the State is not
            ' already Closed.
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the current header, works out the revision, and rewrites the header. Writing it clears
    ''' the archived and signed state. The new date is then copied to every hour row of the report.
    ''' All of this happens in the caller's transaction.
    ''' </summary>
    Public Function ModificaTestataRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Data As Integer, ByVal Cliente As String, ByVal OperatoriCoinvolti As List(Of String), ByVal Note As String, ByVal Matricola As String, ByVal NoteAggiuntive As String) As Boolean
        Try
            Dim OldRapportino As TestataRapportino = RecuperaTestataRapportino(DBdata, DBdataTran, Chiave, True)
            ' A header read with a key of 0 or less is treated as not found.
            If OldRapportino.Chiave <= 0 Then Throw New Exception("er_RecuperaRapportino")

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            ' The revision stays as stored unless the report is archived and a linked document
            ' with Codice above 0 exists; then it becomes that document's Versione plus one, e.g.
            ' version 3 gives REVISIONE 4.
            Dim Revisione = OldRapportino.Revisione
            If OldRapportino.Archiviato Then
                Dim DocLinkato = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, OldRapportino.Chiave, ContatoreDefault)
                If DocLinkato.Codice > 0 Then Revisione = DocLinkato.Versione + 1
            End If

            Dim SQLQuery As String
            SQLQuery = "UPDATE dt_rapportini_head SET"
            SQLQuery &= " PWDATA = CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE = '" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= " DATA = " & Data & ","
            SQLQuery &= " ARCHIVIATO = 0,"
            SQLQuery &= " FIRMATO = 0,"         'Se modifico un rapportino firmato o archiviato, posso annullarlo
            SQLQuery &= " FIRMATARIO = '',"     'Se modifico un rapportino firmato o archiviato, posso annullarlo
            SQLQuery &= " DATAFIRMA = NULL,"    'Se modifico un rapportino firmato o archiviato, posso annullarlo
            SQLQuery &= " REVISIONE = " & Revisione & ","
            SQLQuery &= " CLIENTE = '" & Utility.ValidateSQL(Cliente) & "',"
            ' Operators are joined with commas; RecuperaAzioniRapportino splits this same field on
            ' commas. A Nothing list makes Select throw, which ends in the Catch and a False
            ' result.
            SQLQuery &= " OPERATORICOINVOLTI = '" & String.Join(",", OperatoriCoinvolti.Select(AddressOf Utility.ValidateSQL)) & "',"
            SQLQuery &= " NOTA = '" & Utility.ValidateString(If(Note, ""), TelnoVan.TelnoVan.MatchType.Comment) & "',"
            SQLQuery &= " MATRICOLA = '" & Utility.ValidateSQL(Matricola) & "',"
            SQLQuery &= " NOTEAGGIUNTIVA = '" & Utility.ValidateString(If(NoteAggiuntive, ""), TelnoVan.TelnoVan.MatchType.Comment) & "'"
            ' The key filter together with CHIAVEOFFERTA = 0 means a header linked to an offer
            ' updates no rows, which makes the check below throw.
            SQLQuery &= " WHERE CHIAVE = " & Chiave
            SQLQuery &= " AND CHIAVEOFFERTA = 0" 'Non deve essere possibile modificare rapportini agganciati ad offerta!!!
            Dim Comando As OdbcCommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTestataRapportino_" & Chiave)
            End If

            'Aggiorno la data di tutte le ORE con questo rapportino in modo da NON generare righe in prima nota doppie (anche con lo stesso IDRIGA)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_rapportini_ore", Data, "DATA", New Collections.Specialized.StringCollection() From {"CHIAVERAPPORTINO = " & Chiave}) < 0 Then
                ' Only a negative result from SetFlag counts as failure, so a report with no hour
                ' rows still updates successfully.
                Throw New Exception("er_ModificaTestataRapportino_ore_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete: its own transaction is what undoes the child-table deletes if the header
    ''' delete in the inner overload fails.
    ''' </summary>
    Public Function EliminaRapportino(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaRapportino(DBdata, DBdataTran, Chiave) Then Throw New Exception("Er_EliminaRapportino_" & Chiave)
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single hour row in the caller's transaction and succeeds only if exactly one
    ''' record is removed; ChiaveOra is not changed despite being ByRef.
    ''' </summary>
    Public Function EliminaOraRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ChiaveOra As Integer) As Boolean
        Try
            Dim SQLDelete As New Collections.Specialized.StringCollection
            SQLDelete.Add("CHIAVE=" & ChiaveOra)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_ore", SQLDelete, True) <> 1 Then Throw New Exception("Er_Ore_EliminaRapportino_" & ChiaveOra)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Child tables are cleared first. For them, zero deleted rows is accepted and only a negative
    ''' result fails. The header must then delete exactly one row. If that last step fails, the
    ''' child deletes are undone only by the caller's rollback.
    ''' </summary>
    Public Function EliminaRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim SQLDelete As New Collections.Specialized.StringCollection
            SQLDelete.Add("CHIAVERAPPORTINO=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_all", SQLDelete, True) < 0 Then Throw New Exception("Er_Allegati_EliminaRapportino_" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_mat", SQLDelete, True) < 0 Then Throw New Exception("Er_Materiali_EliminaRapportino_" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_ore", SQLDelete, True) < 0 Then Throw New Exception("Er_Ore_EliminaRapportino_" & Chiave)
            ' A new filter is built because the header is matched on CHIAVE rather than
            ' CHIAVERAPPORTINO. CHIAVEOFFERTA=0 is added, as in the header update above.
            SQLDelete = New Collections.Specialized.StringCollection
            SQLDelete.Add("CHIAVE=" & Chiave)
            SQLDelete.Add("CHIAVEOFFERTA=0")
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_head", SQLDelete, True) <> 1 Then Throw New Exception("Er_EliminaRapportino_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version of marking the report as sent, with its own transaction.
    ''' </summary>
    Public Function SettaInviatoRapportino(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaInviatoRapportino(DBdata, DBdataTran, Chiave) Then Throw New Exception("Er_Edit")
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets INVIATO=1 and refreshes the audit columns; it fails when the key matches no row or more
    ''' than one.
    ''' </summary>
    Public Function SettaInviatoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim SQLQuery As String
            SQLQuery = "UPDATE dt_rapportini_head SET"
            SQLQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= " INVIATO=1"
            SQLQuery &= " WHERE CHIAVE=" & Chiave
            Dim Comando As OdbcCommand = Nothing
            ' A Nothing transaction is allowed, so callers can run this on a bare connection.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLQuery, DBdata)
            Else
                Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of SettaInviatoRapportino that sets INVIATO back to 0. It takes the same optional
    ''' transaction and has the same single-row check.
    ''' </summary>
    Public Function RimuoviInviatoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim SQLQuery As String
            SQLQuery = "UPDATE dt_rapportini_head SET"
            SQLQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= " INVIATO=0"
            SQLQuery &= " WHERE CHIAVE=" & Chiave
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLQuery, DBdata)
            Else
                Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version of the offer-creation toggle, with its own transaction.
    ''' </summary>
    Public Function SettaOffertaNonCreabile(ByVal Chiave As Integer, ByVal Creabile As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaOffertaNonCreabile(DBdata, DBdataTran, Chiave, Creabile) Then Throw New Exception("Er_SetOffertaNonCreabile")
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creabile True clears STATO and False sets it to 'N'. RecuperaAzioniRapportino reads 'N' to
    ''' decide which offer-creation actions to offer.
    ''' </summary>
    Public Function SettaOffertaNonCreabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Creabile As Boolean) As Boolean
        Try
            Dim SQLQuery As String
            SQLQuery = "UPDATE dt_rapportini_head SET"
            SQLQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            If Creabile Then
                SQLQuery &= " STATO=''"
            Else
                SQLQuery &= " STATO='N'"
            End If
            SQLQuery &= " WHERE CHIAVE=" & Chiave
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLQuery, DBdata)
            Else
                Comando = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Flags build up in two tiers. "Creatore" covers privileged users, the creating user, the
    ''' creator's own employee, or a creator inside the user's subordinate tree. Viewing is granted
    ''' to creators, to listed operators, and to anyone with a subordinate among the operators. Any
    ''' exception returns Nessuna.
    ''' </summary>
    Public Function RecuperaAzioniRapportino(ByVal DBSys As OdbcConnection, ByVal DBData As OdbcConnection, ByVal FunzioniHR As FunzioniHR, ByVal FunzioniPegasoWeb As FunzioniPegasoWeb, ByVal Rapportino As TestataRapportino, ByVal Utente As String, ByVal DipendenteUtente As String, ByVal ListaSottopostiDipendente As List(Of String), ByVal UtPrivilegi As Boolean, ByVal MOSTRA_PRJ As Boolean) As AzioniRapportino
        Try
            Dim Permessi As AzioniRapportino = AzioniRapportino.Nessuna

            Dim Creatore As Boolean = UtPrivilegi OrElse Utente = Rapportino.UtenteCreazione
            ' Employee-based checks run only when the user has an employee code; otherwise only
            ' UtPrivilegi and the user-name match count.
            If Not Creatore AndAlso DipendenteUtente.IsNotEmpty Then
                Dim DipendenteCreatore = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Rapportino.Ditta, Rapportino.UtenteCreazione)
                If DipendenteCreatore = DipendenteUtente Then
                    Creatore = True
                Else
                    ' The subordinate tree is fetched lazily only when the caller passed Nothing;
                    ' because the parameter is ByVal, the fetched list is not handed back to the
                    ' caller.
                    If ListaSottopostiDipendente Is Nothing Then
                        Dim SottopostiHR As ArrayList = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, If(DipendenteUtente, "").Trim)
                        ' A Nothing tree counts as an error, so the Catch returns Nessuna rather
                        ' than a partial set of flags.
                        If SottopostiHR Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & If(DipendenteUtente, "").Trim)
                        ListaSottopostiDipendente = SottopostiHR.Cast(Of String).ToList
                    End If
                    Creatore = ListaSottopostiDipendente.Contains(DipendenteCreatore)
                End If
            End If

            Dim Visualizza As Boolean = Creatore
            If Not Visualizza AndAlso DipendenteUtente.IsNotEmpty Then
                ' Empty entries are dropped, so "A,,B" gives A and B; matching is exact, so " B"
                ' with a space would not match "B".
                Dim ListaOperatoriCoinvolti = Rapportino.OperatoriCoinvolti.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                If ListaOperatoriCoinvolti.Contains(DipendenteUtente) Then
                    Visualizza = True
                Else
                    If ListaSottopostiDipendente Is Nothing Then
                        Dim SottopostiHR As ArrayList = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, If(DipendenteUtente, "").Trim)
                        If SottopostiHR Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & If(DipendenteUtente, "").Trim)
                        ListaSottopostiDipendente = SottopostiHR.Cast(Of String)
                    End If
                    ' Any overlap between the user's subordinates and the listed operators is
                    ' enough to view the report.
                    Visualizza = ListaSottopostiDipendente.Intersect(ListaOperatoriCoinvolti).Any
                End If
            End If

            If Not Visualizza Then Return Permessi

            ' Anyone who can view may also produce the PDF; adding hours, attachments and
            ' materials is allowed only while ChiaveOfferta is 0 or less.
            Permessi = Permessi Or AzioniRapportino.Visualizza Or AzioniRapportino.GeneraPDF
            If Rapportino.ChiaveOfferta <= 0 Then
                Permessi = Permessi Or AzioniRapportino.AggiungiOre Or AzioniRapportino.AggiungiAllegati Or AzioniRapportino.AggiungiMateriali
            End If

            ' Viewers who are not creators stop here, so editing, deleting, offer toggles and mail
            ' stay off for them.
            If Not Creatore Then Return Permessi

            ' Editing and deleting need an unlinked report. With MOSTRA_PRJ off, STATO 'N' gives
            ' only AbilitaCreazioneOfferta; any other STATO gives DisabilitaCreazioneOfferta and
            ' CreazioneOfferta.
            If Rapportino.ChiaveOfferta <= 0 Then
                Permessi = Permessi Or AzioniRapportino.ModificaTestata Or AzioniRapportino.Elimina
                If Not MOSTRA_PRJ Then
                    If Rapportino.Stato = "N" Then
                        Permessi = Permessi Or AzioniRapportino.AbilitaCreazioneOfferta
                    Else
                        Permessi = Permessi Or AzioniRapportino.DisabilitaCreazioneOfferta Or AzioniRapportino.CreazioneOfferta
                    End If
                End If
            End If
            ' Mail sending goes to every creator when MOSTRA_PRJ is off, whether or not the report
            ' is linked to an offer.
            If Not MOSTRA_PRJ Then Permessi = Permessi Or AzioniRapportino.InviaMail

            Return Permessi
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return AzioniRapportino.Nessuna
        End Try
    End Function

    ''' <summary>
    ''' The header flags decide first and the per-row ownership checks come after. AzioniPadre is
    ''' expected to come from RecuperaAzioniRapportino for the same report.
    ''' </summary>
    Public Function RecuperaAzioniOraRapportino(ByVal DBSys As OdbcConnection, ByVal DBData As OdbcConnection, ByVal FunzioniHR As FunzioniHR, ByVal FunzioniPegasoWeb As FunzioniPegasoWeb, ByVal Rapportino As TestataRapportino, ByVal OraRapportino As OraRapportino, ByVal Utente As String, ByVal DipendenteUtente As String, ByVal ListaSottopostiDipendente As List(Of String), ByVal AzioniPadre As AzioniRapportino, ByVal UtPrivilegi As Boolean) As AzioniOraRapportino
        Try
            ' Order matters: no header view gives nothing. Header edit rights give full row rights
            ' before the offer-link test, so ChiaveRigaOfferta is not checked for them.
            If Not AzioniPadre.HasFlag(AzioniRapportino.Visualizza) Then Return AzioniOraRapportino.Nessuna
            If AzioniPadre.HasFlag(AzioniRapportino.ModificaTestata) Then Return AzioniOraRapportino.Visualizza Or AzioniOraRapportino.Modifica Or AzioniOraRapportino.Eliminare
            If Rapportino.ChiaveOfferta > 0 OrElse OraRapportino.ChiaveRigaOfferta > 0 Then Return AzioniOraRapportino.Visualizza 'solo visualizzazione

            Dim Permessi As AzioniOraRapportino = AzioniOraRapportino.Visualizza

            ' Besides the header rules, the operator recorded on the row counts as its creator.
            Dim Creatore As Boolean = UtPrivilegi OrElse Utente = Rapportino.UtenteCreazione
            If Not Creatore AndAlso DipendenteUtente.IsNotEmpty Then
                Creatore = OraRapportino.Operatore = DipendenteUtente
            End If
            If Not Creatore AndAlso DipendenteUtente.IsNotEmpty Then
                Dim DipendenteCreatore = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Rapportino.Ditta, Rapportino.UtenteCreazione)
                If DipendenteCreatore = DipendenteUtente Then
                    Creatore = True
                Else
                    If ListaSottopostiDipendente Is Nothing Then
                        Dim SottopostiHR As ArrayList = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBData, If(DipendenteUtente, "").Trim)
                        If SottopostiHR Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & If(DipendenteUtente, "").Trim)
                        ListaSottopostiDipendente = SottopostiHR.Cast(Of String).ToList
                    End If
                    Creatore = ListaSottopostiDipendente.Contains(DipendenteCreatore)
                End If
            End If

            ' Rows on unlinked reports start as view-only; only a creator adds edit and delete.
            If Creatore Then Permessi = Permessi Or AzioniOraRapportino.Modifica Or AzioniOraRapportino.Eliminare

            Return Permessi
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return AzioniOraRapportino.Nessuna
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two functions above, this one has no Try, so lookup errors reach the caller. It
    ''' compares against Login.Utente and Login.Azienda rather than the Utente parameter or
    ''' Rapportino.Ditta.
    ''' </summary>
    Public Function RecuperaAzioniMateriale(ByVal DBSys As OdbcConnection, ByVal DBData As OdbcConnection, ByVal FunzioniHR As FunzioniHR, ByVal FunzioniPegasoWeb As FunzioniPegasoWeb, ByVal Rapportino As TestataRapportino, ByVal Materiale As MaterialeRapportino, ByVal Utente As String, ByVal DipendenteUtente As String, ByVal ListaSottopostiDipendente As List(Of String), ByVal PermessiRapportino As AzioniRapportino, ByVal UtPrivilegi As Boolean) As AzioniMateriale
        Dim Permessi As AzioniMateriale = AzioniMateriale.Nessuna

        If PermessiRapportino.HasFlag(AzioniRapportino.ModificaTestata) Then
            Permessi = AzioniMateriale.Modifica Or AzioniMateriale.Visualizza
        Else
            If Materiale.UtenteCreazione = Login.Utente Then
                Permessi = AzioniMateriale.Modifica Or AzioniMateriale.Visualizza
            Else
                Dim DipendenteCreaMat = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Login.Azienda, Materiale.UtenteCreazione)
                If DipendenteCreaMat.IsNotEmpty Then
                    Dim ResponsabiliVoce = FunzioniHR.RecuperaListaResponsabiliDipendente(DBData, DipendenteCreaMat)
                    ' Only the first comma-separated entry of Login.DipendenteHR is matched, e.g.
                    ' "E12,E40" gives "E12"; the & "" turns Nothing into an empty string.
                    If ResponsabiliVoce.Contains((Login.DipendenteHR & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault & "") Then
                        Permessi = AzioniMateriale.Modifica Or AzioniMateriale.Visualizza
                    End If
                End If
            End If
            ' Header view rights add view on the material even when none of the edit checks
            ' matched.
            If PermessiRapportino.HasFlag(AzioniRapportino.Visualizza) Then Permessi = Permessi Or AzioniMateriale.Visualizza
        End If

        Return Permessi
    End Function

End Class
