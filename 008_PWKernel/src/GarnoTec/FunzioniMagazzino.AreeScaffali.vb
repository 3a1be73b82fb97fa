' Stores and reads warehouse areas (an_maga_ubi_area) and shelves (an_maga_ubi_scaf) over ODBC,
' and checks whether a shelf still has locations in an_maga_ubi. Most operations come as a public
' overload that opens its own connection from Login.DBAziendaString, plus an overload that takes
' an open connection and optional transaction, so a caller can join several writes in one
' transaction of its own. Writing wrappers start a transaction, commit when the inner overload
' returns True, and roll back otherwise. Inner overloads build the SQL, bind codes as positional
' ODBC parameters, log any error through Utility.LogRecord and report failure by return value
' instead of rethrowing. Inserts and updates stamp the audit columns from the shared Login state,
' and both shelf readers map rows to Scaffale through RiempiStrutturaScaffale.
Imports PWKernel
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Inserisce una nuova area.
    ''' </summary>
    Public Function InserisciArea(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, Descrizione As String, AltezzaCella As Integer, XDA As Integer, YDA As Integer, XA As Integer, YA As Integer, Lunghezza As Integer, Altezza As Integer, ListaDedicataCarico As String, ListaDedicataScarico As String) As Boolean
        ' Needs an already open connection; the transaction may be Nothing, and then the insert
        ' runs on its own. No overload here opens a connection for this insert, so opening,
        ' committing and closing belong to the caller.
        Try
            Dim sql As String

            ' The first eight columns get fixed values: INUSE 0, the two in-use fields blank, the
            ' database timestamp, user, tab application and company from Login, and a blank STATO.
            sql = "INSERT INTO an_maga_ubi_area (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,ALTEZZACELLA,XDA,YDA,XA,YA,LUNGHEZZA,ALTEZZA,CODICELISTADEDICATACARICO,CODICELISTADEDICATASCARICO)"
            sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' ODBC binds ? markers by position, not by name, so the three markers (code here, then
            ' the two dedicated list codes) must keep the order of the AddWithValue calls below;
            ' the @ names play no part in matching.
            sql &= "?,"
            sql &= "'" & Utility.ValidateString(Descrizione, Utility.MatchType.ContainSpecialCharacter) & "',"
            ' Geometry goes in as literals in column order ALTEZZACELLA, XDA, YDA, XA, YA,
            ' LUNGHEZZA, ALTEZZA, which must match the column list above; e.g. XDA=2, YDA=3
            ' produce ...,2,3,... in the VALUES list.
            sql &= AltezzaCella & ","
            sql &= XDA & ","
            sql &= YDA & ","
            sql &= XA & ","
            sql &= YA & ","
            sql &= Lunghezza & ","
            sql &= Altezza & ","
            sql &= "?,"
            sql &= "?"
            sql &= ")"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            ' A Nothing code or list code is sent as an empty string, not as a database null.
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            cmd.Parameters.AddWithValue("@ListaDedicataCarico", If(ListaDedicataCarico, ""))
            cmd.Parameters.AddWithValue("@ListaDedicataScarico", If(ListaDedicataScarico, ""))
            ' Exactly one inserted row counts as success; any other count throws so the catch
            ' returns False. A driver error also lands in the catch.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception
            ' Nothing is rethrown, so the caller must check the result and decide whether to roll
            ' back its own transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica area.
    ''' </summary>
    Public Function ModificaArea(Codice As String, Descrizione As String, AltezzaCella As Integer, XDA As Integer, YDA As Integer, XA As Integer, YA As Integer, Lunghezza As Integer, Altezza As Integer, ListaDedicataCarico As String, ListaDedicataScarico As String) As Boolean

        ' Owns its connection: opens one from Login.DBAziendaString, runs the update in a
        ' transaction and commits only when the inner overload reports success.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload returns False instead of throwing, so the False is turned into an
            ' exception here to reach the rollback in the catch.
            If Not ModificaArea(DBdata, DBdataTran, Codice, Descrizione, AltezzaCella, XDA, YDA, XA, YA, Lunghezza, Altezza, ListaDedicataCarico, ListaDedicataScarico) Then Throw New Exception("er_ModificaArea_" & Codice)

            DBdataTran.Commit()

            ' Closing here and again in Finally behind the state check releases the connection on
            ' both the success and the error path without closing it twice.
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica area.
    ''' </summary>
    Public Function ModificaArea(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, Descrizione As String, AltezzaCella As Integer, XDA As Integer, YDA As Integer, XA As Integer, YA As Integer, Lunghezza As Integer, Altezza As Integer, ListaDedicataCarico As String, ListaDedicataScarico As String) As Boolean
        ' Overwrites every editable column of the area found by Codice; the code, company and
        ' STATO keep their values.
        Try

            Dim sql As String

            ' The WHERE clause matches on CODICE alone, with no company filter, so the row count
            ' check below is what decides whether the code names a single row in the table.
            sql = "UPDATE an_maga_ubi_area SET"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE='" & Login.Utente & "',"
            sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, Utility.MatchType.ContainSpecialCharacter) & "',"
            sql &= " ALTEZZACELLA=" & AltezzaCella & ","
            sql &= " XDA=" & XDA & ","
            sql &= " YDA=" & YDA & ","
            sql &= " YA=" & YA & ","
            sql &= " XA=" & XA & ","
            sql &= " LUNGHEZZA=" & Lunghezza & ","
            sql &= " ALTEZZA=" & Altezza & ","
            ' The three ? markers are filled by position: carico list, scarico list, then the code
            ' in WHERE, the same order as the AddWithValue calls; reordering either side silently
            ' swaps values.
            sql &= " CODICELISTADEDICATACARICO = ?,"
            sql &= " CODICELISTADEDICATASCARICO = ?"

            sql &= " WHERE CODICE=?"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@ListaDedicataCarico", If(ListaDedicataCarico, ""))
            cmd.Parameters.AddWithValue("@ListaDedicataScarico", If(ListaDedicataScarico, ""))
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            ' Zero rows (unknown code) and more than one row both count as failure; the wrapper's
            ' rollback undoes a multi-row update, but with a Nothing transaction this code rolls
            ' nothing back.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina area.
    ''' </summary>
    Public Function EliminaArea(Codice As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' As in ModificaArea, a False from the inner overload becomes an exception so the
            ' rollback runs; the message carries the area code for the log.
            If Not EliminaArea(DBdata, DBdataTran, Codice) Then Throw New Exception("er_EliminaArea_" & Codice)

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
    ''' Elimina area.
    ''' </summary>
    Public Function EliminaArea(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef Codice As String) As Boolean
        Try
            ' Utility.DeleteRecord receives its conditions as ready-made text, so the code is
            ' embedded here with single quotes doubled: A'1 becomes CODICE='A''1'.
            Dim listaCampi As New Specialized.StringCollection

            listaCampi.Add("CODICE='" & If(Codice, "").Replace("'", "''") & "'")

            ' Exactly one deleted row is required. Only the area row is removed; shelves and
            ' locations that carry this area code are not touched by this method.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_maga_ubi_area", listaCampi, True) <> 1 Then Throw New Exception("er_EliminaArea_" & Codice)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla se lo scaffale o la singola ubicazione è utilizzata.
    ''' </summary>
    Public Function ControlloUtilizzoScaffale(Codice As String, CodiceArea As String) As Boolean

        ' A read needs no transaction, so this overload opens a plain connection and passes
        ' Nothing as the transaction.
        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString

            DBData.Open()

            ' Assigning to the function name sets the return value; this catch only sees errors
            ' from opening or closing, because the inner overload catches its own.
            ControlloUtilizzoScaffale = ControlloUtilizzoScaffale(DBData, Nothing, Codice, CodiceArea)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A connection failure also answers True, so an unreachable database reads as a shelf
            ' in use.
            Return True
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Controlla se lo scaffale o la singola ubicazione è utilizzata.
    ''' </summary>
    Public Function ControlloUtilizzoScaffale(ByRef DBData As System.Data.Odbc.OdbcConnection, Codice As String, CodiceArea As String) As Boolean
        ' For callers that hold an open connection but no transaction; the connection is neither
        ' opened nor closed here.
        Try

            ControlloUtilizzoScaffale = ControlloUtilizzoScaffale(DBData, Nothing, Codice, CodiceArea)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Controlla se la singola ubicazione è utilizzata.
    ''' </summary>
    Public Function ControlloUtilizzoScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, CodiceArea As String) As Boolean
        Try
            Dim sql As String

            ' Counts locations of the shelf within the given area, including rows with no company;
            ' locations with the same shelf code in another area are not counted.
            sql = "SELECT COUNT(*) FROM an_maga_ubi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICEAREA = ? AND CODICESCAFFALE = ?"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran) Else cmd = New Odbc.OdbcCommand(sql, DBdata)
            ' Parameters go area first, then shelf, matching CODICEAREA = ? before CODICESCAFFALE
            ' = ?, which is the reverse of the method's own argument order.
            cmd.Parameters.AddWithValue("@CodiceArea", If(CodiceArea, ""))
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            Dim obj As Object = cmd.ExecuteScalar()

            Dim risultato As Integer = 0

            ' COUNT(*) comes back as an Object and is converted to text for parsing. A result that
            ' is not an integer raises an error, which is logged and yields True.
            If Not Integer.TryParse(obj, risultato) Then Throw New Exception("er_ControlloUtilizzoScaffale_" & Codice & "er_ControlloUtilizzoScaffale_" & CodiceArea)

            ' Only a count of exactly zero means unused; e.g. three locations for shelf S1 in area
            ' A1 give True.
            If risultato = 0 Then Return False

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failed query is reported as a shelf in use, so it is never taken for an unused one.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Popola struttura Scaffale partendo da un datarow.
    ''' </summary>
    Private Function RiempiStrutturaScaffale(RigheDati As System.Collections.IEnumerator) As Scaffale
        ' Reads the row the enumerator currently points to, so the caller must have called
        ' MoveNext and got True first; the enumerator is not advanced here.
        Try

            Dim risultato As New Scaffale

            ' Current is late bound: the DataRow's default Item property fetches each column by
            ' name, and the value is converted to the Scaffale field's type on assignment.
            risultato.Codice = RigheDati.Current("CODICE")
            risultato.Descrizione = RigheDati.Current("DESCRIZIONE")
            risultato.Altezza = RigheDati.Current("ALTEZZA")
            risultato.CodiceArea = RigheDati.Current("CODICEAREA")
            risultato.XDA = RigheDati.Current("XDA")
            risultato.XA = RigheDati.Current("XA")
            risultato.YDA = RigheDati.Current("YDA")
            risultato.YA = RigheDati.Current("YA")
            ' The query feeding this method must return COLONNA, VERSOINVERTITO and SUDDIVISO too;
            ' the SELECT * in both shelf readers supplies them.
            risultato.Colonna = RigheDati.Current("COLONNA")
            risultato.VersoInvertito = RigheDati.Current("VERSOINVERTITO")
            risultato.Suddiviso = RigheDati.Current("SUDDIVISO")

            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A missing column or a value that cannot be converted ends here, so one bad row
            ' yields Nothing rather than a partly filled shelf.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera scaffale.
    ''' </summary>
    Public Function RecuperaScaffale(Codice As String, CodiceArea As String) As Scaffale

        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            ' Nothing from here means either no matching shelf or an error; the caller cannot tell
            ' the two apart.
            RecuperaScaffale = RecuperaScaffale(DBdata, Nothing, Codice, CodiceArea)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera scaffale.
    ''' </summary>
    Public Function RecuperaScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, Codice As String, CodiceArea As String) As Scaffale
        ' Uses the caller's open connection without a transaction and leaves it open.
        Try

            RecuperaScaffale = RecuperaScaffale(DBdata, Nothing, Codice, CodiceArea)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera scaffale.
    ''' </summary>
    Public Function RecuperaScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, CodiceArea As String) As Scaffale
        Try
            Dim sql As String

            ' Only active shelves are returned: STATO blank or null, and company blank, null or
            ' the current Login.Azienda.
            sql = "SELECT * FROM an_maga_ubi_scaf WHERE ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO='' OR STATO IS NULL) AND CODICE=?"

            ' A blank or whitespace-only area code drops the area filter, so the lookup is by
            ' shelf code alone; e.g. Codice S1 with CodiceArea "  " matches S1 in every area.
            If If(CodiceArea, "").Trim <> "" Then sql &= " AND CODICEAREA=?"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            ' The area parameter is added under the same test as its ? marker, so markers and
            ' parameters always agree in number; it is bound as passed, without trimming.
            If If(CodiceArea, "").Trim <> "" Then cmd.Parameters.AddWithValue("@CodiceArea", CodiceArea)
            Dim da As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)

            Dim Riga As System.Collections.IEnumerator = dt.Rows.GetEnumerator()

            Dim risultato As Scaffale = Nothing

            ' Each row overwrites the previous result: with several matches the last row read
            ' wins, with none the result stays Nothing. No ORDER BY is given, so which row comes
            ' last depends on the database.
            While Riga.MoveNext()
                risultato = RiempiStrutturaScaffale(Riga)
            End While

            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera scaffale da coordinate.
    ''' </summary>
    Public Function RecuperaScaffaleDaCoordinate(XDA As Integer, XA As Integer, YDA As Integer, YA As Integer) As Scaffale

        ' Shelf methods take coordinates as XDA, XA, YDA, YA, while the area methods take XDA,
        ' YDA, XA, YA; mixing them up swaps an X with a Y without any error.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            RecuperaScaffaleDaCoordinate = RecuperaScaffaleDaCoordinate(DBdata, Nothing, XDA, XA, YDA, YA)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera scaffale da coordinate.
    ''' </summary>
    Public Function RecuperaScaffaleDaCoordinate(ByRef DBdata As System.Data.Odbc.OdbcConnection, XDA As Integer, XA As Integer, YDA As Integer, YA As Integer) As Scaffale
        Try

            RecuperaScaffaleDaCoordinate = RecuperaScaffaleDaCoordinate(DBdata, Nothing, XDA, XA, YDA, YA)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera scaffale da coordinate.
    ''' </summary>
    Public Function RecuperaScaffaleDaCoordinate(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, XDA As Integer, XA As Integer, YDA As Integer, YA As Integer) As Scaffale
        Try
            Dim sql As String

            ' Matches a shelf whose four coordinates equal the given ones exactly, written as
            ' quoted literals; unlike RecuperaScaffale there is no company or STATO filter, so any
            ' shelf row in the table can match.
            sql = "SELECT * FROM an_maga_ubi_scaf WHERE XDA='" & XDA & "' AND XA='" & XA & "' AND YDA='" & YDA & "' AND YA='" & YA & "'"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            Dim da As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable

            da.Fill(dt)

            Dim Riga As System.Collections.IEnumerator = dt.Rows.GetEnumerator()

            Dim risultato As Scaffale = Nothing

            ' Same last-row-wins loop as RecuperaScaffale: two shelves with identical coordinates
            ' return whichever row is read last.
            While Riga.MoveNext()
                risultato = RiempiStrutturaScaffale(Riga)
            End While

            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce uno scaffale.
    ''' </summary>
    Public Function InserisciScaffale(Codice As String, CodiceArea As String, Descrizione As String, Altezza As Integer, XDA As Integer, XA As Integer, YDA As Integer, YA As Integer, Colonna As Integer, VersoInvertito As Boolean, Suddiviso As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The insert runs in its own transaction, so a failed insert leaves nothing behind.
            If Not InserisciScaffale(DBdata, DBdataTran, Codice, CodiceArea, Descrizione, Altezza, XDA, XA, YDA, YA, Colonna, VersoInvertito, Suddiviso) Then Throw New Exception("er_InserisciScaffale_" & Codice)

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
    ''' Inserisce uno scaffale.
    ''' </summary>
    Public Function InserisciScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, CodiceArea As String, Descrizione As String, Altezza As Integer, XDA As Integer, XA As Integer, YDA As Integer, YA As Integer, Colonna As Integer, VersoInvertito As Boolean, Suddiviso As Boolean) As Boolean
        Try

            Dim sql As String

            ' Only the shelf row is written; no location rows in an_maga_ubi are created by this
            ' method.
            sql = "INSERT INTO an_maga_ubi_scaf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,CODICEAREA,DESCRIZIONE,ALTEZZA,XDA,XA,YDA,YA,COLONNA,VERSOINVERTITO,SUDDIVISO) VALUES"
            sql &= " (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            ' Two positional markers, shelf code and then area code, bound in that order below.
            sql &= "?,"
            sql &= "?,"
            sql &= "'" & Utility.ValidateString(Descrizione, Utility.MatchType.ContainSpecialCharacter) & "',"
            sql &= Altezza & ","
            sql &= XDA & ","
            sql &= XA & ","
            sql &= YDA & ","
            sql &= YA & ","
            sql &= Colonna & ","
            ' Booleans go through Utility.Convert_BooleanToInt so these columns receive an integer
            ' literal instead of the text True or False that plain concatenation would give.
            sql &= Utility.Convert_BooleanToInt(VersoInvertito) & ","
            sql &= Utility.Convert_BooleanToInt(Suddiviso)
            sql &= ")"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            cmd.Parameters.AddWithValue("@CodiceArea", If(CodiceArea, ""))
            ' Exactly one inserted row is required, as for areas.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica scaffale.
    ''' </summary>
    Public Function ModificaScaffale(Codice As String, CodiceArea As String, Descrizione As String, Altezza As Integer, VersoInvertito As Boolean) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaScaffale(DBdata, DBdataTran, Codice, CodiceArea, Descrizione, Altezza, VersoInvertito) Then Throw New Exception("er_ModificaScaffale_" & Codice & "_" & CodiceArea)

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
    ''' Modifica scaffale.
    ''' </summary>
    Public Function ModificaScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Codice As String, CodiceArea As String, Descrizione As String, Altezza As Integer, VersoInvertito As Boolean) As Boolean
        Try

            Dim sql As String

            ' Only description, height and the inverted-direction flag change, besides the audit
            ' columns; coordinates, column, SUDDIVISO and the codes keep their inserted values, so
            ' repositioning is not done through this method.
            sql = "UPDATE an_maga_ubi_scaf SET"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE='" & Login.Utente & "',"
            sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, Utility.MatchType.ContainSpecialCharacter) & "',"
            sql &= " ALTEZZA=" & Altezza & ","
            sql &= " VERSOINVERTITO=" & Utility.Convert_BooleanToInt(VersoInvertito)
            ' The shelf is identified by code and area together, bound in that order; the count
            ' check below requires exactly one such row.
            sql &= " WHERE CODICE=? AND CODICEAREA=?"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then cmd = New Odbc.OdbcCommand(sql, DBdata) Else cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@Codice", If(Codice, ""))
            cmd.Parameters.AddWithValue("@CodiceArea", If(CodiceArea, ""))
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina scaffale.
    ''' </summary>
    Public Function EliminaScaffale(Codice As String, CodiceArea As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' Both deletes of the inner overload share this transaction, so if removing the
            ' locations fails, the rollback restores the shelf row as well.
            If Not EliminaScaffale(DBdata, DBdataTran, Codice, CodiceArea) Then Throw New Exception("er_EliminaScaffale_" & Codice & "_" & CodiceArea)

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
    ''' Elimina scaffale.
    ''' </summary>
    Public Function EliminaScaffale(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef Codice As String, CodiceArea As String) As Boolean
        Try
            Dim listaCampi As New Specialized.StringCollection

            ' Conditions are built as text with quotes doubled, since DeleteRecord takes them
            ' unparameterised.
            listaCampi.Add("CODICE='" & If(Codice, "").Replace("'", "''") & "'")
            listaCampi.Add("CODICEAREA='" & If(CodiceArea, "").Replace("'", "''") & "'")

            ' The shelf row must be deleted exactly once before its locations are touched; a
            ' missing shelf stops here with no location removed.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_maga_ubi_scaf", listaCampi, True) <> 1 Then Throw New Exception("er_EliminaScaffale_" & Codice & "_" & CodiceArea)

            ' The same list is reused for the second delete, so it is cleared first; otherwise the
            ' CODICE condition would be passed along with the new ones.
            listaCampi.Clear()

            listaCampi.Add("CODICESCAFFALE='" & If(Codice, "").Replace("'", "''") & "'")
            listaCampi.Add("CODICEAREA='" & If(CodiceArea, "").Replace("'", "''") & "'")

            ' Removes every location of the shelf in that area. Zero is an accepted count, since a
            ' shelf may have no locations; only a negative result is treated as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_maga_ubi", listaCampi, True) < 0 Then Throw New Exception("er_EliminaScaffale_Ubicazioni_" & Codice & "_" & CodiceArea)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
End Namespace
