' Reads and writes analytic journal lines in table dt_coge_lg_an and fixed-asset journal lines in
' table dt_coge_lg_ces by building SQL text over ODBC. Most operations come in pairs. A public
' overload opens its own connection from Login.DBAziendaString, starts a transaction and calls the
' overload that takes a connection and transaction, then commits or rolls back depending on the
' Boolean it gets back. The inner overloads log any exception through Utility.LogRecord and report
' failure as False, -1 or Nothing instead of throwing, so a caller chaining several calls in one
' transaction must check each result itself. The fixed-asset readers share
' RiempiStrutturaRecordGiornaleCesp to turn a DataTable row into a RecordGiornaleCesp.
Imports System.Data.Odbc
Imports System.Text
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita

#Region "Gestione Record Singolo Movimento CO"

    ''' <summary>
    ''' Inserts one analytic line inside the caller's transaction and returns its CHIAVE. It returns
    ''' -1 on any failure: invalid license, locked date, a row count other than one, or a database
    ''' error. A result of 0 means the insert ran but the key lookup found nothing. The caller owns
    ''' commit and rollback.
    ''' </summary>
    Public Function InserisciRecordGiornaleCoAn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReg As Integer, ByVal ContoDiCosto As String, ByVal ControPartita As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Importo As Decimal, ByVal ImportoVa As Decimal, ByVal DataReg As Integer, ByVal DataComp As Integer, ByVal SegnoRecord As SegnoRecord, ByVal Cig As String, ByVal Cup As String) As Integer
        Try

            ' A failed license check throws, so the catch below logs it and returns -1 like every
            ' other failure.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            'Credo che il controllo non serva qui
            If Me.IsDataCoanBloccata(Me.UtenteCogeSbloccato, DataReg, DataComp) Then Throw New Exception("er_DataCoanBloccata")

            Dim SQLString As String = ""
            Dim SQLCommand As OdbcCommand = Nothing

            ' The column list and the VALUES list are positional, so a new column needs its value
            ' added at the same position below.
            SQLString = "INSERT INTO  dt_coge_lg_an (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KREG,CONTODICOSTO,CONTROPARTITA,CENTRODICOSTO,VOCEDICOSTO,IMPORTO,IMPORTOVA,DATAREG,DATACOMP,SEGNORECORD,PWINUSER,PWINDATE,CIG,CUP)  "
            ' The row is tagged with the session id in USERINUSE, and the key lookup after the
            ' insert relies on that tag to find the row again.
            SQLString &= " VALUES(0,'" & (Login.SessionID & "").Replace("'", "''") & "','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & (Login.Utente & "").Replace("'", "''") & "','" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            ' Text from the arguments and the company code passes through Utility.ValidateString
            ' before being quoted, while session, user and program names only have their single
            ' quotes doubled.
            SQLString &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Folder) & "','',"
            ' The database computes the new key inside the same statement as one more than the
            ' current maximum, or 1 when the table is empty.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_lg_an AS NEWK),"
            SQLString &= KReg & ","
            SQLString &= "'" & Utility.ValidateString(ContoDiCosto, MatchType.Folder) & "',"
            SQLString &= "'" & Utility.ValidateString(ControPartita, MatchType.Folder) & "',"
            SQLString &= "'" & Utility.ValidateString(CentroDiCosto, MatchType.Folder) & "',"
            SQLString &= "'" & Utility.ValidateString(VoceDiCosto, MatchType.Folder) & "',"
            ' Amounts are rounded to two decimals; Math.Round on Decimal rounds half to even, so
            ' 12.345 becomes 12.34. A comma produced by the current culture is then turned into a
            ' dot so SQL reads a decimal literal, e.g. "12,34" becomes 12.34.
            SQLString &= Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLString &= Math.Round(ImportoVa, 2).ToString.Replace(",", ".") & ","
            SQLString &= DataReg & ","
            SQLString &= DataComp & ","
            ' The enum is stored as its numeric value.
            SQLString &= CInt(SegnoRecord) & ","
            SQLString &= "'" & Utility.ValidateString(Login.Utente, MatchType.Folder) & "',"
            ' PWINDATE is an eight-digit year-month-day number taken from the local clock, while
            ' PWDATA takes the database timestamp.
            SQLString &= System.DateTime.Now.ToString("yyyyMMdd") & ","
            SQLString &= "'" & Utility.ValidateString(Cig, MatchType.Folder) & "',"
            SQLString &= "'" & Utility.ValidateString(Cup, MatchType.Folder) & "'"
            SQLString &= ")"

            ' The command joins the caller's transaction, so the insert disappears if the caller
            ' rolls back.
            SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count is treated as a failure.
            If Not SQLCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciRecordGiornaleCoAn")

            Dim ChiaveInserita As Integer = 0

            'ricavo la chiave inserita
            SQLString = "SELECT MAX(CHIAVE) FROM dt_coge_lg_an WHERE USERINUSE='" & (Login.SessionID & "").Replace("'", "''") & "'"
            SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending an empty string turns a null scalar into "", which leaves the key at 0.
            Dim dato As String = SQLCommand.ExecuteScalar & ""
            If dato <> "" Then ChiaveInserita = Integer.Parse(dato)

            Return ChiaveInserita
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Updates one date column on every analytic line of registration Kreg in its own transaction,
    ''' and returns True only after the commit.
    ''' </summary>
    Public Function ModificaDateRecordCOAN(ByVal Kreg As Integer, ByVal ColonnaData As String, ByVal ValoreData As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As Boolean = ModificaDateRecordCOAN(DBdata, DBdataTran, Kreg, ColonnaData, ValoreData)
            ' The inner overload reports failure as False, so it is turned into an exception here
            ' to reach the rollback in the catch.
            If Not esito Then Throw New Exception("er_ModificaDateRecordCOAN_" & Kreg)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on both paths. On success the connection is already closed, so this only acts
            ' after a failure.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the column named by ColonnaData to ValoreData on every line whose KREG equals Kreg, and
    ''' stamps the user, program and time of the change. It works in the caller's transaction.
    ''' </summary>
    Public Function ModificaDateRecordCOAN(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal ColonnaData As String, ByVal ValoreData As Integer) As Boolean
        Try

            ' The column name is concatenated into the SQL as an identifier, not quoted like a
            ' value. It must therefore be a letter or underscore followed by letters, digits or
            ' underscores: DATACOMP passes, "DATA COMP" is rejected.
            If Not System.Text.RegularExpressions.Regex.IsMatch(ColonnaData & "", "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Throw New Exception("er_ModificaDateRecordCOAN")
            End If

            Dim sql As String = "UPDATE dt_coge_lg_an"
            sql &= " SET PWUTENTE='" & (Login.Utente & "").Replace("'", "''") & "',"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWPROGRAMMA='" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            sql &= " " & ColonnaData & "=" & ValoreData
            sql &= " WHERE KREG=" & Kreg

            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Only a negative count fails, so a registration with no analytic lines still returns
            ' True.
            If SQLCommand.ExecuteNonQuery < 0 Then
                Throw New Exception("er_ModificaDateRecordCOAN")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transaction wrapper as the date update, applied to amount changes.
    ''' </summary>
    Public Function ModificaRecordCOAN(ByVal Kreg As Integer, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As Boolean = ModificaRecordCOAN(DBdata, DBdataTran, Kreg, ImportoMov, ImportoMovValAz)
            If Not esito Then Throw New Exception("er_ModificaRecordCOAN_" & Kreg)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites both amounts of a single analytic line. Kreg is compared with CHIAVE here, not
    ''' KREG, so it selects one line by key rather than a whole registration.
    ''' </summary>
    Public Function ModificaRecordCOAN(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal) As Boolean
        Try

            Dim sql As String = "UPDATE dt_coge_lg_an"
            sql &= " SET PWUTENTE='" & (Login.Utente & "").Replace("'", "''") & "',"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWPROGRAMMA='" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            sql &= " IMPORTO=" & Math.Round(ImportoMov, 2).ToString.Replace(",", ".") & ","
            sql &= " IMPORTOVA=" & Math.Round(ImportoMovValAz, 2).ToString.Replace(",", ".")
            sql &= " WHERE CHIAVE=" & Kreg

            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Unlike the date update, at least one row must change, so an unknown key returns
            ' False.
            If Not SQLCommand.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaRecordCOAN")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all analytic lines of a registration in one transaction, so either every line goes
    ''' or none does.
    ''' </summary>
    Public Function EliminaRecordsCoAn(ByVal KRegCont As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As Boolean = EliminaRecordsCoAn(DBdata, DBdataTran, KRegCont)
            If Not esito Then Throw New Exception("er_EliminaRecordsCoAn_" & KRegCont)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the lines of registration KRegCont and deletes them one at a time through the record
    ''' overload, which applies the locked-date check to each line. The first failure returns False;
    ''' lines already deleted stay deleted until the caller rolls back. If the list comes back as
    ''' Nothing, reading Count throws and the method also returns False.
    ''' </summary>
    Public Function EliminaRecordsCoAn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As Boolean
        Try

            Dim ArrayRecord As ArrayList = RecuperaListaRecordCoAnDaKRegistrazione(DBdata, DBdataTran, KRegCont)
            If ArrayRecord.Count > 0 Then
                For Each ObjRecord As RecordGiornaleCoAn In ArrayRecord
                    Dim esito As Boolean = EliminaRecordCoAn(DBdata, DBdataTran, ObjRecord)
                    ' Throwing here skips the remaining lines and reports failure through the
                    ' catch.
                    If Not esito Then Throw New Exception("er_EliminaRecordCoAn_" & ObjRecord.Chiave)
                Next
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one analytic line by key in its own transaction.
    ''' </summary>
    Public Function EliminaRecordCoAn(ByVal Key As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As Boolean = EliminaRecordCoAn(DBdata, DBdataTran, Key)
            If Not esito Then Throw New Exception("er_EliminaRecordCoAn_" & Key)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads the line first, because the delete overload needs its dates for the lock check.
    ''' </summary>
    Public Function EliminaRecordCoAn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Key As Integer) As Boolean
        Try
            Dim ObjRecord As RecordGiornaleCoAn = RecuperaRecordGiornaleCoAn(DBdata, DBdataTran, Key)
            ' A key of zero or less is read as "not found". If the lookup returns Nothing, reading
            ' Chiave throws and the catch returns False as well.
            If ObjRecord.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornaleCoAn_" & Key)

            Dim esito As Boolean = EliminaRecordCoAn(DBdata, DBdataTran, ObjRecord)
            Return esito
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ObjRecord.Chiave alone; the other fields of ObjRecord are used only for the
    ''' IsDataCoanBloccata check and are not compared with the stored row.
    ''' </summary>
    Public Function EliminaRecordCoAn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRecord As RecordGiornaleCoAn) As Boolean
        Try
            'Non devo permettere di cancellare un record se la data è bloccata
            If Me.IsDataCoanBloccata(Me.UtenteCogeSbloccato, ObjRecord.DataReg, ObjRecord.DataComp) Then Throw New Exception("er_DataCoanBloccata")

            Dim sql As String = "DELETE FROM dt_coge_lg_an WHERE CHIAVE=" & ObjRecord.Chiave
            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            ' Exactly one row must go, so a line that was already deleted counts as a failure.
            If Not SQLCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_EliminaRecordCoAn_" & ObjRecord.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Record Singolo Movimento Cespiti"

    ''' <summary>
    ''' Builds a RecordGiornaleCesp from the row the enumerator currently points at, so the caller
    ''' must already have called MoveNext and got True. Columns are read by name through late
    ''' binding on the DataRow. A missing column, or a value that cannot convert to the property's
    ''' type, throws, is logged, and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaRecordGiornaleCesp(ByVal RigheDati As IEnumerator) As RecordGiornaleCesp
        Try
            Dim ObjCespParent As New RecordGiornaleCesp
            With ObjCespParent
                .Chiave = RigheDati.Current("CHIAVE")
                .KReg = RigheDati.Current("KREG")
                .Contropartita = RigheDati.Current("CONTROPARTITA")
                .CespiteRif = RigheDati.Current("CESPITERIF")
                .Qta = RigheDati.Current("QTA")
                .ImportoUnit = RigheDati.Current("IMPORTOUNI")
                .ImportoUnitVa = RigheDati.Current("IMPORTOUNIVA")
                .ImportoAss = RigheDati.Current("IMPORTOASS")
                .ImportoAssVa = RigheDati.Current("IMPORTOASSVA")
                ' The stored number is converted back to the SegnoRecord enum.
                .SegnoRecord = CType(RigheDati.Current("SEGNORECORD"), SegnoRecord)
                .CostoAggiuntivo = RigheDati.Current("COSTOAGGIUNTIVO")
                .PwInUser = RigheDati.Current("PWINUSER")
                .PwInDate = RigheDati.Current("PWINDATE")
            End With
            Return ObjCespParent
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one fixed-asset line by key on its own connection, without a transaction.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCesp(ByVal Chiave As Integer) As RecordGiornaleCesp
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ritorno As RecordGiornaleCesp
            ritorno = RecuperaRecordGiornaleCesp(DBdata, Nothing, Chiave)

            DBdata.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCesp(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RecordGiornaleCesp
        Try
            Return RecuperaRecordGiornaleCesp(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the line whose CHIAVE equals Chiave. When no row matches, it returns an empty
    ''' RecordGiornaleCesp with default values instead of Nothing, so callers must test a field such
    ''' as Chiave. Nothing comes back only on error.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCesp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RecordGiornaleCesp
        Try

            Dim ObjCespParent As New RecordGiornaleCesp
            Dim sql As String = "SELECT * FROM dt_coge_lg_ces WHERE CHIAVE=" & Chiave

            ' A command on a connection with an open ODBC transaction must carry that transaction,
            ' so the command is rebuilt with it when one is passed.
            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata)
            If DBdataTran IsNot Nothing Then
                SQLCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim SQlDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTrecords As New DataTable
            SQlDataAdapter.Fill(DTrecords)

            Dim RigheDati As IEnumerator = DTrecords.Rows.GetEnumerator()
            ' If several rows matched, each one overwrites the previous and the last one is
            ' returned.
            While RigheDati.MoveNext()
                ObjCespParent = RiempiStrutturaRecordGiornaleCesp(RigheDati)
            End While
            Return ObjCespParent
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione ritorna Tutti i record  
    ''' dt_coge_lg_ces che con un codice di registrazione kreg (valore della colonna kreg di dt_coge_lg_ces) e che appartiene all'azienda attuale e che non sono in stato eliminazione
    ''' </summary>
    ''' <returns>Return Array di PWKernel.FunzioniContabilita.RecordGiornaleCesp</returns>
    Public Function RecuperaListaRecordCespDaKRegistrazione(ByVal KRegCont As Integer) As ArrayList
        ' Opens and closes its own connection. It returns Nothing on error and an empty list when
        ' nothing matches, so callers must check for both before iterating.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ritorno As New ArrayList
            ritorno = RecuperaListaRecordCespDaKRegistrazione(DBdata, Nothing, KRegCont)

            DBdata.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione ritorna Tutti i record  
    ''' dt_coge_lg_ces che con un codice di registrazione kreg (valore della colonna kreg di dt_coge_lg_ces) e che appartiene all'azienda attuale e che non sono in stato eliminazione
    ''' </summary>
    ''' <returns>Return Array di PWKernel.FunzioniContabilita.RecordGiornaleCesp</returns>
    Public Function RecuperaListaRecordCespDaKRegistrazione(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As ArrayList
        Try
            Return RecuperaListaRecordCespDaKRegistrazione(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione ritorna Tutti i record  
    ''' dt_coge_lg_ces che con un codice di registrazione kreg (valore della colonna kreg di dt_coge_lg_ces) e che appartiene all'azienda attuale e che non sono in stato eliminazione
    ''' </summary>
    ''' <returns>Return Array di PWKernel.FunzioniContabilita.RecordGiornaleCesp</returns>
    Public Function RecuperaListaRecordCespDaKRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As ArrayList
        ' Results are ordered by CONTROPARTITA descending. An empty result gives an empty list and
        ' an error gives Nothing.
        Try

            Dim ritorno As New ArrayList

            Dim sql As String = "SELECT * FROM dt_coge_lg_ces WHERE  "
            ' Rows with a null or empty DITTA are included for every company, alongside rows of
            ' the current company.
            sql &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO='')"
            sql &= " AND KREG=" & KRegCont
            sql &= " ORDER BY CONTROPARTITA DESC"

            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata)
            If DBdataTran IsNot Nothing Then
                SQLCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim SQlDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTrecords As New DataTable
            SQlDataAdapter.Fill(DTrecords)

            Dim RigheDati As IEnumerator = DTrecords.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' Each element is whatever RiempiStrutturaRecordGiornaleCesp returns, so a row it
                ' fails to read adds a Nothing entry to the list.
                ritorno.Add(RiempiStrutturaRecordGiornaleCesp(RigheDati))
            End While

            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione  e il sengno del record (dare o avere) e il conto contabile ritorna 
    ''' Tutti i record con un codice di registrazione KregCont e con un id di tipo CodConto e con un Segno Dare/Avere di tipo SegnoRecord
    ''' </summary>
    Public Function RecuperaListaRecordCespDaKRegistrazioneConto(ByVal KRegCont As Integer, ByVal CodConto As String, ByVal SegnoRecord As SegnoRecord) As ArrayList
        ' Own-connection wrapper: Nothing on error, an empty list when nothing matches.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ritorno As ArrayList
            ritorno = RecuperaListaRecordCespDaKRegistrazioneConto(DBdata, Nothing, KRegCont, CodConto, SegnoRecord)

            DBdata.Close()
            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione  e il sengno del record (dare o avere) e il conto contabile ritorna 
    ''' Tutti i record con un codice di registrazione KregCont e con un id di tipo CodConto e con un Segno Dare/Avere di tipo SegnoRecord
    ''' </summary>
    Public Function RecuperaListaRecordCespDaKRegistrazioneConto(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer, ByVal CodConto As String, ByVal SegnoRecord As SegnoRecord) As ArrayList
        Try
            Return RecuperaListaRecordCespDaKRegistrazioneConto(DBdata, Nothing, KRegCont, CodConto, SegnoRecord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che dato il Codice di Registrazione  e il sengno del record (dare o avere) e il conto contabile ritorna 
    ''' Tutti i record con un codice di registrazione KregCont e con un id di tipo CodConto e con un Segno Dare/Avere di tipo SegnoRecord
    ''' </summary>
    Public Function RecuperaListaRecordCespDaKRegistrazioneConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, ByVal CodConto As String, ByVal SegnoRecord As SegnoRecord) As ArrayList
        ' Applies the same company, STATO and KREG filters as the registration list, plus an exact
        ' CONTROPARTITA match. Passing SegnoRecord.Nessuno drops the sign filter so lines of both
        ' signs come back.
        Try

            Dim ritorno As New ArrayList

            Dim sql As String = "SELECT * FROM dt_coge_lg_ces WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO='')"
            sql &= " AND KREG=" & KRegCont
            ' Appending an empty string turns a Nothing CodConto into "" before validation and
            ' quoting.
            sql &= " AND CONTROPARTITA='" & Utility.ValidateString(CodConto & "", MatchType.Folder) & "'"
            If SegnoRecord <> SegnoRecord.Nessuno Then
                ' The sign is compared by its numeric enum value, matching how SEGNORECORD is read
                ' back in RiempiStrutturaRecordGiornaleCesp.
                sql &= " AND SEGNORECORD=" & CInt(SegnoRecord)
            End If
            sql &= " ORDER BY CONTROPARTITA DESC"
            Dim SQLCommand As OdbcCommand = New OdbcCommand(sql, DBdata)
            If DBdataTran IsNot Nothing Then
                SQLCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            End If
            Dim SQlDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTrecords As New DataTable
            SQlDataAdapter.Fill(DTrecords)

            Dim RigheDati As IEnumerator = DTrecords.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ritorno.Add(RiempiStrutturaRecordGiornaleCesp(RigheDati))
            End While

            Return ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
