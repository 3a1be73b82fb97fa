' Keeps rows of table elrelin_an_prod_cdalt, each keyed by client code, product code and
' alternative code: it inserts them, updates their quantities and value, sets STATO to "A" or
' deletes them. Most operations come in two overloads. One opens its own connection on
' Login.DBAziendaString inside a new transaction. The other works on a connection and transaction
' the caller supplies, so several changes can commit together. Inner overloads catch every
' exception, log it through Utility.LogRecord and return False; wrappers turn that False into an
' exception, roll back and return False. The Torravex import overloads wrap a product import in
' the same transaction pattern.
Imports System.Data.Odbc
Imports System.Globalization


Partial Public Class FunzioniMigrazioniDati


    ''' <summary>
    ''' Works only on a caller's connection and transaction. The three keys are trimmed, with
    ''' Nothing treated as empty, and passed through Utility.ValidateString; they then become quoted
    ''' equality conditions that Utility.SetFlag receives with the table name, the value "A" and the
    ''' column STATO. Rolling back after a False result is left to the caller.
    ''' </summary>
    Public Function AnnullaProdAltElrelin(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As Boolean
        Try
            Dim ListaWhere As New System.Collections.Specialized.StringCollection

            ListaWhere.Add("CODICEPRODOTTO='" & Utility.ValidateString(If(CodProd, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")
            ListaWhere.Add("CODCLIE='" & Utility.ValidateString(If(CodClie, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")
            ListaWhere.Add("CODICEALTERNATIVO='" & Utility.ValidateString(If(CodAlternativo, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")


            ' Anything other than exactly 1 from SetFlag counts as failure, including 0 when no
            ' row matches.
            If Utility.SetFlag(DBdata, DBdataTran, "elrelin_an_prod_cdalt", "A", "STATO", ListaWhere) <> 1 Then
                Throw New Exception("er_AnnullaProdAltElrelin_CodClie_" & CodClie & "_" & "_Prod_" & CodProd & "codPRodAlt_" & CodAlternativo)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the insert overload inside its own transaction and commits only when that overload
    ''' returns True. On failure the inner overload has already logged its exception; this wrapper
    ''' rolls back, logs its own message and returns False. The Finally block closes the connection
    ''' on every path.
    ''' </summary>
    Public Function InserisciProdAltElrelin(ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String,
                                         ByVal QtaDaMov As Integer, ByVal DataUltAgg As Integer, ByVal QtaPzConf As Integer, ByVal Valore As Decimal) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction starts only after Open succeeds, so if opening fails DBdataTran is
            ' still Nothing, which is why the catch checks it before rolling back.
            DBdataTran = DBdata.BeginTransaction


            If Not InserisciProdAltElrelin(DBdata, DBdataTran, CodClie, CodProd, CodAlternativo, QtaDaMov, DataUltAgg, QtaPzConf, Valore) Then
                Throw New Exception("er_InserisciProdAltElrelin" & CodProd & "_" & CodAlternativo & "_" & CodClie)
            End If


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

    ''' <summary>
    ''' The caller keeps ownership of the connection and transaction. With DBdataTran set to Nothing
    ''' the insert runs outside any transaction. The method returns True only when exactly one row
    ''' was inserted.
    ''' </summary>
    Public Function InserisciProdAltElrelin(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String,
                                         ByVal QtaDaMov As Integer, ByVal DataUltAgg As Integer, ByVal QtaPzConf As Integer, ByVal Valore As Decimal) As Boolean

        Dim Stringa As String

        Try

            Stringa = "INSERT INTO elrelin_an_prod_cdalt (" &
                        "INUSE,USERINUSE,PRGINUSE," &
                        "PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," &
                        "CODCLIE," &
                        "CODICEPRODOTTO," &
                        "CODICEALTERNATIVO," &
                        "QTADAMOV," &
                        "DATAULTAGGMOV," &
                        "QTAPZCONF," &
                        "VALORE" &
                        ") VALUES "
            ' INUSE starts at 0 and the in-use fields start empty. PWDATA takes the server
            ' time, and STATO starts empty; AnnullaProdAltElrelin later sets it to "A".
            Stringa &= " (" &
                "0,''," &
                "'',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"

            ' Nothing codes become empty strings after trimming, so they are stored as '' rather
            ' than NULL.
            Stringa &= "'" & Utility.ValidateString(If(CodClie, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "',"
            Stringa &= "'" & Utility.ValidateString(If(CodProd, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "',"
            Stringa &= "'" & Utility.ValidateString(If(CodAlternativo, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "',"
            ' Integers are appended unquoted, in the same column order as the INSERT list.
            Stringa &= QtaDaMov & ","
            Stringa &= DataUltAgg & ","
            Stringa &= QtaPzConf & ","
            ' The value is rounded to six decimals, and a comma decimal separator from the current
            ' culture is swapped for a point, so 12.3456789 becomes 12.345679 whatever the locale.
            Stringa &= Math.Round(Valore, 6).ToString.Replace(",", ".") & ")"

            Dim mycommand As New OdbcCommand
            If DBdataTran Is Nothing Then
                mycommand = New OdbcCommand(Stringa, DBdata)
            Else
                mycommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If


            ' Any row count other than 1 throws an exception with no message, so the catch logs it
            ' and returns False.
            If mycommand.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Follows the same pattern as the insert wrapper: it opens a connection, runs the update
    ''' overload, then commits, or rolls back and returns False.
    ''' </summary>
    Public Function ModificaProdAltElrelin(ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String,
                                        ByVal QtaDaMov As Integer, ByVal DataUltAgg As Integer, ByVal QtaPzConf As Integer, ByVal Valore As Decimal) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction


            If Not ModificaProdAltElrelin(DBdata, DBdataTran, CodClie, CodProd, CodAlternativo, QtaDaMov, DataUltAgg, QtaPzConf, Valore) Then
                Throw New Exception("er_ModificaProdAltElrelin" & CodClie & "_" & CodProd & "_" & CodAlternativo)
            End If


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
    ''' <summary>
    ''' Changes only the audit columns and the quantity, date and value fields of the row matching
    ''' client, product and alternative code. Key columns and STATO stay as they were.
    ''' </summary>
    Public Function ModificaProdAltElrelin(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String,
                                         ByVal QtaDaMov As Integer, ByVal DataUltAgg As Integer, ByVal QtaPzConf As Integer, ByVal Valore As Decimal) As Boolean

        Dim Stringa As String

        Try

            Stringa = "UPDATE elrelin_an_prod_cdalt SET "

            'campi automatici
            Stringa &= "PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC placeholders are positional, so the parameters must be added in the order their
            ' question marks appear: the two audit values first, then CODCLIE, CODICEPRODOTTO and
            ' CODICEALTERNATIVO as in the WHERE clause.
            Stringa &= "PWUTENTE=?,"
            Stringa &= "PWPROGRAMMA=?,"

            Stringa &= " QTADAMOV=" & QtaDaMov & ","
            Stringa &= " DATAULTAGGMOV=" & DataUltAgg & ","
            Stringa &= " QTAPZCONF=" & QtaPzConf & ","
            ' Uses the same rounding and decimal-point swap as the insert, so both store the value
            ' the same way.
            Stringa &= " VALORE=" & Math.Round(Valore, 6).ToString.Replace(",", ".")

            'filtro
            Stringa &= " WHERE  CODCLIE=? AND CODICEPRODOTTO=? AND CODICEALTERNATIVO=?"

            Dim mycommand As New OdbcCommand
            If DBdataTran Is Nothing Then
                mycommand = New OdbcCommand(Stringa, DBdata)
            Else
                mycommand = New OdbcCommand(Stringa, DBdata, DBdataTran)
            End If

            ' The names given to AddWithValue do not take part in binding; only the order counts.
            ' A Nothing user or program name is sent as an empty string.
            mycommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            mycommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' CodClie is trimmed without a Nothing fallback, so a Nothing client code raises an
            ' exception that ends in the catch and returns False.
            mycommand.Parameters.AddWithValue("CODCLIE", Utility.ValidateString(CodClie.Trim(), TelnoVan.TelnoVan.MatchType.NoSpecialString))
            mycommand.Parameters.AddWithValue("CODICEPRODOTTO", Utility.ValidateString(If(CodProd, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString))
            mycommand.Parameters.AddWithValue("CODICEALTERNATIVO", Utility.ValidateString(If(CodAlternativo, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString))


            ' A count other than 1, whether no row matches or several do, makes the method return
            ' False, and the wrapper then rolls back.
            If mycommand.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as the other wrappers: the delete overload runs inside a new
    ''' transaction, which is committed on True and rolled back on failure.
    ''' </summary>
    Public Function EliminaProdAltElrelin(ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction


            If Not EliminaProdAltElrelin(DBdata, DBdataTran, CodClie, CodProd, CodAlternativo) Then
                Throw New Exception("er_EliminaProdAltElrelin" & CodClie & "_" & CodProd & "_" & CodAlternativo)
            End If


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

    ''' <summary>
    ''' Builds the same three validated conditions as AnnullaProdAltElrelin but removes the row
    ''' through Utility.DeleteRecord instead of setting a flag. The caller decides whether to roll
    ''' back.
    ''' </summary>
    Public Function EliminaProdAltElrelin(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodClie As String, ByVal CodProd As String, ByVal CodAlternativo As String) As Boolean

        Try

            Dim ListaWhere As New System.Collections.Specialized.StringCollection

            ListaWhere.Add("CODICEPRODOTTO='" & Utility.ValidateString(If(CodProd, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")
            ListaWhere.Add("CODCLIE='" & Utility.ValidateString(If(CodClie, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")
            ListaWhere.Add("CODICEALTERNATIVO='" & Utility.ValidateString(If(CodAlternativo, "").Trim, TelnoVan.TelnoVan.MatchType.NoSpecialString) & "'")


            Dim IsOk As Integer
            IsOk = Utility.DeleteRecord(DBdata, DBdataTran, "elrelin_an_prod_cdalt", ListaWhere)

            ' Treating any result other than 1 as an error means that deleting a row which does
            ' not exist, or keys that match several rows, makes the method return False.
            If IsOk <> 1 Then
                Throw New Exception("er_EliminaProdAltElrelin" & CodClie & "_" & CodProd & "_" & CodAlternativo)
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens three connections, two on Login.DBAziendaString and one on Login.DBAzienda2String. It
    ''' starts a transaction only on ConnessioneDB, so only work done through that connection is
    ''' committed or rolled back here. Errors are logged under CodiceTask rather than the current
    ''' user and are also written to the console.
    ''' </summary>
    Public Function Torravex_ImportProdottoASPW(ByVal ChiaveTask As Integer, ByVal CodiceTask As String,
                                                ByVal Prodotto As String, ByVal AnnullaProd As Boolean, ByVal ImportCodiciAltProd As Boolean,
                                                ByVal FormatoDecimali As NumberFormatInfo,
                                                Optional ByRef ListaProdAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean

        Dim ConnessioneDB As New OdbcConnection()
        Dim ConnessioneAS400 As New OdbcConnection()
        Dim ConnessioneDBInsert As New OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing

        Try

            ConnessioneDB.ConnectionString = Login.DBAziendaString
            ConnessioneAS400.ConnectionString = Login.DBAziendaString
            ConnessioneDBInsert.ConnectionString = Login.DBAzienda2String
            ConnessioneDB.Open()
            ConnessioneAS400.Open()
            ConnessioneDBInsert.Open()

            Transazione = ConnessioneDB.BeginTransaction

            ' Passes ConnessioneAS400 and then ConnessioneDBInsert to the overload that takes the
            ' transaction. ListaProdAnalizzati is passed by reference, so changes that overload
            ' makes to it reach this method's caller.
            If Not Torravex_ImportProdottoASPW(ConnessioneDB, Transazione, ConnessioneAS400, ConnessioneDBInsert, ChiaveTask, CodiceTask, Prodotto, AnnullaProd, ImportCodiciAltProd, FormatoDecimali, ListaProdAnalizzati) Then
                Throw New Exception("er_ImportProdottoASPW_Torravex_" & Prodotto)
            End If

            Transazione.Commit()
            ConnessioneDB.Close()
            ConnessioneDBInsert.Close()
            ConnessioneAS400.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)

            Console.WriteLine(ex.Message)
            ' The rollback runs after logging. Transazione is Nothing only when one of the Open
            ' calls failed, before any transaction existed.
            If Transazione IsNot Nothing Then Transazione.Rollback()

            Return False

        Finally

            ' Closes each connection that is still open, which also covers a failure partway
            ' through the three Open calls.
            If ConnessioneDB.State <> ConnectionState.Closed Then ConnessioneDB.Close()
            If ConnessioneAS400.State <> ConnectionState.Closed Then ConnessioneAS400.Close()
            If ConnessioneDBInsert.State <> ConnectionState.Closed Then ConnessioneDBInsert.Close()
        End Try

    End Function

    ''' <summary>
    ''' Serves callers that already hold open connections. It starts its own transaction on DBData,
    ''' so DBData must not have one in progress, then commits or rolls that transaction back. All
    ''' three connections stay open for the caller to close.
    ''' </summary>
    Public Function Torravex_ImportProdottoASPW(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByRef DBAS400 As System.Data.Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Prodotto As String, ByVal AnnullaProd As Boolean, ByVal ImportCodiciAltProd As Boolean, ByVal FormatoDecimali As NumberFormatInfo, Optional ByRef ListaProdAnalizzati As Collections.Specialized.StringCollection = Nothing) As Boolean

        Dim Transazione As OdbcTransaction = Nothing

        Try

            Transazione = DBData.BeginTransaction

            If Not Torravex_ImportProdottoASPW(DBData, Transazione, DBDataRead, DBAS400, ChiaveTask, CodiceTask, Prodotto, AnnullaProd, ImportCodiciAltProd, FormatoDecimali, ListaProdAnalizzati) Then
                Throw New Exception("er_ImportProdottoASPW_Torravex_" & Prodotto)
            End If

            Transazione.Commit()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, CodiceTask)

            Console.WriteLine(ex.Message)
            ' Only the transaction this method started is rolled back; the connections themselves
            ' are left untouched.
            If Transazione IsNot Nothing Then Transazione.Rollback()

            Return False

        End Try

    End Function




End Class
