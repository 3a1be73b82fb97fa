' Reads and writes ticket settings rows in dt_ticket_imp over ODBC. Each query builds its SQL text
' with "?" placeholders alongside a list of string values in the same order, then hands both to
' ApriRecordImpostazioni. That method loads the rows into a DataTable and returns a row
' enumerator, and RiempiStrutturaImpostazioneTicket turns each row into an ImpostazioneTicket.
' Most public operations come as three overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection without a transaction, and one takes a
' connection plus an optional transaction and does the work. Errors are logged with
' Utility.LogRecord and returned as Nothing, -1 or False rather than rethrown, and the
' insert/modify wrappers commit on success or roll back on failure.
Option Strict Off

Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Math
Imports System.IO
Imports System.Collections.Generic
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns every setting of the given function that applies to the logged-in user. A row
    ''' qualifies when its UTENTE and GRUPPO each equal the login's value or are empty, its company
    ''' matches (when the company filter is on) and its STATO is empty. A query error gives Nothing,
    ''' while no matching rows gives an empty list.
    ''' </summary>
    Public Function RecuperaListaImpostazioniTicketDaFunzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As FunzioneImpostazione, Optional ByVal SoloAttive As Boolean = False) As List(Of ImpostazioneTicket)
        Try

            ' Funzione is written into the text directly, so it takes no slot in Parametri; every
            ' later "?" must still line up with Parametri in order.
            Dim StrSql As String = "SELECT * FROM dt_ticket_imp WHERE FUNZIONE='" & Funzione & "'"
            Dim Parametri As New List(Of String)
            If SoloAttive Then StrSql &= " AND ATTIVO = 1"
            ' ODBC parameters are positional, so each "?" takes the next Parametri entry whatever
            ' name it was added under; here the user comes before the group.
            StrSql &= " AND (UTENTE=? OR UTENTE = '')"
            Parametri.Add(Login.Utente)
            StrSql &= " AND (GRUPPO=? OR GRUPPO = '')"
            Parametri.Add(Login.Gruppo)
            ' When UsaDittaNuovo is off, no company filter is applied and rows of any company
            ' qualify.
            If UsaDittaNuovo Then
                StrSql &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Parametri.Add(Login.Azienda)
            End If
            StrSql &= " AND (STATO='' OR STATO IS NULL)"
            ' Empty strings sort lowest, so DESC puts user-specific rows before generic ones and,
            ' within each, group rows before rows with no group. NULL UTENTE or GRUPPO rows are
            ' already excluded by the equality tests above.
            StrSql &= " ORDER BY UTENTE DESC, GRUPPO DESC"  '--> SULLE IMPOSTAZIONI LA PRECEDENZA DELLE IMPOSTAZIONI DELLE IMPOSTAZIONI LEGATE ALLE UTENZE
            Dim Rec As IEnumerator
            Rec = ApriRecordImpostazioni(DBdata, DBdataTran, StrSql, Parametri)

            Dim Impostazioni As New List(Of ImpostazioneTicket)

            While Rec.MoveNext()
                Impostazioni.Add(RiempiStrutturaImpostazioneTicket(Rec))
            End While
            Return Impostazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a SELECT and returns an enumerator over the loaded rows, whose Current is a DataRow
    ''' that callers index by column name. The rows are fully in memory, so the connection can be
    ''' closed or reused while callers are still reading them.
    ''' </summary>
    Private Function ApriRecordImpostazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal StrSql As String, ByVal Parametri As List(Of String)) As IEnumerator
        Dim Command As OdbcCommand
        ' When a transaction is given, the command is bound to it so the query runs inside the
        ' caller's transaction and sees its uncommitted changes.
        If DBdataTran Is Nothing Then
            Command = New OdbcCommand(StrSql, DBdata)
        Else
            Command = New OdbcCommand(StrSql, DBdata, DBdataTran)
        End If
        For Each Valore As String In Parametri
            ' A Nothing value is sent as "" so that every placeholder still receives a value in
            ' its position.
            Command.Parameters.AddWithValue("?", If(Valore, ""))
        Next
        Dim Tabella As New DataTable()
        Using Adapter As New OdbcDataAdapter(Command)
            Adapter.Fill(Tabella)
        End Using
        Return Tabella.Rows.GetEnumerator()
    End Function



    ''' <summary>
    ''' Funzione super light x tecnici
    ''' </summary>
    Public Function RecuperaImpostazioneAssegnatarioTicketDaFunzione(ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional ByVal UtenteImpostazione As String = "", Optional ByVal GruppoImpostazione As String = "") As ImpostazioneTicket
        ' Opens a dedicated connection and runs the lookup with no transaction. The Finally block
        ' closes the connection on the error path as well.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Impostazione As ImpostazioneTicket = RecuperaImpostazioneAssegnatarioTicketDaFunzione(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione)

            DBdata.Close()
            Return Impostazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione super light x tecnici
    ''' </summary>
    Public Function RecuperaImpostazioneAssegnatarioTicketDaFunzione(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional ByVal UtenteImpostazione As String = "", Optional ByVal GruppoImpostazione As String = "") As ImpostazioneTicket
        ' Uses the caller's open connection, passes no transaction and leaves the connection open.
        Try
            Dim Impostazione As ImpostazioneTicket = RecuperaImpostazioneAssegnatarioTicketDaFunzione(DBdata, Nothing, Funzione, Argomento, Tipo, TipoAttivita, UtenteImpostazione, GruppoImpostazione)
            Return Impostazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione super light x tecnici
    ''' </summary>
    Public Function RecuperaImpostazioneAssegnatarioTicketDaFunzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String, ByVal TipoAttivita As String, Optional ByVal UtenteImpostazione As String = "", Optional ByVal GruppoImpostazione As String = "") As ImpostazioneTicket
        ' Finds the one setting of the function that has an assignee and best matches the ticket's
        ' type and argument. Blank
        ' Tipo/Argomento/TipoAttivita/UtenteImpostazione/GruppoImpostazione inputs add no filter
        ' for that column. Returns Nothing on error and an empty ImpostazioneTicket when no row
        ' matches.
        Try
            Dim StrSql As String = "SELECT * FROM dt_ticket_imp WHERE FUNZIONE='" & Funzione & "'"

            Dim Parametri As New List(Of String)
            ' With both values, three kinds of rows qualify: the exact pair, argument-only rows
            ' with empty TIPO, and type-only rows with empty ARGOMENTO. When both are blank, no
            ' TIPO/ARGOMENTO condition is added, so any row passing the other filters can match.
            If If(Tipo, "").Trim() <> "" AndAlso If(Argomento, "").Trim() <> "" Then
                StrSql &= " AND ((TIPO=? AND ARGOMENTO =?)"
                Parametri.AddRange({Tipo, Argomento})
                StrSql &= " OR (TIPO='' AND ARGOMENTO =?)"
                Parametri.Add(Argomento)
                StrSql &= " OR (TIPO=? AND ARGOMENTO =''))"
                Parametri.Add(Tipo)
            ElseIf If(Tipo, "").Trim() = "" AndAlso If(Argomento, "").Trim() <> "" Then
                StrSql &= " AND TIPO='' AND ARGOMENTO =?" '--> SOLO IMPOSTAZIONI DELL'ARGOMENTO SPECIFICATO
                Parametri.Add(Argomento)
            ElseIf If(Tipo, "").Trim() <> "" AndAlso If(Argomento, "").Trim() = "" Then
                StrSql &= " AND TIPO=? AND ARGOMENTO =''" '--> SOLO IMPOSTAZIONI DEL TIPO SPECIFICATO
                Parametri.Add(Tipo)
            End If
            ' A blank TipoAttivita means no restriction on CODTIPOATT, not that the column must be
            ' empty; the same holds for the user and group filters below.
            If TipoAttivita Is Nothing OrElse TipoAttivita.Trim() = "" Then
            Else
                StrSql &= " AND CODTIPOATT=?"
                Parametri.Add(TipoAttivita)
            End If
            If UtenteImpostazione Is Nothing OrElse UtenteImpostazione.Trim() = "" Then
            Else
                StrSql &= " AND UTENTE=?"
                Parametri.Add(UtenteImpostazione)
            End If
            If GruppoImpostazione Is Nothing OrElse GruppoImpostazione.Trim() = "" Then
            Else
                StrSql &= " AND GRUPPO=?"
                Parametri.Add(GruppoImpostazione)
            End If
            ' Only settings that name an assigned user are considered.
            StrSql &= " AND UTENTEASSEGNATO <> '' "
            If UsaDittaNuovo Then
                StrSql &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
                Parametri.Add(Login.Azienda)
            End If
            StrSql &= " AND (STATO='' OR STATO IS NULL)"
            ' Example with Tipo "T1" and Argomento "A1": candidates (T1,A1), (T1,'') and ('',A1)
            ' sort in that order. TIPO DESC puts both T1 rows first, and ARGOMENTO DESC puts A1
            ' ahead of ''. So the exact pair wins, then type-only, then argument-only.
            StrSql &= " ORDER BY TIPO DESC, ARGOMENTO DESC " '--> PRIORITA' CONFIGURAZIONI CON DETTAGLI

            Dim Rec As IEnumerator
            Rec = ApriRecordImpostazioni(DBdata, DBdataTran, StrSql, Parametri)

            ' The default is a new empty object rather than Nothing, so callers can tell "no
            ' matching setting" from a failed query.
            Dim Impostazione As New ImpostazioneTicket

            ' Only the first, highest-priority row is kept, and the loop exits immediately after
            ' it.
            While Rec.MoveNext()
                Impostazione = RiempiStrutturaImpostazioneTicket(Rec)
                Exit While
            End While

            Return Impostazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the user lookup and always closes it, including on error.
    ''' </summary>
    Public Function RecuperaUtentiDaImpostazioneArgomentoTipo(ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String) As List(Of String)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Utenti As List(Of String) = RecuperaUtentiDaImpostazioneArgomentoTipo(DBdata, Nothing, Funzione, Argomento, Tipo)

            DBdata.Close()
            Return Utenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaUtentiDaImpostazioneArgomentoTipo(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, ByVal Argomento As String, ByVal Tipo As String) As List(Of String)
        Try
            Dim Utenti As List(Of String) = RecuperaUtentiDaImpostazioneArgomentoTipo(DBdata, Nothing, Funzione, Argomento, Tipo)

            Return Utenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Collects the distinct users named by settings that match the type/argument, including every
    ''' member of any group those settings name. With no Funzione, every function is searched and
    ''' the WHERE is followed directly by the type/argument condition. Unlike the assignee lookup,
    ''' Tipo and Argomento always go into the three-way match, and no company or STATO filter is
    ''' applied.
    ''' </summary>
    Public Function RecuperaUtentiDaImpostazioneArgomentoTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As Nullable(Of FunzioneImpostazione), ByVal Argomento As String, ByVal Tipo As String) As List(Of String)
        Try
            Dim StrSql As String = "SELECT * FROM dt_ticket_imp WHERE"

            If Funzione.HasValue Then
                ' The clause ends with AND so that it joins to the type/argument condition that
                ' follows.
                StrSql &= " FUNZIONE='" & If(Funzione.HasValue, Funzione.GetValueOrDefault(), Nothing) & "' AND"
            End If
            Dim Parametri As New List(Of String)
            StrSql &= " ((TIPO=? AND ARGOMENTO =?)"
            Parametri.AddRange({Tipo, Argomento})
            StrSql &= " OR (TIPO='' AND ARGOMENTO =?)"
            Parametri.Add(Argomento)
            StrSql &= " OR (TIPO=? AND ARGOMENTO =''))"
            Parametri.Add(Tipo)

            ' The HashSets drop duplicates. The returned list follows the set's enumeration order,
            ' not the row order.
            Dim utenti As New HashSet(Of String)
            Dim gruppi As New HashSet(Of String)
            Dim Rec As IEnumerator
            Rec = ApriRecordImpostazioni(DBdata, DBdataTran, StrSql, Parametri)

            Dim Impostazione As New ImpostazioneTicket

            While Rec.MoveNext()
                ' Blank UTENTE or GRUPPO values are skipped, so generic rows contribute nobody by
                ' themselves.
                If Rec.Current("UTENTE").ToString().Trim() <> "" Then utenti.Add(Rec.Current("UTENTE"))
                If Rec.Current("GRUPPO").ToString().Trim() <> "" Then gruppi.Add(Rec.Current("GRUPPO"))
            End While

            Dim f As New FunzioniPegasoWeb(Login)
            ' Each group is expanded into its members through
            ' FunzioniPegasoWeb.RecuperaUtentiGruppo, and members already collected are not added
            ' again.
            For Each gruppo As String In gruppi
                Dim ListaUtentiGruppo As ArrayList = f.RecuperaUtentiGruppo(gruppo, "")
                For Each singoloutente As String In ListaUtentiGruppo
                    If Not utenti.Contains(singoloutente) Then utenti.Add(singoloutente)
                Next
            Next

            Return utenti.ToList()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Funzioni x le impostazioni comuni a gruppi di utenti"
    ''' <summary>
    ''' Opens its own connection to compute the settings shared by a comma-separated list of users,
    ''' and closes it on every path.
    ''' </summary>
    Public Function RecuperaImpostazioniComuniUtenti(ByVal Funzione As FunzioneImpostazione, ByVal Utenti As String) As List(Of ImpostazioneTicket)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ListaImpostazioni As List(Of ImpostazioneTicket) = RecuperaImpostazioniComuniUtenti(DBdata, Nothing, Funzione, Utenti)

            DBdata.Close()
            Return ListaImpostazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaImpostazioniComuniUtenti(ByRef DBdata As OdbcConnection, ByVal Funzione As FunzioneImpostazione, ByVal Utenti As String) As List(Of ImpostazioneTicket)
        Try
            Dim ListaImpostazioni As List(Of ImpostazioneTicket) = RecuperaImpostazioniComuniUtenti(DBdata, Nothing, Funzione, Utenti)

            Return ListaImpostazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Computes the settings that every listed user has in common. For each user with access to the
    ''' current company, it loads their active, non-global settings: rows for that user, for any of
    ''' their groups, or generic rows. The first loaded list is kept whole, and each later user's
    ''' list is kept only where its (UtenteImpostazione, GruppoImpostazione) pair already appears in
    ''' the running list.
    ''' </summary>
    Public Function RecuperaImpostazioniComuniUtenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As FunzioneImpostazione, ByVal Utenti As String) As List(Of ImpostazioneTicket)
        Try
            Dim f As New FunzioniPegasoWeb(Login)
            Dim PrimaIterazione As Boolean = True
            Dim ListaImpostazioni As New List(Of ImpostazioneTicket)

            ' Entries are used as they are, without trimming. Empty entries are skipped, and
            ' skipped users do not affect the intersection; if every user is skipped, the result
            ' is an empty list.
            Dim Array As String() = Utenti.Split(",")
            For Each Utente As String In Array
                If Utente.IsEmpty() Then Continue For
                ' Accessi maps a company code to that user's comma-separated group list. Users
                ' with no access to Login.Azienda, or no groups there, are skipped.
                Dim Accessi = f.RecuperaAccessiUtente(Utente)
                If Not Accessi.ContainsKey(Login.Azienda) Then Continue For
                Dim Gruppi As String = Accessi(Login.Azienda)
                If Gruppi.IsEmpty() Then Continue For
                Dim StrSql As String = "SELECT * FROM dt_ticket_imp WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                StrSql &= " AND FUNZIONE=" & Funzione
                ' Settings whose type or argument is flagged global in the lookup tables are left
                ' out of the comparison.
                StrSql &= " AND TIPO NOT IN (SELECT CODICE FROM an_ticket_tipologia WHERE ISTIPOGLOBALE > 0)" 'Escludo i tipi globali
                StrSql &= " AND ARGOMENTO NOT IN (SELECT CODICE FROM an_ticket_argo WHERE ISARGOGLOBALE > 0)" 'Escludo gli argomenti globali
                StrSql &= " AND ATTIVO = 1"
                Dim Parametri As New List(Of String)
                ' Parameter order is the user first, then one value per group, matching the
                ' placeholders in the clause.
                StrSql &= " AND (UTENTE=?"
                Parametri.Add(Utente)
                Dim ElencoGruppi As String() = Gruppi.Split(","c)
                Dim Segnaposti As New List(Of String)
                ' One placeholder per group builds the IN list. For example, groups "G1,G2"
                ' produce "GRUPPO IN (?,?)" with G1 and G2 appended after the user.
                For Each Gruppo As String In ElencoGruppi
                    Segnaposti.Add("?")
                    Parametri.Add(Gruppo)
                Next
                StrSql &= "     OR GRUPPO IN (" & String.Join(",", Segnaposti) & ")"
                ' Generic rows, with neither user nor group, apply to everyone, so they count for
                ' each user.
                StrSql &= "     OR (UTENTE = '' AND GRUPPO = ''))"
                Dim Rec As IEnumerator
                Rec = ApriRecordImpostazioni(DBdata, DBdataTran, StrSql, Parametri)

                Dim Impostazioni As New List(Of ImpostazioneTicket)
                While Rec.MoveNext()
                    Impostazioni.Add(RiempiStrutturaImpostazioneTicket(Rec))
                End While

                ' The first user that gets this far sets the baseline even if it yields no rows.
                ' In that case every later intersection is empty.
                If PrimaIterazione Then
                    'Le prime impostazioni sono intoccabili
                    ListaImpostazioni.AddRange(Impostazioni)
                    PrimaIterazione = False
                Else
                    'Le successive le compatto vedendo se esiste almeno un gruppo di utenti uguale
                    Dim ListaModificata As New List(Of ImpostazioneTicket)
                    ' The rows kept come from the current user's query, not from the earlier list.
                    ' Example: if A has owners (A,''), ('',G1), ('','') and B has ('',G1),
                    ' ('',''), (B,''), the result keeps B's ('',G1) and ('','') rows.
                    For Each Impostazione As ImpostazioneTicket In Impostazioni
                        If ListaImpostazioni.Where(Function(f2) f2.UtenteImpostazione = Impostazione.UtenteImpostazione AndAlso f2.GruppoImpostazione = Impostazione.GruppoImpostazione).Count() > 0 Then
                            ListaModificata.Add(Impostazione)
                        End If
                    Next
                    ListaImpostazioni = ListaModificata
                    ' Once nothing is shared, no later user can add anything back, so the method
                    ' stops early with the empty list.
                    If ListaImpostazioni.Count = 0 Then
                        Return ListaImpostazioni
                    End If
                End If
            Next

            Return ListaImpostazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Modifica Impostazione"
    ''' <summary>
    ''' Inserts a setting inside its own transaction and returns the new key. Any result of zero or
    ''' less is turned into an exception, which rolls the transaction back and makes the method
    ''' return -1.
    ''' </summary>
    Public Function InserisciImpostazioneTicket(ByVal Funzione As String, ByVal Attivo As Boolean, ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String, ByVal CodTipoAtt As String, ByVal TabellaTipiAtt As String,
                                                ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String,
                                                ByVal Oggetto As String, ByVal Descrizione As String, ByVal UtentiCoinvolti As String,
                                                ByVal UtenteImpostazione As String, ByVal GruppoImpostazione As String,
                                                ByVal CreaComeSottoTask As Boolean, ByVal ArgomentoSottoTask As String, ByVal TipoSottoTask As String,
                                                ByVal UsaDataSottoTask As Boolean, ByVal UsaEntitaSottoTask As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            Dim NewId As Integer = InserisciImpostazioneTicket(DBdata, DBdataTran, Funzione, Attivo, Priorita, Argomento, Tipo, CodTipoAtt, TabellaTipiAtt,
                                                       UtenteAssegnato, GruppoAssegnato,
                                                       Oggetto, Descrizione, UtentiCoinvolti,
                                                       UtenteImpostazione, GruppoImpostazione,
                                                       CreaComeSottoTask, ArgomentoSottoTask, TipoSottoTask,
                                                       UsaDataSottoTask, UsaEntitaSottoTask)
            If NewId <= 0 Then Throw New Exception("er_InserisciImpostazioneTicket")

            DBdataTran.Commit()
            DBdata.Close()
            Return NewId
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one dt_ticket_imp row and returns its key, or -1 on any error. The statement mixes
    ''' inline literals (booleans, Priorita, Oggetto, Descrizione and the fixed in-use and timestamp
    ''' values) with "?" parameters. A new column must be added at the same position in both the
    ''' column list and the VALUES list, which currently hold 27 entries each.
    ''' </summary>
    Public Function InserisciImpostazioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Funzione As String, ByVal Attivo As Boolean, ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String, ByVal CodTipoAtt As String, ByVal TabellaTipiAtt As String,
                                                       ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String,
                                                       ByVal Oggetto As String, ByVal Descrizione As String, ByVal UtentiCoinvolti As String,
                                                       ByVal UtenteImpostazione As String, ByVal GruppoImpostazione As String,
                                                       ByVal CreaComeSottoTask As Boolean, ByVal ArgomentoSottoTask As String, ByVal TipoSottoTask As String,
                                                       ByVal UsaDataSottoTask As Boolean, ByVal UsaEntitaSottoTask As Boolean) As Integer
        Try
            Dim StrSql As String = "INSERT INTO dt_ticket_imp (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,FUNZIONE,ATTIVO,PRIORITA,ARGOMENTO,TIPO,CODTIPOATT,TABELLATIPIATT,UTENTEASSEGNATO,GRUPPOASSEGNATO,OGGETTO,DESCRIZIONE,UTENTICOINVOLTI,UTENTE,GRUPPO,CREACOMESOTTOTASK,ARGOMENTOSOTTOTASK,TIPOSOTTOTASK,USADATASOTTOTASK,USAENTITASOTTOTASK)"
            Dim Parametri As New List(Of String)
            ' INUSE, PRGINUSE and USERINUSE start cleared, PWDATA takes the database time, and the
            ' first two parameters fill PWUTENTE and PWPROGRAMMA.
            StrSql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            Parametri.Add(Login.Utente)
            Parametri.Add(Login.ApplicazioneDelTab)

            ' DITTA is the login company only when UsaDittaNuovo is on, otherwise ''. The STATO
            ' written next is always ''.
            If UsaDittaNuovo Then
                StrSql &= "?,"
                Parametri.Add(Login.Azienda)
            Else
                StrSql &= "'',"
            End If
            StrSql &= "'',"
            StrSql &= "?,"
            Parametri.Add(Funzione)


            ' Booleans become integers through Utility.Convert_BooleanToInt and are written
            ' inline, so they take no Parametri slot.
            StrSql &= Utility.Convert_BooleanToInt(Attivo) & ","
            StrSql &= "'" & CStr(Priorita) & "',"
            StrSql &= "?,?,?,?,?,?,"
            Parametri.AddRange({Argomento, Tipo, CodTipoAtt, TabellaTipiAtt, UtenteAssegnato, GruppoAssegnato})
            ' Oggetto and Descrizione are inlined after Utility.ValidateString, with Nothing
            ' treated as "".
            StrSql &= "'" & Utility.ValidateString(If(Oggetto, ""), TelnoVan.TelnoVan.MatchType.Text) & "',"
            StrSql &= "'" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.Text) & "',"
            ' These three parameters fill UTENTICOINVOLTI, UTENTE and GRUPPO, which are the user
            ' and group the setting applies to.
            StrSql &= "?,?,?,"
            Parametri.AddRange({UtentiCoinvolti, UtenteImpostazione, GruppoImpostazione})
            StrSql &= Utility.Convert_BooleanToInt(CreaComeSottoTask) & ","
            StrSql &= "?,?,"
            Parametri.AddRange({ArgomentoSottoTask, TipoSottoTask})
            StrSql &= Utility.Convert_BooleanToInt(UsaDataSottoTask) & ","
            StrSql &= Utility.Convert_BooleanToInt(UsaEntitaSottoTask)
            StrSql &= ")"

            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(StrSql, DBdata)
            Else
                Command = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                Command.Parameters.AddWithValue("?", If(Valore, ""))
            Next

            ' The insert must affect exactly one row; any other count raises an exception and the
            ' method returns -1.
            If Command.ExecuteNonQuery <> 1 Then Throw New Exception

            ' The new key is read back as the highest CHIAVE, limited to the current company when
            ' UsaDittaNuovo is on. This query runs on the same connection and transaction, so it
            ' sees the row just inserted.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_ticket_imp"
            If UsaDittaNuovo Then
                StrSql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If
            Command = New OdbcCommand(StrSql, DBdata, DBdataTran)
            If UsaDittaNuovo Then Command.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            Dim NewId As Integer = CInt(Command.ExecuteScalar)

            Return NewId
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Updates the setting identified by Chiave inside its own transaction through the overload
    ''' that takes a connection and transaction. A False result from that overload becomes an
    ''' exception carrying the key, which triggers the rollback and makes this method return False.
    ''' </summary>
    Public Function ModificaImpostazioneTicket(ByVal Chiave As String, ByVal Funzione As String, ByVal Attivo As Boolean, ByVal Priorita As Priorita, ByVal Argomento As String, ByVal Tipo As String, ByVal CodTipoAtt As String, ByVal TabellaTipiAtt As String,
                                                ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String,
                                                ByVal Oggetto As String, ByVal Descrizione As String, ByVal UtentiCoinvolti As String,
                                                ByVal UtenteImpostazione As String, ByVal GruppoImpostazione As String,
                                                ByVal CreaComeSottoTask As Boolean, ByVal ArgomentoSottoTask As String, ByVal TipoSottoTask As String,
                                                ByVal UsaDataSottoTask As Boolean, ByVal UsaEntitaSottoTask As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            If Not ModificaImpostazioneTicket(DBdata, DBdataTran, Chiave, Funzione, Attivo, Priorita, Argomento, Tipo, CodTipoAtt, TabellaTipiAtt,
                                        UtenteAssegnato, GruppoAssegnato,
                                        Oggetto, Descrizione, UtentiCoinvolti,
                                UtenteImpostazione, GruppoImpostazione,
                                CreaComeSottoTask, ArgomentoSottoTask, TipoSottoTask,
                                UsaDataSottoTask, UsaEntitaSottoTask) Then Throw New Exception("er_ModificaImpostazioneTicket_" & Chiave)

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
#End Region

End Class
