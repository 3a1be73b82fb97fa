' Reads, inserts, updates and cancels rows of dt_fatfor_redcost. Each row links a source line
' (KFATTORI, KRIGAORI) to a destination line (KFATTDEST, KRIGADEST) under a shared KDISTRIBUZIONE,
' with a value, a method and a destination column. The reads here see only rows whose DITTA is
' empty, NULL or the logged-in company and whose STATO is empty or NULL; cancellation marks STATO
' through Utility.SetFlag instead of deleting. Short overloads open a connection from
' Login.DBAziendaString (plus a transaction for writes), delegate to the overload taking DBData
' and DBDataTran, then commit or roll back and close. The inner overloads never commit, so a
' caller can chain several of them inside one transaction; they log errors and report failure by
' returning False or Nothing.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI

Partial Public Class FunzioniFattureFornitore

#Region "Dichiarazioni"
#End Region

#Region "Funzioni x distribuzione costi"

    ''' <summary>
    ''' Builds one Distribuzione from all active rows sharing KDistribuzione, using the transaction
    ''' only when it is not Nothing. Each row adds its KRIGAORI and KRIGADEST once to two
    ''' comma-separated lists, while Metodo and Colonna come from the last row read. With no
    ''' matching rows the lists stay empty and Metodo and Colonna keep their default values. Any
    ''' error is logged and Nothing is returned.
    ''' </summary>
    Public Function RecuperaDatiDistribuzione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDistribuzione As Integer) As PWKernel.FunzioniFattureFornitore.Distribuzione

        Dim myException As Exception = Nothing

        Try

            Dim SQL As String
            SQL = "SELECT * FROM dt_fatfor_redcost"
            ' Login.Azienda has its single quotes doubled so it fits inside the SQL string
            ' literal; rows with an empty or NULL DITTA match whatever the current company is.
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')"
            ' Only rows with an empty or NULL STATO count as active, so rows already cancelled are
            ' left out.
            SQL = SQL & " AND (STATO IS NULL OR STATO = '') "
            SQL = SQL & " AND KDISTRIBUZIONE = " & KDistribuzione

            Dim cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(SQL, DBData)
            Else
                cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            End If

            ' The query runs on the caller's connection and transaction; a Nothing result becomes
            ' an exception so the catch block logs it together with the SQL text.
            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim aReturn As New FunzioniFattureFornitore.Distribuzione
            aReturn.KDistribuzione = KDistribuzione
            aReturn.ListaRigheFattOrigine = ""
            aReturn.ListaRigheFattDestinazione = ""

            Do While IEnum.MoveNext
                ' Wrapping both the list and the key in commas makes the test match whole entries
                ' only: with the list "15," the probe ",5," is not found in ",15,,", so 5 is still
                ' added.
                If ("," & aReturn.ListaRigheFattOrigine & ",").IndexOf("," & IEnum.Current("KRIGAORI") & ",") = -1 Then
                    ' Every added key is followed by a comma, so rows with KRIGAORI 5, 7, 5 leave
                    ' "5,7," here.
                    aReturn.ListaRigheFattOrigine &= IEnum.Current("KRIGAORI") & ","
                End If
                If ("," & aReturn.ListaRigheFattDestinazione & ",").IndexOf("," & IEnum.Current("KRIGADEST") & ",") = -1 Then
                    aReturn.ListaRigheFattDestinazione &= IEnum.Current("KRIGADEST") & ","
                End If
                ' Overwritten on every row, so the values of the last row read are the ones
                ' returned.
                aReturn.Metodo = IEnum.Current("METODO")
                aReturn.Colonna = IEnum.Current("COLONNADEST")
            Loop
            ' Removes the trailing separator, turning "5,7," into "5,7"; an empty list stays
            ' empty.
            aReturn.ListaRigheFattOrigine = aReturn.ListaRigheFattOrigine.TrimEnd(","c)
            aReturn.ListaRigheFattDestinazione = aReturn.ListaRigheFattDestinazione.TrimEnd(","c)

            Return aReturn

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        End Try

    End Function 'RecuperaDatiDistribuzione

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, searches without a transaction and
    ''' closes the connection in Finally, even when the inner call fails.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaOrigine(ByVal KFattOri As Integer, ByVal KRigaOri As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim aReturn As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione) = RecuperaListaDatiDistribuzioniDaOrigine(DBData, Nothing, KFattOri, KRigaOri)

            ' Closed here on success; the Finally block covers the failure path.
            DBData.Close()

            Return aReturn

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaOrigine

    ''' <summary>
    ''' Works on a connection the caller has already opened and leaves it open; no transaction is
    ''' passed on.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaOrigine(ByRef DBData As OdbcConnection, ByVal KFattOri As Integer, ByVal KRigaOri As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim myException As Exception = Nothing

        Try

            Return RecuperaListaDatiDistribuzioniDaOrigine(DBData, Nothing, KFattOri, KRigaOri)

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaOrigine

    ''' <summary>
    ''' Finds the distinct KDISTRIBUZIONE values of active rows for the given source keys, then
    ''' loads each one in full through RecuperaDatiDistribuzione on the same connection and
    ''' transaction. Each returned Distribuzione therefore lists every line of that distribution,
    ''' not only the row that matched the source. If one load returns Nothing, that Nothing is added
    ''' to the list as it is.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaOrigine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattOri As Integer, ByVal KRigaOri As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim myException As Exception = Nothing

        Try

            Dim SQL As String
            ' Each KDISTRIBUZIONE appears only once, as in the destination lookup.
            SQL = "SELECT DISTINCT KDISTRIBUZIONE FROM dt_fatfor_redcost"
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')"
            SQL = SQL & " AND (STATO IS NULL OR STATO = '') "
            ' A key of zero or less adds no filter. KFattOri 10 with KRigaOri 0 returns every
            ' distribution touching any line of source 10, and both zero return all active
            ' distributions visible to the company.
            If KFattOri > 0 Then
                SQL = SQL & " AND KFATTORI = " & KFattOri
            End If
            If KRigaOri > 0 Then
                SQL = SQL & " AND KRIGAORI = " & KRigaOri
            End If
            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim aReturn As New List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

            ' Each distribution found costs one more query, so N distinct KDISTRIBUZIONE values
            ' mean N+1 queries in total.
            Do While IEnum.MoveNext
                aReturn.Add(RecuperaDatiDistribuzione(DBData, DBDataTran, IEnum.Current("KDISTRIBUZIONE")))
            Loop

            Return aReturn

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaOrigine

    ''' <summary>
    ''' Same search as on the source side but filtered on the destination keys; opens and closes its
    ''' own connection.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaDestinazione(ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim aReturn As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione) = RecuperaListaDatiDistribuzioniDaDestinazione(DBData, Nothing, KFattDest, KRigaDest)

            DBData.Close()

            Return aReturn

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaDestinazione

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaDestinazione(ByRef DBData As OdbcConnection, ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim myException As Exception = Nothing

        Try

            Return RecuperaListaDatiDistribuzioniDaDestinazione(DBData, Nothing, KFattDest, KRigaDest)

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaDestinazione

    ''' <summary>
    ''' Mirror of the source-side lookup: it takes the distinct KDISTRIBUZIONE values of active rows
    ''' matching KFATTDEST and KRIGADEST and expands each one through RecuperaDatiDistribuzione.
    ''' </summary>
    Public Function RecuperaListaDatiDistribuzioniDaDestinazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

        Dim myException As Exception = Nothing

        Try

            Dim SQL As String
            SQL = "SELECT DISTINCT KDISTRIBUZIONE FROM dt_fatfor_redcost"
            SQL = SQL & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')"
            SQL = SQL & " AND (STATO IS NULL OR STATO = '') "
            ' As on the source side, a zero or negative key leaves its column unfiltered.
            If KFattDest > 0 Then
                SQL = SQL & " AND KFATTDEST = " & KFattDest
            End If
            If KRigaDest > 0 Then
                SQL = SQL & " AND KRIGADEST = " & KRigaDest
            End If
            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim aReturn As New List(Of PWKernel.FunzioniFattureFornitore.Distribuzione)

            Do While IEnum.MoveNext
                aReturn.Add(RecuperaDatiDistribuzione(DBData, DBDataTran, IEnum.Current("KDISTRIBUZIONE")))
            Loop

            Return aReturn

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return Nothing
        End Try

    End Function 'RecuperaListaDatiDistribuzioniDaDestinazione

    ''' <summary>
    ''' Inserts one distribution row in its own transaction and commits only if the inner overload
    ''' returns True; otherwise the exception is logged and the transaction rolled back.
    ''' </summary>
    Public Function InserisciDistibuzioneCosto(ByVal KDistribuzione As Integer, ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer, ByVal Valore As Decimal, ByVal Metodo As PWKernel.FunzioniFattureFornitore.MetodoDistCosti, ByVal Colonna As PWKernel.FunzioniFattureFornitore.ColonnaCostiAgg) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            ' The inner overload signals failure by returning False, so that result is turned into
            ' an exception to reach the rollback in the catch block.
            If Not InserisciDistibuzioneCosto(DBData, DBDataTran, KDistribuzione, KFattOri, KRigaOri, KFattDest, KRigaDest, Valore, Metodo, Colonna) Then Throw New Exception("er_InserisciDistibuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            'se tutto è andato bene committo
            DBDataTran.Commit()

            'chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection or starting the transaction
            ' failed, so rollback is attempted only once it exists.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'InserisciDistibuzioneCosto

    ''' <summary>
    ''' Writes one active row (STATO empty, INUSE 0) stamped with the current time, user, program
    ''' and company. It runs on the caller's connection and transaction and does not commit. It
    ''' returns True only when exactly one row was inserted.
    ''' </summary>
    Public Function InserisciDistibuzioneCosto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDistribuzione As Integer, ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer, ByVal Valore As Decimal, ByVal Metodo As PWKernel.FunzioniFattureFornitore.MetodoDistCosti, ByVal Colonna As PWKernel.FunzioniFattureFornitore.ColonnaCostiAgg) As Boolean

        Dim myException As Exception = Nothing

        Try

            Dim SQL As String
            SQL = "INSERT INTO dt_fatfor_redcost (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KDISTRIBUZIONE,KFATTORI,KRIGAORI,KFATTDEST,KRIGADEST,VALORE,METODO,COLONNADEST)"
            SQL = SQL & " VALUES (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' CHIAVE is the current maximum plus one, or 1 when the table has no rows; the
            ' subquery reads the same table under the alias NEWK.
            SQL = SQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_redcost AS NEWK),"
            SQL = SQL & KDistribuzione & ","
            SQL = SQL & KFattOri & ","
            SQL = SQL & KRigaOri & ","
            SQL = SQL & KFattDest & ","
            SQL = SQL & KRigaDest & ","
            ' Rounded to 6 decimals away from zero, so 1.2345675 becomes 1.234568; replacing the
            ' comma with a dot turns a culture's "1,5" into the SQL literal 1.5.
            SQL = SQL & Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' The enum values are concatenated as their underlying numbers.
            SQL = SQL & Metodo & ","
            SQL = SQL & Colonna
            SQL = SQL & ")"

            Dim cmd As OdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
            ' ODBC placeholders are positional, so these parameters must be added in the order of
            ' the ? marks: user, program, company. A Nothing login value is stored as an empty
            ' string.
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' Any row count other than one is treated as a failure and reported by returning
            ' False.
            If Not cmd.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciDistibuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try

    End Function 'InserisciDistibuzioneCosto

    ''' <summary>
    ''' Updates the value, method and column of one row in its own transaction, committing only when
    ''' the inner overload succeeds and rolling back otherwise.
    ''' </summary>
    Public Function ModificaDistibuzioneCosto(ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer, ByVal Valore As Decimal, ByVal Metodo As PWKernel.FunzioniFattureFornitore.MetodoDistCosti, ByVal Colonna As PWKernel.FunzioniFattureFornitore.ColonnaCostiAgg) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            If Not ModificaDistibuzioneCosto(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest, Valore, Metodo, Colonna) Then Throw New Exception("er_ModificaDistibuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            'se tutto è andato bene committo
            DBDataTran.Commit()

            'chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'ModificaDistibuzioneCosto

    ''' <summary>
    ''' Finds the row by its four line keys, not by KDISTRIBUZIONE or CHIAVE, and also refreshes
    ''' PWDATA, PWUTENTE and PWPROGRAMMA. It uses the caller's connection and transaction and does
    ''' not commit.
    ''' </summary>
    Public Function ModificaDistibuzioneCosto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer, ByVal Valore As Decimal, ByVal Metodo As PWKernel.FunzioniFattureFornitore.MetodoDistCosti, ByVal Colonna As PWKernel.FunzioniFattureFornitore.ColonnaCostiAgg) As Boolean

        Dim myException As Exception = Nothing

        Try

            Dim SQL As String
            SQL = "UPDATE dt_fatfor_redcost SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            SQL = SQL & " VALORE = " & Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQL = SQL & " METODO = " & Metodo & ","
            SQL = SQL & " COLONNADEST = " & Colonna
            ' The four line keys must match exactly one active row visible to the company.
            ' Any other count is treated as a failure.
            SQL = SQL & " WHERE KFATTORI = " & KFattOri & " AND KRIGAORI = " & KRigaOri & " AND KFATTDEST = " & KFattDest & " AND KRIGADEST = " & KRigaDest
            SQL = SQL & " AND (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            Dim cmd As OdbcCommand = New OdbcCommand(SQL, DBData, DBDataTran)
            ' The two SET placeholders come first and the DITTA placeholder of the WHERE clause
            ' last, matching the positional order of the ? marks.
            cmd.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            If Not cmd.ExecuteNonQuery = 1 Then Throw New Exception("er_ModificaDistibuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try

    End Function 'ModificaDistibuzioneCosto

    ''' <summary>
    ''' Cancels every row of one distribution in its own transaction, rolling back if the inner
    ''' overload reports failure.
    ''' </summary>
    Public Function AnnullaInteraDistribuzioneCosti(ByVal KDistribuzione As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaInteraDistribuzioneCosti(DBData, DBDataTran, KDistribuzione) Then Throw New Exception("er_AnnullaInteraDistribuzioneCosti_" & KDistribuzione)

            'se tutto è andato bene committo
            DBDataTran.Commit()

            'chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'AnnullaInteraDistribuzioneCosti

    ''' <summary>
    ''' Passes Utility.SetFlag the table, the flag "A", the column STATO and one condition selecting
    ''' the rows of KDistribuzione. The result must be greater than zero, so a distribution with no
    ''' matching row counts as a failure. On failure the caller's transaction can roll back any
    ''' earlier step.
    ''' </summary>
    Public Function AnnullaInteraDistribuzioneCosti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDistribuzione As Integer) As Boolean

        Dim myException As Exception = Nothing

        Try

            Dim aMyList As New Specialized.StringCollection
            aMyList.Add("KDISTRIBUZIONE = " & KDistribuzione & " AND STATO = ''")
            If Not Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_redcost", "A", "STATO", aMyList) > 0 Then Throw New Exception("er_AnnullaInteraDistribuzioneCosti_" & KDistribuzione)

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try

    End Function 'AnnullaInteraDistribuzioneCosti

    ''' <summary>
    ''' Cancels, in one transaction, every distribution row found for the given source and
    ''' destination keys.
    ''' </summary>
    Public Function AnnullaDistribuzioneCosti(ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaDistribuzioneCosti(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest) Then Throw New Exception("er_AnnullaDistribuzioneCosti_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            'se tutto è andato bene committo
            DBDataTran.Commit()

            'chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'AnnullaDistribuzioneCosti

    ''' <summary>
    ''' Lists the matching rows through RecuperaListaDistribuzioni, called with False and an empty
    ''' string, then cancels each one by its own four keys. KFattDest and KRigaDest default to 0
    ''' when omitted. An empty list cancels nothing and still returns True. The first failure stops
    ''' the loop and returns False, leaving the caller to roll back any rows already cancelled.
    ''' </summary>
    Public Function AnnullaDistribuzioneCosti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattOri As Integer, ByVal KRigaOri As Integer, Optional ByVal KFattDest As Integer = 0, Optional ByVal KRigaDest As Integer = 0) As Boolean

        Dim myException As Exception = Nothing

        Try

            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)

            Dim ListaDistribuzioni As List(Of PWKernel.FunzioniFattureFornitore.CostoDistribuito) = RecuperaListaDistribuzioni(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest, False, "")
            If ListaDistribuzioni Is Nothing Then Throw New Exception("er_RecuperaListaDistribuzioni_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)
            For Each Distribuzione As PWKernel.FunzioniFattureFornitore.CostoDistribuito In ListaDistribuzioni
                ' Each row is cancelled on its own, so each must match exactly one active row;
                ' otherwise the whole method fails.
                If Not AnnullaDistribuzioneCosto(DBData, DBDataTran, Distribuzione.KFattOri, Distribuzione.KRigaOri, Distribuzione.KFattDest, Distribuzione.KRigaDest) Then Throw New Exception("er_AnnullaDistribuzioneCosto_" & Distribuzione.KFattOri & "_" & Distribuzione.KRigaOri & "_" & Distribuzione.KFattDest & "_" & Distribuzione.KRigaDest)
            Next

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try

    End Function 'AnnullaDistribuzioneCosti

    ''' <summary>
    ''' Cancels a single row, identified by its four line keys, in its own transaction.
    ''' </summary>
    Public Function AnnullaDistribuzioneCosto(ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim myException As Exception = Nothing

        Try

            'imposto la connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transazione
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaDistribuzioneCosto(DBData, DBDataTran, KFattOri, KRigaOri, KFattDest, KRigaDest) Then Throw New Exception("er_AnnullaDistribuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            'se tutto è andato bene committo
            DBDataTran.Commit()

            'chiudo la connessione
            DBData.Close()

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function 'AnnullaDistribuzioneCosto

    ''' <summary>
    ''' Requires Utility.SetFlag to return exactly 1 for the condition built from the four keys.
    ''' Zero rows (already cancelled or missing) or more than one row both count as failure.
    ''' </summary>
    Public Function AnnullaDistribuzioneCosto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattOri As Integer, ByVal KRigaOri As Integer, ByVal KFattDest As Integer, ByVal KRigaDest As Integer) As Boolean

        Dim myException As Exception = Nothing

        Try

            Dim aMyList As New Specialized.StringCollection
            aMyList.Add("KFATTORI = " & KFattOri & " AND KRIGAORI = " & KRigaOri & " AND KFATTDEST = " & KFattDest & " AND KRIGADEST = " & KRigaDest & " AND STATO = ''")
            If Not Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_redcost", "A", "STATO", aMyList) = 1 Then Throw New Exception("er_AnnullaDistribuzioneCosto_" & KFattOri & "_" & KRigaOri & "_" & KFattDest & "_" & KRigaDest)

            Return True

        Catch ex As Exception
            myException = ex
            Utility.LogRecord(myException, Login.Utente)
            Return False
        End Try

    End Function 'AnnullaDistribuzioneCosto

#End Region

End Class
