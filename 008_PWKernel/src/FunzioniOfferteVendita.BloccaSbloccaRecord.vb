' Manages editing locks for sales offers so that only one session at a time can edit a given
' record. Header locks are kept on dt_offven_head rows through Utility.IsDBRecordLock and
' Utility.DBRecordLock. Locks for offers in transit are rows in dt_offven_blkt keyed by customer
' code, inserted and deleted with direct SQL. Every operation comes in two overloads: one opens a
' connection from Login.DBAziendaString, begins a transaction, calls the overload that takes an
' open connection and transaction, then commits or rolls back and closes. The inner overloads
' catch their own exceptions, log them, and report failure through the return value, so callers
' can chain several of them inside one shared transaction.
Imports System.Data.Odbc
Imports System.Web
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Runs the mode decision in its own transaction. The inner overload never throws, so the
    ''' commit runs whenever opening the connection succeeds. Any exception here rolls back and
    ''' falls back to view mode.
    ''' </summary>
    Public Function ImpostaModalitaOffertaVendita(ByVal ChiaveOfferta As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ImpostaModalitaOffertaVendita = ImpostaModalitaOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Decides whether the offer form opens in view or edit mode, acquiring or releasing the header
    ''' lock as a side effect. RecordLock is passed ByRef so the caller receives the current lock
    ''' state, including its holder. ModalitaDaImpostare is compared case-sensitively with
    ''' "visualizza" and "modifica"; any other value, including the default "", leaves the lock as
    ''' it is.
    ''' </summary>
    Public Function ImpostaModalitaOffertaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim ArrListWhere As New StringCollection()
            ' Every branch below assigns a real mode, so this enum default is never returned.
            ImpostaModalitaOffertaVendita = Nothing

            ' ChiaveOfferta is an Integer, so the quoted literal can only hold digits and a sign.
            ArrListWhere.Add("CHIAVE='" & ChiaveOfferta & "'")
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ArrListWhere, "dt_offven_head", True)
            If RecordLock.isLock Then
                ' The lock is ours only when its holder equals this session's id; a lock held by
                ' any other session forces view mode.
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare = "visualizza" Then
                        ' This call filters on session and program only, not on CHIAVE, so
                        ' returning to view mode releases every offer-header lock held by this
                        ' session. If the release fails, the form stays in edit mode.
                        If SbloccaRecord(DBdata, DBdataTran, False) Then
                            ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
                        Else
                            ImpostaModalitaOffertaVendita = ModalitaScheda.Modifica
                        End If
                    Else
                        ImpostaModalitaOffertaVendita = ModalitaScheda.Modifica
                    End If
                Else
                    ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
                End If
            Else
                ' The header is free: only an explicit "modifica" request takes the lock. Example:
                ' with ModalitaDaImpostare = "" the result is Visualizza and nothing is written.
                If ModalitaDaImpostare = "modifica" Then
                    If BloccaRecord(DBdata, DBdataTran, ChiaveOfferta) Then
                        ImpostaModalitaOffertaVendita = ModalitaScheda.Modifica
                    Else
                        ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
                    End If
                Else
                    ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOffertaVendita = ModalitaScheda.Visualizza
        End Try
    End Function
    ''' <summary>
    ''' Commits only when the inner call reports success; a False result rolls back whatever the
    ''' inner call wrote.
    ''' </summary>
    Public Function BloccaRecord(ByVal ChiaveOfferta As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            BloccaRecord = BloccaRecord(DBdata, DBdataTran, ChiaveOfferta)
            If BloccaRecord Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
            DBdata.Close()
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecord = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Takes the header lock for one offer within the caller's transaction. If the header is
    ''' already locked, it returns True without writing and without checking who holds the lock.
    ''' </summary>
    Public Function BloccaRecord(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOfferta As Integer) As Boolean
        Try
            Dim ArrListWhere As New StringCollection()

            ArrListWhere.Add("CHIAVE='" & ChiaveOfferta & "'")
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, ArrListWhere, "dt_offven_head", True).isLock Then
                ' The True passed here as the fifth argument is False in the release calls below.
                ' The session and program strings identify the lock holder. A False result is
                ' turned into an exception so that the shared catch logs it and returns False.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_offven_head", ArrListWhere, True, "SessionID", "GestioneOfferteVendita", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecord = False
        End Try
    End Function
    ''' <summary>
    ''' SessionID defaults to the sentinel text "SessionID", which the inner overload reads as "use
    ''' the current session".
    ''' </summary>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            SbloccaRecord = SbloccaRecord(DBdata, DBdataTran, SbloccaInteroLogin, SessionID)
            If SbloccaRecord Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
            DBdata.Close()

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecord = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Releases offer-header locks owned by this program. Three scopes are possible: every session
    ''' of the current login, the current session (sentinel value), or one explicitly named session.
    ''' </summary>
    Public Function SbloccaRecord(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ArrListWhere As New StringCollection()
            If SbloccaInteroLogin Then
                ' Prefix match on the login id: with IDLogin "ABC" the pattern is 'ABC%', which
                ' matches every USERINUSE value beginning with ABC.
                ArrListWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            ElseIf SessionID = "SessionID" Then
                ArrListWhere.Add("USERINUSE='" & Login.SessionID & "'")
            Else
                ' The caller-supplied session id is embedded as a literal, so single quotes are
                ' doubled; Nothing becomes an empty string.
                ArrListWhere.Add("USERINUSE='" & If(SessionID, "").Replace("'", "''") & "'")
            End If
            ' Limits the release to locks taken by this program, so locks taken by other programs
            ' are left alone.
            ArrListWhere.Add("PRGINUSE='GestioneOfferteVendita'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_offven_head", ArrListWhere, False, "SessionID", "GestioneOfferteVendita", True) Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecord = False
        End Try
    End Function

    ''' <summary>
    ''' Unlike BloccaRecord, a False result from the inner call is raised as an exception, so the
    ''' rollback happens in the catch block.
    ''' </summary>
    Public Function BloccaRecordOffertaInTransito(ByVal CodiceCliente As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not BloccaRecordOffertaInTransito(DBdata, DBdataTran, CodiceCliente) Then
                Throw New Exception("er_BloccaRecordOffertaInTransito")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordOffertaInTransito = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Locks an offer in transit by inserting a marker row for the customer in dt_offven_blkt. It
    ''' returns False when such a row already exists, and also on any error.
    ''' </summary>
    Public Function BloccaRecordOffertaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCliente As String) As Boolean
        Try
            Dim sSQL As String = "SELECT * FROM dt_offven_blkt"
            ' The customer code passes through ValidateString with the apex-free match type before
            ' being quoted; Nothing becomes an empty string.
            sSQL &= " WHERE CODICECLIENTE='" & Utility.ValidateString(If(CodiceCliente, ""), MatchType.AllCharsWithoutApexes) & "'"
            Dim DBCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ExecuteScalar returns the first column of the first matching row. When that value is
            ' above zero, the customer counts as already locked and nothing is inserted.
            If DBCommand.ExecuteScalar > 0 Then
                Return False
            End If
            ' The new row records the session in USERINUSE, the tab application as both PRGINUSE
            ' and PWPROGRAMMA, a server timestamp, the user, the company, an empty STATO and the
            ' customer code. The release overloads later find it by USERINUSE.
            sSQL = "INSERT INTO dt_offven_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICECLIENTE)"
            sSQL &= " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "'" & Login.Azienda & "','',"
            sSQL &= "'" & Utility.ValidateString(CodiceCliente, MatchType.AllCharsWithoutApexes) & "')"
            DBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success; any other count raises an exception,
            ' which is logged and turns into False.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_BloccaRecordOffertaInTransito")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            BloccaRecordOffertaInTransito = False
        End Try
    End Function
    ''' <summary>
    ''' Releases in-transit locks in a private transaction; a False result from the inner call is
    ''' raised so that the catch block rolls back.
    ''' </summary>
    Public Function SbloccaRecordOffertaInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SbloccaRecordOffertaInTransito(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordOffertaInTransito")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOffertaInTransito = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the in-transit marker rows for the selected session scope. This is the only
    ''' statement in the file that binds its value as an ODBC parameter instead of building it into
    ''' the SQL text.
    ''' </summary>
    Public Function SbloccaRecordOffertaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim sSQL As String = "DELETE FROM dt_offven_blkt WHERE"
            Dim UserInUse As String
            If SbloccaInteroLogin Then
                ' With SbloccaInteroLogin the parameter is the login id plus "%", so rows from
                ' every session of that login are deleted.
                sSQL &= " USERINUSE LIKE ?"
                UserInUse = Login.IDLogin & "%"
            ElseIf SessionID = "SessionID" Then
                sSQL &= " USERINUSE=?"
                UserInUse = Login.SessionID
            Else
                sSQL &= " USERINUSE=?"
                UserInUse = SessionID
            End If
            Dim DBCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("USERINUSE", If(UserInUse, ""))
            ' The affected-row count is not checked: deleting zero rows still returns True, so
            ' releasing a customer that was never locked succeeds.
            DBCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOffertaInTransito = False
        End Try
    End Function
    ''' <summary>
    ''' The in-transit counterpart of ImpostaModalitaOffertaVendita, run in its own transaction; an
    ''' exception rolls back and returns view mode.
    ''' </summary>
    Public Function ImpostaModalitaOffertaInTransito(ByVal CodiceCliente As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ImpostaModalitaOffertaInTransito = ImpostaModalitaOffertaInTransito(DBdata, DBdataTran, CodiceCliente, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same decision table as the header version, with two differences: the lock key is the
    ''' customer code in dt_offven_blkt, and the requested mode is lowercased, so "Modifica" also
    ''' matches. A Nothing mode would throw in ToLower; the catch turns that into view mode.
    ''' </summary>
    Public Function ImpostaModalitaOffertaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCliente As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim ArrListWhere As New StringCollection()
            ImpostaModalitaOffertaInTransito = Nothing

            ArrListWhere.Add("CODICECLIENTE='" & Utility.ValidateString(If(CodiceCliente, ""), MatchType.AllCharsWithoutApexes) & "'")
            ' Lock state is read through the generic helper on dt_offven_blkt, the same table
            ' whose rows BloccaRecordOffertaInTransito inserts.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ArrListWhere, "dt_offven_blkt", True)
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Without a session argument this deletes every in-transit row held by the
                        ' current session, not only the row for this customer.
                        If SbloccaRecordOffertaInTransito(DBdata, DBdataTran, False) Then
                            ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
                        Else
                            ImpostaModalitaOffertaInTransito = ModalitaScheda.Modifica
                        End If
                    Else
                        ImpostaModalitaOffertaInTransito = ModalitaScheda.Modifica
                    End If
                Else
                    ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' The lock check and the insert run in the same transaction; if another
                    ' session inserts first, the count check inside makes this return False and
                    ' the form opens in view mode.
                    If BloccaRecordOffertaInTransito(DBdata, DBdataTran, CodiceCliente) Then
                        ImpostaModalitaOffertaInTransito = ModalitaScheda.Modifica
                    Else
                        ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
                    End If
                Else
                    ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaOffertaInTransito = ModalitaScheda.Visualizza
        End Try
    End Function
    ''' <summary>
    ''' A header-lock release that raises on failure, so the rollback happens in the catch block
    ''' rather than through a tested return value.
    ''' </summary>
    Public Function SbloccaRecordOffertaVendita(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SbloccaRecordOffertaVendita(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordOffertaVendita")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOffertaVendita = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the same three-way USERINUSE filter and the same PRGINUSE restriction as
    ''' SbloccaRecord. The program-name argument passed to DBRecordLock here is
    ''' "GestioneOffertaVendita", while the filter still matches 'GestioneOfferteVendita'.
    ''' </summary>
    Public Function SbloccaRecordOffertaVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ArrListWhere As New StringCollection()
            If SbloccaInteroLogin Then
                ArrListWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            ElseIf SessionID = "SessionID" Then
                ArrListWhere.Add("USERINUSE='" & Login.SessionID & "'")
            Else
                ArrListWhere.Add("USERINUSE='" & If(SessionID, "").Replace("'", "''") & "'")
            End If

            ArrListWhere.Add("PRGINUSE='GestioneOfferteVendita'")
            ' A failed release is raised as "er_DBRecordLock"; it is logged and returned as False,
            ' not propagated.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_offven_head", ArrListWhere, False, "SessionID", "GestioneOffertaVendita", True) Then
                Throw New Exception("er_DBRecordLock")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            SbloccaRecordOffertaVendita = False
        End Try
    End Function

End Class
