' Reads and writes ticket settings and looks up icon style codes and hex colour codes over ODBC,
' as one part of FunzioniTicket. Most lookups come in three overloads. One opens its own
' connection from Login.DBAziendaString, one takes an open connection, and one takes a connection
' plus an optional transaction and runs the query; the outer two only delegate inward. The methods
' that own their connection open a transaction, call the transactional overload, and commit only
' when it reports success, rolling back otherwise. When UsaDittaNuovo is set, each query, update
' or delete adds a DITTA condition tied to Login.Azienda. Failures are logged through
' Utility.LogRecord and come back as False, Nothing or -1 instead of being thrown.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Imports TelnoVan


Partial Public Class FunzioniTicket

#Region "Impostazioni Ticket"
    ''' <summary>
    ''' Updates one dt_ticket_imp row in the caller's connection and transaction without committing,
    ''' so the caller decides commit or rollback. It returns True only when exactly one row changes.
    ''' A missing key, a company mismatch, several matching rows, a non-numeric Chiave or any
    ''' database error is logged and returns False.
    ''' </summary>
    Public Function ModificaImpostazioneTicket(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal Chiave As String, _
                                               ByVal Funzione As String, _
                                               ByVal Attivo As Boolean, _
                                               ByVal Priorita As Priorita, _
                                               ByVal Argomento As String, _
                                               ByVal Tipo As String, _
                                               ByVal CodTipoAtt As String, _
                                               ByVal TabellaTipiAtt As String, _
                                               ByVal UtenteAssegnato As String, _
                                               ByVal GruppoAssegnato As String, _
                                               ByVal Oggetto As String, _
                                               ByVal Descrizione As String, _
                                               ByVal UtentiCoinvolti As String, _
                                               ByVal UtenteImpostazione As String, _
                                               ByVal GruppoImpostazione As String, _
                                               ByVal CreaComeSottoTask As Boolean, _
                                               ByVal ArgomentoSottoTask As String, _
                                               ByVal TipoSottoTask As String, _
                                               ByVal UsaDataSottoTask As Boolean, _
                                               ByVal UsaEntitaSottoTask As Boolean) As Boolean
        Try
            Dim strQuery As String = "UPDATE dt_ticket_imp SET"
            strQuery += " PWDATA=CURRENT_TIMESTAMP,"
            ' Each ? is bound by position, not by name, so the AddWithValue calls below must
            ' follow this exact column order; adding or moving a column means changing both lists
            ' together.
            strQuery += " PWUTENTE=?,"
            strQuery += " PWPROGRAMMA=?,"
            strQuery += " FUNZIONE=?,"
            ' Booleans are written into the SQL text as the integer from
            ' Utility.Convert_BooleanToInt instead of being bound, so they take up no parameter
            ' slot.
            strQuery += " ATTIVO=" & Utility.Convert_BooleanToInt(Attivo) & ","
            ' Priorita is also written into the text, as a quoted literal, so it does not shift
            ' the positional parameters either.
            strQuery += " PRIORITA='" & Priorita & "',"
            strQuery += " ARGOMENTO=?,"
            strQuery += " TIPO=?,"
            strQuery += " CODTIPOATT=?,"
            strQuery += " TABELLATIPIATT=?,"
            strQuery += " UTENTEASSEGNATO=?,"
            strQuery += " GRUPPOASSEGNATO=?,"
            strQuery += " OGGETTO=?,"
            strQuery += " DESCRIZIONE=?,"
            strQuery += " UTENTICOINVOLTI=?,"
            strQuery += " UTENTE=?,"
            strQuery += " GRUPPO=?,"
            strQuery += " CREACOMESOTTOTASK=" & Utility.Convert_BooleanToInt(CreaComeSottoTask) & ","
            strQuery += " ARGOMENTOSOTTOTASK=?,"
            strQuery += " TIPOSOTTOTASK=?,"
            strQuery += " USADATASOTTOTASK=" & Utility.Convert_BooleanToInt(UsaDataSottoTask) & ","
            strQuery += " USAENTITASOTTOTASK=" & Utility.Convert_BooleanToInt(UsaEntitaSottoTask)
            ' CInt throws on a non-numeric key, which the Catch turns into False; a key of "12"
            ' gives WHERE CHIAVE=12.
            strQuery += " WHERE CHIAVE=" & CInt(Chiave)
            ' The company filter goes after the key condition, so its parameter has to be the last
            ' one added. It matches rows with no company as well as rows for the current company.
            If UsaDittaNuovo Then strQuery += " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim DbCommand As New OdbcCommand
            ' A connection with a pending local transaction rejects commands that are not enlisted
            ' in it, so the transaction is passed whenever there is one.
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                DbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            ' Appending "" turns a Nothing argument into an empty string, so no parameter is ever
            ' bound as a null reference.
            DbCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            DbCommand.Parameters.AddWithValue("?", Funzione & "")
            DbCommand.Parameters.AddWithValue("?", Argomento & "")
            DbCommand.Parameters.AddWithValue("?", Tipo & "")
            DbCommand.Parameters.AddWithValue("?", CodTipoAtt & "")
            DbCommand.Parameters.AddWithValue("?", TabellaTipiAtt & "")
            DbCommand.Parameters.AddWithValue("?", UtenteAssegnato & "")
            DbCommand.Parameters.AddWithValue("?", GruppoAssegnato & "")
            ' Only the subject and description pass through Utility.ValidateString, each with its
            ' own match mode; the other strings are bound as given.
            DbCommand.Parameters.AddWithValue("?", Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.RimuoviApici) & "")
            DbCommand.Parameters.AddWithValue("?", Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.RimuoviApiciPtoVirgola) & "")
            DbCommand.Parameters.AddWithValue("?", UtentiCoinvolti & "")
            DbCommand.Parameters.AddWithValue("?", UtenteImpostazione & "")
            DbCommand.Parameters.AddWithValue("?", GruppoImpostazione & "")
            DbCommand.Parameters.AddWithValue("?", ArgomentoSottoTask & "")
            DbCommand.Parameters.AddWithValue("?", TipoSottoTask & "")
            If UsaDittaNuovo Then DbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Any count other than 1 is treated as a failure, including 0 when the key or company
            ' does not match.
            If Not DbCommand.ExecuteNonQuery = 1 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one ticket setting in its own connection and transaction. It commits only when the
    ''' inner delete succeeds; otherwise it rolls back, logs the error and returns False.
    ''' </summary>
    Public Function EliminaImpostazioneTicket(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apro connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            'Comincio transazione
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload reports failure as False instead of throwing, so the failure is
            ' turned into an exception here to reach the rollback path.
            If Not EliminaImpostazioneTicket(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaImpostazioneTicket_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The state check makes sure the connection is closed on every path, including after a
            ' failed commit or rollback.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes by key through Utility.DeleteRecord, which receives its WHERE conditions as a
    ''' StringCollection and is expected to return 1. Like the update, it leaves commit or rollback
    ''' to the caller.
    ''' </summary>
    Public Function EliminaImpostazioneTicket(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByRef Chiave As Integer) As Boolean
        Try
            Dim ColWhere As New StringCollection
            ColWhere.Add("CHIAVE=" & Chiave)
            ' The company is inlined with single quotes doubled, so O'Neil becomes 'O''Neil'. This
            ' condition accepts an empty DITTA but, unlike the lookups, not a NULL one.
            If UsaDittaNuovo Then ColWhere.Add("(DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')")
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_imp", ColWhere, True) = 1 Then
                Throw New Exception("er_EliminaImpostazioneTicket_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Icone"
#Region "Icone BIG"
#Region "Icone BIG Generico"
    ''' <summary>
    ''' Opens a connection just for this lookup and closes it again. It returns the style code, an
    ''' empty string when nothing matches, or Nothing after a logged error.
    ''' </summary>
    Public Function RecuperaIcona_BIG(ByVal CodiceIcona As Integer) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim CodIcona As String
            CodIcona = RecuperaIcona_BIG(DBdata, Nothing, CodiceIcona)
            DBdata.Close()
            Return CodIcona
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaIcona_BIG(ByRef DBdata As OdbcConnection, ByVal CodiceIcona As Integer) As String
        Try
            Return RecuperaIcona_BIG(DBdata, Nothing, CodiceIcona)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads CODSTILE from pw_icon_big for an integer icon code. The code is inlined into the SQL
    ''' because it is an Integer and cannot carry quotes.
    ''' </summary>
    Public Function RecuperaIcona_BIG(ByRef DBdata As OdbcConnection, _
                                      ByRef DBdataTran As OdbcTransaction, _
                                      ByVal CodiceIcona As Integer) As String
        Try
            Dim strQuery As String = "SELECT CODSTILE FROM pw_icon_big" _
                                & " WHERE CODICE=" & CodiceIcona
            ' The company parameter is added only together with this filter, so the placeholder
            ' and parameter counts always match.
            If UsaDittaNuovo Then strQuery += " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' ExecuteScalar gives Nothing when no row matches; appending "" turns that into ""
            ' before trimming. An unknown code therefore returns "", while an error returns
            ' Nothing, and callers can tell the two apart.
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Icone BIG Ticket"
    ''' <summary>
    ''' Opens its own connection to fetch the large icon style for a ticket topic code.
    ''' </summary>
    Public Function RecuperaIcona_BIG_ArgomentoTicket(ByVal Argomento As String) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyIcone As String
            MyIcone = RecuperaIcona_BIG_ArgomentoTicket(DBdata, Nothing, Argomento)
            DBdata.Close()
            Return MyIcone
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the command is not enlisted in any transaction.
    ''' </summary>
    Public Function RecuperaIcona_BIG_ArgomentoTicket(ByRef DBdata As OdbcConnection, ByVal Argomento As String) As String
        Try
            Return RecuperaIcona_BIG_ArgomentoTicket(DBdata, Nothing, Argomento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the topic in an_ticket_argo and follows its ICONA column to pw_icon_big. The LEFT
    ''' OUTER JOIN keeps topics whose icon row is missing, and their CODSTILE comes back empty.
    ''' </summary>
    Public Function RecuperaIcona_BIG_ArgomentoTicket(ByRef DBdata As OdbcConnection, _
                                                      ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal Argomento As String) As String
        Try
            Dim strQuery As String = "SELECT pw_icon_big.CODSTILE FROM an_ticket_argo "
            strQuery += " LEFT OUTER JOIN pw_icon_big ON an_ticket_argo.ICONA = pw_icon_big.CODICE "
            strQuery += " WHERE an_ticket_argo.CODICE=? "
            ' For a topic with no matching icon, the joined DITTA is NULL, so the IS NULL branch
            ' keeps that row rather than letting the company filter drop it.
            If UsaDittaNuovo Then strQuery += " AND ( pw_icon_big.DITTA IS NULL OR pw_icon_big.DITTA='' OR pw_icon_big.DITTA=?) "
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            dbCommand.Parameters.AddWithValue("?", Argomento & "")
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' If several rows match, ExecuteScalar returns the first column of the first row only.
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#End Region

#Region "Icone SMALL"
#Region "Icone SMALL Generico"
    ''' <summary>
    ''' Same flow as the large generic lookup, reading pw_icon_small instead; the connection string
    ''' is assigned after the connection is constructed.
    ''' </summary>
    Public Function RecuperaIcona_SMALL(ByVal CodiceIcona As Integer) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim CodIcona As String
            CodIcona = RecuperaIcona_SMALL(DBdata, Nothing, CodiceIcona)
            DBdata.Close()
            Return CodIcona
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaIcona_SMALL(ByRef DBdata As OdbcConnection, ByVal CodiceIcona As Integer) As String
        Try
            Return RecuperaIcona_SMALL(DBdata, Nothing, CodiceIcona)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads CODSTILE from pw_icon_small for an inlined integer code, with the same optional
    ''' company filter and the same "" for no match and Nothing for an error.
    ''' </summary>
    Public Function RecuperaIcona_SMALL(ByRef DBdata As OdbcConnection, _
                                        ByRef DBdataTran As OdbcTransaction, _
                                        ByVal CodiceIcona As Integer) As String
        Try
            Dim strQuery As String = "SELECT CODSTILE FROM pw_icon_small" _
                                & " WHERE CODICE=" & CodiceIcona
            If UsaDittaNuovo Then strQuery += " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Icone SMALL Tipologia Ticket"
    ''' <summary>
    ''' Opens its own connection to fetch the small icon style for a ticket type code.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_TipologiaTicket(ByVal Tipologia As String) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyIcone As String
            MyIcone = RecuperaIcona_SMALL_TipologiaTicket(DBdata, Nothing, Tipologia)
            DBdata.Close()
            Return MyIcone
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload with no transaction, delegating to the transactional one.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_TipologiaTicket(ByRef DBdata As OdbcConnection, ByVal Tipologia As String) As String
        Try
            Return RecuperaIcona_SMALL_TipologiaTicket(DBdata, Nothing, Tipologia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Joins an_ticket_tipologia to pw_icon_small through ICONA, so the icon comes from the type's
    ''' own setting rather than from a direct icon code.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_TipologiaTicket(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal Tipologia As String) As String
        Try
            Dim strQuery As String = "SELECT pw_icon_small.CODSTILE FROM an_ticket_tipologia "
            strQuery += " LEFT OUTER JOIN pw_icon_small ON an_ticket_tipologia.ICONA = pw_icon_small.CODICE "
            strQuery += " WHERE an_ticket_tipologia.CODICE=?"
            ' The filter targets the icon table's DITTA; for a type with no matching icon that
            ' column is NULL and the row is kept.
            If UsaDittaNuovo Then strQuery += " AND ( pw_icon_small.DITTA IS NULL OR pw_icon_small.DITTA='' OR pw_icon_small.DITTA=?) "
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            ' The type code is bound before the company, matching the order of the two
            ' placeholders.
            dbCommand.Parameters.AddWithValue("?", Tipologia & "")
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Icone SMALL Argomenti Ticket"
    ''' <summary>
    ''' Unlike its siblings, this overload calls the two-argument overload, so the lookup goes
    ''' through one extra wrapper before reaching the query.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_ArgomentoTicket(ByVal Argomento As String) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyIcone As String = RecuperaIcona_SMALL_ArgomentoTicket(DBdata, Argomento)
            DBdata.Close()
            Return MyIcone
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload with no transaction.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_ArgomentoTicket(ByRef DBdata As OdbcConnection, ByVal Argomento As String) As String
        Try
            Return RecuperaIcona_SMALL_ArgomentoTicket(DBdata, Nothing, Argomento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Joins an_ticket_argo to pw_icon_small through ICONA. It mirrors the large topic lookup and
    ''' differs only in the icon table read.
    ''' </summary>
    Public Function RecuperaIcona_SMALL_ArgomentoTicket(ByRef DBdata As OdbcConnection, _
                                                        ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal Argomento As String) As String
        Try
            Dim strQuery As String = "SELECT pw_icon_small.CODSTILE FROM an_ticket_argo "
            strQuery += " LEFT OUTER JOIN pw_icon_small ON an_ticket_argo.ICONA = pw_icon_small.CODICE "
            strQuery += " WHERE an_ticket_argo.CODICE=?"
            If UsaDittaNuovo Then strQuery += " AND ( pw_icon_small.DITTA IS NULL OR pw_icon_small.DITTA='' OR pw_icon_small.DITTA=?) "
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            dbCommand.Parameters.AddWithValue("?", Argomento & "")
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#End Region
#End Region

#Region "Colori"
#Region "Codice Hex Colore Ticket"
    ''' <summary>
    ''' Opens its own connection to fetch the colour code of a ticket topic.
    ''' </summary>
    Public Function RecuperaCodiceHexColoreArgomentoTicket(ByVal Argomento As String) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyColore As String = RecuperaCodiceHexColoreArgomentoTicket(DBdata, Argomento)
            DBdata.Close()
            Return MyColore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload with no transaction.
    ''' </summary>
    Public Function RecuperaCodiceHexColoreArgomentoTicket(ByRef DBdata As OdbcConnection, ByVal Argomento As String) As String
        Try
            Return RecuperaCodiceHexColoreArgomentoTicket(DBdata, Nothing, Argomento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the topic's COLORE column into pw_color and returns CODCOLORE. A topic with no
    ''' matching colour row yields "" through the LEFT OUTER JOIN.
    ''' </summary>
    Public Function RecuperaCodiceHexColoreArgomentoTicket(ByRef DBdata As OdbcConnection, _
                                                           ByRef DBdataTran As OdbcTransaction, _
                                                           ByVal Argomento As String) As String
        Try
            Dim strQuery As String = "SELECT pw_color.CODCOLORE FROM an_ticket_argo "
            strQuery += " LEFT OUTER JOIN pw_color ON an_ticket_argo.COLORE = pw_color.CODICE "
            strQuery += " WHERE an_ticket_argo.CODICE=?"
            If UsaDittaNuovo Then strQuery += " AND (pw_color.DITTA IS NULL OR pw_color.DITTA='' OR pw_color.DITTA=?)"
            ' Here the transaction goes straight into the three-argument constructor instead of
            ' through the Nothing check used elsewhere, so a Nothing transaction simply leaves the
            ' command unenlisted.
            Dim dbCommand As New OdbcCommand(strQuery, DBdata, DBdataTran)
            dbCommand.Parameters.AddWithValue("?", Argomento & "")
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Codice Hex Colore Department Ticket"
    ''' <summary>
    ''' Opens its own connection to fetch the hex colour stored for a department name.
    ''' </summary>
    Public Function TORDELIX_RecuperaCodiceHexColorePerDepartment(ByVal Department As String) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyColore As String = TORDELIX_RecuperaCodiceHexColorePerDepartment(DBdata, Department)
            DBdata.Close()
            Return MyColore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload with no transaction.
    ''' </summary>
    Public Function TORDELIX_RecuperaCodiceHexColorePerDepartment(ByRef DBdata As OdbcConnection, ByVal Department As String) As String
        Try
            Return TORDELIX_RecuperaCodiceHexColorePerDepartment(DBdata, Nothing, Department)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads HEXCOLORE straight from TORDELIX_coloridepartment, matching the department text as a
    ''' bound parameter with no join. An unknown department returns "".
    ''' </summary>
    Public Function TORDELIX_RecuperaCodiceHexColorePerDepartment(ByRef DBdata As OdbcConnection, _
                                                              ByRef DBdataTran As OdbcTransaction, _
                                                              ByVal Department As String) As String
        Try
            Dim strQuery As String = "SELECT HEXCOLORE FROM TORDELIX_coloridepartment WHERE DEPARTMENT=?"
            If UsaDittaNuovo Then strQuery += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim dbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCommand = New OdbcCommand(strQuery, DBdata)
            Else
                dbCommand = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            dbCommand.Parameters.AddWithValue("?", Department & "")
            If UsaDittaNuovo Then dbCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            Return (dbCommand.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Stores a link between a ticket key and a notification key in its own transaction. It
    ''' delegates to the overload that takes a connection and transaction, commits and returns the
    ''' new key on success, and returns -1 on any failure.
    ''' </summary>
    Public Function InserisciRifImportazioneXMLFattEle(ByVal ChiaveTicket As Integer, ByVal ChiaveNotificaFatteEle As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            'Apro connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            'Comincio transazione
            DBdataTran = DBdata.BeginTransaction()
            Dim Chiave As Integer = InserisciRifImportazioneXMLFattEle(DBdata, DBdataTran, ChiaveTicket, ChiaveNotificaFatteEle)
            ' Any key that is not positive counts as failure. For example, a returned 0 raises the
            ' exception, the transaction rolls back and the caller gets -1.
            If Not Chiave > 0 Then
                Throw New Exception("er_InserisciRifImportazioneXMLFattEle")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            ' The rollback is skipped when the failure happened before BeginTransaction assigned
            ' DBdataTran.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' This close runs only if the connection is still open, which happens on the error
            ' path or when Commit itself throws.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
