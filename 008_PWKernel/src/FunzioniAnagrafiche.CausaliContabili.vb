' Looks up records in an_causalicont and returns them either as a filled CausaleContabile or as
' comma-separated CODICE lists. Each lookup has up to three overloads. One opens and closes its
' own connection from Login.DBAziendaString, one takes an open connection, and one also takes an
' optional transaction; the first two delegate to the last. Every query admits rows whose DITTA is
' null, empty or equal to Login.Azienda, fills a DataTable and walks it with an in-memory reader.
' Errors are logged through Utility.LogRecord and become Nothing or an empty string rather than
' being rethrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniAnagrafiche

#Region "Variabili"
#End Region

#Region "Dati"

    ''' <summary>
    ''' Delegates with no transaction. An exception is logged here and Nothing is returned.
    ''' </summary>
    Public Function RecuperaCausaleContabile(ByRef DBdata As OdbcConnection, Codice As String) As CausaleContabile
        Dim Obj As CausaleContabile
        Try
            Obj = RecuperaCausaleContabile(DBdata, Nothing, Codice)
            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Obj starts as an empty CausaleContabile, so an unknown code returns that empty object rather
    ''' than Nothing. Nothing means an exception occurred, and callers such as
    ''' RecuperaCausaliAcqVenDaCausaleCont test Codice to tell the two cases apart.
    ''' </summary>
    Public Function RecuperaCausaleContabile(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, Codice As String) As CausaleContabile
        Dim Obj As CausaleContabile
        Try
            Obj = New CausaleContabile

            ' Rows with no DITTA are shared by all companies, so both shared rows and rows for the
            ' logged-in company qualify.
            Dim SqlQuery As String = "SELECT * FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Appending "" turns a Nothing code into an empty string before it is validated and
            ' embedded in the query.
            SqlQuery = SqlQuery & " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.NoSpace) & "'"
            Dim Command As OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is passed, so reads can see
            ' uncommitted work of that transaction.
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SqlQuery, DBdata, DBTran)
            Else
                Command = New OdbcCommand(SqlQuery, DBdata)
            End If
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            ' All rows are loaded before reading, so the reader below works on memory and not on
            ' the open connection.
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            ' Each row overwrites Obj, so when several rows match, the last one in the returned
            ' order is kept.
            While Reader.Read()
                Obj = RiempiStrutturaCausaleFiscale(Reader)
            End While
            Reader.Close()

            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens one just for this call and closes it in Finally even after an
    ''' exception.
    ''' </summary>
    Public Function RecuperaCausaliContabiliDaTipo(FiltraCodice As String, FiltroTipo As String) As String
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim Str As String = RecuperaCausaliContabiliDaTipo(conn, Nothing, FiltraCodice, FiltroTipo)

            conn.Close()

            Return Str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the connection is still open, so
            ' it is closed here whatever path was taken.
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaliContabiliDaTipo(ByRef DBdata As OdbcConnection, FiltraCodice As String, FiltroTipo As String) As String
        Try
            Return RecuperaCausaliContabiliDaTipo(DBdata, Nothing, FiltraCodice, FiltroTipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the CODICE values as a comma-separated string. For example, rows A1 and B2 give
    ''' "A1,B2", and no rows give "". Empty FiltroTipo and FiltraCodice leave that condition out, so
    ''' an empty filter means no restriction rather than no match.
    ''' </summary>
    Public Function RecuperaCausaliContabiliDaTipo(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, FiltraCodice As String, FiltroTipo As String) As String
        Try
            Dim Causali As String = ""
            Dim ValoriTipo As New System.Collections.Generic.List(Of Object)
            Dim SqlQuery As String = "SELECT CODICE FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If (FiltroTipo & "").Trim <> "" Then
                ' TIPO values go in as ODBC "?" placeholders that CostruisciFiltroIn fills into
                ' ValoriTipo. CODICE stays a literal, so the only parameters are the TIPO ones, in
                ' their list order.
                SqlQuery = SqlQuery & " AND TIPO in (" & CostruisciFiltroIn(FiltroTipo, ValoriTipo) & ")"
            End If
            If (FiltraCodice & "").Trim <> "" Then
                SqlQuery = SqlQuery & " AND CODICE='" & Utility.ValidateString(FiltraCodice & "", MatchType.NoSpace) & "'"
            End If
            ' A plain command is built first and replaced by a transactional one when DBTran is
            ' given. Parameters are added only afterwards so they land on the command that is
            ' actually run.
            Dim Command As New OdbcCommand(SqlQuery, DBdata)
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SqlQuery, DBdata, DBTran)
            End If
            For Each Valore As Object In ValoriTipo
                ' ODBC binds parameters by position, so the "?" name is irrelevant and the order
                ' of ValoriTipo must match the placeholders.
                Command.Parameters.AddWithValue("?", Valore)
            Next
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            While Reader.Read()
                Causali = Causali & (Reader.Item("CODICE") & "").trim & ","
            End While
            ' Drops the separator after the last code, so "A1,B2," becomes "A1,B2".
            If Causali.Trim.EndsWith(",") Then Causali = Causali.Trim.TrimEnd(",")
            Reader.Close()

            Return Causali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function RecuperaCausaleContabileDaTipo(FiltraCodice As String, FiltroTipo As String) As CausaleContabile
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim Obj As CausaleContabile = RecuperaCausaleContabileDaTipo(conn, Nothing, FiltraCodice, FiltroTipo)

            conn.Close()

            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaleContabileDaTipo(ByRef DBdata As OdbcConnection, FiltraCodice As String, FiltroTipo As String) As CausaleContabile
        Try
            Return RecuperaCausaleContabileDaTipo(DBdata, Nothing, FiltraCodice, FiltroTipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same filters as RecuperaCausaliContabiliDaTipo, but returns the whole record. It yields an
    ''' empty CausaleContabile when no row matches and Nothing only on error.
    ''' </summary>
    Public Function RecuperaCausaleContabileDaTipo(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, FiltraCodice As String, FiltroTipo As String) As CausaleContabile
        Try
            Dim Obj As New CausaleContabile
            Dim ValoriTipo As New System.Collections.Generic.List(Of Object)
            Dim SqlQuery As String = "SELECT * FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If (FiltroTipo & "").Trim <> "" Then
                SqlQuery = SqlQuery & " AND TIPO in (" & CostruisciFiltroIn(FiltroTipo, ValoriTipo) & ")"
            End If
            If (FiltraCodice & "").Trim <> "" Then
                SqlQuery = SqlQuery & " AND CODICE='" & Utility.ValidateString(FiltraCodice & "", MatchType.NoSpace) & "'"
            End If
            Dim Command = New OdbcCommand(SqlQuery, DBdata)
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SqlQuery, DBdata, DBTran)
            End If
            For Each Valore As Object In ValoriTipo
                Command.Parameters.AddWithValue("?", Valore)
            Next
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            While Reader.Read()
                ' Exit While keeps only the first row in whatever order the database returns,
                ' unlike RecuperaCausaleContabile, which keeps the last.
                Obj = RiempiStrutturaCausaleFiscale(Reader)
                Exit While
            End While
            Reader.Close()

            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated filter into one "?" per non-blank element and appends the typed
    ''' values to Valori in the same order. For example, "'FA', 3, X" adds "FA", 3L and "X" and
    ''' returns "?,?,?".
    ''' </summary>
    Private Function CostruisciFiltroIn(Filtro As String, Valori As System.Collections.Generic.List(Of Object)) As String
        Dim Segnaposti As New System.Collections.Generic.List(Of String)
        For Each Elemento As String In (Filtro & "").Split(","c)
            Dim Valore As String = Elemento.Trim
            If Valore = "" Then Continue For
            Dim Numero As Long
            ' A quoted element loses its outer quotes and has doubled quotes undone, so 'A''B'
            ' becomes A'B. The length check stops a lone quote from being treated as both opening
            ' and closing.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Valori.Add(Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            ElseIf Long.TryParse(Valore, Numero) Then
                Valori.Add(Numero)
            Else
                Valori.Add(Valore)
            End If
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    Public Function RecuperaCausaleContabileDaCausaleAcqVen(CodiceCausaleAcqVen As String, CicloAttivoPass As TipoCausale) As CausaleContabile
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim Obj As CausaleContabile = RecuperaCausaleContabileDaCausaleAcqVen(conn, Nothing, CodiceCausaleAcqVen, CicloAttivoPass)

            conn.Close()

            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCausaleContabileDaCausaleAcqVen(ByRef DBdata As OdbcConnection, CodiceCausaleAcqVen As String, CicloAttivoPass As TipoCausale) As CausaleContabile
        Try
            Return RecuperaCausaleContabileDaCausaleAcqVen(DBdata, Nothing, CodiceCausaleAcqVen, CicloAttivoPass)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the record whose CODICE equals the CAUSALEFISCALE of the given code in an_causaliacq
    ''' or an_causaliven, chosen by CicloAttivoPass. The DITTA rule is applied to both tables.
    ''' </summary>
    Public Function RecuperaCausaleContabileDaCausaleAcqVen(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, CodiceCausaleAcqVen As String, CicloAttivoPass As TipoCausale) As CausaleContabile
        Try
            Dim Obj As New CausaleContabile
            Dim SqlQuery As String = "SELECT * FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SqlQuery = SqlQuery & " AND CODICE IN ("
            SqlQuery = SqlQuery & " SELECT CAUSALEFISCALE FROM "
            Select Case CicloAttivoPass
                Case TipoCausale.Acquisto
                    SqlQuery = SqlQuery & " an_causaliacq"
                Case TipoCausale.Vendita
                    SqlQuery = SqlQuery & " an_causaliven"
            End Select
            ' The subquery is closed here together with the outer IN list opened above.
            SqlQuery = SqlQuery & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='" & Utility.ValidateString(CodiceCausaleAcqVen, MatchType.NoSpace) & "')"

            Dim Command As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SqlQuery, DBdata, DBTran)
            Else
                Command = New OdbcCommand(SqlQuery, DBdata)
            End If

            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            ' If the subquery returns several CAUSALEFISCALE values, the last record read is
            ' returned.
            While Reader.Read()
                Obj = RiempiStrutturaCausaleFiscale(Reader)
            End While
            Reader.Close()

            Return Obj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCausaliAcqVenDaCausaleCont(CodiceCausaleCont As String) As String
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim Str As String = RecuperaCausaliAcqVenDaCausaleCont(conn, CodiceCausaleCont)

            conn.Close()

            Return Str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the record first. An empty Codice (code not found) throws a message built from the
    ''' code, and a Nothing result fails on the Codice access; both are logged and give "".
    ''' </summary>
    Public Function RecuperaCausaliAcqVenDaCausaleCont(ByRef DBdata As OdbcConnection, CodiceCausaleCont As String) As String
        Try
            Dim ObjCausCont As CausaleContabile = RecuperaCausaleContabile(DBdata, Nothing, CodiceCausaleCont)
            If (ObjCausCont.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CodiceCausaleCont)
            End If
            Return RecuperaCausaliAcqVenDaCausaleCont(DBdata, ObjCausCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function RecuperaCausaliAcqVenDaCausaleCont(ByRef DBdata As OdbcConnection, ObjCausCont As CausaleContabile) As String
        Try
            Return RecuperaCausaliAcqVenDaCausaleCont(DBdata, Nothing, ObjCausCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the codes in an_causaliacq or an_causaliven, chosen by the record's TipoCausale, that
    ''' have no STATO. The list is limited to the codes
    ''' FunzioniContabilita.RecuperaCausaliTrasferibili reports for the matching cycle.
    ''' </summary>
    Public Function RecuperaCausaliAcqVenDaCausaleCont(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ObjCausCont As CausaleContabile) As String
        Try
            Dim FunzioniCont As New FunzioniContabilita(Login)
            Dim CausaliDiRifer As String = ""
            Dim CausaliFiscale As String = ""

            Dim SQLQuery As String = "SELECT CODICE FROM  "
            Select Case ObjCausCont.TipoCausale
                Case TipoCausaleContabile.FattAcquisto
                    SQLQuery = SQLQuery & " an_causaliacq"
                Case TipoCausaleContabile.FattVendita
                    SQLQuery = SQLQuery & " an_causaliven"
            End Select
            SQLQuery = SQLQuery & " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            ' The cycle is read from TipoCausale a second time to fetch the reference code list
            ' that restricts the query built above.
            Select Case ObjCausCont.TipoCausale
                Case TipoCausaleContabile.FattAcquisto
                    CausaliDiRifer = FunzioniCont.RecuperaCausaliTrasferibili(DBdata, DBTran, TipoCausale.Acquisto, TipoCausaleAcquisto.Nessuno, "")
                Case TipoCausaleContabile.FattVendita
                    CausaliDiRifer = FunzioniCont.RecuperaCausaliTrasferibili(DBdata, DBTran, TipoCausale.Vendita, TipoCausaleVendita.Nessuno, "")
            End Select

            ' The comma list is quoted element by element: "A1,B2" becomes IN ('A1','B2'). An
            ' empty list becomes IN (''), which matches only empty codes.
            SQLQuery = SQLQuery & " AND CODICE IN ('" & (CausaliDiRifer & "").Trim.Replace(",", "','") & "')"

            Dim Command As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SQLQuery, DBdata, DBTran)
            Else
                Command = New OdbcCommand(SQLQuery, DBdata)
            End If
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Dim Reader As IDataReader
            Adapter.Fill(Tabella)

            Reader = Tabella.CreateDataReader()
            While Reader.Read()
                CausaliFiscale = CausaliFiscale & (Reader.Item("CODICE") & "").trim & ","
            End While
            Reader.Close()
            If (CausaliFiscale & "").Trim.EndsWith(",") Then
                CausaliFiscale = (CausaliFiscale & "").Trim.TrimEnd(",")
            End If

            Return CausaliFiscale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function RecuperaCausaliContabiliDaCodiceContatore(CodiceContatore As String) As String
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()

            Dim Str As String = RecuperaCausaliContabiliDaCodiceContatore(conn, Nothing, CodiceContatore)

            conn.Close()

            Return Str
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCausaliContabiliDaCodiceContatore(ByRef DBdata As OdbcConnection, CodiceContatore As String) As String
        Try
            Return RecuperaCausaliContabiliDaCodiceContatore(DBdata, Nothing, CodiceContatore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only rows with TIPOCONTNUMPROTO equal to 1 and the given CODICECONTNUMPROTO are listed,
    ''' joined by commas as in the other list lookups.
    ''' </summary>
    Public Function RecuperaCausaliContabiliDaCodiceContatore(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, CodiceContatore As String) As String
        Try
            Dim Causali As String = ""
            Dim SqlQuery As String = "SELECT CODICE FROM an_causalicont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SqlQuery = SqlQuery & " AND TIPOCONTNUMPROTO=" & 1 & " AND CODICECONTNUMPROTO='" & Utility.ValidateString(CodiceContatore, MatchType.NoSpace) & "'"
            Dim Command As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SqlQuery, DBdata, DBTran)
            Else
                Command = New OdbcCommand(SqlQuery, DBdata)
            End If
            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            While Reader.Read()
                Causali = Causali & (Reader.Item("CODICE") & "").trim & ","
            End While
            Reader.Close()
            If (Causali & "").Trim.EndsWith(",") Then
                Causali = (Causali & "").Trim.TrimEnd(",")
            End If
            Return Causali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    Public Function RecuperaCodiceCausaleContDaConf(cicloAttPass As TipoCausale, TipoCausale As Object, Elemento As String, LocaleEstero As LocaEst, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As String
        Dim conn As New Odbc.OdbcConnection
        Try
            conn.ConnectionString = Login.DBAziendaString
            conn.Open()
            Dim Codice As String = RecuperaCodiceCausaleContDaConf(conn, Nothing, cicloAttPass, TipoCausale, Elemento, LocaleEstero, FattEle, NoIva)
            conn.Close()
            Return Codice
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If conn.State <> 0 Then
                conn.Close()
            End If
        End Try
    End Function
    Public Function RecuperaCodiceCausaleContDaConf(ByRef DBdata As OdbcConnection, cicloAttPass As TipoCausale, TipoCausale As Object, Elemento As String, LocaleEstero As LocaEst, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As String
        Try
            Return RecuperaCodiceCausaleContDaConf(DBdata, Nothing, cicloAttPass, TipoCausale, Elemento, LocaleEstero, FattEle, NoIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks one CODICECAUSCONT from the active pw_confcauscont rows. A row qualifies when each of
    ''' its criteria is either generic or equal to the given value. After sorting, the first row is
    ''' taken, and "" is returned when none qualifies.
    ''' </summary>
    Public Function RecuperaCodiceCausaleContDaConf(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, cicloAttPass As TipoCausale, TipoCausale As Object, Elemento As String, LocaleEstero As LocaEst, FattEle As FunzioniAnagraficheCoge.StatoPresenzaFattEle, NoIva As Boolean) As String
        Try
            Dim CodCausCont As String = ""
            Dim SQLQuery As String = "SELECT CODICECAUSCONT FROM pw_confcauscont WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The cycle enum is stored as its integer value. TipoCausale arrives as Object and is
            ' converted to a string before being mapped to the stored code.
            SQLQuery = SQLQuery & " AND CICLO=" & CInt(cicloAttPass)

            SQLQuery = SQLQuery & " AND TIPOCAUSALE='" & ConvertiTipoCausale_DaEnumeratore_ACodice(cicloAttPass, CStr(TipoCausale)) & "'"

            ' Rows with FATTELE null or -1 match any request. The exact FattEle value is also
            ' admitted unless it is NonImpostato, in which case only those generic rows remain.
            SQLQuery = SQLQuery & " AND (FATTELE IS NULL OR FATTELE=" & -1
            If FattEle <> FunzioniAnagraficheCoge.StatoPresenzaFattEle.NonImpostato Then
                SQLQuery = SQLQuery & " OR FATTELE=" & CInt(FattEle)
            End If
            SQLQuery = SQLQuery & ")"

            SQLQuery = SQLQuery & " AND (ELEMENTO IS NULL OR ELEMENTO=''"
            ' A blank Elemento admits only rows with no ELEMENTO. Otherwise the single "?" also
            ' admits rows equal to Elemento, and it is bound further down under the same
            ' condition.
            If (Elemento & "").Trim <> "" Then
                SQLQuery = SQLQuery & " OR ELEMENTO=?"
            End If
            SQLQuery = SQLQuery & ")"

            SQLQuery = SQLQuery & " AND (LOCALEESTERO IS NULL OR LOCALEESTERO=" & 0
            ' LOCALEESTERO null or 0 always matches. A non-zero LocaleEstero also admits its own
            ' value, and any value other than Locale admits 2 as well.
            If LocaleEstero <> 0 Then
                SQLQuery = SQLQuery & " OR LOCALEESTERO=" & CInt(LocaleEstero)
                If LocaleEstero <> FunzioniAnagrafiche.LocaEst.Locale Then
                    SQLQuery = SQLQuery & " OR LOCALEESTERO=" & 2
                End If
            End If
            SQLQuery = SQLQuery & ")"

            ' NOIVA must match exactly, with no generic fallback.
            SQLQuery = SQLQuery & " AND NOIVA=" & Utility.Convert_BooleanToInt(NoIva)

            ' Descending order puts a filled-in DITTA ahead of an empty one, and does the same for
            ' ELEMENTO, LOCALEESTERO and FATTELE. The first row read is therefore the one these
            ' columns rank highest.
            SQLQuery = SQLQuery & " ORDER BY DITTA DESC ,ELEMENTO DESC,LOCALEESTERO DESC,FATTELE DESC"

            Dim Command As New OdbcCommand(SQLQuery, DBdata)
            If DBTran IsNot Nothing Then
                Command = New OdbcCommand(SQLQuery, DBdata, DBTran)
            End If
            If (Elemento & "").Trim <> "" Then
                ' ODBC binds by position, so the "@ELEMENTO" name is ignored and this value fills
                ' the only "?" in the query.
                Command.Parameters.AddWithValue("@ELEMENTO", Elemento)
            End If

            Dim Adapter As OdbcDataAdapter = New OdbcDataAdapter(Command)
            Dim Tabella As DataTable = New DataTable
            Adapter.Fill(Tabella)

            Dim Reader As IDataReader = Tabella.CreateDataReader()
            While Reader.Read()
                ' Only the first, highest-ranked row is used, and the loop exits right away.
                CodCausCont = (Reader.Item("CODICECAUSCONT") & "").trim
                Exit While
            End While
            Reader.Close()

            Return CodCausCont
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

End Class
