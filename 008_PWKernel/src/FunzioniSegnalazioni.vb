' Reads, inserts, marks as read and deletes rows of the pw_segnalazioni table over ODBC, mapping
' each row into the Segnalazione structure. Most operations come in pairs: one overload opens its
' own connection from Login.DBString (and, for writes, its own transaction), and it delegates to
' an overload that takes an already open connection and transaction, so a caller can put several
' operations in one unit of work. Every method catches its own exceptions and hands them to
' Utility.LogRecord, so callers get False, Nothing or a default structure instead of an exception.
' The per-application insert runs the single insert once per enabled access inside one shared
' transaction.
Imports System.Data.Odbc
Public Class FunzioniSegnalazioni
    ''' <summary>
    ''' Login is only assigned when the constructor receives a value; the methods read DBString,
    ''' Azienda, Utente and ApplicazioneDelTab from it.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    '#######################################################################################################################################
    Structure Segnalazione
        Dim ChiaveSegnalazione As String
        ''' <summary>
        ''' Holds the eight-digit yyyyMMdd number that the insert writes, not a Date.
        ''' </summary>
        Dim DataCreazione As Integer
        Dim Argomento As String
        Dim Messaggio As String
        Dim Nota As String
        Dim Link As String
        Dim UtenteDestinatario As String
        Dim GruppoDestinatario As String
        Dim AziendaDestinatario As String
    End Structure
    '----------------------------------------------------------------------------------------------------------------------------------------
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        If LoginValue IsNot Nothing Then Login = LoginValue
        ' Utility is built from Login even when the constructor received Nothing.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    '----------------------------------------------------------------------------------------------------------------------------------------
    Private Function RiempiStrutturaSegnalazione(ByRef RigheDati As System.Collections.IEnumerator) As Segnalazione
        Try
            Dim DatiSegnalazione As Segnalazione
            DatiSegnalazione.ChiaveSegnalazione = RigheDati.Current("CHIAVE")
            DatiSegnalazione.DataCreazione = RigheDati.Current("DATACREAZIONE")
            DatiSegnalazione.Argomento = RigheDati.Current("ARGOMENTO")
            DatiSegnalazione.Messaggio = RigheDati.Current("MESSAGGIO")
            DatiSegnalazione.Nota = RigheDati.Current("NOTA")
            DatiSegnalazione.Link = RigheDati.Current("LINK")
            DatiSegnalazione.UtenteDestinatario = RigheDati.Current("UTENTEDESTINATARIO")
            DatiSegnalazione.GruppoDestinatario = RigheDati.Current("GRUPPODESTINATARIO")
            DatiSegnalazione.AziendaDestinatario = RigheDati.Current("AZIENDADESTINATARIO")
            Return DatiSegnalazione
        Catch Err As Exception
            Utility.LogRecord(Err)
        End Try
    End Function
    '-------------------------------------------------------------------------------------------
    Public Function PrelevaSegnalazione(ByVal ChiaveSegnalazione As Integer) As Segnalazione
        ' Opens a dedicated connection without a transaction, for single reads by key.
        Dim DBSys As New OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()


            ' Assigning to the function name sets the return value; the Exit Function just after
            ' it returns that value.
            PrelevaSegnalazione = PrelevaSegnalazione(DBSys, ChiaveSegnalazione)

            DBSys.Close()
            Exit Function
        Catch Err As Exception
            ' After a logged failure the function returns the default Segnalazione, which looks
            ' the same as a key that was not found.
            Utility.LogRecord(Err)
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------------------------
    Public Function PrelevaSegnalazione(ByRef DBsys As OdbcConnection, ByVal ChiaveSegnalazione As Integer) As Segnalazione
        Try
            Dim DatiSegnalazione As Segnalazione
            ' For a structure, Nothing means all fields are empty or zero, and that is what is
            ' returned when no row matches.
            DatiSegnalazione = Nothing

            ' The integer key is written into the SQL text as a quoted literal, so the database
            ' compares it as text against CHIAVE.
            Dim SQLQuery = "SELECT *  FROM pw_segnalazioni WHERE CHIAVE='" & ChiaveSegnalazione & "'"
            Dim SQLDA As OdbcDataAdapter = New OdbcDataAdapter(SQLQuery, DBsys)
            Dim RigheDati As DataTable = New DataTable
            SQLDA.Fill(RigheDati)
            Dim SQLDREnum As IEnumerator = RigheDati.Rows.GetEnumerator()
            ' Each row overwrites the previous one, so if several rows share the key, the last row
            ' filled wins.
            While SQLDREnum.MoveNext()
                DatiSegnalazione = RiempiStrutturaSegnalazione(SQLDREnum)
            End While
            Return DatiSegnalazione
        Catch Err As Exception
            Utility.LogRecord(Err)
        End Try
    End Function
    '-------------------------------------------------------------------------------------------
    Public Function PrelevaSegnalazioni(ByVal ChiaveCollegamento As String, ByVal ParametroCollegamento As String) As System.Collections.ArrayList
        Dim DBsys As New OdbcConnection
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            Dim Lista As System.Collections.ArrayList
            Lista = PrelevaSegnalazioni(DBsys, Nothing, ChiaveCollegamento, ParametroCollegamento)

            DBsys.Close()
            Return Lista

        Catch Err As Exception
            Utility.LogRecord(Err)
            Return Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------------------------
    Public Function PrelevaSegnalazioni(ByRef DBsys As OdbcConnection, ByVal ChiaveCollegamento As String, ByVal ParametroCollegamento As String) As System.Collections.ArrayList
        Try
            PrelevaSegnalazioni = PrelevaSegnalazioni(DBsys, Nothing, ChiaveCollegamento, ParametroCollegamento)
        Catch Err As Exception
            Utility.LogRecord(Err)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an ArrayList of boxed Segnalazione values: an empty list when nothing matches, and
    ''' Nothing when the query fails.
    ''' </summary>
    Public Function PrelevaSegnalazioni(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal ChiaveCollegamento As String, ByVal ParametroCollegamento As String) As System.Collections.ArrayList
        Try
            Dim Lista As New System.Collections.ArrayList

            Dim SQLQuery = "SELECT *  FROM pw_segnalazioni WHERE CHIAVECOLLEGAMENTO=?"
            SQLQuery += " AND PARAMETROCOLLEGAMENTO=?"

            Dim SQLDC As OdbcCommand = Nothing
            ' When the connection has a pending transaction, ADO.NET requires the command to be
            ' enlisted in it, so the three-argument constructor is used only when one is given.
            If DBsysTran Is Nothing Then
                SQLDC = New OdbcCommand(SQLQuery, DBsys)
            Else
                SQLDC = New OdbcCommand(SQLQuery, DBsys, DBsysTran)
            End If
            ' ODBC binds "?" placeholders by position, not by name, so these two AddWithValue
            ' calls must stay in the same order as in the WHERE clause. Nothing is sent as "", so
            ' it matches rows holding an empty string, not rows holding NULL.
            SQLDC.Parameters.AddWithValue("?", If(ChiaveCollegamento, ""))
            SQLDC.Parameters.AddWithValue("?", If(ParametroCollegamento, ""))
            Dim SQLDA As OdbcDataAdapter = New OdbcDataAdapter(SQLDC)
            Dim RigheDati As DataTable = New DataTable
            SQLDA.Fill(RigheDati)
            Dim SQLDREnum As IEnumerator = RigheDati.Rows.GetEnumerator()
            While SQLDREnum.MoveNext()
                Lista.Add(RiempiStrutturaSegnalazione(SQLDREnum))
            End While
            Return Lista

        Catch Err As Exception
            Utility.LogRecord(Err)
            Return Nothing
        End Try
    End Function
    '=======================================================================================================================================
    Public Function InserisciSegnalazione(Argomento As String, Messaggio As String, Link As String, Nota As String, UtenteDestinatario As String, GruppoDestinatario As String, AziendaDestinatario As String, UtenteCreatore As String, ProgrammaCreatore As String, ChiaveCollegamento As String, ParametroCollegamento As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Dim rit As Boolean
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Transazione = DBSys.BeginTransaction
            rit = InserisciSegnalazione(DBSys, Transazione, Argomento, Messaggio, Link, Nota, UtenteDestinatario, GruppoDestinatario, AziendaDestinatario,
                                        UtenteCreatore, ProgrammaCreatore, ChiaveCollegamento, ParametroCollegamento)
            Transazione.Commit()
            DBSys.Close()
            Return rit
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Function InserisciSegnalazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Argomento As String, Messaggio As String, Link As String, Nota As String, UtenteDestinatario As String, GruppoDestinatario As String, AziendaDestinatario As String, UtenteCreatore As String, ProgrammaCreatore As String, ChiaveCollegamento As String, ParametroCollegamento As String) As Boolean
        Try

            Dim SQLQuery As String
            ' The new key is MAX(CHIAVE)+1, read inside the same transaction: for example, if the
            ' current maximum is 41, the row gets 42. On an empty table MAX returns DBNull and the
            ' key starts at 1.
            SQLQuery = "SELECT MAX(CHIAVE) FROM pw_segnalazioni"
            Dim DBCom As New OdbcCommand(SQLQuery, DBsys, DBsysTran)
            Dim Chiave As Object
            Chiave = DBCom.ExecuteScalar
            Dim nuovaChiave As Integer = 1
            If Chiave IsNot DBNull.Value Then
                nuovaChiave = Integer.Parse(Chiave) + 1
            End If
            ' The 20 columns pair up in order with the 20 VALUES entries built below. Fixed
            ' literals fill INUSE, USERINUSE, PRGINUSE, STATO, LETTO ('false'), CHIAVE and
            ' DATACREAZIONE; the twelve "?" placeholders take the bound parameters.
            SQLQuery = "INSERT INTO pw_segnalazioni (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ARGOMENTO,UTENTEDESTINATARIO,GRUPPODESTINATARIO,AZIENDADESTINATARIO,MESSAGGIO,LINK,LETTO,NOTA,DATACREAZIONE,CHIAVECOLLEGAMENTO,PARAMETROCOLLEGAMENTO) "
            SQLQuery += " VALUES(0,'','',"
            SQLQuery += "CURRENT_TIMESTAMP,?,?,"
            SQLQuery += "?,'',"
            SQLQuery += nuovaChiave & ","
            SQLQuery += "?,"
            SQLQuery += "?,"
            SQLQuery += "?,"
            SQLQuery += "?,"
            SQLQuery += "?,"
            SQLQuery += "?,"
            SQLQuery += "'false',"
            SQLQuery += "?,"
            ' DATACREAZIONE comes from the local clock of this process as an eight-digit yyyyMMdd
            ' number, while PWDATA uses the database's CURRENT_TIMESTAMP.
            SQLQuery += Date.Now.ToString("yyyyMMdd") & ","
            SQLQuery += "?,"
            SQLQuery += "?)"
            DBCom = New OdbcCommand(SQLQuery, DBsys, DBsysTran)
            ' The parameter order must match the placeholders: PWUTENTE, PWPROGRAMMA, DITTA,
            ' ARGOMENTO, the three recipient columns, MESSAGGIO, LINK, NOTA, CHIAVECOLLEGAMENTO,
            ' PARAMETROCOLLEGAMENTO. DITTA is taken from Login.Azienda, not from an argument, and
            ' every Nothing becomes "".
            DBCom.Parameters.AddWithValue("?", If(UtenteCreatore, ""))
            DBCom.Parameters.AddWithValue("?", If(ProgrammaCreatore, ""))
            DBCom.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DBCom.Parameters.AddWithValue("?", If(Argomento, ""))
            DBCom.Parameters.AddWithValue("?", If(UtenteDestinatario, ""))
            DBCom.Parameters.AddWithValue("?", If(GruppoDestinatario, ""))
            DBCom.Parameters.AddWithValue("?", If(AziendaDestinatario, ""))
            DBCom.Parameters.AddWithValue("?", If(Messaggio, ""))
            DBCom.Parameters.AddWithValue("?", If(Link, ""))
            DBCom.Parameters.AddWithValue("?", If(Nota, ""))
            DBCom.Parameters.AddWithValue("?", If(ChiaveCollegamento, ""))
            DBCom.Parameters.AddWithValue("?", If(ParametroCollegamento, ""))
            If DBCom.ExecuteNonQuery > 0 Then
                Return True
            Else
                ' If no row is affected, an exception is thrown with the SQL text, so the log
                ' shows the statement; the catch then turns it into False.
                Throw New Exception(SQLQuery)
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    '=======================================================================================================================================
    Public Function LeggiSegnalazione(Chiave As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Dim rit As Boolean
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Transazione = DBSys.BeginTransaction
            rit = LeggiSegnalazione(DBSys, Transazione, Chiave)
            Transazione.Commit()
            DBSys.Close()
            Return rit
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Function LeggiSegnalazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Chiave As String) As Boolean
        Try

            Dim SQLQuery As String

            ' Marks the row as read and refreshes PWDATA; running it again on a row already read
            ' still affects one row and returns True.
            SQLQuery = "UPDATE pw_segnalazioni SET PWDATA=CURRENT_TIMESTAMP,LETTO='true' WHERE CHIAVE=?"

            Dim DBCom As New OdbcCommand(SQLQuery, DBsys, DBsysTran)
            DBCom.Parameters.AddWithValue("?", If(Chiave, ""))
            If DBCom.ExecuteNonQuery > 0 Then
                Return True
            Else
                ' A key that matches no row counts as a failure, so the caller gets False.
                Throw New Exception("impossibile leggere segnalazione")
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    '=======================================================================================================================================
    Public Function EliminaSegnalazione(Chiave As String) As Boolean
        Dim DBSys As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Dim Rit As Boolean
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Transazione = DBSys.BeginTransaction
            Rit = EliminaSegnalazione(DBSys, Transazione, Chiave)
            Transazione.Commit()
            DBSys.Close()
            Return Rit
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Return False
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Function EliminaSegnalazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Chiave As String) As Boolean
        Try

            Dim SQLQuery As String

            SQLQuery = "DELETE FROM  pw_segnalazioni WHERE CHIAVE=?"

            Dim DBCom As New OdbcCommand(SQLQuery, DBsys, DBsysTran)
            DBCom.Parameters.AddWithValue("?", If(Chiave, ""))
            ' Deleting a key that no longer exists affects zero rows, so this method reports False
            ' for it.
            If DBCom.ExecuteNonQuery > 0 Then
                Return True
            Else
                Throw New Exception("impossibile eliminare segnalazione")
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    '======================================================================================================================================================
    Public Function InserisciSegnalazionePerAccessiAbilitatiAApplicazione(Applicazione As String, Argomento As String, Messaggio As String, Link As String, Nota As String, ChiaveCollegamento As String, ParametroCollegamento As String) As Boolean
        Dim DBsys As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            Transazione = DBsys.BeginTransaction()

            Dim ok As Boolean
            ok = InserisciSegnalazionePerAccessiAbilitatiAApplicazione(DBsys, Transazione, Applicazione, Argomento,
                                                                      Messaggio, Link, Nota, ChiaveCollegamento, ParametroCollegamento)
            If ok = False Then Throw New Exception("er_InserisciSegnalazionePerAccessiAbilitatiAApplicazione")

            Transazione.Commit()
            DBsys.Close()
            Return True
        Catch Err As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If Not DBsys.State = ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function
    '=======================================================================================================================================
    Public Function InserisciSegnalazionePerAccessiAbilitatiAApplicazione(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, Applicazione As String, Argomento As String, Messaggio As String, Link As String, Nota As String, ChiaveCollegamento As String, ParametroCollegamento As String) As Boolean
        Try

            '###################################################
            '# LEGGI LA LISTA DEGLI ACCESSI ABILITATI
            '###################################################
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ListaAccessi As System.Collections.ArrayList
            ' Each element is itself an ArrayList. Its index 0 is passed as the recipient user and
            ' its index 1 as the recipient group.
            ListaAccessi = FunzioniPW.RecuperaListaAccessiAbilitatiAApplicazione(DBsys, DBsysTran, Applicazione)
            ' scorro la lista
            For Each Accesso As System.Collections.ArrayList In ListaAccessi

                Dim ok As Boolean
                ' The recipient company is Login.Azienda, the creator is Login.Utente and the
                ' creating program is Login.ApplicazioneDelTab, so only user and group vary
                ' between copies.
                ok = InserisciSegnalazione(DBsys, DBsysTran, Argomento, Messaggio, Link, Nota, Accesso(0), Accesso(1), Login.Azienda, Login.Utente, Login.ApplicazioneDelTab, ChiaveCollegamento, ParametroCollegamento)
                ' The first failed insert stops the loop, leaving the earlier inserts for the
                ' caller's transaction to roll back.
                If ok = False Then Throw New Exception("er_InserisciSegnalazione")

            Next

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
End Class
