' Reads and writes three things over ODBC: each user's authorized warehouse list, user groups in
' an_gruppi, and access records in pw_accessi. Most operations come as layered overloads. The
' outer overload opens a connection from Login.DBString, and for writes also a transaction, then
' calls the overload that takes the caller's connection and optional transaction, and commits only
' when that call returns True. The inner overloads catch their own exceptions, log them through
' Utility.LogRecord and return False or Nothing, so callers test return values instead of catching
' exceptions. Methods that take a StrutturaLogin first replace the shared Utility field with a new
' TelnoVan built from that login, which affects every later call that uses Utility.
Option Strict Off
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.IO
Imports System.Web.UI.Page
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports TelnoVan
Imports PWPasswordManager

Partial Public Class FunzioniPegasoWeb
#Region "Magazzini"
    ''' <summary>
    ''' Owns its connection and transaction. Any failure, including the inner call returning False,
    ''' ends in the Catch block, which rolls back, logs and returns False.
    ''' </summary>
    Public Function InserisciMagazziniUtente(Ditta As String, CodiceUtente As String, ListaMagazzini As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction
            ' Turning a False result into an exception sends it down the single rollback path, so
            ' the delete done by the inner overload is undone as well.
            If InserisciMagazziniUtente(DBsys, DBsysTran, Ditta, CodiceUtente, ListaMagazzini) = False Then Throw New Exception("er_InserisciMagazziniUtente_" & Ditta & "_" & CodiceUtente)
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            ' DBsysTran is still Nothing when Open or BeginTransaction failed, and in that case
            ' there is nothing to roll back.
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the warehouse row for a company and user: it deletes every existing row for that
    ''' pair, then inserts exactly one row holding the whole list. It must run inside the caller's
    ''' transaction so that a failed insert can be rolled back together with the delete. Deleting
    ''' zero rows is not an error. This method never commits or rolls back; that is left to the
    ''' caller.
    ''' </summary>
    Public Function InserisciMagazziniUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Ditta As String, CodiceUtente As String, ListaMagazzini As String) As Boolean
        Try

            Dim Stringasql As String = "DELETE FROM an_utenti_maga WHERE DITTA = ? AND UTENTE = ? "
            Dim cmd As New OdbcCommand(Stringasql, DBsys, DBsysTran)
            ' Appending "" turns a Nothing argument into an empty string, so no parameter value
            ' here is ever null.
            cmd.Parameters.AddWithValue("DITTA", Ditta & "")
            cmd.Parameters.AddWithValue("UTENTE", Utility.ValidateString(CodiceUtente & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            Dim Righeeliminate As Integer = cmd.ExecuteNonQuery

            ' INUSE, USERINUSE, PRGINUSE and STATO are fixed literals and PWDATA comes from the
            ' database clock. Only PWUTENTE, PWPROGRAMMA, DITTA, UTENTE and LISTAMAGAAUTORIZZATI
            ' are bound.
            Stringasql = "INSERT INTO an_utenti_maga (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, UTENTE, LISTAMAGAAUTORIZZATI)"
            Stringasql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            Stringasql &= "?,"
            Stringasql &= "'',"
            Stringasql &= "?,"
            Stringasql &= "?"
            Stringasql &= ")"
            cmd = New OdbcCommand(Stringasql, DBsys, DBsysTran)
            ' ODBC binds parameters to the ? markers by position, not by name, so these
            ' AddWithValue calls must stay in the same order as the markers in the SQL text.
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("DITTA", Utility.ValidateString(Ditta & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("UTENTE", Utility.ValidateString(CodiceUtente & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("LISTAMAGAAUTORIZZATI", Utility.ValidateString(ListaMagazzini & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            ' The insert must report exactly one row. Any other count throws and returns False,
            ' which makes the wrapper roll back the preceding delete too.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMagazziniUtente")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gruppi"
    ''' <summary>
    ''' Maps the row at the enumerator's current position, so the caller must already have had
    ''' MoveNext return True. Riga is an Object indexed by column name through late binding, which
    ''' Option Strict Off permits. Any failure is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaGruppo(RigheDati As IEnumerator) As StrutturaGruppo
        Try
            Dim Riga = RigheDati.Current
            Return New StrutturaGruppo With {
                                    .GruppoAziende = CStr(Riga("GRUPPOAZIENDE") & ""),
                                    .Stato = CStr(Riga("STATO") & ""),
                                    .Codice = CStr(Riga("CODICE") & ""),
                                    .Descrizione = CStr(Riga("DESCRIZIONE") & ""),
                                    .EMail = CStr(Riga("EMAIL") & "")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload that opens and closes its own connection and runs the query without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaGruppo(CodiceGruppo As String) As StrutturaGruppo
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Risultato As StrutturaGruppo = RecuperaGruppo(DBsys, Nothing, CodiceGruppo)
            DBsys.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's already open connection and passes no transaction.
    ''' </summary>
    Public Function RecuperaGruppo(ByRef DBsys As OdbcConnection, CodiceGruppo As String) As StrutturaGruppo
        Try
            Return RecuperaGruppo(DBsys, Nothing, CodiceGruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If no row matches, the empty StrutturaGruppo created below is returned rather than Nothing.
    ''' Nothing comes back only after an exception. If several rows share the code, the last one
    ''' read wins.
    ''' </summary>
    Public Function RecuperaGruppo(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, CodiceGruppo As String) As StrutturaGruppo
        Try
            Dim Risultato As New StrutturaGruppo
            Dim Stringasql As String = "SELECT * FROM an_gruppi WHERE CODICE=?"
            Dim cmd As OdbcCommand = Nothing
            ' A command is bound to the caller's transaction only when one was passed, so the read
            ' sees that transaction's uncommitted changes.
            If DBsysTran Is Nothing Then
                cmd = New OdbcCommand(Stringasql, DBsys)
            Else
                cmd = New OdbcCommand(Stringasql, DBsys, DBsysTran)
            End If
            cmd.Parameters.AddWithValue("CODICE", Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As IEnumerator
            RigheDati = dt.Rows.GetEnumerator
            ' Each pass overwrites Risultato, so only the final row survives the loop.
            Do While RigheDati.MoveNext
                Risultato = RiempiStrutturaGruppo(RigheDati)
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashGruppi() As Dictionary(Of String, StrutturaGruppo)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' Passing Nothing as the transaction makes Utility.GetIEnumerator run the query
            ' without one.
            Dim Risultato As Dictionary(Of String, StrutturaGruppo) = RecuperaHashGruppi(DBsys, Nothing)
            DBsys.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    Public Function RecuperaHashGruppi(ByRef DBsys As OdbcConnection) As Dictionary(Of String, StrutturaGruppo)
        Try
            Return RecuperaHashGruppi(DBsys, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a dictionary of all groups keyed by CODICE. A Nothing enumerator from
    ''' Utility.GetIEnumerator is turned into an exception. Because Dictionary.Add throws on a
    ''' repeated key, a duplicate CODICE makes the whole call return Nothing. A row that
    ''' RiempiStrutturaGruppo cannot map is stored as a Nothing value under its code.
    ''' </summary>
    Public Function RecuperaHashGruppi(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction) As Dictionary(Of String, StrutturaGruppo)
        Try
            Dim Stringasql As String = "SELECT * FROM an_gruppi"
            Dim RigheDati As IEnumerator
            RigheDati = Utility.GetIEnumerator(DBsys, DBsysTran, Stringasql, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator " & Stringasql)
            Dim Risultato As New Dictionary(Of String, StrutturaGruppo)
            Do While RigheDati.MoveNext
                ' The key and the mapped value both come from the same Current row, because
                ' nothing advances the enumerator between the two reads.
                Risultato.Add(RigheDati.Current("CODICE"), RiempiStrutturaGruppo(RigheDati))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The Login parameter hides the class member of the same name, so DBString, Utente and the new
    ''' Utility all come from the argument. The group is inserted inside a transaction that is
    ''' committed only on success.
    ''' </summary>
    Public Function InserisciGruppo(Login As StrutturaLogin, Gruppo As StrutturaGruppo) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction
            Dim Risultato As Boolean
            Risultato = InserisciGruppo(Login, DBsys, DBsysTran, Gruppo)
            If Risultato = False Then Throw New Exception("Impossibile inserire gruppo")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Requires Login.validLicense. When Gruppo.Codice is empty, a code is generated from the
    ''' largest existing CODICE among rows with a non-empty GRUPPOAZIENDE whose code does not
    ''' contain "admin". That value is parsed as an integer, increased by one and zero-padded to 10
    ''' characters.
    ''' </summary>
    Private Function InserisciGruppo(Login As StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Gruppo As StrutturaGruppo) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Stringasql As String = ""
            Dim cmd As OdbcCommand = Nothing
            Dim nuovochiave As Integer = 1

            ' Example: a maximum of "0000000041" parses to 41 and becomes "0000000042". If the
            ' scalar comes back as empty text, nuovochiave stays 1 and the code is "0000000001". A
            ' non-numeric maximum makes Integer.Parse throw, so the method returns False.
            If (Gruppo.Codice & "") = "" Then
                Stringasql = "Select MAX(CODICE) FROM an_gruppi where GRUPPOAZIENDE <>'' AND NOT CODICE LIKE '%admin%'"
                cmd = New OdbcCommand(Stringasql, DBsys, DBsysTran)
                Dim nuovochiavestring As String = cmd.ExecuteScalar & ""
                If nuovochiavestring <> "" Then nuovochiave = Integer.Parse(nuovochiavestring) + 1
            End If
            Stringasql = "INSERT INTO an_gruppi (STATO,INUSE,USERINUSE,PRGINUSE,CODICE,DESCRIZIONE,GRUPPOAZIENDE,PWUTENTE,PWPROGRAMMA,EMAIL)"
            Stringasql &= " VALUES('',0,'','',"
            If (Gruppo.Codice & "") = "" Then
                ' A generated code is written into the SQL text as a literal, while a supplied
                ' code becomes a ? marker. That is why the CODICE parameter is added only when a
                ' code was supplied, which keeps the later parameters aligned with their markers.
                Stringasql &= "'" & nuovochiave.ToString.PadLeft(10, "0"c) & "',"
            Else
                Stringasql &= "?,"
            End If
            Stringasql &= "?,"
            ' The last three markers take GRUPPOAZIENDE, PWUTENTE and EMAIL. PWPROGRAMMA is always
            ' the constant 'GestionePegasoWeb'.
            Stringasql &= "?,?,'GestionePegasoWeb',?)"
            cmd = New OdbcCommand(Stringasql, DBsys, DBsysTran)
            If (Gruppo.Codice & "") <> "" Then cmd.Parameters.AddWithValue("CODICE", Gruppo.Codice)
            cmd.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(Gruppo.Descrizione & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("GRUPPOAZIENDE", Utility.ValidateString(Gruppo.GruppoAziende & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("EMAIL", Utility.ValidateString(Gruppo.EMail, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            ' An insert that affects no rows is treated as a failure. The wrapper then rolls back
            ' the transaction.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_inseriscigruppo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates description, email, audit user and timestamp for one group code on a plain
    ''' connection with no transaction. Exactly one row must change; zero matches or several matches
    ''' return False.
    ''' </summary>
    Public Function ModificaGruppo(Login As StrutturaLogin, Gruppo As StrutturaGruppo) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Stringasql As String = "UPDATE an_gruppi"
            Stringasql &= " SET DESCRIZIONE=?,PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA='GestionePegasoWeb',EMAIL=?"
            Stringasql &= " WHERE CODICE=?"
            Dim cm As OdbcCommand = New OdbcCommand(Stringasql, DBsys)
            cm.Parameters.AddWithValue("DESCRIZIONE", Gruppo.Descrizione & "")
            cm.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cm.Parameters.AddWithValue("EMAIL", Utility.ValidateString(Gruppo.EMail, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cm.Parameters.AddWithValue("CODICE", Gruppo.Codice & "")
            If cm.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificagruppo")
            DBsys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Marks a group as cancelled by having Utility.SetFlag write "A" into STATO for the matching
    ''' CODICE. The call succeeds only when SetFlag reports exactly one affected row. The condition
    ''' is passed as SQL text rather than as a parameter.
    ''' </summary>
    Public Function AnnullaGruppo(Login As StrutturaLogin, CodiceGruppo As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim Condizione As New StringCollection
            Condizione.Add("CODICE='" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.NoSpace) & "'")
            If Utility.SetFlag(Login.DBString, "an_gruppi", "A", "STATO", Condizione) <> 1 Then Throw New Exception("er_annullagruppo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reverses AnnullaGruppo by setting STATO back to an empty string for the code. Its failure
    ''' message is the same er_annullagruppo text.
    ''' </summary>
    Public Function RipristinaGruppo(Login As StrutturaLogin, CodiceGruppo As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim Condizione As New StringCollection
            Condizione.Add("CODICE='" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.NoSpace) & "'")
            If Utility.SetFlag(Login.DBString, "an_gruppi", "", "STATO", Condizione) <> 1 Then Throw New Exception("er_annullagruppo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the user codes of the group. The result is Nothing on
    ''' error and an empty list when nobody matches.
    ''' </summary>
    Public Function RecuperaUtentiGruppo(CodiceGruppo As String, Optional Azienda As String = "") As ArrayList
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Dim Risultato As ArrayList = RecuperaUtentiGruppo(DBsys, Nothing, CodiceGruppo, Azienda)
            DBsys.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    Public Function RecuperaUtentiGruppo(ByRef DBsys As OdbcConnection, CodiceGruppo As String, Optional Azienda As String = "") As ArrayList
        Try
            Return RecuperaUtentiGruppo(DBsys, Nothing, CodiceGruppo, Azienda)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects UTENTE from access rows whose STATO is null or empty, for one company and one group.
    ''' Each value is added to the ArrayList as the raw column object, in the order the rows arrive.
    ''' </summary>
    Public Function RecuperaUtentiGruppo(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, CodiceGruppo As String, Optional Azienda As String = "") As ArrayList
        Try
            Dim ArrayUtenti As New ArrayList

            Dim Stringasql As String = "SELECT UTENTE FROM pw_accessi WHERE (STATO IS NULL OR STATO = '')"
            Stringasql &= " AND AZIENDA = ?"
            Stringasql &= " AND GRUPPO = ?"
            Dim cmd As OdbcCommand = Nothing
            If DBsysTran Is Nothing Then
                cmd = New OdbcCommand(Stringasql, DBsys)
            Else
                cmd = New OdbcCommand(Stringasql, DBsys, DBsysTran)
            End If
            ' A blank or whitespace-only Azienda falls back to Login.Azienda. For example, "  "
            ' trims to "" and the login's company is used, while "002" is used as given.
            cmd.Parameters.AddWithValue("AZIENDA", If((Azienda & "").Trim = "", Login.Azienda, Azienda) & "")
            cmd.Parameters.AddWithValue("GRUPPO", Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As IEnumerator
            RigheDati = dt.Rows.GetEnumerator
            Do While RigheDati.MoveNext
                Dim Riga = RigheDati.Current
                ArrayUtenti.Add(Riga("UTENTE"))
            Loop
            Return ArrayUtenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Accessi"
    ''' <summary>
    ''' Maps the current row with CInt, CStr and CBool directly on the column values. A DBNull in
    ''' any of these columns makes the conversion throw, so that row yields Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaAccesso(RigheDati As IEnumerator) As StrutturaAccesso
        Try
            Dim Riga = RigheDati.Current
            Return New StrutturaAccesso With {
                                    .Chiave = CInt(Riga("CHIAVE")),
                                    .Azienda = CStr(Riga("AZIENDA")),
                                    .Gruppo = CStr(Riga("GRUPPO")),
                                    .Utente = CStr(Riga("UTENTE")),
                                    .Stato = CStr(Riga("STATO")),
                                    .ProgrammaAvvio = CStr(Riga("PROGRAMMA")),
                                    .TimeOut = CInt(Riga("TIMEOUT")),
                                    .Pagina = CInt(Riga("PAGINA")),
                                    .CentroDiCostoDefault = CStr(Riga("CDICOSTODEFAULT")),
                                    .Predefinito = CBool(Riga("PREDEFINITO"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs InserisciAccesso in its own transaction, so the access row and any default-access
    ''' update are committed together or rolled back together.
    ''' </summary>
    Public Function InserisciAccesso(Login As StrutturaLogin, Accesso As StrutturaAccesso) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction
            Dim Risultato As Boolean
            Risultato = InserisciAccesso(Login, DBsys, DBsysTran, Accesso)
            If Risultato = False Then Throw New Exception("impossible creare accesso")
            DBsysTran.Commit()
            DBsys.Close()
            Return True
        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' The public core, which a caller can combine with other work inside its own transaction.
    ''' TimeOut, Pagina and the Predefinito flag are written into the SQL text as literals. All
    ''' other values are bound through positional ? markers.
    ''' </summary>
    Public Function InserisciAccesso(Login As StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Accesso As StrutturaAccesso) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim Stringasql As String = "INSERT INTO pw_accessi (CHIAVE, PWDATA,STATO,INUSE,USERINUSE,PRGINUSE,UTENTE,AZIENDA,GRUPPO,CDICOSTODEFAULT,PROGRAMMA,TIMEOUT,PAGINA,GRUPPOAZIENDE,PWUTENTE,PWPROGRAMMA,PREDEFINITO)"
            ' The key is computed inside the INSERT itself: with an existing maximum CHIAVE of 17
            ' the new row gets 18, and on an empty table MAX returns NULL, which COALESCE turns
            ' into 1.
            Stringasql &= " VALUES((SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_accessi AS NEWK),CURRENT_TIMESTAMP,'',0,'','',"
            Stringasql &= "?,"
            Stringasql &= "?,"
            Stringasql &= "?,"
            Stringasql &= "?,"
            ' An empty ProgrammaAvvio defaults to "DESKTOP".
            Dim Programma As String = "DESKTOP"
            If Accesso.ProgrammaAvvio <> "" Then Programma = Accesso.ProgrammaAvvio
            Stringasql &= "?,"
            Stringasql &= Accesso.TimeOut & ","
            ' With Option Strict Off the string "1" converts to the integer 1. Comparing an
            ' Integer with Nothing compares it with 0, so a Pagina of 0 becomes 1 while 3 stays 3.
            Dim Pagina As Integer = "1"
            If Accesso.Pagina <> Nothing Then Pagina = Accesso.Pagina
            Stringasql &= Pagina & ",?,?,'GestionePegasoWeb', " & Utility.Convert_BooleanToInt(Accesso.Predefinito) & ")"
            Dim cmd As OdbcCommand = New OdbcCommand(Stringasql, DBsys, DBsysTran)
            cmd.Parameters.AddWithValue("UTENTE", Utility.ValidateString(Accesso.Utente & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("AZIENDA", Utility.ValidateString(Accesso.Azienda & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("GRUPPO", Utility.ValidateString(Accesso.Gruppo & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("CDICOSTODEFAULT", Utility.ValidateString(Accesso.CentroDiCostoDefault & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            cmd.Parameters.AddWithValue("PROGRAMMA", Utility.ValidateString(Programma, TelnoVan.TelnoVan.MatchType.NoSpace) & "")
            ' GRUPPOAZIENDE comes from the caller's login, not from Accesso, and PWUTENTE records
            ' the logged-in user.
            cmd.Parameters.AddWithValue("GRUPPOAZIENDE", Login.GruppoAzienda & "")
            cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_inserisciaccesso")
            ' When the new access is marked as default, AggiornaAccessoPredefinito runs for the
            ' same user, group and company inside the same transaction. Its failure throws, and
            ' the wrapper then rolls back the insert as well.
            If Accesso.Predefinito Then
                If AggiornaAccessoPredefinito(DBsys, DBsysTran, Accesso.Utente, Accesso.Gruppo, Accesso.Azienda) = False Then Throw New Exception("er_AggiornaAccessoPredefinito_" & Accesso.Utente & "_" & Accesso.Gruppo & "_" & Accesso.Azienda)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
