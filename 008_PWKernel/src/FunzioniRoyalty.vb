' Maintains royalty agreements in dt_royalt, the royalties accrued on invoices in dt_royalt_mat
' and their settlements in dt_royalt_liq, over ODBC against the company database named by the
' login. Most operations come in pairs: a public overload opens a connection and a transaction,
' calls the overload of the same name that takes an open connection and transaction, then commits
' on success and rolls back otherwise. Callers that already hold a transaction can therefore chain
' several inner overloads atomically. The inner overloads log errors and return False instead of
' throwing, and the outer ones turn that False into an exception so the rollback runs. New keys
' are taken as MAX(CHIAVE)+1 inside the same transaction, and settling or cancelling a settlement
' spreads an amount across the accrued rows of one invoice and agreement by moving LIQUIDATO up or
' down.
Imports System.Data.Odbc
Public Class FunzioniRoyalty
    ''' <summary>
    ''' Login structure read for the company connection string (DBAziendaString) and for the user,
    ''' application and company values stamped into inserted rows.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login in the constructor; every catch block logs through its
    ''' LogRecord, and free-text values pass through its ValidateString before being placed in SQL.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The login arrives as Object and is assigned straight to the typed field, so the caller must
    ''' pass a StrutturaLogin; the helper is created afterwards so it receives the same login.
    ''' </summary>
    Public Sub New(LoginValue As Object)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Inserts one royalty agreement in its own transaction; returns True only when the inner
    ''' insert succeeded and the commit went through, otherwise False after rollback and logging.
    ''' </summary>
    Public Function InserisciRoyalty(Elemento As String _
                                        , DataInizio As Integer _
                                        , DataFine As Integer _
                                        , Percentuale As Decimal _
                                        , Descrizione As String _
                                           ) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            ' The inner overload reports failure as False, so this throw is what routes control to
            ' the rollback in the catch block.
            If Not InserisciRoyalty(DBdata, DBTran, Elemento, DataInizio, DataFine, Percentuale, Descrizione) Then Throw New Exception("er_InserisciAcconto")
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            ' State 0 is ConnectionState.Closed; the finally block closes the connection on any
            ' path that left it open, including failures before the transaction began.
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the agreement row using the caller's connection and transaction, leaving commit or
    ''' rollback to the caller; any error is logged and returns False.
    ''' </summary>
    Public Function InserisciRoyalty(ByRef DBdata As OdbcConnection _
                                        , ByRef DBdataTran As OdbcTransaction _
                                        , Elemento As String _
                                        , DataInizio As Integer _
                                        , DataFine As Integer _
                                        , Percentuale As Decimal _
                                        , Descrizione As String _
                                           ) As Boolean

        Try
            Dim NuovaChiave As Integer = 1
            Dim SQL As String = "SELECT MAX(CHIAVE) FROM dt_royalt"
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' Concatenating with an empty string turns the NULL that MAX returns on an empty table
            ' into "", so the first key stays 1; otherwise a maximum of 41 yields key 42.
            Dim ChiaveMultipla As String = MyOdbcCommand.ExecuteScalar() & ""
            If ChiaveMultipla <> "" Then NuovaChiave = Integer.Parse(ChiaveMultipla) + 1
            SQL = "INSERT INTO dt_royalt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ELEMENTO,PERCENTUALE,DATAINIZIO,DATAFINE,DESCRIZIONE)"
            SQL = SQL & " VALUES(0,'','',"
            ' The bookkeeping columns take the login's user and tab application plus the server
            ' time; the row starts not in use, with an empty STATO.
            SQL = SQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & "'" & Login.Azienda & "','',"
            SQL = SQL & NuovaChiave & ","
            ' ELEMENTO is the only value bound as a parameter; ODBC placeholders are positional,
            ' so the single AddWithValue below fills this question mark whatever name it is given.
            SQL = SQL & "?,"

            ' Culture formatting can produce a decimal comma, which SQL would read as a value
            ' separator; replacing it writes 12.5 instead of 12,5.
            SQL = SQL & Percentuale.ToString().Replace(",", ".") & ","
            SQL = SQL & DataInizio & ","
            SQL = SQL & DataFine & ","
            SQL = SQL & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Sql) & "')"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            Dim Righe As Integer = MyOdbcCommand.ExecuteNonQuery()
            ' Exactly one inserted row counts as success; any other count fails the call so the
            ' caller's transaction can be rolled back.
            If Not Righe = 1 Then Throw New Exception("er_Inserisciroyalty")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a royalty agreement and all rows that depend on it in a single transaction.
    ''' </summary>
    Public Function EliminaRoyalty(ChiaveRoyalty As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            If Not EliminaRoyalty(DBdata, DBTran, ChiaveRoyalty) Then Throw New Exception("er_EliminaRoyalty")
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the agreement, then its accrued rows, then its settlement rows, all in the caller's
    ''' transaction.
    ''' </summary>
    Public Function EliminaRoyalty(ByRef DBdata As OdbcConnection _
                                     , ByRef DBdataTran As OdbcTransaction _
                                     , ChiaveRoyalty As Integer _
                                     ) As Boolean
        Try
            Dim SQL As String = "DELETE FROM dt_royalt WHERE CHIAVE=" & ChiaveRoyalty
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' If no agreement row is deleted the call fails, so an unknown key returns False
            ' before the dependent tables are touched.
            If Not MyOdbcCommand.ExecuteNonQuery() > 0 Then Throw New Exception("er_deletedt_royalty")

            ' The dependent deletes succeed even when they remove nothing; only an exception
            ' inside them makes this call fail.
            If Not EliminaRoyaltyMaturateDaChiaveRoyalty(DBdata, DBdataTran, ChiaveRoyalty) Then Throw New Exception("er_EliminaRoyaltyMaturateDaChiaveRoyalty")
            If Not EliminaLiquidazioneRoyaltyMaturateDaChiaveRoyalty(DBdata, DBdataTran, ChiaveRoyalty) Then Throw New Exception("er_EliminaLiquidazioneRoyaltyMaturateDaChiaveRoyalty")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces a royalty agreement in its own transaction, with the same commit and rollback
    ''' handling as the insert.
    ''' </summary>
    Public Function ModificaRoyalty(ChiaveRoyalty As Integer _
                                        , Elemento As String _
                                        , DataInizio As Integer _
                                        , DataFine As Integer _
                                        , Percentuale As Decimal _
                                        , Descrizione As String _
                                           ) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            If Not ModificaRoyalty(DBdata, DBTran, ChiaveRoyalty, Elemento, DataInizio, DataFine, Percentuale, Descrizione) Then Throw New Exception("er_ModificaRoyalty")
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the agreement by deleting and reinserting it under the same key, so the key
    ''' referenced by dt_royalt_mat and dt_royalt_liq stays unchanged.
    ''' </summary>
    Public Function ModificaRoyalty(ByRef DBdata As OdbcConnection _
                                        , ByRef DBdataTran As OdbcTransaction _
                                        , ChiaveRoyalty As Integer _
                                        , Elemento As String _
                                        , DataInizio As Integer _
                                        , DataFine As Integer _
                                        , Percentuale As Decimal _
                                        , Descrizione As String _
                                           ) As Boolean

        Try
            Dim SQL As String = "DELETE FROM dt_royalt WHERE CHIAVE=" & ChiaveRoyalty
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            ' The agreement must already exist; if no row was deleted the call fails and nothing
            ' is inserted.
            If Not MyOdbcCommand.ExecuteNonQuery() > 0 Then Throw New Exception("er_ModificaRoyalty")

            ' Accrued rows for this key are dropped because their ROYALTY was computed with the
            ' old percentage; settlement rows in dt_royalt_liq are kept.
            If Not EliminaRoyaltyMaturateDaChiaveRoyalty(DBdata, DBdataTran, ChiaveRoyalty) Then Throw New Exception("er_EliminaRoyaltyMaturateDaChiaveRoyalty")

            SQL = "INSERT INTO dt_royalt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ELEMENTO,PERCENTUALE,DATAINIZIO,DATAFINE,DESCRIZIONE)"
            SQL = SQL & " VALUES(0,'','',"
            SQL = SQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & "'" & Login.Azienda & "','',"
            ' Reuses the caller's key instead of taking MAX+1, and PWDATA receives the current
            ' server time again.
            SQL = SQL & ChiaveRoyalty & ","
            SQL = SQL & "?,"

            SQL = SQL & Percentuale.ToString().Replace(",", ".") & ","
            SQL = SQL & DataInizio & ","
            SQL = SQL & DataFine & ","
            SQL = SQL & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Sql) & "')"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            Dim Righe As Integer = MyOdbcCommand.ExecuteNonQuery()
            If Not Righe = 1 Then Throw New Exception("er_ModificaRoyalty")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every accrued row for one agreement key and returns True even when none existed;
    ''' having no As clause, it returns the Boolean as an Object, which callers test with Not.
    ''' </summary>
    Public Function EliminaRoyaltyMaturateDaChiaveRoyalty(ByRef DBdata As OdbcConnection _
                                      , ByRef DBdataTran As OdbcTransaction _
                                      , ChiaveRoyalty As Integer
                                      )
        Try
            Dim SQL As String = "DELETE FROM dt_royalt_mat WHERE CHIAVEROYALTY =" & ChiaveRoyalty
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every settlement row for one agreement key, likewise returning True when nothing was
    ''' deleted.
    ''' </summary>
    Public Function EliminaLiquidazioneRoyaltyMaturateDaChiaveRoyalty(ByRef DBdata As OdbcConnection _
                                      , ByRef DBdataTran As OdbcTransaction _
                                      , ChiaveRoyalty As Integer
                                      )
        Try
            Dim SQL As String = "DELETE FROM dt_royalt_liq WHERE CHIAVEROYALTY =" & ChiaveRoyalty
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the accrued rows of all agreements whose DATAFATTURA is on or after the given
    ''' integer date, compared numerically; earlier rows are kept.
    ''' </summary>
    Public Function EliminaRoyaltyMaturate(ByRef DBdata As OdbcConnection _
                                      , ByRef DBdataTran As OdbcTransaction _
                                      , DataEliminazione As Integer
                                      )
        Try
            Dim SQL As String = "DELETE FROM dt_royalt_mat WHERE DATAFATTURA>=" & DataEliminazione
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records or tops up the accrued royalty for one combination of agreement, invoice, invoice
    ''' date, item, customer and percentage; existing amounts are summed with the new ones and
    ''' stored as a single fresh row.
    ''' </summary>
    Public Function InserisciRoyaltyMaturate(ByRef DBdata As OdbcConnection _
                                      , ByRef DBdataTran As OdbcTransaction _
                                      , ChiaveRoyalty As Integer _
                                      , ChiaveFattura As Integer _
                                      , DataFattura As Integer _
                                      , Elemento As String _
                                      , Cliente As String _
                                      , Percentuale As Decimal _
                                      , Imponibile As Decimal _
                                      , ImponibilePagato As Decimal _
                                      , Liquidato As Decimal
                                      ) As Boolean
        Try
            Dim SQL As String
            ' The lookup covers all six identifying values, so a different percentage or customer
            ' starts a separate accrued row.
            SQL = "SELECT IMPONIBILE,IMPONIBILEPAGATO,LIQUIDATO FROM dt_royalt_mat WHERE CHIAVEROYALTY=" & ChiaveRoyalty & " AND CHIAVEFATTURA=" & ChiaveFattura & " AND DATAFATTURA=" & DataFattura & " AND ELEMENTO =? AND CLIENTE=? AND PERCENTUALE =" & Percentuale.ToString().Replace(",", ".")
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            MyOdbcCommand.Parameters.AddWithValue("@CLIENTE", Cliente & "")
            Dim PreImponibile As Decimal = 0
            Dim PreImponibilePagato As Decimal = 0
            Dim PreLiquidato As Decimal = 0
            Dim Trovato As Boolean = False
            Dim MyOdbcDataReader As OdbcDataReader = MyOdbcCommand.ExecuteReader()
            ' If several rows match, the loop keeps the amounts of the last one read, while the
            ' delete below removes all of them.
            While MyOdbcDataReader.Read
                PreImponibile = MyOdbcDataReader("IMPONIBILE")
                PreImponibilePagato = MyOdbcDataReader("IMPONIBILEPAGATO")
                PreLiquidato = MyOdbcDataReader("LIQUIDATO")
                Trovato = True
            End While
            MyOdbcDataReader.Close()
            ' Any matching line is removed, whatever its amounts, and its amounts are carried
            ' into the new line.
            If Trovato Then
                SQL = "DELETE FROM dt_royalt_mat WHERE " _
                    & " CHIAVEROYALTY=" & ChiaveRoyalty & " AND" _
                    & " CHIAVEFATTURA=" & ChiaveFattura & " AND" _
                    & " DATAFATTURA=" & DataFattura & " AND" _
                    & " ELEMENTO =? AND" _
                    & " CLIENTE=? AND" _
                    & " PERCENTUALE =" & Percentuale.ToString().Replace(",", ".")
                MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
                MyOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
                MyOdbcCommand.Parameters.AddWithValue("@CLIENTE", Cliente & "")
                If Not MyOdbcCommand.ExecuteNonQuery() > 0 Then Throw New Exception("er_delete_dt_provvigioni")
            End If
            ' Example: an existing row with taxable 1000, paid 600 and settled 30, plus a new call
            ' with 500, 400 and 0, gives 1500, 1000 and 30.
            PreImponibile += Imponibile
            PreImponibilePagato += ImponibilePagato
            PreLiquidato += Liquidato
            Dim Royalty As Decimal = 0
            ' The royalty is computed on the paid taxable amount only, not the invoiced one: paid
            ' 1000 at 3 percent gives 1000/100*3 = 30.
            Royalty = PreImponibilePagato / 100 * Percentuale

            Dim NewChiave As Integer = 1
            SQL = "SELECT MAX(CHIAVE) FROM dt_royalt_mat"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim Chiave As String = MyOdbcCommand.ExecuteScalar() & ""
            ' Same MAX+1 rule as for agreements; because a matched row is deleted first, its key
            ' can come back if it held the maximum.
            If Not Chiave = "" Then NewChiave = Integer.Parse(Chiave) + 1

            SQL = "INSERT INTO dt_royalt_mat(STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,ELEMENTO,CLIENTE,CHIAVEFATTURA,DATAFATTURA,PERCENTUALE,IMPONIBILE,ROYALTY,CHIAVEROYALTY,IMPONIBILEPAGATO,LIQUIDATO) VALUES"
            ' PWUTENTE and PWPROGRAMMA are written empty and PWDATA is not set here; item and
            ' customer fill the two placeholders in the order they are added below.
            SQL = SQL & "('','" & Login.Azienda & "',0,'','','',''," & NewChiave & ",?,?," & ChiaveFattura & "," & DataFattura & "," & Percentuale.ToString().Replace(",", ".") & "," & PreImponibile.ToString().Replace(",", ".") & "," & Royalty.ToString().Replace(",", ".") & "," & ChiaveRoyalty & "," & PreImponibilePagato.ToString().Replace(",", ".") & "," & PreLiquidato.ToString().Replace(",", ".") & ")"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            MyOdbcCommand.Parameters.AddWithValue("@CLIENTE", Cliente & "")
            If Not MyOdbcCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_INSERT_dt_royaltymaturate")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a settlement payment and spreads it over the accrued rows in its own transaction;
    ''' the agreement key is a string here and is bound as a parameter.
    ''' </summary>
    Public Function InserisciLiquidazioneRoyalty(ChiaveFattura As Integer _
                                , DataLiquidazione As Integer _
                                , ValoreLiquidazione As Decimal _
                                , Commento As String _
                                , ChiaveRoyalty As String _
                                   ) As Boolean

        Dim dbData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            DBTran = dbData.BeginTransaction

            If Not InserisciLiquidazioneRoyalty(dbData, DBTran, ChiaveFattura, DataLiquidazione, ValoreLiquidazione, Commento, ChiaveRoyalty) Then Throw New Exception("er_InserisciLiquidazioneRoyalty")

            DBTran.Commit()
            dbData.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not dbData.State = 0 Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the settlement row, then allocates ValoreLiquidazione across the accrued rows of the
    ''' same invoice and agreement by raising their LIQUIDATO, all in the caller's transaction.
    ''' </summary>
    Public Function InserisciLiquidazioneRoyalty(ByRef DBdata As OdbcConnection _
                                      , ByRef DBdataTran As OdbcTransaction _
                                      , ChiaveFattura As Integer _
                                      , DataLiquidazione As Integer _
                                      , ValoreLiquidazione As Decimal _
                                      , Commento As String _
                                      , ChiaveRoyalty As String _
                                      ) As Boolean
        Try
            Dim SQL As String
            Dim NewChiave As Integer = 1
            SQL = "SELECT MAX(CHIAVE) FROM dt_royalt_liq"
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim Chiave As String = MyOdbcCommand.ExecuteScalar() & ""
            If Not Chiave = "" Then NewChiave = Integer.Parse(Chiave) + 1
            SQL = "INSERT INTO dt_royalt_liq(STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,CHIAVEFATTURA,VALORELIQUIDATO,DATAPAGAMENTO,COMMENTO,CHIAVEROYALTY) VALUES"
            ' Invoice key, amount and date are written inside quotes, and the comment passes
            ' through ValidateString; only the agreement key is a bound parameter.
            SQL = SQL & "('','" & Login.Azienda & "',0,'','','',''," & NewChiave & ",'" & ChiaveFattura & "','" & ValoreLiquidazione.ToString().Replace(",", ".") & "','" & DataLiquidazione & "','" & Utility.ValidateString(Commento, TelnoVan.TelnoVan.MatchType.Sql) & "',?)"

            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@CHIAVEROYALTY", ChiaveRoyalty & "")
            If Not MyOdbcCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_dt_royaltymaturate_liquidate")

            Dim ValoreCalcolatoPerLiquidazione As Decimal
            ValoreCalcolatoPerLiquidazione = ValoreLiquidazione

            ' Accrued rows are loaded into a DataTable first, so the updates in the loop do not
            ' change the ROYALTY and LIQUIDATO values being read; with no ORDER BY, rows come in
            ' whatever order the database returns.
            SQL = "SELECT * FROM  dt_royalt_mat WHERE CHIAVEFATTURA=" & ChiaveFattura & " AND CHIAVEROYALTY=?"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@CHIAVEROYALTY", ChiaveRoyalty & "")

            Dim MyAdapter As New OdbcDataAdapter(MyOdbcCommand)
            Dim MyTable As New DataTable
            MyAdapter.Fill(MyTable)
            Dim TableEnum As IEnumerator = MyTable.Rows.GetEnumerator()
            Dim ValoreLiquidato As Decimal = 0
            While TableEnum.MoveNext()
                ' The loop stops once the amount left to spread reaches zero; rows with nothing
                ' outstanding are skipped without using any of it.
                If Math.Abs(ValoreCalcolatoPerLiquidazione) > 0 Then
                    If Math.Abs(TableEnum.Current("ROYALTY") - TableEnum.Current("LIQUIDATO")) > 0 Then
                        ValoreLiquidato = 0
                        ' Each row takes the smaller of its outstanding amount and what is left:
                        ' 100 over outstanding 60 and 80 gives 60, then 40, leaving 0. Comparing
                        ' sizes lets a negative amount work too, so -30 against an outstanding 60
                        ' applies -30.
                        If Math.Abs(TableEnum.Current("ROYALTY") - TableEnum.Current("LIQUIDATO")) >= Math.Abs(ValoreCalcolatoPerLiquidazione) Then
                            ValoreLiquidato = ValoreCalcolatoPerLiquidazione
                        Else
                            ValoreLiquidato = TableEnum.Current("ROYALTY") - TableEnum.Current("LIQUIDATO")
                        End If
                        ValoreCalcolatoPerLiquidazione -= ValoreLiquidato
                        ' A decimal comma becomes the SQL decimal point: 1234,50 becomes 1234.50.
                        SQL = "UPDATE dt_royalt_mat SET LIQUIDATO = LIQUIDATO + " & ValoreLiquidato.ToString.Replace(",", ".") & " WHERE CHIAVE=" & TableEnum.Current("CHIAVE")
                        MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
                        If Not MyOdbcCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_dt_royaltymaturate")
                    End If
                Else
                    Exit While
                End If
            End While

            ' Any amount still left after the last row is not recorded on an accrued row; it stays
            ' only in the settlement row inserted above.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels a settlement in its own transaction, undoing its effect on the accrued rows.
    ''' </summary>
    Public Function EliminaLiquidazioneRoyalty(ChiaveLiquidazione As String) As Boolean
        Dim dbData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            DBTran = dbData.BeginTransaction

            If Not EliminaLiquidazioneRoyalty(dbData, DBTran, ChiaveLiquidazione) Then Throw New Exception("er_EliminaLiquidazioneRoyalty")

            DBTran.Commit()
            dbData.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not dbData.State = 0 Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the settlement, deletes it and subtracts its amount from LIQUIDATO on the accrued rows
    ''' for the same invoice and agreement, in the caller's transaction.
    ''' </summary>
    Public Function EliminaLiquidazioneRoyalty(ByRef DBdata As OdbcConnection _
                                        , ByRef DBdataTran As OdbcTransaction _
                                        , ChiaveLiquidazione As String) As Boolean

        Try
            Dim SQL As String
            SQL = "SELECT * FROM  dt_royalt_liq WHERE CHIAVE=?"
            Dim MyOdbcCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@CHIAVE", ChiaveLiquidazione & "")
            Dim ValoreLiquidato As Decimal = 0
            Dim ChiaveFattura As Integer = 0
            Dim ChiaveRoyalty As String = ""
            Dim MyAdapter As New OdbcDataAdapter(MyOdbcCommand)
            Dim MyTable As New DataTable
            MyAdapter.Fill(MyTable)
            Dim TableEnum As IEnumerator = MyTable.Rows.GetEnumerator()
            ' If several rows share the key, the last one's values are kept; if none does, amount,
            ' invoice and agreement stay 0 and empty, and the delete below then fails the call.
            While TableEnum.MoveNext()
                ValoreLiquidato = TableEnum.Current("VALORELIQUIDATO")
                ChiaveFattura = TableEnum.Current("CHIAVEFATTURA")
                ChiaveRoyalty = TableEnum.Current("CHIAVEROYALTY")
            End While

            SQL = "DELETE FROM dt_royalt_liq WHERE CHIAVE=?"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@CHIAVE", ChiaveLiquidazione & "")
            If Not MyOdbcCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_deletedt_provvigioni_liquidate")
            ' The reversal uses the amount stored in the deleted settlement row, not any value
            ' supplied by the caller.
            Dim ValoreCalcolatoPerLiquidazione As Decimal = ValoreLiquidato

            SQL = "SELECT * FROM  dt_royalt_mat WHERE CHIAVEFATTURA=" & ChiaveFattura & " AND CHIAVEROYALTY=?"
            MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            MyOdbcCommand.Parameters.AddWithValue("@CHIAVEROYALTY", ChiaveRoyalty & "")

            MyAdapter = New OdbcDataAdapter(MyOdbcCommand)
            MyTable = New DataTable
            MyAdapter.Fill(MyTable)
            TableEnum = MyTable.Rows.GetEnumerator()
            Dim ValoreDaLiquidare As Decimal = 0
            While TableEnum.MoveNext()
                If Math.Abs(ValoreCalcolatoPerLiquidazione) > 0 Then
                    ' A row qualifies only when something has been settled on it, meaning its
                    ' outstanding amount is smaller in size than its royalty; rows with ROYALTY 0
                    ' never qualify.
                    If Math.Abs(TableEnum.Current("ROYALTY") - TableEnum.Current("LIQUIDATO")) < Math.Abs(TableEnum.Current("ROYALTY")) Then
                        Dim ImportoLiquidato As Decimal = 0
                        ' Each row gives back the smaller of its LIQUIDATO and what is left:
                        ' reversing 100 over rows settled 60 and 40 takes 60 from the first and 40
                        ' from the second.
                        If Math.Abs(TableEnum.Current("LIQUIDATO")) >= Math.Abs(ValoreCalcolatoPerLiquidazione) Then
                            ImportoLiquidato = ValoreCalcolatoPerLiquidazione
                        Else
                            ImportoLiquidato = TableEnum.Current("LIQUIDATO")
                        End If
                        ValoreCalcolatoPerLiquidazione -= ImportoLiquidato
                        SQL = "UPDATE dt_royalt_mat SET LIQUIDATO = LIQUIDATO - " & ImportoLiquidato.ToString.Replace(",", ".") & " WHERE CHIAVE=" & TableEnum.Current("CHIAVE")
                        MyOdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
                        If Not MyOdbcCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_dt_provvigioni")
                    End If
                Else
                    ' Stops once the whole amount has been given back, working through rows in the
                    ' order the query returns them.
                    Exit While
                End If
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
