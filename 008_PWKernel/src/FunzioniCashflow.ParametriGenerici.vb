' Reads and writes liquidation settings in the an_liquid_param, an_liquid_pgen and an_liquid_provv
' tables over ODBC. Every query and the update only see rows whose DITTA is null, blank or equal
' to Login.Azienda and whose STATO is null or blank. Most operations form an overload chain. The
' parameterless form opens its own connection from Login.DBAziendaString, the connection form
' passes a Nothing transaction, and the connection-plus-transaction form does the work. Insert and
' update wrappers also open a transaction, commit on success and roll back otherwise. Errors are
' logged with Utility.LogRecord and returned as Nothing or False instead of being thrown, so
' callers must check results.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCashflow

    ''' <summary>
    ''' Finds the other an_liquid_param rows with the same TipoCalc that match at least one
    ''' combination of objParam's filter values. It returns an empty list when there is nothing to
    ''' compare and Nothing after a logged error, so callers must tell the two apart.
    ''' </summary>
    Public Function CalcolaEsclusioniDaParametro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal objParam As Parametro) As List(Of Parametro)
        Try
            Dim Esclusioni As New List(Of Parametro)
            If objParam.FiltriApplicabili.Count = 0 OrElse objParam.FiltriCompleti Then Return Esclusioni

            ' Colonne and ValoriFiltri are both built from this one sorted dictionary in the same
            ' order, so position y of any combination always pairs with column Colonne(y).
            Dim Filtri As SortedDictionary(Of FiltroApplicabile, ValoreFiltro) = objParam(True)
            Dim Colonne As String() = Filtri.ToArray().Select(Function(pair) pair.Key.ToString()).ToArray()
            ' Appending "" turns a Nothing value into an empty string, so it becomes a blank
            ' comparison value rather than null.
            Dim ValoriFiltri As String()() = Filtri.ToArray().Select(Function(pair) pair.Value.Valore.Select(Function(Valore) Valore & "").ToArray()).ToArray()

            ' Indici works as an odometer over the value lists. Dimensioni holds each list's
            ' length.
            Dim Indici(ValoriFiltri.Length - 1) As Integer
            Dim Dimensioni(ValoriFiltri.Length - 1) As Integer
            Dim NumCombinazioni As Integer = 1
            Dim Combinazioni As String()()
            Dim Condizioni As String()
            Dim CmdSQL As String
            Dim RigheDati As IEnumerator(Of DataRow)

            Dim p As Integer
            ' NumCombinazioni is the product of the list lengths: values {1,2} and {x,y,z} give 2
            ' × 3 = 6. A filter with no values makes it 0, so no OR clause is added and only
            ' company, TipoCalc and Chiave restrict the query.
            For p = 0 To ValoriFiltri.Length - 1
                Dimensioni(p) = ValoriFiltri(p).Length
                NumCombinazioni *= Dimensioni(p)
            Next

            Combinazioni = New String(NumCombinazioni - 1)() {}
            ' Builds the cartesian product in odometer order, with the last filter changing
            ' fastest: (1,x), (1,y), (1,z), (2,x), (2,y), (2,z).
            For s As Integer = 0 To NumCombinazioni - 1
                Dim Combinazione(ValoriFiltri.Length - 1) As String
                Dim v As Integer
                For y As Integer = 0 To ValoriFiltri.Length - 1
                    Combinazione(y) = ValoriFiltri(y)(Indici(y))
                Next
                Combinazioni(s) = Combinazione

                ' Carry step: trailing indices already at their maximum reset to 0, and the first
                ' one to their left is incremented. With dimensions (2,3), Indici (0,2) becomes
                ' (1,0).
                v = ValoriFiltri.Length - 1
                While v >= 0 AndAlso Indici(v) = Dimensioni(v) - 1
                    Indici(v) = 0
                    v -= 1
                End While
                ' v drops below zero only when every index has wrapped, which happens right after
                ' the last combination is stored.
                If v < 0 Then Exit For
                Indici(v) += 1
            Next

            ' A zero-length combination only arises when the dictionary has no entries; dropping
            ' it avoids an empty "()" clause.
            Dim CombinazioniValide As String()() = Combinazioni.Where(Function(c) c IsNot Nothing AndAlso c.Length > 0).ToArray()
            ' Each combination becomes "COL1 = ? AND COL2 = ?". Take(c.Length) keeps all columns,
            ' because every combination has one value per column.
            Condizioni = CombinazioniValide.Select(Function(c) String.Join(" AND ", Colonne.Take(c.Length).Select(Function(col) col & " = ?"))).ToArray()

            ' TipoCalc and Chiave are concatenated into the text as literals. The Chiave test
            ' leaves objParam's own row out of its exclusions. The per-combination clauses are
            ' ORed, so a row matching any single combination is returned.
            CmdSQL = "SELECT * FROM an_liquid_param WHERE (DITTA IS NULL OR DITTA  ='' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND TIPOCALC = " & CInt(objParam.TipoCalc) & " AND CHIAVE <> " & objParam.Chiave & If(Condizioni Is Nothing OrElse Condizioni.Count <= 0, "", " AND ((" & String.Join(") OR (", Condizioni) & "))")

            Dim Cmd As OdbcCommand = Nothing
            If (DBDataTran Is Nothing) Then
                Cmd = New OdbcCommand(CmdSQL, DBData)
            Else : Cmd = New OdbcCommand(CmdSQL, DBData, DBDataTran)
            End If
            ' ODBC placeholders are positional, so DITTA must be added first. The loop then adds
            ' the values combination by combination in column order, matching the "?" marks of the
            ' OR clauses left to right.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each Combinazione As String() In CombinazioniValide
                For y As Integer = 0 To Combinazione.Length - 1
                    Cmd.Parameters.AddWithValue(Colonne(y), Combinazione(y))
                Next
            Next

            Dim Data As New OdbcDataAdapter(Cmd)
            Dim Table As New DataTable()
            Data.Fill(Table)

            ' Each row is handed to RiempiStrutturaParametro through an enumerator positioned on
            ' that row.
            RigheDati = Table.Rows.Cast(Of DataRow)().GetEnumerator()

            While RigheDati.MoveNext()
                Esclusioni.Add(RiempiStrutturaParametro(RigheDati))
            End While

            Return Esclusioni
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Liquidazioni"

    ''' <summary>
    ''' Copies the enumerator's current row into a ParametriGenerici by column name. A failing read
    ''' or conversion is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaParametriGenerici(ByVal RigheDati As System.Collections.IEnumerator) As ParametriGenerici
        Try
            Dim ParamGen As New ParametriGenerici
            With ParamGen
                .Chiave = RigheDati.Current("CHIAVE")
                .BancaAppIva = RigheDati.Current("BANCAAPPIVA")
                .Imputazione = RigheDati.Current("IMPUTAZIONE")
                .GGPagIva = RigheDati.Current("GGPAGIVA")
                .ContoStdVen = RigheDati.Current("CONTOSTDVEN")
                .ContoStdAcq = RigheDati.Current("CONTOSTDACQ")
                .ModCalcProvv = RigheDati.Current("MODCALCPROVV")
                .DataSaldi = RigheDati.Current("DATASALDI")
            End With
            Return ParamGen
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closes the connection on success. The Finally block covers the exception path, so the
    ''' connection is closed either way.
    ''' </summary>
    Public Function RecuperaParametriGenericiAzienda() As ParametriGenerici
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As ParametriGenerici = RecuperaParametriGenericiAzienda(DBData)

            DBData.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes a Nothing transaction, so the query runs outside any transaction.
    ''' </summary>
    Public Function RecuperaParametriGenericiAzienda(ByRef DBData As OdbcConnection) As ParametriGenerici
        Try
            Return RecuperaParametriGenericiAzienda(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaParametriGenericiAzienda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ParametriGenerici
        Try
            ' DITTA is the only placeholder. Both shared rows (null or blank DITTA) and company
            ' rows qualify.
            Dim CmdSQL As String = "SELECT * FROM an_liquid_pgen WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            Dim Cmd As OdbcCommand = Nothing
            If Not (DBDataTran Is Nothing) Then
                Cmd = New OdbcCommand(CmdSQL, DBData, DBDataTran)
            Else : Cmd = New OdbcCommand(CmdSQL, DBData)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Data As New OdbcDataAdapter(Cmd)

            Dim Table As New DataTable()
            Data.Fill(Table)

            Dim RigheDati As IEnumerator = Table.Rows.GetEnumerator()
            Dim Ritorno As ParametriGenerici = Nothing
            ' Only the last row read is kept. There is no ORDER BY, so when both a shared row and
            ' a company row exist, the database's row order decides which one is returned. With no
            ' rows, the result is Nothing.
            While (RigheDati.MoveNext())
                Ritorno = RiempiStrutturaParametriGenerici(RigheDati)
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert in its own transaction and reports success as True, and any failure as False
    ''' after a rollback.
    ''' </summary>
    Public Function InserisciParametriGenerici(ByVal BancaAppIva As String, ByVal Imputazione As Imputazione, ByVal GGPagIva As Integer, _
                                               ByVal ContoStdVen As String, ByVal ContoStdAcq As String, ByVal ModCalcProvv As ModCalcoloProvv, ByVal DataSaldi As DataSaldi) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            DBDataTran = DBData.BeginTransaction

            ' The inner overload returns False instead of throwing, so this throw is what sends a
            ' failed insert to the rollback in Catch.
            If Not InserisciParametriGenerici(DBData, DBDataTran, BancaAppIva, Imputazione, GGPagIva, ContoStdVen, ContoStdAcq, ModCalcProvv, DataSaldi) Then _
                Throw New Exception("er_InserisciParametriGenerici")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function InserisciParametriGenerici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal BancaAppIva As String, ByVal Imputazione As Imputazione, ByVal GGPagIva As Integer, _
                                               ByVal ContoStdVen As String, ByVal ContoStdAcq As String, ByVal ModCalcProvv As ModCalcoloProvv, ByVal DataSaldi As DataSaldi) As Boolean
        Try
            ' Writing is refused without a valid license. The wrapper then rolls back.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The new row starts with INUSE 0, blank lock fields and a blank STATO, so the read
            ' queries above can see it.
            Dim CmdSQL As String = "INSERT INTO an_liquid_pgen(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE," &
               "BANCAAPPIVA, IMPUTAZIONE, GGPAGIVA, CONTOSTDVEN, CONTOSTDACQ, MODCALCPROVV, DATASALDI) VALUES"
            CmdSQL += "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The key is MAX(CHIAVE)+1 over the whole table, not per company, and it is 1 when the
            ' table is empty.
            CmdSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_liquid_pgen AS NEWK), "
            CmdSQL += "?,"
            ' CStr on an enum yields its numeric value, so the enums and GGPagIva go into the SQL
            ' as number literals.
            CmdSQL += CStr(Imputazione) & ","
            CmdSQL += GGPagIva & ","
            CmdSQL += "?,"
            CmdSQL += "?,"
            CmdSQL += CStr(ModCalcProvv) & ","
            CmdSQL += CStr(DataSaldi)
            CmdSQL += ");"

            Dim Cmd As New OdbcCommand(CmdSQL, DBData, DBDataTran)
            ' The order of AddWithValue calls must follow the "?" order in the text: PWUTENTE,
            ' PWPROGRAMMA, DITTA, BANCAAPPIVA, CONTOSTDVEN, CONTOSTDACQ.
            Cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The string fields are trimmed and passed through Utility.ValidateString before
            ' binding. Nothing becomes an empty string.
            Cmd.Parameters.AddWithValue("BANCAAPPIVA", Utility.ValidateString((BancaAppIva & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")
            Cmd.Parameters.AddWithValue("CONTOSTDVEN", Utility.ValidateString((ContoStdVen & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")
            Cmd.Parameters.AddWithValue("CONTOSTDACQ", Utility.ValidateString((ContoStdAcq & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")

            ' Any affected-row count other than exactly one counts as a failure.
            If Not (Cmd.ExecuteNonQuery = 1) Then Throw New Exception("er_INSERT INTO an_liquid_pgen")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as the insert, applied to the update of the row with key Chiave.
    ''' </summary>
    Public Function ModificaParametriGenerici(ByVal Chiave As Integer, ByVal BancaAppIva As String, ByVal Imputazione As Imputazione, ByVal GGPagIva As Integer, _
                                              ByVal ContoStdVen As String, ByVal ContoStdAcq As String, ByVal ModCalcProvv As ModCalcoloProvv, ByVal DataSaldi As DataSaldi) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            DBDataTran = DBData.BeginTransaction

            ' A False result, including the zero-rows case, is turned into an exception so the
            ' update is rolled back.
            If Not ModificaParametriGenerici(DBData, DBDataTran, Chiave, BancaAppIva, Imputazione, GGPagIva, ContoStdVen, ContoStdAcq, ModCalcProvv, DataSaldi) Then Throw New Exception("er_ModificaParametriGenerici")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaParametriGenerici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal BancaAppIva As String, ByVal Imputazione As Imputazione, ByVal GGPagIva As Integer, _
                                              ByVal ContoStdVen As String, ByVal ContoStdAcq As String, ByVal ModCalcProvv As ModCalcoloProvv, ByVal DataSaldi As DataSaldi) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            ' The enum and integer fields are concatenated as number literals. The string fields
            ' and DITTA go through placeholders.
            Dim CmdSQL As String = "UPDATE an_liquid_pgen SET "
            CmdSQL += " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            CmdSQL += " BANCAAPPIVA = ?, "
            CmdSQL += " IMPUTAZIONE = " & CStr(Imputazione) & ","
            CmdSQL += " GGPAGIVA = " & GGPagIva & ", "
            CmdSQL += " CONTOSTDVEN = ?, "
            CmdSQL += " CONTOSTDACQ = ?, "
            CmdSQL += " MODCALCPROVV = " & CStr(ModCalcProvv) & ","
            CmdSQL += " DATASALDI = " & CStr(DataSaldi)
            ' Only an active row visible to the current company can be updated. A key that belongs
            ' to another company or has STATO set matches no row.
            CmdSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            Dim Cmd As New Odbc.OdbcCommand(CmdSQL, DBData, DBDataTran)
            ' Placeholder order here differs from the insert: DITTA sits last because its "?" is
            ' in the WHERE clause.
            Cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("BANCAAPPIVA", Utility.ValidateString((BancaAppIva & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")
            Cmd.Parameters.AddWithValue("CONTOSTDVEN", Utility.ValidateString((ContoStdVen & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")
            Cmd.Parameters.AddWithValue("CONTOSTDACQ", Utility.ValidateString((ContoStdAcq & "").Trim, TelnoVan.TelnoVan.MatchType.GetBracket) & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' Zero rows, meaning no matching visible key, counts as a failure just like a database
            ' error.
            If Not (Cmd.ExecuteNonQuery = 1) Then Throw New Exception("er_UPDATE an_liquid_pgen")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row's key and date columns into a LiquidProvv. A failing read or
    ''' conversion is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaLiquidProvv(ByVal RigheDati As System.Collections.IEnumerator) As LiquidProvv
        Try
            Dim Liquid As New LiquidProvv
            With Liquid
                .Chiave = RigheDati.Current("CHIAVE")
                .DataDa = RigheDati.Current("DATADA")
                .DataA = RigheDati.Current("DATAA")
                .DataLiquid = RigheDati.Current("DATALIQUID")
            End With
            Return Liquid
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates the lookup by key, and the Finally block closes the
    ''' connection on every path.
    ''' </summary>
    Public Function RecuperaLiquidProvv(ByVal Chiave As Integer) As LiquidProvv
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As LiquidProvv = RecuperaLiquidProvv(DBData, Chiave)

            DBData.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaLiquidProvv(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As LiquidProvv
        Try
            Return RecuperaLiquidProvv(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLiquidProvv(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As LiquidProvv
        Try
            ' Chiave is an Integer concatenated as a literal. The company filter is the only
            ' placeholder.
            Dim CmdSQL As String = "SELECT * FROM an_liquid_provv WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

            Dim Cmd As OdbcCommand = Nothing
            If (DBDataTran Is Nothing) Then
                Cmd = New OdbcCommand(CmdSQL, DBData)
            Else : Cmd = New OdbcCommand(CmdSQL, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Data As New OdbcDataAdapter(Cmd)

            Dim Table As New DataTable()
            Data.Fill(Table)

            Dim RigheDati As IEnumerator = Table.Rows.GetEnumerator()
            Dim Ritorno As LiquidProvv = Nothing
            ' Like the general-parameters read, the last matching row wins, and Nothing is
            ' returned when the key is not visible.
            While (RigheDati.MoveNext())
                Ritorno = RiempiStrutturaLiquidProvv(RigheDati)
            End While

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and returns every visible LiquidProvv row, or Nothing on error.
    ''' </summary>
    Public Function RecuperaListaLiquidProvv() As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As ArrayList = RecuperaListaLiquidProvv(DBData)

            DBData.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaLiquidProvv(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaLiquidProvv(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty ArrayList when no rows match, and Nothing only after a logged exception.
    ''' </summary>
    Public Function RecuperaListaLiquidProvv(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim CmdSQL As String = "SELECT * FROM an_liquid_provv WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            Dim Cmd As OdbcCommand = Nothing
            If (DBDataTran Is Nothing) Then
                Cmd = New OdbcCommand(CmdSQL, DBData)
            Else : Cmd = New OdbcCommand(CmdSQL, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Data As New OdbcDataAdapter(Cmd)

            Dim Table As New DataTable()
            Data.Fill(Table)

            Dim RigheDati As IEnumerator = Table.Rows.GetEnumerator()
            Dim Liquid As ArrayList = New ArrayList
            While (RigheDati.MoveNext())
                ' A row that fails to map adds a Nothing entry rather than being skipped, so
                ' callers iterating the list may meet Nothing.
                Liquid.Add(RiempiStrutturaLiquidProvv(RigheDati))
            End While

            Return Liquid
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as RecuperaLiquidProvv, but the lookup is keyed on DataFattura.
    ''' </summary>
    Public Function RecuperaLiquidProvvDaData(ByVal DataFattura As Integer) As LiquidProvv
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As LiquidProvv = RecuperaLiquidProvvDaData(DBData, DataFattura)

            DBData.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction to the overload that takes a transaction and
    ''' DataFattura.
    ''' </summary>
    Public Function RecuperaLiquidProvvDaData(ByRef DBData As OdbcConnection, ByVal DataFattura As Integer) As LiquidProvv
        Try
            Return RecuperaLiquidProvvDaData(DBData, Nothing, DataFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
