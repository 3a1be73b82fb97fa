' Reads, inserts and updates rows of dt_calendar_para, where each row holds, for one year and one
' plant, the working hours and the start and end times of every weekday. Most operations come as a
' chain of overloads: the outermost opens its own ODBC connection from Login.DBAziendaString (and,
' for writes, a transaction), then passes it down to an overload that takes a caller's connection
' and optional transaction, which builds and runs the SQL. Read results are mapped row by row
' through RiempiStrutturaParametriCalendario. Errors are not thrown to callers: each level logs
' them through Utility.LogRecord with the current user and returns Nothing, 0 or False. The Login
' and Utility fields are set once in the constructor and shared by every method.
Partial Public Class FunzioniCalendario

    ''' <summary>
    ''' Supplies the connection string, the company code written to DITTA on insert, and the user
    ''' name passed with every logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same login in the constructor; the code here uses it only to log caught
    ''' exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Maps the reader's current row onto a new ParametriCalendario. Each time column may arrive
    ''' either as a string or as an already typed value. A string is parsed with TimeSpan.Parse, so
    ''' "08:30:00" becomes 8 hours 30 minutes. Any other value is assigned as it is and must already
    ''' convert to TimeSpan. Several things make the whole mapping log the error and return Nothing
    ''' instead of a partial object: a missing column, a value that will not convert, or a badly
    ''' formed time string.
    ''' </summary>
    Private Function RiempiStrutturaParametriCalendario(ByVal DBRead As IDataReader) As ParametriCalendario
        Try
            Dim temp As ParametriCalendario = New ParametriCalendario

            temp.Chiave = DBRead("CHIAVE")
            temp.Anno = DBRead("ANNO")
            temp.Impianto = DBRead("IMPIANTO")
            temp.OreLavorativeLun = DBRead("ORELAVORATIVELUN")
            temp.oraInizioLun = If(TypeOf DBRead("ORAINIZIOLUN") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOLUN"), String)), DBRead("ORAINIZIOLUN"))
            temp.oraFineLun = If(TypeOf DBRead("ORAFINELUN") Is String, TimeSpan.Parse(CType(DBRead("ORAFINELUN"), String)), DBRead("ORAFINELUN"))
            temp.OreLavorativeMar = DBRead("ORELAVORATIVEMAR")
            temp.oraInizioMar = If(TypeOf DBRead("ORAINIZIOMAR") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOMAR"), String)), DBRead("ORAINIZIOMAR"))
            temp.oraFineMar = If(TypeOf DBRead("ORAFINEMAR") Is String, TimeSpan.Parse(CType(DBRead("ORAFINEMAR"), String)), DBRead("ORAFINEMAR"))
            temp.OreLavorativeMer = DBRead("ORELAVORATIVEMER")
            temp.oraInizioMer = If(TypeOf DBRead("ORAINIZIOMER") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOMER"), String)), DBRead("ORAINIZIOMER"))
            temp.oraFineMer = If(TypeOf DBRead("ORAFINEMER") Is String, TimeSpan.Parse(CType(DBRead("ORAFINEMER"), String)), DBRead("ORAFINEMER"))
            temp.OreLavorativeGio = DBRead("ORELAVORATIVEGIO")
            temp.oraInizioGio = If(TypeOf DBRead("ORAINIZIOGIO") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOGIO"), String)), DBRead("ORAINIZIOGIO"))
            temp.oraFineGio = If(TypeOf DBRead("ORAFINEGIO") Is String, TimeSpan.Parse(CType(DBRead("ORAFINEGIO"), String)), DBRead("ORAFINEGIO"))
            temp.OreLavorativeVen = DBRead("ORELAVORATIVEVEN")
            temp.oraInizioVen = If(TypeOf DBRead("ORAINIZIOVEN") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOVEN"), String)), DBRead("ORAINIZIOVEN"))
            temp.oraFineVen = If(TypeOf DBRead("ORAFINEVEN") Is String, TimeSpan.Parse(CType(DBRead("ORAFINEVEN"), String)), DBRead("ORAFINEVEN"))
            temp.OreLavorativeSab = DBRead("ORELAVORATIVESAB")
            temp.oraInizioSab = If(TypeOf DBRead("ORAINIZIOSAB") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIOSAB"), String)), DBRead("ORAINIZIOSAB"))
            temp.oraFineSab = If(TypeOf DBRead("ORAFINESAB") Is String, TimeSpan.Parse(CType(DBRead("ORAFINESAB"), String)), DBRead("ORAFINESAB"))
            temp.OreLavorativeDom = DBRead("ORELAVORATIVEDOM")
            temp.oraInizioDom = If(TypeOf DBRead("ORAINIZIODOM") Is String, TimeSpan.Parse(CType(DBRead("ORAINIZIODOM"), String)), DBRead("ORAINIZIODOM"))
            temp.oraFineDom = If(TypeOf DBRead("ORAFINEDOM") Is String, TimeSpan.Parse(CType(DBRead("ORAFINEDOM"), String)), DBRead("ORAFINEDOM"))

            Return temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience entry point that opens its own connection without a transaction, delegates to
    ''' the four-argument overload and closes the connection again. Returns Nothing if the
    ''' connection cannot be opened or anything else throws.
    ''' </summary>
    Public Function RecuperaParametriCalendarioAnno(ByVal Anno As Integer, _
                                                    ByVal Impianto As String) As ParametriCalendario
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim resultValue As ParametriCalendario
            ' Nothing as the transaction makes the inner overload build its command without one.
            resultValue = RecuperaParametriCalendarioAnno(DBdata, Nothing, Anno, Impianto)

            DBdata.Close()

            Return resultValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The Finally block runs after the Return as well; the state check means it only has
            ' work to do when an exception left the connection open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection and need no transaction; the caller owns
    ''' the connection, which is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaParametriCalendarioAnno(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByVal Anno As Integer, _
                                                    ByVal Impianto As String) As ParametriCalendario
        Try
            Return RecuperaParametriCalendarioAnno(DBdata, Nothing, Anno, Impianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the row for a year and plant. Anno is concatenated into the SQL as an integer, while
    ''' Impianto is sent as a parameter. If no row matches, the freshly created empty
    ''' ParametriCalendario is returned, not Nothing, so Nothing signals an error only. If several
    ''' rows match, each one overwrites the previous result and the last one read is returned.
    ''' </summary>
    Public Function RecuperaParametriCalendarioAnno(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                    ByVal Anno As Integer, _
                                                    ByVal Impianto As String) As ParametriCalendario
        Try
            ' Starting from an empty object is what makes a missing row come back as an empty
            ' structure rather than as Nothing.
            Dim temp As New ParametriCalendario
            Dim values As New ArrayList

            Dim Stringa As String = "SELECT * FROM dt_calendar_para"
            Stringa = Stringa & " WHERE ANNO=" & Anno
            Stringa = Stringa & " AND IMPIANTO=?"

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Stringa, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by the position of the ? marker, not by name, so the label is
            ' only descriptive. Concatenating "" turns a Nothing plant into an empty string.
            Comando.Parameters.AddWithValue("@IMPIANTO", Impianto & "")

            Dim DA As New Odbc.OdbcDataAdapter(Comando)
            Dim DT As New DataTable
            ' The rows are loaded into a DataTable first, and the reader below walks that
            ' in-memory table, so the ODBC command has finished before any mapping starts.
            DA.Fill(DT)

            Dim DBRead As IDataReader
            DBRead = DT.CreateDataReader
            While DBRead.Read
                ' If a row fails to map, temp becomes Nothing, and that is what is returned unless
                ' a later row maps successfully.
                temp = RiempiStrutturaParametriCalendario(DBRead)
            End While
            DBRead.Close()

            Return temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the year lookup, but by key: opens a connection without a transaction,
    ''' delegates, closes, and returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaParametriCalendario(ByVal Chiave As Integer) As ParametriCalendario
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim resultValue As ParametriCalendario
            resultValue = RecuperaParametriCalendario(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return resultValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Key lookup on a connection the caller already opened and still owns, without a transaction.
    ''' </summary>
    Public Function RecuperaParametriCalendario(ByRef DBdata As Odbc.OdbcConnection, _
                                                ByVal Chiave As Integer) As ParametriCalendario
        Try
            Return RecuperaParametriCalendario(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Key lookup core. Chiave is an Integer, so its concatenation puts only a number into the
    ''' WHERE clause and no parameters are needed. Return rules match the year lookup: an empty
    ''' object when no row matches, the last row when several match, and Nothing on error.
    ''' </summary>
    Public Function RecuperaParametriCalendario(ByRef DBdata As Odbc.OdbcConnection, _
                                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                ByVal Chiave As Integer) As ParametriCalendario

        Try
            Dim temp As New ParametriCalendario
            Dim values As New ArrayList

            Dim Stringa As String = "SELECT * FROM dt_calendar_para WHERE CHIAVE=" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Stringa, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            End If


            Dim DA As New Odbc.OdbcDataAdapter(Comando)
            Dim DT As New DataTable
            DA.Fill(DT)

            Dim DBRead As IDataReader
            DBRead = DT.CreateDataReader
            While DBRead.Read
                temp = RiempiStrutturaParametriCalendario(DBRead)
            End While
            DBRead.Close()

            Return temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new row in a transaction of its own and returns the generated key, or 0 on
    ''' failure. For example, an existing highest key of 41 returns 42 after the commit.
    ''' </summary>
    Public Function InserisciParametriCalendario(ByVal Anno As Integer, _
                                                 ByVal Impianto As String, _
                                                 ByVal OreLavorativeLun As Integer, _
                                                 ByVal oraInizioLun As TimeSpan, _
                                                 ByVal oraFineLun As TimeSpan, _
                                                 ByVal OreLavorativeMar As Integer, _
                                                 ByVal oraInizioMar As TimeSpan, _
                                                 ByVal oraFineMar As TimeSpan, _
                                                 ByVal OreLavorativeMer As Integer, _
                                                 ByVal oraInizioMer As TimeSpan, _
                                                 ByVal oraFineMer As TimeSpan, _
                                                 ByVal OreLavorativeGio As Integer, _
                                                 ByVal oraInizioGio As TimeSpan, _
                                                 ByVal oraFineGio As TimeSpan, _
                                                 ByVal OreLavorativeVen As Integer, _
                                                 ByVal oraInizioVen As TimeSpan, _
                                                 ByVal oraFineVen As TimeSpan, _
                                                 ByVal OreLavorativeSab As Integer, _
                                                 ByVal oraInizioSab As TimeSpan, _
                                                 ByVal oraFineSab As TimeSpan, _
                                                 ByVal OreLavorativeDom As Integer, _
                                                 ByVal oraInizioDom As TimeSpan, _
                                                 ByVal oraFineDom As TimeSpan) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Key generation and insert run inside this one transaction, so the locks taken while
            ' computing the key last until the commit below.
            DBdataTran = DBdata.BeginTransaction
            Dim resultValue As Integer
            resultValue = InserisciParametriCalendario(DBdata, DBdataTran, Anno, Impianto, OreLavorativeLun, oraInizioLun, oraFineLun, OreLavorativeMar, oraInizioMar, oraFineMar, OreLavorativeMer, oraInizioMer, oraFineMer, OreLavorativeGio, oraInizioGio, oraFineGio, OreLavorativeVen, oraInizioVen, oraFineVen, OreLavorativeSab, oraInizioSab, oraFineSab, OreLavorativeDom, oraInizioDom, oraFineDom)
            ' The inner overloads report failure as 0 instead of throwing. Turning that into an
            ' exception routes it to the Catch, which rolls back, so no partial insert is
            ' committed.
            If resultValue <= 0 Then Throw New Exception("er_InserisciParametriCalendario")

            DBdataTran.Commit()

            DBdata.Close()

            Return resultValue
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection or starting the
            ' transaction failed, so a rollback is only attempted when one exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers running their own connection and transaction. It neither commits nor rolls back,
    ''' so on a 0 result the caller must roll back itself.
    ''' </summary>
    Public Function InserisciParametriCalendario(ByRef DBdata As Odbc.OdbcConnection, _
                                                 ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                 ByVal Anno As Integer, _
                                                 ByVal Impianto As String, _
                                                 ByVal OreLavorativeLun As Integer, _
                                                 ByVal oraInizioLun As TimeSpan, _
                                                 ByVal oraFineLun As TimeSpan, _
                                                 ByVal OreLavorativeMar As Integer, _
                                                 ByVal oraInizioMar As TimeSpan, _
                                                 ByVal oraFineMar As TimeSpan, _
                                                 ByVal OreLavorativeMer As Integer, _
                                                 ByVal oraInizioMer As TimeSpan, _
                                                 ByVal oraFineMer As TimeSpan, _
                                                 ByVal OreLavorativeGio As Integer, _
                                                 ByVal oraInizioGio As TimeSpan, _
                                                 ByVal oraFineGio As TimeSpan, _
                                                 ByVal OreLavorativeVen As Integer, _
                                                 ByVal oraInizioVen As TimeSpan, _
                                                 ByVal oraFineVen As TimeSpan, _
                                                 ByVal OreLavorativeSab As Integer, _
                                                 ByVal oraInizioSab As TimeSpan, _
                                                 ByVal oraFineSab As TimeSpan, _
                                                 ByVal OreLavorativeDom As Integer, _
                                                 ByVal oraInizioDom As TimeSpan, _
                                                 ByVal oraFineDom As TimeSpan) As Integer

        Dim resultValue As Integer
        Try
            resultValue = InserisciParametriCalendario_Dati(DBdata, DBdataTran, Anno, Impianto, OreLavorativeLun, oraInizioLun, oraFineLun, OreLavorativeMar, oraInizioMar, oraFineMar, OreLavorativeMer, oraInizioMer, oraFineMer, OreLavorativeGio, oraInizioGio, oraFineGio, OreLavorativeVen, oraInizioVen, oraFineVen, OreLavorativeSab, oraInizioSab, oraFineSab, OreLavorativeDom, oraInizioDom, oraFineDom)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            resultValue = 0
        End Try
        Return resultValue
    End Function
    ''' <summary>
    ''' Computes the next key and inserts the row on the caller's connection and transaction.
    ''' Returns the new key, or 0 after logging if any step fails; nothing is rolled back here.
    ''' </summary>
    Private Function InserisciParametriCalendario_Dati(ByRef DBdata As Odbc.OdbcConnection, _
                                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                       ByVal Anno As Integer, _
                                                       ByVal Impianto As String, _
                                                       ByVal OreLavorativeLun As Integer, _
                                                       ByVal oraInizioLun As TimeSpan, _
                                                       ByVal oraFineLun As TimeSpan, _
                                                       ByVal OreLavorativeMar As Integer, _
                                                       ByVal oraInizioMar As TimeSpan, _
                                                       ByVal oraFineMar As TimeSpan, _
                                                       ByVal OreLavorativeMer As Integer, _
                                                       ByVal oraInizioMer As TimeSpan, _
                                                       ByVal oraFineMer As TimeSpan, _
                                                       ByVal OreLavorativeGio As Integer, _
                                                       ByVal oraInizioGio As TimeSpan, _
                                                       ByVal oraFineGio As TimeSpan, _
                                                       ByVal OreLavorativeVen As Integer, _
                                                       ByVal oraInizioVen As TimeSpan, _
                                                       ByVal oraFineVen As TimeSpan, _
                                                       ByVal OreLavorativeSab As Integer, _
                                                       ByVal oraInizioSab As TimeSpan, _
                                                       ByVal oraFineSab As TimeSpan, _
                                                       ByVal OreLavorativeDom As Integer, _
                                                       ByVal oraInizioDom As TimeSpan, _
                                                       ByVal oraFineDom As TimeSpan) As Integer

        Try
            Dim resultValue As Integer = 1
            Dim Stringa As String

            ' The new key is MAX(CHIAVE) + 1, read inside the caller's transaction. For example, a
            ' MAX of 41 gives key 42. On an empty table MAX is NULL, the concatenation below
            ' yields "", and the key stays 1. A successful insert therefore never returns 0, which
            ' lets 0 mean failure.
            ' Every row is touched first, which takes write locks held until the transaction ends.
            ' A concurrent insert therefore waits here and then reads the updated MAX.
            Stringa = "UPDATE dt_calendar_para SET CHIAVE=CHIAVE"
            Dim Blocco As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            Blocco.ExecuteNonQuery()

            Stringa = "SELECT MAX(CHIAVE) FROM dt_calendar_para"

            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            Dim num As String = Comando.ExecuteScalar & ""
            If num <> "" Then resultValue = Integer.Parse(num) + 1

            ' The column list and the VALUES list built below must stay in the same order, 32
            ' entries each. The only two ? markers are DITTA and IMPIANTO, in that order.
            Stringa = "INSERT INTO dt_calendar_para " &
                "(INUSE,USERINUSE,PRGINUSE," &
                "PWDATA,PWUTENTE,PWPROGRAMMA," &
                "DITTA," &
                "STATO," &
                "CHIAVE,ANNO,IMPIANTO," &
                "ORELAVORATIVELUN,ORAINIZIOLUN,ORAFINELUN," &
                "ORELAVORATIVEMAR,ORAINIZIOMAR,ORAFINEMAR," &
                "ORELAVORATIVEMER,ORAINIZIOMER,ORAFINEMER," &
                "ORELAVORATIVEGIO,ORAINIZIOGIO,ORAFINEGIO," &
                "ORELAVORATIVEVEN,ORAINIZIOVEN,ORAFINEVEN," &
                "ORELAVORATIVESAB,ORAINIZIOSAB,ORAFINESAB," &
                "ORELAVORATIVEDOM,ORAINIZIODOM,ORAFINEDOM" &
                ")"
            ' The bookkeeping columns get fixed values: INUSE 0, blank user, program and state
            ' fields, and PWDATA set to the database server's current timestamp. The first ? is
            ' DITTA.
            Stringa = Stringa & " VALUES (0,'','',CURRENT_TIMESTAMP,'','',?,'',"
            Stringa = Stringa & resultValue & ","
            Stringa = Stringa & Anno & ","
            Stringa = Stringa & "?,"
            Stringa = Stringa & OreLavorativeLun & ","
            ' Each time is written as 'H:M:00' from only the Hours and Minutes components, without
            ' zero padding. Seconds are dropped, and so are whole days: 8 h 5 min becomes
            ' '8:5:00', and a TimeSpan of 25 h becomes '1:0:00'. The same format applies to every
            ' day below.
            Stringa = Stringa & "'" & oraInizioLun.Hours & ":" & oraInizioLun.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineLun.Hours & ":" & oraFineLun.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeMar & ","
            Stringa = Stringa & "'" & oraInizioMar.Hours & ":" & oraInizioMar.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineMar.Hours & ":" & oraFineMar.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeMer & ","
            Stringa = Stringa & "'" & oraInizioMer.Hours & ":" & oraInizioMer.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineMer.Hours & ":" & oraFineMer.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeGio & ","
            Stringa = Stringa & "'" & oraInizioGio.Hours & ":" & oraInizioGio.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineGio.Hours & ":" & oraFineGio.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeVen & ","
            Stringa = Stringa & "'" & oraInizioVen.Hours & ":" & oraInizioVen.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineVen.Hours & ":" & oraFineVen.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeSab & ","
            Stringa = Stringa & "'" & oraInizioSab.Hours & ":" & oraInizioSab.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineSab.Hours & ":" & oraFineSab.Minutes & ":00',"
            Stringa = Stringa & OreLavorativeDom & ","
            Stringa = Stringa & "'" & oraInizioDom.Hours & ":" & oraInizioDom.Minutes & ":00',"
            Stringa = Stringa & "'" & oraFineDom.Hours & ":" & oraFineDom.Minutes & ":00')"

            Comando = New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ' These values must be added in the same order as the ? markers, DITTA before
            ' IMPIANTO. The concatenation with "" turns Nothing into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            ' An insert that reports anything other than exactly one affected row counts as a
            ' failure; the exception is caught below and becomes a return value of 0.
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_calendario_parametri")

            Return resultValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Updates the row with the given key in a transaction of its own and returns True only after
    ''' the commit. No year or plant is passed, only the key and the weekly hours and times.
    ''' </summary>
    Public Function ModificaParametriCalendario(ByVal Chiave As Integer, _
                                                ByVal OreLavorativeLun As Integer, _
                                                ByVal oraInizioLun As TimeSpan, _
                                                ByVal oraFineLun As TimeSpan, _
                                                ByVal OreLavorativeMar As Integer, _
                                                ByVal oraInizioMar As TimeSpan, _
                                                ByVal oraFineMar As TimeSpan, _
                                                ByVal OreLavorativeMer As Integer, _
                                                ByVal oraInizioMer As TimeSpan, _
                                                ByVal oraFineMer As TimeSpan, _
                                                ByVal OreLavorativeGio As Integer, _
                                                ByVal oraInizioGio As TimeSpan, _
                                                ByVal oraFineGio As TimeSpan, _
                                                ByVal OreLavorativeVen As Integer, _
                                                ByVal oraInizioVen As TimeSpan, _
                                                ByVal oraFineVen As TimeSpan, _
                                                ByVal OreLavorativeSab As Integer, _
                                                ByVal oraInizioSab As TimeSpan, _
                                                ByVal oraFineSab As TimeSpan, _
                                                ByVal OreLavorativeDom As Integer, _
                                                ByVal oraInizioDom As TimeSpan, _
                                                ByVal oraFineDom As TimeSpan) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction
            Dim resultValue As Boolean
            ' The update itself is done by the overload that takes the connection and transaction.
            resultValue = ModificaParametriCalendario(DBdata, DBdataTran, Chiave, OreLavorativeLun, oraInizioLun, oraFineLun, OreLavorativeMar, oraInizioMar, oraFineMar, OreLavorativeMer, oraInizioMer, oraFineMer, OreLavorativeGio, oraInizioGio, oraFineGio, OreLavorativeVen, oraInizioVen, oraFineVen, OreLavorativeSab, oraInizioSab, oraFineSab, OreLavorativeDom, oraInizioDom, oraFineDom)
            ' As with insertion, a False result is turned into an exception so that the Catch
            ' rolls the transaction back instead of committing.
            If resultValue = False Then Throw New Exception("er_ModificaParametriCalendario")

            DBdataTran.Commit()

            DBdata.Close()

            Return resultValue
        Catch ex As Exception
            ' Rolls back only when the transaction was actually started; the error is then logged
            ' and False is returned.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
