' Reads causale acquisto rows for the current company and maps them into CausaleAcquisto and
' CausaleAcquistoDefault objects, either singly, as lists, as a SortedList keyed by code, or as a
' single chosen causale code. Most lookups come in three overloads: one opens and closes its own
' connection from Login.DBAziendaString, one takes an open connection, and one also takes an
' optional transaction. The first two only delegate to the third, which builds the SQL, runs it
' and maps the rows through the two private RiempiStruttura functions. Queries accept shared rows
' with an empty DITTA as well as rows for Login.Azienda. Every method logs exceptions with
' Utility.LogRecord and returns Nothing, except RecuperaListaCausaliAcqEscluseMRP, which returns
' an empty string.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Linq.Enumerable
Imports PWPasswordManager
Imports System.IO
Imports TelnoVan.Extensions

Partial Public Class FunzioniAnagrafiche

#Region "CAUSALI ACQUISTO"

    ''' <summary>
    ''' Maps the current row of a reader over vl_causaliacq into a CausaleAcquisto; callers must
    ''' already have positioned the reader with Read.
    ''' </summary>
    Private Function RiempiStrutturaCausaleAcquisto(DBRead As IDataReader) As CausaleAcquisto
        Try
            ' Only TIPOCAUSALE is joined with "" first, so a NULL there becomes an empty code
            ' before Trim. A NULL in any other column makes its CType fail, and the catch then
            ' logs it and returns Nothing for the whole row.
            RiempiStrutturaCausaleAcquisto = New CausaleAcquisto With {
                    .Codice = CType(DBRead.Item("CODICE"), String),
                    .Descrizione = CType(DBRead.Item("DESCRIZIONE"), String),
                    .TipoCausale = CType(ConvertiTipoCausale_DaCodice_AEnumeratore(TipoCausale.Acquisto, CType((DBRead.Item("TIPOCAUSALE") & "").trim, String)), Integer),
                    .CentroDiCosto = CType(DBRead.Item("CENTRODICOSTO"), String),
                    .MagazzinoDefault = CType(DBRead.Item("MAGAZZINODEFAULT"), String),
                    .TipoLottoDefault = CType(DBRead.Item("TIPOLOTTODEFAULT"), String),
                    .ConsideraInStat = CType(DBRead.Item("CONSIDERAINSTAT"), String),
                    .CausaleFiscale = CType(DBRead.Item("CAUSALEFISCALE"), String),
                    .ValorizzaPrezzi = CType(DBRead.Item("VALORIZZAPREZZI"), Boolean),
                    .ModPagDef = CType(DBRead.Item("MODPAGDEF"), String),
                    .DescTipoCausale = CType(DBRead.Item("DESCTIPO"), String),
                    .NaturaTransazione = CType(DBRead.Item("NATURATRANSAZIONE"), String),
                    .CondizioniConsegna = CType(DBRead.Item("CONDIZIONECONSEGNA"), String),
                    .TipoRigaDefault = CType(DBRead.Item("TIPORIGADEFAULT"), TipoRigaCicloAttivo),
                    .ConsideraInFido = CType(DBRead.Item("CONSIDERAINFIDO"), Boolean),
                    .Nota = CType(DBRead.Item("NOTA"), String)
            }
        Catch ex As Exception
            ' Returning Nothing means callers such as the hash loader can store Nothing for a row
            ' whose columns could not be converted.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a pw_causacq_def row. LOCAEST, TIPOORD and CESPITE are read as Integer and then cast to
    ''' their enums without a range check, so any stored integer passes through unchanged.
    ''' </summary>
    Private Function RiempiStrutturaCausaleAcquistoDefault(DBRead As IDataReader) As CausaleAcquistoDefault
        Try
            RiempiStrutturaCausaleAcquistoDefault = New CausaleAcquistoDefault With {
                .Chiave = CType(DBRead.Item("CHIAVE"), Integer),
                .LocaleEstero = CType(CType(DBRead.Item("LOCAEST"), Integer), LocaEst),
                .Nazione = CType(DBRead.Item("NAZIONE"), String),
                .Causale = CType(DBRead.Item("CAUSALE"), String),
                .Sede = CType(DBRead.Item("SEDE"), String),
                .TipoOrdine = CType(CType(DBRead.Item("TIPOORD"), Integer), TipoOrdine),
                .UtilizzaCespite = CType(CType(DBRead.Item("CESPITE"), Integer), UtilizzaCespite)
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates to the transaction overload and closes it. The Finally
    ''' block closes the connection again only when an exception left it open.
    ''' </summary>
    Public Function RecuperaCausaleAcquisto(ByVal Codice As String) As CausaleAcquisto
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCausaleAcquisto = RecuperaCausaleAcquisto(DBData, Nothing, Codice)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and leaves it open; no transaction is
    ''' passed.
    ''' </summary>
    Public Function RecuperaCausaleAcquisto(ByRef DBdata As OdbcConnection, ByVal Codice As String) As CausaleAcquisto
        Try

            Return RecuperaCausaleAcquisto(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCausaleAcquisto(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As CausaleAcquisto
        Try
            Dim mCausale As New CausaleAcquisto
            ' Shared rows, whose DITTA is NULL or empty, are matched together with rows for
            ' Login.Azienda.
            Dim Sql As String = "SELECT * FROM vl_causaliacq WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Sql &= " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.Sql) & "'"
            Dim Comm As OdbcCommand = Nothing
            ' The transaction is attached only when one is given, because ADO.NET rejects a
            ' command that runs on a connection with a pending local transaction unless the
            ' command carries that transaction.
            If DBTran IsNot Nothing Then Comm = New OdbcCommand(Sql, DBdata, DBTran) Else Comm = New OdbcCommand(Sql, DBdata)
            Dim Adapter As New OdbcDataAdapter(Comm)
            Dim dRec As New DataTable
            ' The whole result is loaded into a DataTable and read from memory, so no live reader
            ' holds the connection while rows are mapped.
            Adapter.Fill(dRec)
            Dim DBRead As IDataReader = dRec.CreateDataReader
            ' When several rows match, the one read last is kept, and the query sets no order
            ' among them. With no match, the result is the empty CausaleAcquisto created above,
            ' not Nothing.
            While DBRead.Read
                mCausale = RiempiStrutturaCausaleAcquisto(DBRead)
            End While
            DBRead.Close()
            Return mCausale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a comma-separated list of codes for one causale type, using its own connection.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoDaTipo(TipoCausale As TipoCausaleAcquisto) As String
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCausaliAcquistoDaTipo = RecuperaCausaliAcquistoDaTipo(DBData, Nothing, TipoCausale)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaCausaliAcquistoDaTipo(ByRef DBdata As OdbcConnection, TipoCausale As TipoCausaleAcquisto) As String
        Try

            Return RecuperaCausaliAcquistoDaTipo(DBdata, Nothing, TipoCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCausaliAcquistoDaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, TipoCausale As TipoCausaleAcquisto) As String
        Try
            Dim strCausale As String = ""
            ' Reads an_causaliacq instead of the view and keeps only rows whose STATO is NULL or
            ' empty.
            Dim Sql As String = "SELECT * FROM an_causaliacq WHERE (STATO IS NULL OR STATO='') AND (DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' CType of the enum to String gives its numeric value as text, which
            ' ConvertiTipoCausale_DaEnumeratore_ACodice turns into the stored TIPOCAUSALE code.
            Sql &= " AND TIPOCAUSALE='" & ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Acquisto, CType(TipoCausale, String)) & "'"
            Dim Comm As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then Comm = New OdbcCommand(Sql, DBdata, DBdataTran) Else Comm = New OdbcCommand(Sql, DBdata)
            Dim Adapter As New OdbcDataAdapter(Comm)
            Dim dRec As New DataTable
            Adapter.Fill(dRec)
            Dim DBRead As IDataReader = dRec.CreateDataReader
            While DBRead.Read
                strCausale &= DBRead.Item("CODICE") & ","
            End While
            DBRead.Close()
            ' Drops the trailing separator. For example, codes A1 and B2 build "A1,B2," and return
            ' "A1,B2"; no rows return "".
            If (strCausale.EndsWith(",")) Then strCausale = strCausale.Remove(strCausale.Length - 1, 1)
            Return strCausale

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the code-keyed list with its own connection.
    ''' </summary>
    Public Function RecuperaHashCausaliAcquisto() As SortedList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaHashCausaliAcquisto = RecuperaHashCausaliAcquisto(DBData, Nothing)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaHashCausaliAcquisto(ByRef DBdata As OdbcConnection) As SortedList
        Try

            Return RecuperaHashCausaliAcquisto(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every causale visible to the company into a SortedList keyed by CODICE, so iteration
    ''' follows the key order.
    ''' </summary>
    Public Function RecuperaHashCausaliAcquisto(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As SortedList
        Try

            Dim lista As New SortedList
            Dim Sql As String = "SELECT * FROM vl_causaliacq WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim Comm As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then Comm = New OdbcCommand(Sql, DBdata, DBTran) Else Comm = New OdbcCommand(Sql, DBdata)
            Dim Adapter As New OdbcDataAdapter(Comm)
            Dim dRec As New DataTable
            Adapter.Fill(dRec)
            Dim DBRead As IDataReader = dRec.CreateDataReader
            While DBRead.Read
                ' Rows whose code is empty or only blanks are skipped.
                If (DBRead.Item("CODICE") & "").TRIM <> "" Then
                    ' The key is the untrimmed CODICE. When shared and company-specific rows have
                    ' the same code, the company-specific row is kept.
                    If Not lista.ContainsKey(DBRead.Item("CODICE")) OrElse (DBRead.Item("DITTA") & "").Trim <> "" Then
                        ' The indexer adds a new key or replaces the value of an existing one,
                        ' which lets a company row overwrite a shared row read earlier.
                        lista(DBRead.Item("CODICE")) = RiempiStrutturaCausaleAcquisto(DBRead)
                    End If
                End If
            End While
            DBRead.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' Vado a prendere i dati di default per la causale
    Public Function RecuperaCausaleAcquistoDefault(ByVal Chiave As Integer) As CausaleAcquistoDefault
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCausaleAcquistoDefault = RecuperaCausaleAcquistoDefault(DBData, Nothing, Chiave)
            ' The transaction overload returns an empty CausaleAcquistoDefault when no row
            ' matches, so a Chiave of zero or less is read as not found.
            If RecuperaCausaleAcquistoDefault.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCausaleAcquistoDefault_" & Chiave)
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaCausaleAcquistoDefault(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As CausaleAcquistoDefault
        Try

            Return RecuperaCausaleAcquistoDefault(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like the code lookup, the last matching row read wins. With no match, the fresh object
    ''' created here is returned.
    ''' </summary>
    Public Function RecuperaCausaleAcquistoDefault(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Chiave As Integer) As CausaleAcquistoDefault
        Try
            RecuperaCausaleAcquistoDefault = New CausaleAcquistoDefault
            Dim Sql As String = "SELECT * FROM pw_causacq_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Chiave is an Integer, so it is appended unquoted as a number.
            Sql &= " AND CHIAVE=" & Chiave
            Dim Comm As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                Comm = New OdbcCommand(Sql, DBdata, DBTran)
            Else
                Comm = New OdbcCommand(Sql, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(Comm)
            Dim dRec As New DataTable
            Adapter.Fill(dRec)
            Dim DBRead As IDataReader = dRec.CreateDataReader
            While DBRead.Read
                RecuperaCausaleAcquistoDefault = RiempiStrutturaCausaleAcquistoDefault(DBRead)
            End While
            DBRead.Close()
            Return RecuperaCausaleAcquistoDefault
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the best matching default causale code for a nation, order type, cespite flag and
    ''' optional sede, using its own connection.
    ''' </summary>
    Public Function RecuperaCausaleAcquistoDefault(ByVal Nazione As String, tipoOrd As TipoOrdine, Cespite As UtilizzaCespite, Optional ByVal Sede As String = Nothing) As String
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCausaleAcquistoDefault = RecuperaCausaleAcquistoDefault(DBData, Nothing, Nazione, tipoOrd, Cespite, Sede)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaCausaleAcquistoDefault(ByRef DBdata As OdbcConnection, ByVal Nazione As String, tipoOrd As TipoOrdine, Cespite As UtilizzaCespite, Optional ByVal Sede As String = Nothing) As String
        Try

            Return RecuperaCausaleAcquistoDefault(DBdata, Nothing, Nazione, tipoOrd, Cespite, Sede)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scores nothing itself. It narrows pw_causacq_def to rows whose values either match the
    ''' inputs or hold a wildcard, lets ORDER BY rank them, and returns the CAUSALE of the first
    ''' row, or "" when none match.
    ''' </summary>
    Public Function RecuperaCausaleAcquistoDefault(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Nazione As String, tipoOrd As TipoOrdine, Cespite As UtilizzaCespite, Optional ByVal Sede As String = Nothing) As String
        Try


            ' Without an explicit Sede, the sede of the logged-in HR employee is used. If that
            ' employee record has no Codice, the exception ends the lookup and Nothing is
            ' returned.
            If Sede Is Nothing AndAlso IsNotEmpty(Login.DipendenteHR) Then

                Dim funcHr As New FunzioniHR(Login)

                Dim dHr As FunzioniHR.DatiHrDipendente = funcHr.PrelevaAnagraficaDatiHR(DBdata, DBTran, Login.DipendenteHR)
                If IsEmpty(dHr.Codice) Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Login.DipendenteHR)
                Sede = (dHr.Sede & "").Trim()
            End If


            ' Derives the LOCAEST class from the nation. The company's own nation gives Locale; ""
            ' or "0" leaves Nessuno; any other value is looked up by number, giving Cee when its
            ' UE flag is set and ExtraCee otherwise.
            Dim LocalEstero As LocaEst = LocaEst.Nessuno
            If Nazione = Login.NazioneAzienda Then
                LocalEstero = LocaEst.Locale
            ElseIf (Nazione <> "" AndAlso Nazione <> "0") Then
                ' CInt throws for a non-numeric Nazione, and that is caught like any other
                ' failure.
                Dim datiNazione As Nazione = RecuperaNazione(DBdata, DBTran, CInt(Nazione))
                If datiNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & Nazione)
                If datiNazione.UE Then
                    LocalEstero = LocaEst.Cee
                Else
                    LocalEstero = LocaEst.ExtraCee
                End If
            End If

            Dim Sql As String = "SELECT * FROM pw_causacq_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' A NULL, empty or "0" NAZIONE acts as a wildcard. A specific nation is added only
            ' when one was given.
            Sql &= " AND (NAZIONE IS NULL OR NAZIONE ='' OR NAZIONE='0'"
            If Nazione <> "" Then
                Sql &= " OR NAZIONE='" & Utility.ValidateString(Nazione, MatchType.Sql) & "'"
            End If
            Sql &= ")"
            ' LOCAEST 0 always matches. For Cee and ExtraCee, rows with LOCAEST 2 are also
            ' accepted. A foreign EU nation, for example, matches rows holding the Cee value, 2 or
            ' 0.
            Sql &= " AND (LOCAEST=" & LocalEstero
            If LocalEstero <> LocaEst.Locale AndAlso LocalEstero <> LocaEst.Nessuno Then
                Sql &= " OR LOCAEST=" & 2
            End If
            Sql &= " OR LOCAEST=" & 0 & ")"
            ' TIPOORD 0, CESPITE -1 and an empty SEDE act as wildcards for their columns.
            Sql &= " AND (TIPOORD=" & CType(tipoOrd, Integer) & " OR TIPOORD=" & 0 & ")"
            Sql &= " AND (CESPITE=" & Cespite & " OR CESPITE=" & -1 & ")"
            Sql &= " AND (SEDE='" & Utility.ValidateString((Sede & "").Trim, MatchType.Sql) & "' OR SEDE='')"
            ' Descending order puts CESPITE -1 after higher values and an empty SEDE after any
            ' non-empty one, so specific rows come before wildcard rows. The columns rank in the
            ' order listed. For example, a row with CESPITE 1 and SEDE '' beats a row with CESPITE
            ' -1 and SEDE 'X'.
            Sql &= " ORDER BY CESPITE DESC, TIPOORD DESC, SEDE DESC, NAZIONE DESC, LOCAEST DESC, DITTA DESC"

            Dim Comm As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then Comm = New OdbcCommand(Sql, DBdata, DBTran) Else Comm = New OdbcCommand(Sql, DBdata)
            ' Here the rows are read directly from the live reader, and the inner Finally closes
            ' it even if reading fails.
            Dim DBRead As OdbcDataReader = Comm.ExecuteReader
            Dim Causale As String = ""
            Try
                While DBRead.Read
                    ' Only the first, highest-ranked row is used; the loop exits at once.
                    Causale = DBRead.Item("CAUSALE")
                    Exit While
                End While
            Finally
                DBRead.Close()
            End Try
            Return Causale

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every default row for the company, using its own connection.
    ''' </summary>
    Public Function RecuperaListaCausaliAcquistoDefault() As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaCausaliAcquistoDefault = RecuperaListaCausaliAcquistoDefault(DBData, Nothing)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaCausaliAcquistoDefault(ByRef DBdata As OdbcConnection) As ArrayList
        Try

            Return RecuperaListaCausaliAcquistoDefault(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCausaliAcquistoDefault(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction) As ArrayList
        Try

            ' The result is built through the function's name, so it is returned on success
            ' without an explicit Return. Elements follow the ORDER BY and may be Nothing for rows
            ' that fail to map.
            RecuperaListaCausaliAcquistoDefault = New ArrayList
            Dim Sql As String = "SELECT * FROM pw_causacq_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Sql &= " ORDER BY CESPITE DESC, TIPOORD DESC, NAZIONE DESC, LOCAEST DESC, DITTA DESC"
            Dim Comm As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then Comm = New OdbcCommand(Sql, DBdata, DBTran) Else Comm = New OdbcCommand(Sql, DBdata)
            Dim Adapter As New OdbcDataAdapter(Comm)
            Dim dRec As New DataTable
            Adapter.Fill(dRec)
            Dim DBRead As IDataReader = dRec.CreateDataReader
            While DBRead.Read
                RecuperaListaCausaliAcquistoDefault.Add(RiempiStrutturaCausaleAcquistoDefault(DBRead))
            End While
            DBRead.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the connection overload. Unlike the other wrappers, a failure here returns an
    ''' empty string rather than Nothing.
    ''' </summary>
    Public Function RecuperaListaCausaliAcqEscluseMRP() As String
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaCausaliAcqEscluseMRP = RecuperaListaCausaliAcqEscluseMRP(DBData)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region


End Class
