' Keeps the local pdpro00f production orders of a reparto in step with the AS400 copy, and manages
' a per-reparto edit lock stored as rows of pdpro00f_blkt. SincronizzaOrdiniAS400 and the
' overloads that take a connection and transaction work inside a transaction owned by the caller:
' on error they only log and return a failure value, and the caller must commit or roll back. The
' overloads without a connection open their own from Login.DBAziendaString, start a transaction,
' delegate to the matching overload, then commit, or roll back on failure.
' ImpostaModalitaRepartoProdMelrotro uses the lock check, BloccaRepartoProdMelrotro and
' SbloccaRecordRepartoProdMelrotro to choose between view and edit mode.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Replaces the local orders of Reparto (or of every reparto when Reparto is blank) with the
    ''' AS400 rows. It returns False after logging on any error and never commits or rolls back, so
    ''' a partial delete or insert stays pending in DBdataTran until the caller decides.
    ''' </summary>
    Public Function SincronizzaOrdiniAS400(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBAS400 As OdbcConnection, ByRef DBAS400Tran As OdbcTransaction, ByVal Reparto As String) As Boolean
        Try
            Dim PDproSelection As Collections.Specialized.StringCollection = Nothing
            If (Reparto & "").Trim <> "" Then
                PDproSelection = New Collections.Specialized.StringCollection
                ' Single quotes are doubled because this condition is built into SQL text, not
                ' bound as a parameter.
                PDproSelection.Add("PDFAM='" & Reparto.Replace("'", "''") & "'")
            End If
            ' The delete runs before any AS400 read; for a blank Reparto the selection stays
            ' Nothing. Only a negative count is a failure, so deleting zero rows is accepted.
            If Utility.DeleteRecord(DBdata, DBdataTran, "pdpro00f", PDproSelection, True) < 0 Then Throw New Exception("er_DeleteRecordPdpro00f")

            Dim FlagErr As FlagErrore = FlagErrore.NoErrore
            Dim ODBCcmd As OdbcCommand = Nothing

            ' The AS400 table is schema-qualified, while the UPDATE below targets the unqualified
            ' pdpro00f on the local connection.
            Dim cmdAS400Txt As String = "SELECT * FROM lannetia_fil.pdpro00f "
            If (Reparto & "").Trim <> "" Then
                cmdAS400Txt = cmdAS400Txt & " WHERE PDFAM=?"
            End If

            If DBAS400Tran Is Nothing Then
                ODBCcmd = New OdbcCommand(cmdAS400Txt, DBAS400)
            Else
                ODBCcmd = New OdbcCommand(cmdAS400Txt, DBAS400, DBAS400Tran)
            End If
            ' The parameter is added only when the WHERE placeholder was appended, so placeholders
            ' and parameters stay equal in number.
            If (Reparto & "").Trim <> "" Then ODBCcmd.Parameters.AddWithValue("?", Reparto)
            Dim DataAdap As OdbcDataAdapter = New OdbcDataAdapter(ODBCcmd)
            Dim DataTab As New DataTable
            ' The whole AS400 result is loaded into memory first, so the loop reads from the
            ' DataTable and no AS400 reader stays open while commands run on DBdata.
            DataAdap.Fill(DataTab)
            Dim RecAffected As Integer = DataTab.Rows.Count
            Dim dr As IDataReader
            dr = DataTab.CreateDataReader
            Do While dr.Read()
                ' Rows with PDATT = "A" only mark matching local rows with STATO 'A' and the audit
                ' fields; every other row goes through the insert call.
                If (dr("PDATT") & "").trim = "A" Then
                    cmdAS400Txt = "UPDATE pdpro00f"
                    cmdAS400Txt = cmdAS400Txt & " SET PWUTENTE=?,"
                    cmdAS400Txt = cmdAS400Txt & " PWDATA=CURRENT_TIMESTAMP,"
                    cmdAS400Txt = cmdAS400Txt & " PWPROGRAMMA=?,"
                    cmdAS400Txt = cmdAS400Txt & " STATO='A'"
                    ' The match uses PDPRG, PDSQF and the company, accepting rows whose DITTA is
                    ' the current company, empty or NULL; PDFAM is not part of the match.
                    cmdAS400Txt = cmdAS400Txt & " WHERE   PDPRG=? AND (DITTA=? OR DITTA='' OR DITTA IS NULL) AND PDSQF=?"
                    If DBdataTran Is Nothing Then
                        ODBCcmd = New OdbcCommand(cmdAS400Txt, DBdata)
                    Else
                        ODBCcmd = New OdbcCommand(cmdAS400Txt, DBdata, DBdataTran)
                    End If
                    ' ODBC placeholders are positional, so these values must be added in the same
                    ' order as the ? marks in the text above.
                    ODBCcmd.Parameters.AddWithValue("?", Login.Utente & "")
                    ODBCcmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
                    ODBCcmd.Parameters.AddWithValue("?", (dr("PDPRG") & "").trim)
                    ODBCcmd.Parameters.AddWithValue("?", Login.Azienda & "")
                    ODBCcmd.Parameters.AddWithValue("?", (dr("PDSQF") & "").trim)
                    ' The affected row count is ignored, so an update that matches no row is not
                    ' treated as an error.
                    ODBCcmd.ExecuteNonQuery()
                Else
                    ' Reset for each row; a PDERR other than "1", "2" or "3" (including blank)
                    ' maps to NoErrore.
                    FlagErr = FlagErrore.NoErrore
                    If (dr("PDERR") & "").trim = "1" Then
                        FlagErr = FlagErrore.Gravita1
                    ElseIf (dr("PDERR") & "").trim = "2" Then
                        FlagErr = FlagErrore.Gravita2
                    ElseIf (dr("PDERR") & "").trim = "3" Then
                        FlagErr = FlagErrore.Gravita3
                    End If

                    ' The insert must return a value above zero; zero or a negative result throws
                    ' and ends the whole sync. Text fields are trimmed, while date and numeric
                    ' fields such as PDNOC or PDDOP are passed as read.
                    If Not (InserisciOrdineProduzioneMELROTRO(DBdata, DBdataTran, (dr("PDPRG") & "").trim, (dr("PDFAM") & "").trim, (dr("PDPAR") & "").trim, (dr("PDDEP") & "").trim, dr("PDNOC"), dr("PDROC"), dr("PDDOC"), dr("PDCOC"), (dr("PDORP") & "").trim, (dr("PDLOT") & "").trim, (dr("PDCOM") & "").trim, (dr("PDCLI") & "").trim, (dr("PDRAS") & "").trim, dr("PDDOP"), (dr("PDLNP") & "").trim, dr("PDSEQ"), dr("PDDTP"), (dr("PDDEF") & "").trim, dr("PDORD"), dr("PDENT"), (dr("PDDSP") & "").trim, (dr("PDSCO") & "").trim, (dr("PDIMD") & "").trim, (dr("PDIMN") & "").trim, (dr("PDIMC") & "").trim, (dr("PDNT1") & "").trim, (dr("PDNT2") & "").trim, (dr("PDNT3") & "").trim, (dr("PDNT4") & "").trim, (dr("PDNT5") & "").trim, (dr("PDVDB") & "").trim, (dr("PDRAFF") & "").trim, (dr("PDALG") & "").trim, (dr("PDINC") & "").trim, (dr("PDIMI") & "").trim, (dr("PDIME") & "").trim, (dr("PDVAL") & "").trim, FlagErr, (dr("PDERD") & "").trim, (dr("PDDATM") & "").trim, (dr("PDTIMM") & "").trim, (dr("PDFLGM") & "").trim, (dr("PDTOL1") & "").trim, (dr("PDTOL2") & "").trim, (dr("PDQTL") & "").trim, (dr("PDINTM") & "").trim, (dr("PDSQF") & "").trim, "") > 0) Then Throw New Exception("er_InserisciRigaOrdineProdMelrotro")
                End If
            Loop
            Return True
        Catch ex As Exception
            ' No rollback here: the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock for Reparto in its own transaction and returns True only if the lock row
    ''' was inserted and committed.
    ''' </summary>
    Public Function BloccaRepartoProdMelrotro(ByVal Reparto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the inner overload becomes an exception so the catch rolls back the
            ' transaction.
            If BloccaRepartoProdMelrotro(DBdata, DBdataTran, Reparto) = False Then Throw New Exception("er_BloccaRepartoProdMelrotro_" & Reparto)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            ' The Finally close runs on both paths; on success the connection is already closed,
            ' so the check avoids a second close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the edit lock for Reparto inside the caller's transaction. It returns False if a lock
    ''' row already exists, and also when the insert fails.
    ''' </summary>
    Public Function BloccaRepartoProdMelrotro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Reparto As String) As Boolean
        Try
            Dim cmdTxt As String
            cmdTxt = "SELECT * FROM pdpro00f_blkt"
            cmdTxt = cmdTxt & " WHERE PDFAM='" & Utility.ValidateString(Reparto & "", TelnoVan.TelnoVan.MatchType.AllStringNoWildChars) & "'"
            Dim DBcmd As New OdbcCommand(cmdTxt, DBdata, DBdataTran)
            ' ExecuteScalar reads the first column of the first matching row; a value above zero
            ' means another lock already exists, and the method returns False without inserting.
            If DBcmd.ExecuteScalar() > 0 Then Return False

            ' The lock row records this session's Login.SessionID in USERINUSE, the tab program
            ' and the company; later release and ownership checks compare against USERINUSE.
            cmdTxt = "INSERT INTO pdpro00f_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PDFAM)"
            cmdTxt = cmdTxt & " VALUES(1,'" & Login.SessionID & "','" & Login.ApplicazioneDelTab & "',"
            cmdTxt = cmdTxt & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            cmdTxt = cmdTxt & "'" & Login.Azienda & "','',"
            cmdTxt = cmdTxt & "'" & Utility.ValidateString(Reparto, TelnoVan.TelnoVan.MatchType.AllStringNoWildChars) & "')"
            DBcmd = New OdbcCommand(cmdTxt, DBdata, DBdataTran)
            ' Exactly one inserted row is required; any other count throws and is logged, giving
            ' False.
            If DBcmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_BloccaRepartoProdMelrotro_" & Reparto)
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases lock rows in its own transaction, with the same selection rules as the overload
    ''' that takes a connection.
    ''' </summary>
    Public Function SbloccaRecordRepartoProdMelrotro(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID", Optional ByVal CodiceReparto As String = "") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If SbloccaRecordRepartoProdMelrotro(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, CodiceReparto) = False Then Throw New Exception("er_SbloccaRecordRepartoProdMelrotro")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes lock rows. With SbloccaInteroLogin, every row whose USERINUSE starts with
    ''' Login.IDLogin is removed, and SessionID and CodiceReparto are ignored. Otherwise the rows of
    ''' one session are removed, limited to one reparto when CodiceReparto is not empty.
    ''' </summary>
    Public Function SbloccaRecordRepartoProdMelrotro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID", Optional ByVal CodiceReparto As String = "") As Boolean
        Try
            Dim cmdTxt As String
            Dim Parametri As New List(Of String)
            cmdTxt = "DELETE FROM pdpro00f_blkt WHERE"
            If SbloccaInteroLogin = True Then
                cmdTxt = cmdTxt & " USERINUSE LIKE ?"
                Parametri.Add(Login.IDLogin & "%")
            Else
                ' "SessionID" is a marker default meaning the current Login.SessionID; any other
                ' value selects that session's locks.
                If SessionID = "SessionID" Then
                    cmdTxt = cmdTxt & " USERINUSE=?"
                    Parametri.Add(Login.SessionID & "")
                Else
                    cmdTxt = cmdTxt & " USERINUSE=?"
                    Parametri.Add(SessionID & "")
                End If
                If CodiceReparto <> "" Then
                    cmdTxt = cmdTxt & " AND PDFAM=?"
                    Parametri.Add(CodiceReparto)
                End If
            End If
            Dim DBcmd As New OdbcCommand(cmdTxt, DBdata, DBdataTran)
            ' Values were collected in the order their ? placeholders were appended, which ODBC
            ' positional binding needs.
            For Each Valore As String In Parametri
                DBcmd.Parameters.AddWithValue("?", Valore)
            Next
            ' Deleting zero rows still counts as success; only a negative count fails.
            If DBcmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_SbloccaRecordRepartoProdMelrotro")
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own transaction and returns the chosen mode. RecordLock is filled for the caller.
    ''' Because the inner overload catches its own errors, its failures are still followed by a
    ''' commit here.
    ''' </summary>
    Public Function ImpostaModalitaRepartoProdMelrotro(ByVal CodiceReparto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaRepartoProdMelrotro(DBdata, DBdataTran, CodiceReparto, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()
            Return Modalita
        Catch Ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            ' Nothing for this enum type yields its zero value, not an empty result.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses view or edit mode for the reparto card from the current lock and the requested mode,
    ''' which is compared case-insensitively. Example: with no lock and "modifica", a successful
    ''' lock gives Modifica; with this session's lock and "visualizza", a successful release gives
    ''' Visualizza. With the default empty request, the current state stays as is: own lock gives
    ''' Modifica, no lock gives Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaRepartoProdMelrotro(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction, ByVal CodiceReparto As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda

            Dim KeyToCheck As New Collections.Specialized.StringCollection
            KeyToCheck.Add("PDFAM='" & (CodiceReparto & "").Replace("'", "''") & "'")
            ' The lock check filters pdpro00f_blkt by PDFAM, with quotes doubled as in the sync
            ' selection, and returns the lock details to the caller through RecordLock.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, KeyToCheck, "pdpro00f_blkt", True)
            ' A lock held by another session always gives view mode; only this session's lock,
            ' identified by SessionID, allows edit mode.
            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    ' If releasing this session's own lock fails, the lock is still held, so the
                    ' mode stays Modifica.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        If SbloccaRecordRepartoProdMelrotro(DBdata, DBdataTran, False, , CodiceReparto) = True Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                ' With no lock, edit mode is granted only when this call manages to insert the
                ' lock row; otherwise it falls back to view mode.
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRepartoProdMelrotro(DBdata, DBdataTran, CodiceReparto) = True Then
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
            Return Modalita
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
