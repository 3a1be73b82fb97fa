' Deletes records of dt_timbr_regarr_conf by justification code, or updates their STATO flag
' through Utility.SetFlag. It also checks whether dt_timbr_eff_sto holds rows for an employee in a
' given calendar month. The overloads that take a connection, and optionally a transaction, do the
' actual work and leave commit and close to the caller. Where a wrapper without those parameters
' exists, it opens its own connection from Login.DBAziendaString, delegates, and closes it in
' Finally. Exceptions are logged with Login.Utente and turned into False or stResult.stError, so
' callers must check the return value.
Imports System.IO
Imports System.text
Imports System.Web.HttpUtility
Imports System.Security.Cryptography

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

    '-------------------------------------------------------------
    'Ripristina lo stato dei record di configsurazione Regarr
    '(Dichiara valido il record)
    Public Function RipristinaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, _
                                           ByRef DBDataTran As Odbc.OdbcTransaction, _
                                           ByVal CodGiustif As String) As Boolean

        Try
            ' The code is trimmed, and Nothing becomes empty through the concatenation with "". It
            ' then goes through ValidateString before being embedded as text in the WHERE
            ' condition.
            Dim myField As New System.Collections.Specialized.StringCollection
            '
            'preparo dove
            myField.Add("CODGIUSTIF = '" & _
                        Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Text) _
                        & "'")
            '
            'preparo update
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_regarr_conf", "", "STATO", myField) <> 1 Then
                ' Any result from SetFlag other than 1 counts as failure and is routed to the
                ' Catch.
                Throw New Exception("er_RipristinaConfigRegArr_" & CodGiustif)
            End If
            '
            Return True


        Catch ex As Exception
            ' The transaction belongs to the caller, so it is neither committed nor rolled back
            ' here.
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try


    End Function
    '-------------------------------------------------------------
    'Elimina il record
    Public Function EliminaConfigRegArr(ByVal CodGiustif As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The delete runs in a transaction owned by this wrapper, so only this method commits
            ' or rolls it back.
            DBDataTran = DBData.BeginTransaction
            '
            If Not EliminaConfigRegArr(DBData, DBDataTran, CodGiustif) Then Throw New Exception("er_EliminaConfigRegArr_" & CodGiustif)
            '
            DBDataTran.Commit()
            DBData.Close()
            '
            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' DBDataTran stays Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not (DBDataTran Is Nothing) Then DBDataTran.Rollback()

            Return False
        Finally
            ' This catches paths that leave the connection open, such as an exception; after the
            ' normal Close it is already closed.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        '
    End Function

    ''' <summary>
    ''' Works on the caller's connection and transaction and never commits, rolls back or closes
    ''' them.
    ''' </summary>
    Public Function EliminaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal CodGiustif As String) As Boolean

        Try
            Dim myField As New System.Collections.Specialized.StringCollection
            '
            'preparo where
            myField.Add("CODGIUSTIF = '" & _
                        Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Text) _
                        & "'")

            'preparo delete
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_regarr_conf", myField, True) <> 1 Then
                ' A delete count other than 1, whether no row or several, is reported as failure.
                Throw New Exception("er_EliminaConfigRegArr_" & CodGiustif)
            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
        '
    End Function
    '-------------------------------------------------------------
    'Controlla la presenza del cartellino ricalcolato per un mese
    Public Function ControllaPresenzaCartellinoRicalcolato(ByVal Dipendente As String, _
                                                           ByVal Anno As Integer, _
                                                           ByVal Mese As Integer) As stResult

        Dim DBData As New Odbc.OdbcConnection

        Try


            DBData.ConnectionString = Login.DBAziendaString
            ' No transaction is opened; the five-parameter overload receives Nothing and builds a
            ' plain command.
            DBData.Open()
            '
            'Call the overload procedure
            ControllaPresenzaCartellinoRicalcolato = ControllaPresenzaCartellinoRicalcolato(DBData, Nothing, Dipendente, Anno, Mese)
            '
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' A connection failure also ends here and returns stError.
            Return stResult.stError
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Serves callers with an open connection but no transaction, forwarding Nothing to the full
    ''' overload.
    ''' </summary>
    Public Function ControllaPresenzaCartellinoRicalcolato(ByRef DBData As Odbc.OdbcConnection, _
                                                           ByVal Dipendente As String, _
                                                           ByVal Anno As Integer, _
                                                           ByVal Mese As Integer) As stResult

        Try

            '
            'Call the overload procedure
            ControllaPresenzaCartellinoRicalcolato = ControllaPresenzaCartellinoRicalcolato(DBData, Nothing, Dipendente, Anno, Mese)
            '

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return stResult.stError
        End Try
    End Function

    Public Function ControllaPresenzaCartellinoRicalcolato(ByRef DBData As Odbc.OdbcConnection, _
                                                           ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                           ByVal Dipendente As String, _
                                                           ByVal Anno As Integer, _
                                                           ByVal Mese As Integer) As stResult

        Try
            Dim mySQL As String
            ' Counts rows for the employee whose DITTA is null, empty or the logged-in company,
            ' and whose STATO is null or empty.
            mySQL = "SELECT COUNT(*) FROM dt_timbr_eff_sto " & _
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            mySQL &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Text) & "'"
            ' New Date throws for a month outside 1–12, which ends in stError. The upper bound is
            ' the first of the next month minus one day, so 28-, 29-, 30- and 31-day months are
            ' all covered. Both bounds go into the SQL as unquoted yyyyMMdd numbers.
            Dim myDa As Date = New Date(Anno, Mese, 1)
            mySQL &= " AND DATA >= " & myDa.ToString("yyyyMMdd") & " AND DATA <= " & myDa.AddMonths(1).AddDays(-1).ToString("yyyyMMdd")
            '
            Dim myCMD As Odbc.OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is passed, so the query can
            ' run inside a caller's pending transaction.
            If DBDataTran Is Nothing Then
                myCMD = New Odbc.OdbcCommand(mySQL, DBData)
            Else
                myCMD = New Odbc.OdbcCommand(mySQL, DBData, DBDataTran)
            End If
            ' ODBC matches the single ? placeholder by position, not by this name; a Nothing
            ' company becomes "".
            myCMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            '
            If myCMD.ExecuteScalar > 0 Then
                '
                Return stResult.stOK
            Else
                '
                Return stResult.stWarning
            End If
            '
        Catch ex As Exception
            ' The outcomes are stOK when at least one row exists, stWarning when none exist, and
            ' stError on any exception.
            Utility.LogRecord(ex, Login.Utente)

            Return stResult.stError
        End Try
    End Function
End Class
