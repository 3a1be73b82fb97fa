' Reads user records from the an_utenti table over ODBC and turns each row into a StrutturaUtente
' through RiempiStrutturaUtente. Results come back as a single match, an ordered list, or a
' dictionary keyed by CODICE. Several lookups have three forms: one opens and closes its own
' connection from Login.DBString, one takes an open connection, and one also takes an optional
' transaction. The shorter forms pass Nothing down to the transactional form, which runs the
' query. Errors are logged through Utility.LogRecord with Login.Utente and turned into Nothing, so
' a caller cannot tell a failure from an empty result. The file also reads who last changed a
' record and when, and inserts a user inside a transaction.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Web

Partial Public Class FunzioniPegasoWeb

#Region "Strutture"
#End Region

#Region "Funzioni private"
#End Region

#Region "Funzioni pubbliche"

#Region "Utenti"
    ''' <summary>
    ''' Uses a connection the caller has already opened and runs without a transaction. The caller
    ''' keeps ownership and must close the connection.
    ''' </summary>
    Public Function RecuperaUtenteDaUserName(ByRef DBsys As Odbc.OdbcConnection, UserName As String) As StrutturaUtente
        Try
            Return RecuperaUtenteDaUserName(DBsys, Nothing, UserName)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both when no row matches and when the query fails. If several rows share the
    ''' same UTENTE, the loop keeps only the last row the driver returns.
    ''' </summary>
    Public Function RecuperaUtenteDaUserName(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, UserName As String) As StrutturaUtente
        Try
            Dim UtenteRif As StrutturaUtente = Nothing

            Dim SQL As String = "SELECT * FROM an_utenti WHERE UTENTE=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' A command bound to the transaction is needed when the caller has a pending
            ' transaction on this connection. ADO.NET rejects a command on such a connection if
            ' its Transaction is not set.
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            ' ODBC binds "?" markers by position, so the parameter name is only a label. Appending
            ' "" turns a Nothing argument into an empty string, so a null is never bound.
            DBCommand.Parameters.AddWithValue("@UTENTE", UserName & "")
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            ' Each pass overwrites UtenteRif, so after the loop it holds the last row, or Nothing
            ' when the table is empty.
            For Each Riga In Tabella.Rows
                UtenteRif = RiempiStrutturaUtente(Riga)
            Next

            Return UtenteRif

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works the same way as the UserName lookup but filters on EMAIL. It has no form without a
    ''' transaction, so callers pass Nothing to run outside one.
    ''' </summary>
    Public Function RecuperaUtenteDaMail(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, Mail As String) As StrutturaUtente
        Try
            Dim UtenteRif As StrutturaUtente = Nothing

            Dim SQL As String = "SELECT * FROM an_utenti WHERE EMAIL=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            DBCommand.Parameters.AddWithValue("@EMAIL", Mail & "")
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            For Each Riga In Tabella.Rows
                UtenteRif = RiempiStrutturaUtente(Riga)
            Next

            Return UtenteRif

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single lookup and hands back the result of the transactional
    ''' overload.
    ''' </summary>
    Public Function RecuperaUtenteDaNomeCognome(Nome As String, Cognome As String) As FunzioniPegasoWeb.StrutturaUtente
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' Close is called here on the normal path. The Finally block covers the case where an
            ' exception is thrown after Open, so the connection does not stay open.
            Dim RitFunz = RecuperaUtenteDaNomeCognome(DBsys, Nothing, Nome, Cognome)
            DBsys.Close()

            Return RitFunz
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the command runs outside any transaction on the
    ''' caller's connection.
    ''' </summary>
    Public Function RecuperaUtenteDaNomeCognome(ByRef DBsys As Odbc.OdbcConnection, Nome As String, Cognome As String) As FunzioniPegasoWeb.StrutturaUtente
        Try
            Return RecuperaUtenteDaNomeCognome(DBsys, Nothing, Nome, Cognome)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Both name parts must match exactly. When two users share the same name and surname, the last
    ''' row returned wins.
    ''' </summary>
    Public Function RecuperaUtenteDaNomeCognome(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, Nome As String, Cognome As String) As FunzioniPegasoWeb.StrutturaUtente
        Try
            Dim UtenteRif As StrutturaUtente = Nothing

            Dim SQL As String = "SELECT * FROM an_utenti WHERE NOME=? AND COGNOME=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            ' The markers are positional, so NOME must be added before COGNOME to match the order
            ' of the two "?" in the SQL.
            DBCommand.Parameters.AddWithValue("@NOME", Nome & "")
            DBCommand.Parameters.AddWithValue("@COGNOME", Cognome & "")
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            For Each Riga In Tabella.Rows
                UtenteRif = RiempiStrutturaUtente(Riga)
            Next

            Return UtenteRif

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections. DBsys holds the user registry and DBAzienda holds the company data
    ''' where TabellaOri lives. The results are written back through the ByRef strings. On failure
    ''' they keep whatever had been assigned before the error.
    ''' </summary>
    Public Sub RecuperaDataUtenteUltMod(TabellaOri As String, CampoChiave As String, KRiga As String,
                                        ByRef DataUltMod As String, ByRef DatiUtenteUltimaMod As String, Optional UsaDitta As Boolean = True)
        Dim DBsys As New Odbc.OdbcConnection
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            ' The connection order matters. The first connection is used for the an_utenti name
            ' lookup and the second for reading the record.
            RecuperaDataUtenteUltMod(DBsys, DBAzienda, Nothing, Nothing, TabellaOri, CampoChiave, KRiga, DataUltMod, DatiUtenteUltimaMod, UsaDitta)

            DBsys.Close()
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Uses the caller's two open connections without transactions. Any exception is logged and
    ''' swallowed, so the outputs may be left unchanged.
    ''' </summary>
    Public Sub RecuperaDataUtenteUltMod(ByRef DBsys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection,
                                            TabellaOri As String, CampoChiave As String, KRiga As String,
                                            ByRef DataUltMod As String, ByRef DatiUtenteUltimaMod As String, Optional UsaDitta As Boolean = True)
        Try
            RecuperaDataUtenteUltMod(DBsys, DBData, Nothing, Nothing, TabellaOri, CampoChiave, KRiga, DataUltMod, DatiUtenteUltimaMod, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Runs three scalar queries in order. It reads PWUTENTE from the record on DBData, resolves
    ''' that code to a display name on DBsys, then reads PWDATA from the same record. Each query
    ''' uses its own connection's transaction when one is given.
    ''' </summary>
    Public Sub RecuperaDataUtenteUltMod(ByRef DBsys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection,
                                            ByRef DBsysTran As Odbc.OdbcTransaction, ByRef DBDataTran As Odbc.OdbcTransaction,
                                            TabellaOri As String, CampoChiave As String, KRiga As String,
                                            ByRef DataUltMod As String, ByRef DatiUtenteUltimaMod As String, Optional UsaDitta As Boolean = True)
        Try

            'Recupero ultimo utente che ha modificato il record
            Dim SQL As String = ""
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            Dim oRit As Object = Nothing
            Dim UtenteRif As String = ""

            ' TabellaOri and CampoChiave go straight into the SQL text, because identifiers cannot
            ' be bound as parameters. They must therefore be valid table and column names. Only
            ' the key value KRiga is bound.
            SQL = "SELECT PWUTENTE FROM " & TabellaOri & " WHERE " & CampoChiave & "=?"
            ' With UsaDitta, a record also matches when its DITTA is null or empty, so rows shared
            ' across companies are found alongside those for Login.Azienda.
            If UsaDitta Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"


            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@KRIGA", KRiga & "")
            ' Added after KRiga, because the DITTA marker comes second in the SQL.
            If UsaDitta Then DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Concatenating with "" makes the result a string. When no record matches,
            ' ExecuteScalar gives Nothing, which becomes an empty string.
            oRit = DBCommand.ExecuteScalar & ""
            If oRit Is Nothing OrElse oRit Is DBNull.Value Then
                UtenteRif = ""
            Else
                UtenteRif = (oRit & "").trim()
            End If

            ' For an empty user, "jalvevio", "import", "admetm" or any code containing "admin", no
            ' name is looked up and DatiUtenteUltimaMod keeps whatever value the caller passed in.
            ' IndexOf is case-sensitive, so "Admin" does not match and still goes to the lookup.
            If {"", "jalvevio", "import", "admetm"}.Contains((UtenteRif & "").Trim()) OrElse (((UtenteRif & "").Trim().ToString().IndexOf("admin") > -1)) Then

            Else

                ' Builds the display name as NOME, a space, then COGNOME. For example, NOME "A"
                ' and COGNOME "B" give "A B", and the trim below removes spaces left at the ends.
                SQL = "SELECT CONCAT(NOME,' ' ,COGNOME) FROM an_utenti WHERE CODICE=?"
                If DBsysTran Is Nothing Then
                    DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
                Else
                    DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
                End If
                DBCommand.Parameters.AddWithValue("@CODICE", UtenteRif & "")

                ' When the code has no row in an_utenti, the result becomes an empty string, so
                ' DatiUtenteUltimaMod is cleared rather than left with the caller's value.
                oRit = DBCommand.ExecuteScalar & ""
                If oRit Is Nothing OrElse oRit Is DBNull.Value Then
                    DatiUtenteUltimaMod = ""
                Else
                    DatiUtenteUltimaMod = (oRit & "").trim()
                End If

            End If

            ' Uses the same key and DITTA filter as the PWUTENTE query, so both values come from
            ' the same matching record.
            SQL = "SELECT PWDATA FROM " & TabellaOri & " WHERE " & CampoChiave & "=?"
            If UsaDitta Then SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"


            If DBDataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBData)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@KRIGA", KRiga & "")
            If UsaDitta Then DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' An empty DataUltMod means no matching record was found or its PWDATA was empty. The
            ' value is returned as trimmed text and is not parsed as a date.
            oRit = DBCommand.ExecuteScalar & ""
            If oRit Is Nothing OrElse oRit Is DBNull.Value Then
                DataUltMod = ""
            Else
                DataUltMod = (oRit & "").trim()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' EscludiUtenti is a comma-separated list of user codes. The default empty string returns
    ''' every user.
    ''' </summary>
    Public Function RecuperaListaUtenti(Optional EscludiUtenti As String = "") As List(Of FunzioniPegasoWeb.StrutturaUtente)
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim RitFunz = RecuperaListaUtenti(DBsys, Nothing, EscludiUtenti)
            DBsys.Close()

            Return RitFunz
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The caller keeps ownership of the open connection, and no transaction is used.
    ''' </summary>
    Public Function RecuperaListaUtenti(ByRef DBsys As Odbc.OdbcConnection, Optional EscludiUtenti As String = "") As List(Of FunzioniPegasoWeb.StrutturaUtente)
        Try
            Return RecuperaListaUtenti(DBsys, Nothing, EscludiUtenti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when no users qualify and Nothing on error, so callers should check
    ''' for both.
    ''' </summary>
    Public Function RecuperaListaUtenti(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction, Optional EscludiUtenti As String = "") As List(Of FunzioniPegasoWeb.StrutturaUtente)
        Try
            Dim SQL As String = "SELECT * FROM an_utenti"
            Dim CodiciEsclusi As String() = {}
            ' A value that is only spaces counts as empty, so no WHERE clause is added.
            If (EscludiUtenti & "").Trim <> "" Then
                ' The split does not trim. "A, B" excludes "A" and " B", so the second code will
                ' not match a code without the leading space.
                CodiciEsclusi = EscludiUtenti.Split(","c)
                ' Adds one marker per code. For example, "A,B" gives "WHERE CODICE NOT IN (?,?)"
                ' and two parameters bound below in the same order.
                SQL &= " WHERE CODICE NOT IN (" & String.Join(",", CodiciEsclusi.Select(Function(x) "?")) & ")"
            End If
            ' Sorts by the same full-name expression used for display, so the list is alphabetical
            ' by name and then surname.
            SQL &= " ORDER BY CONCAT(NOME, ' ', COGNOME) ASC"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            ' Every parameter has the same label, which is harmless because ODBC binds by
            ' position. With no exclusions the array is empty and nothing is bound.
            For Each CodiceEscluso In CodiciEsclusi
                DBCommand.Parameters.AddWithValue("@CODICE", CodiceEscluso & "")
            Next
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            Dim OutPut As New List(Of FunzioniPegasoWeb.StrutturaUtente)
            For Each Riga In Tabella.Rows
                OutPut.Add(RiempiStrutturaUtente(Riga))
            Next

            Return OutPut

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a lookup of all users by code on a connection it opens and closes itself.
    ''' </summary>
    Public Function RecuperaHashUtenti() As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim RitFunz = RecuperaHashUtenti(DBsys, Nothing)
            DBsys.Close()

            Return RitFunz
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function
    Public Function RecuperaHashUtenti(ByRef DBsys As Odbc.OdbcConnection) As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Try
            Return RecuperaHashUtenti(DBsys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every row of an_utenti with no filter on STATO, then maps CODICE to the filled
    ''' StrutturaUtente.
    ''' </summary>
    Public Function RecuperaHashUtenti(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction) As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Try
            Dim SQL As String = "SELECT * FROM an_utenti"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            Dim OutPut As New Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
            ' Dictionary.Add throws on a repeated key. A duplicate CODICE therefore makes the
            ' whole call return Nothing through the catch, rather than a partial dictionary.
            For Each Riga In Tabella.Rows
                OutPut.Add(Riga("CODICE"), RiempiStrutturaUtente(Riga))
            Next

            Return OutPut

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ListaUtentiEsclusi must not be Nothing. Its Count is read inside the Try, so a Nothing list
    ''' makes the call log an error and return Nothing.
    ''' </summary>
    Public Function RecuperaHashUtentiConAccessoApplicazione(UsaDitta As Boolean, Applicazione As String, ListaUtentiEsclusi As List(Of String)) As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim RitFunz = RecuperaHashUtentiConAccessoApplicazione(DBsys, Nothing, UsaDitta, Applicazione, ListaUtentiEsclusi)
            DBsys.Close()

            Return RitFunz
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaHashUtentiConAccessoApplicazione(ByRef DBsys As Odbc.OdbcConnection, UsaDitta As Boolean, Applicazione As String, ListaUtentiEsclusi As List(Of String)) As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Try
            Return RecuperaHashUtentiConAccessoApplicazione(DBsys, Nothing, UsaDitta, Applicazione, ListaUtentiEsclusi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns only users whose STATO is null or empty and who can reach Applicazione, keyed by
    ''' CODICE. Codes in ListaUtentiEsclusi are left out.
    ''' </summary>
    Public Function RecuperaHashUtentiConAccessoApplicazione(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction,
                                                             UsaDitta As Boolean, Applicazione As String,
                                                             ListaUtentiEsclusi As List(Of String)) As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
        Try

            ' There are three ways a user qualifies. The user can be enabled for the program
            ' directly, by a row in vl_accessi_mod carrying their code. The user can belong,
            ' through pw_accessi, to a group enabled by a row with an empty UTENTE. Or the user
            ' can have the EditorAmministratore type, appear in pw_accessi, and the program can
            ' have an enabled row with both GRUPPO and UTENTE empty. Each subquery is also
            ' restricted by the condition Utility.SQL_DittaStato builds from UsaDitta on the
            ' AZIENDA column.
            Dim SQL As String = "SELECT * FROM an_utenti WHERE (STATO IS NULL OR STATO = '' ) AND ( " & _
                                "  ( " & _
                                "      CODICE IN ( " & _
                                "        SELECT UTENTE FROM vl_accessi_mod " & _
                                "        WHERE " & Utility.SQL_DittaStato(UsaDitta, True, "AZIENDA", "") & _
                                "         AND PROGRAMMA = ? AND ABILITATO = 'true' AND UTENTE <> '' " & _
                                "      ) OR CODICE IN ( " & _
                                "        SELECT UTENTE FROM pw_accessi " & _
                                "        WHERE " & Utility.SQL_DittaStato(UsaDitta, True, "AZIENDA", "") & _
                                "         AND GRUPPO IN ( " & _
                                "            SELECT GRUPPO FROM vl_accessi_mod " & _
                                "            WHERE " & Utility.SQL_DittaStato(UsaDitta, True, "AZIENDA", "") & _
                                "             AND PROGRAMMA = ? AND ABILITATO = 'true' AND UTENTE = '' " & _
                                "        ) " & _
                                "      ) " & _
                                "  ) OR ( " & _
                                "      TIPO = '" & TelnoVan.TelnoVan.TipologiaUtente.EditorAmministratore.ToStrValue() & "' " & _
                                "      AND CODICE IN ( " & _
                                "          SELECT UTENTE FROM pw_accessi " & _
                                "          WHERE " & Utility.SQL_DittaStato(UsaDitta, True, "AZIENDA", "") & _
                                "           AND EXISTS ( " & _
                                "              SELECT 1 FROM vl_accessi_mod " & _
                                "              WHERE " & Utility.SQL_DittaStato(UsaDitta, True, "AZIENDA", "") & _
                                "               AND PROGRAMMA = ? AND ABILITATO = 'true' AND GRUPPO = '' AND UTENTE = '' " & _
                                "          ) " & _
                                "      ) " & _
                                "  ) " & _
                                ")"


            ' The exclusion is joined with AND after the access condition, so it removes users
            ' whichever way they qualified.
            If ListaUtentiEsclusi.Count > 0 Then
                SQL &= " AND CODICE NOT IN(" & String.Join(",", ListaUtentiEsclusi.Select(Function(x) "?")) & ")"
            End If

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys)
            Else
                DBCommand = New Odbc.OdbcCommand(SQL, DBsys, DBsysTran)
            End If
            ' The three PROGRAMMA markers are filled in the order they appear in the SQL, followed
            ' by the exclusion codes. This order holds only if the SQL_DittaStato fragments add no
            ' markers of their own.
            DBCommand.Parameters.AddWithValue("@PROGRAMMA1", Applicazione & "")
            DBCommand.Parameters.AddWithValue("@PROGRAMMA2", Applicazione & "")
            DBCommand.Parameters.AddWithValue("@PROGRAMMA3", Applicazione & "")
            If ListaUtentiEsclusi.Count > 0 Then
                For Each UtenteEscluso In ListaUtentiEsclusi
                    DBCommand.Parameters.AddWithValue("@CODICE", UtenteEscluso & "")
                Next
            End If
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim Tabella As New DataTable
            DBDataAdapter.Fill(Tabella)

            Dim OutPut As New Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente)
            For Each Riga As DataRow In Tabella.Rows
                ' Same rule as in RecuperaHashUtenti: a repeated CODICE makes Add throw, and the
                ' method returns Nothing.
                OutPut.Add(Riga("CODICE"), RiempiStrutturaUtente(Riga))
            Next

            Return OutPut

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the transactional overload's result once it is committed. An empty string means
    ''' nothing was saved or an error occurred.
    ''' </summary>
    Public Function InserisciUtente(GruppoAziende As String, Stato As String, Codice As String, UserName As String, Password As String, Nome As String, Cognome As String,
                                    EMail As String, Lingua As String, Stampante As String, UtenteZetaFax As String,
                                    AmministratoreSito As Boolean, AbilitaEsterno As Boolean, GiorniValiditaPassword As ScadenzaPwd, DataPassword As Integer, NumeroMaxSchede As Integer,
                                    CultureInfo As String, Tipo As String, Responsabile As String, PassComplex As Complessita, Colore As String, TipologiaLoginAbilitati As TelnoVan.TelnoVan.TipologiaLogin) As String
        ' Replaces the shared Utility object with a new one built from the current Login. Later
        ' logging in this instance goes through the new object.
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' The insert runs inside a transaction that this method owns, so the work is committed
            ' only below, after the result has been checked.
            Dim DBsysTran = DBsys.BeginTransaction
            Dim RitFunz As String = InserisciUtente(DBsys, DBsysTran, GruppoAziende, Stato, Codice, UserName, Password, Nome, Cognome, EMail, Lingua, Stampante, UtenteZetaFax, AmministratoreSito, AbilitaEsterno, GiorniValiditaPassword, DataPassword, NumeroMaxSchede, CultureInfo, Tipo, Responsabile, PassComplex, Colore, TipologiaLoginAbilitati)
            ' An empty or blank result is treated as a failure. Throwing skips the Commit and
            ' sends control to the catch, which logs the error code and returns "".
            If (RitFunz & "").Trim = "" Then
                Throw New Exception("er_InserisciUtente")
            End If

            ' This is reached only with a non-empty result. Any exception before this point leaves
            ' the transaction uncommitted when the connection is closed in Finally.
            DBsysTran.Commit()

            DBsys.Close()

            Return RitFunz

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBsys.State <> ConnectionState.Closed Then
                DBsys.Close()
            End If
        End Try
    End Function

#End Region

#End Region

End Class
