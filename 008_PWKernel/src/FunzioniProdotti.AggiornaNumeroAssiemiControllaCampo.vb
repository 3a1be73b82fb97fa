' Writes product-level figures to the an_prod table and reads single product fields back. The
' record's bill-of-materials child and parent counts, valid as of today, are computed and stored.
' A named column of a product can be checked for a non-blank value, and recoding a product code is
' wrapped in a transaction. Overloads without a connection open one from Login.DBAziendaString and
' delegate to the overload taking a connection and transaction. Writing wrappers commit only when
' the delegate returns True. Every method logs errors through Utility.LogRecord and returns False
' instead of rethrowing.
Imports System.Data.Odbc

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Owns its connection and transaction; the inner overload never commits, so this wrapper
    ''' decides between commit and rollback.
    ''' </summary>
    Public Function AggiornaNumeroComponetiNumeroAssiemi(ByVal CodiceProdotto As String) As Boolean
        Dim Conn As New OdbcConnection
        Dim ConnTrans As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ConnTrans = Conn.BeginTransaction
            ' The inner overload signals failure by returning False, so throwing here routes
            ' control to the rollback in the Catch block.
            If AggiornaNumeroComponetiNumeroAssiemi(Conn, ConnTrans, CodiceProdotto) = False Then Throw New Exception("er_AggiornaNumeroComponetiNumeroAssiemi")
            ConnTrans.Commit()

            Conn.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If ConnTrans IsNot Nothing Then ConnTrans.Rollback()
            Return False
        Finally
            ' Closes the connection when an exception skipped the normal Close.
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and leaves committing to the caller.
    ''' </summary>
    Public Function AggiornaNumeroComponetiNumeroAssiemi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim Fdb As New FunzioniDistintaBase(Login)
            ' Today's date is passed as an integer in yyyyMMdd form, so only links valid today are
            ' counted; with 5 children and 2 parents the update stores NUMEROCOMPONENTI=5 and
            ' NUMEROASSIEMI=2.
            Dim NumeroComponenti As Integer = Fdb.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, CInt(DateTime.Now.ToString("yyyyMMdd")), "", 1D, False).Count
            Dim NumeroAssiemi As Integer = Fdb.RecuperaPadri(DBdata, DBdataTran, CodiceProdotto, CInt(DateTime.Now.ToString("yyyyMMdd"))).Count
            If AggiornaNumeroComponetiNumeroAssiemi_Dati(DBdata, DBdataTran, CodiceProdotto, NumeroComponenti, NumeroAssiemi) = False Then Throw New Exception("er_AggiornaNumeroComponetiNumeroAssiemi")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps the row with the current user, program tab and time, and stores both counts.
    ''' </summary>
    Private Function AggiornaNumeroComponetiNumeroAssiemi_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal NumeroComponenti As Integer, ByVal NumeroAssiemi As Integer) As Boolean
        Try
            Dim QUERY As String = "UPDATE an_prod"
            QUERY &= " SET PWDATA=CURRENT_TIMESTAMP,"
            QUERY &= " PWUTENTE=?,"
            QUERY &= " PWPROGRAMMA=?,"
            ' The counts are concatenated as integer text, while the three ? placeholders are
            ' filled positionally.
            QUERY &= " NUMEROCOMPONENTI=" & CStr(NumeroComponenti) & ","
            QUERY &= " NUMEROASSIEMI=" & CStr(NumeroAssiemi)
            QUERY &= " WHERE CODICE=?"
            Dim Comando As New OdbcCommand(QUERY, DBdata, DBdataTran)
            ' ODBC ignores parameter names, so these AddWithValue calls must stay in the same
            ' order as the ? markers in the query.
            Comando.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Comando.Parameters.AddWithValue("CODICE", If(CodiceProdotto, ""))
            ' Zero rows (unknown code) or several rows both count as failure, which makes the
            ' wrapper roll back.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaNumeroComponetiNumeroAssiemi_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Read-only check, so no transaction is opened.
    ''' </summary>
    Public Function ControllaCampoProdotto(ByVal CodiceProdotto As String, ByVal CampoDaControllare As String) As Boolean
        Dim Conn As New OdbcConnection

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Dim myReturn As Boolean = ControllaCampoProdotto(Conn, Nothing, CodiceProdotto, CampoDaControllare)

            Conn.Close()
            Return myReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check with no transaction, for callers that already hold an open connection.
    ''' </summary>
    Public Function ControllaCampoProdotto(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CampoDaControllare As String) As Boolean
        Try
            Return ControllaCampoProdotto(DBdata, Nothing, CodiceProdotto, CampoDaControllare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ControllaCampoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CampoDaControllare As String) As Boolean
        Try
            Dim Risultato As String = ""
            Dim Sql As String = "SELECT * FROM an_prod WHERE CODICE=?"
            Dim cmd As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is supplied.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("CODICE", If(CodiceProdotto, ""))
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            ' An empty or nonexistent column name yields False through the logged exception.
            If String.IsNullOrEmpty(CampoDaControllare) OrElse Not dt.Columns.Contains(CampoDaControllare) Then Throw New Exception("er_ControllaCampoProdotto")
            Dim rowsEnum As IEnumerator = dt.Rows.GetEnumerator
            ' With several matching rows the last row's value wins; with no rows Risultato stays
            ' empty and the method returns False.
            While rowsEnum.MoveNext
                ' A database NULL cannot be converted by CStr, so it throws and the Catch returns
                ' False.
                Risultato = CStr(rowsEnum.Current(CampoDaControllare))
            End While
            If CStr(Risultato).Trim = "" Then Return False
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the recode in one transaction so a failure leaves the old code untouched.
    ''' </summary>
    Public Function RicodificaProdotto(ByVal OldCodice As String, ByVal NewCodice As String) As Boolean
        Dim Conn As New OdbcConnection
        Dim ConnTrans As OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            ConnTrans = Conn.BeginTransaction()
            ' The exception text carries both codes so the log shows which recode failed.
            If RicodificaProdotto(Conn, ConnTrans, OldCodice, NewCodice) = False Then Throw New Exception("er_RicodificaProdotto_OLD_" & OldCodice & "_NEW_" & NewCodice)
            ConnTrans.Commit()

            Conn.Close()
            Return True
        Catch ex As Exception
            If ConnTrans IsNot Nothing Then ConnTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Function

End Class
