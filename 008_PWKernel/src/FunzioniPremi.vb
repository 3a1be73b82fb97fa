' Reads, lists, inserts, updates and deletes rows of the dt_premi table over ODBC, and maps each
' result row to a Premio through RiempiStrutturaPremio. Each public operation opens its own
' connection from Login.DBAziendaString and delegates to an overload that takes an already open
' connection plus an optional transaction, where the SQL actually runs; the read operations also
' offer a connection-only overload that passes Nothing as the transaction. The self-connecting
' write operations begin a transaction, commit only when the inner call reports success and roll
' back otherwise. Every method catches exceptions, logs them through Utility.LogRecord with
' Login.Utente, and returns Nothing, -1 or False instead of throwing.
Imports System.Data.Odbc

''' <summary>
''' Gestisce funzioni sui premi.
''' </summary>
Partial Public Class FunzioniPremi
    ''' <summary>
    ''' Login structure from the constructor; its DBAziendaString, Utente, Azienda and
    ''' ApplicazioneDelTab supply the connection string, the audit columns, the company filter and
    ''' the user recorded with each logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same Login and shared by every method for error logging, string
    ''' validation before concatenation into SQL, and generating the SQL date-difference expression.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Consente di gestire le funzioni sui premi.
    ''' </summary>
    ''' <param name="LoginValue">Struttura di Login.</param>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        ' Login must be assigned first because Utility is constructed from it.
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' fempie la struttura Premio
    ''' </summary>
    Private Function RiempiStrutturaPremio(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As Premio
        ' Reads the row the enumerator currently points at, so the caller must already have called
        ' MoveNext and received True. A column value that cannot be assigned to its Premio
        ' property raises an exception, which is logged, and the method returns Nothing for that
        ' row.
        Try
            Return New Premio With {
                    .Chiave = RigheDati.Current("CHIAVE"),
                    .Numero = RigheDati.Current("NUMERO"),
                    .Descrizione = RigheDati.Current("DESCRIZIONE"),
                    .Oggetto = RigheDati.Current("OGGETTO"),
                    .ValiditaDa = RigheDati.Current("VALIDITADA"),
                    .ValiditaA = RigheDati.Current("VALIDITAA"),
                    .StatoPremio = RigheDati.Current("STATOPREMIO"),
                    .EntitaRif = RigheDati.Current("ENTITARIF"),
                    .TipoEntitaRif = RigheDati.Current("TIPOENTITARIF"),
                    .Tipologia = RigheDati.Current("TIPOLOGIA"),
                    .Imponibile = RigheDati.Current("IMPONIBILE")
                }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera dettagli dal DB di un premio in base alla chiave primaria.
    ''' </summary>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function RecuperaPremio(ByVal Chiave As Integer) As Premio
        ' The connection is created outside the Try so the Finally block can inspect its state
        ' even when Open fails.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' A Nothing transaction makes the inner overload build its command without a
            ' transaction.
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Premio As Premio
            Premio = RecuperaPremio(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Premio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the error path; on success the connection was already closed explicitly.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera dettagli dal DB di un premio in base alla chiave primaria.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function RecuperaPremio(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Premio
        Try
            ' The caller owns the connection and must have opened it; this method neither opens
            ' nor closes it.
            Return RecuperaPremio(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera dettagli dal DB di un premio in base alla chiave primaria.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="DBdataTran">Eventuale transazione.</param>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function RecuperaPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Premio
        Try
            Dim SQLString As String
            ' The integer key is concatenated directly, e.g. Chiave 42 gives "SELECT * FROM
            ' dt_premi WHERE CHIAVE=42".
            SQLString = "SELECT * FROM dt_premi WHERE CHIAVE=" & Chiave
            Dim CMD As OdbcCommand = Nothing
            ' ODBC commands on a connection with a pending transaction must be enlisted in it, so
            ' the transaction is passed only when one exists.
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBdata)
            Else
                CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(CMD)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim Enum1 As System.Collections.Generic.IEnumerator(Of DataRow)
            Enum1 = dt.Rows.GetEnumerator
            ' Starting from an empty Premio means an unknown key returns an empty object, while
            ' Nothing signals an error or a row that failed to map.
            Dim Premio As Premio = New Premio
            ' If several rows matched, each one overwrites the previous result and the last row
            ' read wins.
            While Enum1.MoveNext
                Premio = RiempiStrutturaPremio(Enum1)
            End While
            Return Premio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dato un giorno e dei filtri recupera l'elenco dei premi di quel giorno.
    ''' </summary>
    ''' <param name="filtraEntita">Opzionale: filtra per Entita</param>
    ''' <param name="filtraTipologia">Opzionale: filtra per Tipologia</param>
    Public Function RecuperaListaPremiDelGiorno(ByVal Giorno As Date, ByVal filtraEntita As String, ByVal filtraTipologia As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim arrPremi As ArrayList
            ' Same connection handling as RecuperaPremio: explicit close on success, Finally
            ' closes on failure.
            arrPremi = RecuperaListaPremiDelGiorno(DBdata, DBdataTran, Giorno, filtraEntita, filtraTipologia)
            DBdata.Close()
            Return arrPremi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Dato un giorno e dei filtri recupera l'elenco dei premi di quel giorno.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="filtraEntita">Opzionale: filtra per Entita</param>
    ''' <param name="filtraTipologia">Opzionale: filtra per Tipologia</param>
    Public Function RecuperaListaPremiDelGiorno(ByRef DBdata As OdbcConnection, ByVal Giorno As Date, ByVal filtraEntita As String, ByVal filtraTipologia As String) As ArrayList
        Try
            ' Forwards with no transaction; the caller keeps ownership of the open connection.
            Return RecuperaListaPremiDelGiorno(DBdata, Nothing, Giorno, filtraEntita, filtraTipologia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dato un giorno e dei filtri recupera l'elenco dei premi di quel giorno.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="DBdataTran">Eventuale transazione.</param>
    ''' <param name="filtraEntita">Opzionale: filtra per Entita</param>
    ''' <param name="filtraTipologia">Opzionale: filtra per Tipologia</param>
    Public Function RecuperaListaPremiDelGiorno(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Giorno As Date, ByVal filtraEntita As String, ByVal filtraTipologia As String) As ArrayList
        Try
            Dim arrPremi As New ArrayList
            Dim SQLString As String
            SQLString = "SELECT * FROM dt_premi"
            ' Giorno is written as an eight-digit yyyyMMdd string literal, so the range test
            ' relies on VALIDITADA and VALIDITAA comparing correctly against that form.
            SQLString &= " WHERE VALIDITADA <= '" & Giorno.ToString("yyyyMMdd") & "'"
            SQLString &= " AND VALIDITAA >= '" & Giorno.ToString("yyyyMMdd") & "'"
            ' Concatenating with an empty string turns Nothing into "", so a null filter and a
            ' blank filter both leave the clause out.
            If (filtraEntita & "").Trim <> "" Then
                ' ODBC binds ? placeholders by position, not by name, so the order in which
                ' clauses are appended fixes the order the parameters must be added later.
                SQLString &= " AND ENTITARIF=?"
            End If
            If (filtraTipologia & "").Trim <> "" Then
                SQLString &= " AND TIPOLOGIA=?"
            End If
            ' Keeps only prizes whose validity span, as computed in days by Utility.SQL_DateDiff
            ' between the two columns, is under 365; longer-running prizes are excluded even when
            ' the day falls inside them.
            SQLString &= " AND " & Utility.SQL_DateDiff("VALIDITADA", TelnoVan.TelnoVan.DateColType.PWDate, "VALIDITAA", TelnoVan.TelnoVan.DateColType.PWDate, TelnoVan.TelnoVan.DatePart.Day) & " < 365"
            SQLString &= " ORDER BY VALIDITADA ASC"

            Dim CMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBdata)
            Else
                CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' These tests repeat the ones used to build the SQL exactly, so the number and order
            ' of parameters (ENTITARIF first, then TIPOLOGIA) match the placeholders.
            If (filtraEntita & "").Trim <> "" Then
                CMD.Parameters.AddWithValue("@ENTITARIF", filtraEntita)
            End If
            If (filtraTipologia & "").Trim <> "" Then
                CMD.Parameters.AddWithValue("@TIPOLOGIA", filtraTipologia)
            End If
            Dim da As New OdbcDataAdapter(CMD)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim Enum1 As System.Collections.Generic.IEnumerator(Of DataRow)
            Enum1 = dt.Rows.GetEnumerator
            While Enum1.MoveNext
                ' A row that fails to map adds Nothing to the list rather than being skipped.
                arrPremi.Add(RiempiStrutturaPremio(Enum1))
            End While
            ' An empty ArrayList means no match; Nothing is returned only when an exception was
            ' caught.
            Return arrPremi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dati in input: Giorno e ModalitàUtilizzo (Entita, TipoEntita) recupera l'elenco dei premi aperti (STATOPREMIO diverso da chiuso, validità scaduta) o validi (VALIDITA DA e A comprendenti il Giorno passato come parametro).
    ''' </summary>
    Public Function RecuperaListaPremiValidiOAperti(ByVal Giorno As String, ByVal Entita As String, ByVal TipoEntita As String) As List(Of Premio)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim arrPremi As List(Of Premio)
            ' Giorno arrives here as a string and is bound unchanged, so the caller must supply it
            ' in the same format the validity columns are compared in.
            arrPremi = RecuperaListaPremiValidiOAperti(DBdata, DBdataTran, Giorno, Entita, TipoEntita)
            DBdata.Close()
            Return arrPremi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Dati in input: Giorno e ModalitàUtilizzo (Entita, TipoEntita) recupera l'elenco dei premi aperti (STATOPREMIO diverso da chiuso, validità scaduta) o validi (VALIDITA DA e A comprendenti il Giorno passato come parametro).
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    Public Function RecuperaListaPremiValidiOAperti(ByRef DBdata As OdbcConnection, ByVal Giorno As String, ByVal Entita As String, ByVal TipoEntita As String) As List(Of Premio)
        Try
            Return RecuperaListaPremiValidiOAperti(DBdata, Nothing, Giorno, Entita, TipoEntita)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dati in input: Giorno e ModalitàUtilizzo (Entita, TipoEntita) recupera l'elenco dei premi aperti (STATOPREMIO diverso da chiuso, validità scaduta) o validi (VALIDITA DA e A comprendenti il Giorno passato come parametro).
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="DBdataTran">Eventuale transazione.</param>
    Public Function RecuperaListaPremiValidiOAperti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Giorno As String, ByVal Entita As String, ByVal TipoEntita As String) As List(Of Premio)
        Try
            Dim arrPremi As New List(Of Premio)
            Dim SQLString As String
            ' Entita and TipoEntita are comma-separated lists; an empty string still yields one
            ' empty value, giving IN (?) bound to "", and Nothing throws, so the method logs and
            ' returns Nothing.
            Dim ValoriEntita As String() = Entita.Split(","c)
            Dim ValoriTipoEntita As String() = TipoEntita.Split(","c)
            SQLString = "SELECT * FROM dt_premi WHERE"
            ' Rows belonging to no company or to Login.Azienda pass, and only rows whose STATO is
            ' null or empty are read.
            SQLString &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' A prize is returned if the day lies within its validity range, or if its validity
            ' ended on or before the day and its STATOPREMIO is not 2.
            SQLString &= " AND ((VALIDITADA <= ? AND VALIDITAA >= ?)"
            SQLString &= "      OR (VALIDITAA <= ? AND STATOPREMIO <> " & 2 & "))"
            ' One placeholder per list value, e.g. Entita "A,B,C" produces "ENTITARIF IN (?,?,?)";
            ' the same is done for the types on the next line.
            SQLString &= " AND ENTITARIF IN (" & String.Join(",", Array.ConvertAll(ValoriEntita, Function(v) "?")) & ")"
            SQLString &= " AND TIPOENTITARIF IN (" & String.Join(",", Array.ConvertAll(ValoriTipoEntita, Function(v) "?")) & ")"
            SQLString &= " ORDER BY VALIDITADA ASC"

            Dim CMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBdata)
            Else
                CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Parameters are added in placeholder order: company, the three day comparisons, then
            ' every entity value and every entity-type value. The names are only labels for ODBC;
            ' position decides the binding.
            CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMD.Parameters.AddWithValue("@GIORNO1", Giorno)
            CMD.Parameters.AddWithValue("@GIORNO2", Giorno)
            ' The day is added three times because the SQL uses it in three separate comparisons.
            CMD.Parameters.AddWithValue("@GIORNO3", Giorno)
            ' The loops add values in the same order the split produced them, matching the IN
            ' placeholders built above.
            For i As Integer = 0 To ValoriEntita.Length - 1
                CMD.Parameters.AddWithValue("@ENTITARIF" & i, ValoriEntita(i))
            Next
            For i As Integer = 0 To ValoriTipoEntita.Length - 1
                CMD.Parameters.AddWithValue("@TIPOENTITARIF" & i, ValoriTipoEntita(i))
            Next
            Dim da As New OdbcDataAdapter(CMD)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim Enum1 As System.Collections.Generic.IEnumerator(Of DataRow)
            Enum1 = dt.Rows.GetEnumerator
            While Enum1.MoveNext
                arrPremi.Add(RiempiStrutturaPremio(Enum1))
            End While
            Return arrPremi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un record nella tabella premi.
    ''' </summary>
    Public Function InserisciPremio(ByVal Numero As Long, ByVal Descrizione As String, ByVal Oggetto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoEntitaRif As String, ByVal CodEntitaRif As String, ByVal Tipologia As String, ByVal Imponibile As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        ' Declared outside the Try so the Catch can roll back a transaction begun inside it.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Chiave As Integer
            DBdataTran = DBdata.BeginTransaction
            Chiave = InserisciPremio(DBdata, DBdataTran, Numero, Descrizione, Oggetto, ValiditaDa, ValiditaA, TipoEntitaRif, CodEntitaRif, Tipologia, Imponibile)
            ' The inner overload reports failure as -1, so a non-positive key is turned into an
            ' exception to reach the rollback path.
            If Chiave <= 0 Then
                Throw New Exception("Er_Insert")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return Chiave
            End If
        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 tells the caller that no row was inserted.
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un record nella tabella premi.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="DBdataTran">Eventuale transazione.</param>
    Public Function InserisciPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Numero As Long, ByVal Descrizione As String, ByVal Oggetto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal TipoEntitaRif As String, ByVal CodEntitaRif As String, ByVal Tipologia As String, ByVal Imponibile As Decimal) As Integer
        Try
            ' Defaults to 1 for the first row: when the table is empty MAX returns a database
            ' null, which concatenation with "" turns into an empty string.
            Dim Chiave As Integer = 1
            Dim SQLString As String
            SQLString = "SELECT MAX(CHIAVE) FROM dt_premi "
            'RICHIAVE
            Dim CMDric As OdbcCommand
            ' The MAX read runs on the same connection and transaction as the INSERT that follows.
            CMDric = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim ric As String = CMDric.ExecuteScalar & ""
            If ric.Trim <> "" Then
                ' The new key is the current maximum plus one, e.g. a maximum of 41 gives 42.
                Chiave = Integer.Parse(ric) + 1
            End If
            SQLString = "INSERT INTO dt_premi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,NUMERO,DESCRIZIONE,OGGETTO,VALIDITADA,VALIDITAA,STATOPREMIO,ENTITARIF,TIPOENTITARIF,TIPOLOGIA,IMPONIBILE)"
            ' New rows start with INUSE 0, empty USERINUSE, PRGINUSE and STATO, audit columns
            ' filled with the current timestamp, user and application, and DITTA taken from
            ' Login.Azienda.
            SQLString &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            SQLString &= Chiave & ","
            SQLString &= Numero & ","
            SQLString &= "'" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= "'" & Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= ValiditaDa & ","
            SQLString &= ValiditaA & ","
            ' STATOPREMIO is always 0 on insertion; the state can only be changed later through
            ' ModificaPremio.
            SQLString &= 0 & ","
            ' CodEntitaRif goes into ENTITARIF and TipoEntitaRif into TIPOENTITARIF, in column
            ' order, even though the method receives them in the opposite order.
            SQLString &= "'" & Utility.ValidateString(CodEntitaRif & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoEntitaRif & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= "'" & Utility.ValidateString(Tipologia & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Decimal.ToString follows the current culture, so a comma decimal separator is
            ' swapped for a dot to form a SQL numeric literal, e.g. 12,50 becomes 12.50.
            SQLString &= Imponibile.ToString.Replace(",", ".")
            SQLString &= ")"
            Dim CMD As OdbcCommand
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBdata)
            Else
                CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Exactly one affected row counts as success; any other count is raised and turned
            ' into -1 below.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO dt_premi")
            ' The caller treats any positive value as success and as the key of the new row.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica un premio di DT_PREMI.
    ''' </summary>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function ModificaPremio(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal Oggetto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal StatoPremio As StatoPremio, ByVal TipoEntitaRif As String, ByVal CodEntitaRif As String, ByVal Tipologia As String, ByVal Imponibile As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' A False result from the inner overload is turned into an exception so the Catch
            ' rolls the transaction back.
            If ModificaPremio(DBdata, DBdataTran, Chiave, Descrizione, Oggetto, ValiditaDa, ValiditaA, StatoPremio, TipoEntitaRif, CodEntitaRif, Tipologia, Imponibile) = False Then
                Throw New Exception("Er_Edit")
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
    ''' Modifica un premio di DT_PREMI.
    ''' </summary>
    ''' <param name="DBdata">DB dei dati.</param>
    ''' <param name="DBdataTran">Eventuale transazione.</param>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function ModificaPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Descrizione As String, ByVal Oggetto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal StatoPremio As StatoPremio, ByVal TipoEntitaRif As String, ByVal CodEntitaRif As String, ByVal Tipologia As String, ByVal Imponibile As Decimal) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE dt_premi SET"
            ' Every update refreshes the audit columns with the timestamp, current user and
            ' application, as the insert does.
            SQLString &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE='" & Login.Utente & "',"
            SQLString &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLString &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= " OGGETTO='" & Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= " VALIDITADA=" & ValiditaDa & ","
            SQLString &= " VALIDITAA=" & ValiditaA & ","
            ' Concatenating the StatoPremio enum writes its underlying numeric value into the SQL.
            SQLString &= " STATOPREMIO=" & StatoPremio & ","
            ' These two columns are bound as positional parameters, filled at the end with
            ' CodEntitaRif and then TipoEntitaRif to match this order.
            SQLString &= " ENTITARIF=?,"
            SQLString &= " TIPOENTITARIF=?,"
            SQLString &= " TIPOLOGIA='" & Utility.ValidateString(Tipologia & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            SQLString &= " IMPONIBILE=" & Imponibile.ToString.Replace(",", ".")
            SQLString &= " WHERE CHIAVE=" & Chiave
            ' The command created here is replaced right after by one built with the SQL text and
            ' connection.
            Dim CMD As New OdbcCommand
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQLString, DBdata)
            Else
                CMD = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            CMD.Parameters.AddWithValue("@ENTITARIF", CodEntitaRif & "")
            CMD.Parameters.AddWithValue("@TIPOENTITARIF", TipoEntitaRif & "")
            ' A key that matches no row affects zero rows, which is raised as an error so the
            ' method returns False and the outer overload rolls back.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE dt_premi CHIAVE " & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un premio.
    ''' </summary>
    ''' <param name="Chiave">Chiave primaria.</param>
    Public Function EliminaPremio(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' Delegates to the overload taking the connection and transaction; a False result
            ' becomes an exception so the Catch rolls back.
            If EliminaPremio(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_EliminaPremio_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            ' Assigning to the function name sets the return value, which is returned when the
            ' method exits after the Finally block.
            EliminaPremio = True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaPremio = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
