' Reads and writes rows of the dt_intra_doc_rows table and extraction records of the dt_speso
' table over ODBC. Each operation has up to three overloads. The outer one opens its own
' connection from the company connection string, and for writes also a transaction that it commits
' or rolls back. The middle one takes a connection and passes Nothing as the transaction. The last
' one takes a connection and an optional transaction and runs the SQL. Errors are logged and
' turned into Nothing, False or -1 instead of being rethrown, so callers must check return values.
' Inserts compute the new CHIAVE inside the INSERT and read it back by session ID.
Imports System.Math
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Self-contained read: opens a dedicated connection and calls the worker overload with no
    ''' transaction. Any failure, including failure to open the connection, is logged and yields
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaRecordRigaIntra(ByVal Chiave As Integer) As RigaRecordIntra

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim TempRet As RigaRecordIntra
            TempRet = RecuperaRecordRigaIntra(DBData, Nothing, Chiave)

            DBData.Close()

            Return TempRet

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' On the success path the connection is already closed, so this only acts when an
            ' exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs on a connection the caller already opened and still owns; nothing here closes it.
    ''' </summary>
    Public Function RecuperaRecordRigaIntra(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaRecordIntra
        Try

            Return RecuperaRecordRigaIntra(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If no row matches, the freshly constructed empty RigaRecordIntra is returned rather than
    ''' Nothing. If several rows share the key, the loop keeps the last one.
    ''' </summary>
    Public Function RecuperaRecordRigaIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaRecordIntra
        Try

            Dim objRigaRecordIntra As New RigaRecordIntra

            Dim Sql1 As String = "SELECT * FROM dt_intra_doc_rows WHERE CHIAVE=" & Chiave
            Dim myCommand As New OdbcCommand(Sql1, DBdata)
            ' A command on a connection with a pending local transaction must be enlisted in that
            ' transaction or ADO.NET refuses to execute it, so the command is rebuilt with
            ' DBdataTran when one is supplied.
            If Not DBdataTran Is Nothing Then myCommand = New OdbcCommand(Sql1, DBdata, DBdataTran)
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' The enumerator is passed while positioned on the current row, so the filler
                ' reads its columns through Current.
                objRigaRecordIntra = RiempiStrutturaRigaRecordIntra(RigheDati)
            End While

            Return objRigaRecordIntra

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on error but an empty list when the header simply has no rows, so callers
    ''' can tell the two apart.
    ''' </summary>
    Public Function RecuperaListaRigheIntraDaKTestata(ByVal KTestata As Integer, Optional ByVal IsServizio As Integer = -1) As ArrayList

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim TempRet As New ArrayList
            ' The ArrayList created above is discarded and replaced by the worker's result, which
            ' may be Nothing.
            TempRet = RecuperaListaRigheIntraDaKTestata(DBData, Nothing, KTestata, IsServizio)

            DBData.Close()

            Return TempRet

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaListaRigheIntraDaKTestata(ByRef DBdata As OdbcConnection, ByVal KTestata As Integer, Optional ByVal IsServizio As Integer = -1) As ArrayList
        Try

            Return RecuperaListaRigheIntraDaKTestata(DBdata, Nothing, KTestata, IsServizio)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the rows of header KTestata that belong to the logged-in company or to no company,
    ''' and whose STATO is empty or null, ordered by CODICETARIFFA.
    ''' </summary>
    Public Function RecuperaListaRigheIntraDaKTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KTestata As Integer, Optional ByVal IsServizio As Integer = -1) As ArrayList
        Try

            Dim objArrayList As New ArrayList
            Dim Sql1 As String = "SELECT * FROM dt_intra_doc_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Sql1 &= " AND KTESTATA=" & KTestata
            ' IsServizio -1 (the default) means no filter; any value of 0 or more is compared with
            ' ISSERVIZI, for example 1 appends " AND ISSERVIZI=1".
            If IsServizio > -1 Then
                Sql1 &= " AND ISSERVIZI=" & IsServizio
            End If
            Sql1 &= " ORDER BY CODICETARIFFA"

            Dim myCommand As New OdbcCommand(Sql1, DBdata)
            If Not DBdataTran Is Nothing Then myCommand = New OdbcCommand(Sql1, DBdata, DBdataTran)
            ' ODBC parameters bind by position to the single ? in the DITTA test, so the name is
            ' only a label; & "" turns a Nothing company code into an empty string.
            myCommand.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                objArrayList.Add(RiempiStrutturaRigaRecordIntra(RigheDati))
            End While

            Return objArrayList

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the worker in its own transaction. A returned key of 0 or less is treated as failure,
    ''' so the insert is rolled back and -1 is returned.
    ''' </summary>
    Public Function InserisciRigaRecordIntra(ByVal KTestata As Integer, ByVal CodiceTariffa As String, ByVal IsoOrigineMerce As String, _
                                             ByVal Qta As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal ValoreStat As Decimal, _
                                             ByVal VaTot As Decimal, ByVal VaTotVa As Decimal, ByVal IsServizi As Boolean, ByVal SegnoRett As SegnoRecord) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim TempChiave As Integer = InserisciRigaRecordIntra(DBData, DBDataTran, KTestata, CodiceTariffa, IsoOrigineMerce, Qta, PesoNetto, PesoLordo, ValoreStat, VaTot, VaTotVa, IsServizi, SegnoRett)
            If TempChiave <= 0 Then Throw New Exception("er_InserisciRigaRecordIntra")

            DBDataTran.Commit()
            DBData.Close()

            Return TempChiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            ' The transaction is Nothing if opening the connection failed, so rollback is only
            ' attempted when one was started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Worker insert; it requires a valid license and returns -1 on any failure without touching
    ''' the transaction, which stays with the caller.
    ''' </summary>
    Public Function InserisciRigaRecordIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KTestata As Integer, ByVal CodiceTariffa As String, ByVal IsoOrigineMerce As String, _
                                             ByVal Qta As Decimal, ByVal PesoNetto As Decimal, ByVal PesoLordo As Decimal, ByVal ValoreStat As Decimal, _
                                             ByVal VaTot As Decimal, ByVal VaTotVa As Decimal, ByVal IsServizi As Boolean, ByVal SegnoRett As SegnoRecord) As Integer
        Try

            If Not Me.Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Sql As String = ""
            Dim myComm As OdbcCommand = Nothing

            ' The column list and the VALUES list must stay in the same order. The three ?
            ' placeholders are USERINUSE, PWUTENTE and PWPROGRAMMA, bound positionally by the
            ' AddWithValue calls below.
            Sql = "INSERT INTO  dt_intra_doc_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KTESTATA,CODICETARIFFA,ISOORIGINEMERCE,QTA,PESONETTO,PESOLORDO,VALORESTAT,VATOT,VATOTVA,ISSERVIZI,SEGNORETT,PWINUSER,PWINDATE)"
            ' INUSE is written as 0 and PRGINUSE as empty; USERINUSE carries the session ID that
            ' is later used to find the new key.
            Sql &= " VALUES(0,?,'',"
            Sql &= "CURRENT_TIMESTAMP,?,?,"
            Sql &= "'" & Me.Utility.ValidateString(Me.Login.Azienda, TelnoVan.TelnoVan.MatchType.alfanumerico) & "','',"
            ' The key is computed inside the statement as the current maximum plus one, for
            ' example 41 gives 42. On an empty table COALESCE makes it 1.
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_intra_doc_rows AS NEWK),"
            Sql &= KTestata & ","
            Sql &= "'" & Me.Utility.ValidateString(CodiceTariffa, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            Sql &= "'" & Me.Utility.ValidateString(IsoOrigineMerce, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            ' Quantities and weights are rounded to 6 decimals and formatted with the current
            ' culture, so a comma separator is swapped for a dot to form a valid SQL literal; for
            ' example 12,3456789 becomes 12.345679.
            Sql &= Round(Qta, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(PesoNetto, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(PesoLordo, 6).ToString.Replace(",", ".") & ","
            Sql &= Round(ValoreStat, 6).ToString.Replace(",", ".") & ","
            ' Amounts are rounded to 2 decimals with the same separator handling.
            Sql &= Round(VaTot, 2).ToString.Replace(",", ".") & ","
            Sql &= Round(VaTotVa, 2).ToString.Replace(",", ".") & ","
            Sql &= Me.Utility.Convert_BooleanToInt(IsServizi) & ","
            Sql &= SegnoRett & ","
            Sql &= "'" & Me.Utility.ValidateString(Me.Login.Utente, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            ' PWINDATE is an eight-digit year-month-day number taken from the local clock, while
            ' PWDATA above comes from the database clock.
            Sql &= DateTime.Now.ToString("yyyyMMdd") & ")"

            myComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            myComm.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID & "")
            myComm.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            myComm.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")

            ' Exactly one inserted row is accepted; any other count is a failure.
            If Not myComm.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciRigaRecordIntra")

            Dim NewChiave As Integer = 0
            ' The new key is read back as the highest CHIAVE tagged with this session's ID, inside
            ' the same transaction so the uncommitted row is visible.
            Sql = "SELECT MAX(CHIAVE) FROM dt_intra_doc_rows WHERE USERINUSE=?"
            myComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            myComm.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID & "")
            Dim Temp As String = myComm.ExecuteScalar() & ""
            ' An empty result leaves NewChiave at 0, which the outer overload treats as failure.
            If Temp <> "" Then NewChiave = Int32.Parse(Temp)

            Return NewChiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row in its own transaction, committing only when the worker reports success.
    ''' </summary>
    Public Function EliminaRigaRecordIntra(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaRigaRecordIntra(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaRigaRecordIntra_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Me.Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only a negative DeleteRecord result counts as failure, so a key that matches no row still
    ''' returns True.
    ''' </summary>
    Public Function EliminaRigaRecordIntra(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim myWhere As New Collections.Specialized.StringCollection
            myWhere.Add("CHIAVE=" & Chiave)
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_intra_doc_rows", myWhere, True) < 0 Then Throw New Exception("er_DeleteRecord")

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the columns of the enumerator's current DataRow into a Spesometro through late-bound
    ''' access. A value that can't convert to its field's type makes the whole method log the error
    ''' and return Nothing.
    ''' </summary>
    Public Function RiempiStrutturaSpesometro(ByVal RigheDati As System.Collections.IEnumerator) As Spesometro
        Try

            Dim TempData As New Spesometro

            TempData.Chiave = RigheDati.Current("CHIAVE")
            TempData.Periodo = RigheDati.Current("PERIODO")
            TempData.ValiditaDa = RigheDati.Current("VALIDITADA")
            TempData.ValiditaA = RigheDati.Current("VALIDITAA")
            TempData.Inviato = RigheDati.Current("INVIATO")
            TempData.Identificativo = RigheDati.Current("IDENTIFICATIVO")
            TempData.CFDelegato = RigheDati.Current("CFDELEGATO")
            TempData.CodCarica = RigheDati.Current("CODCARICA")
            TempData.PwInUser = RigheDati.Current("PWINUSER")
            TempData.PwInDate = RigheDati.Current("PWINDATE")

            Return TempData

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same open–delegate–close pattern as the single-row reader above, but for dt_speso.
    ''' </summary>
    Public Function RecuperaSpesometro(ByVal Chiave As Integer) As Spesometro

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            Dim TempRet As Spesometro
            TempRet = RecuperaSpesometro(DBData, Nothing, Chiave)

            DBData.Close()

            Return TempRet

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaSpesometro(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Spesometro
        Try

            Return RecuperaSpesometro(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with the row reader, no match gives an empty Spesometro and duplicate keys keep the last
    ''' row.
    ''' </summary>
    Public Function RecuperaSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Spesometro
        Try

            Dim objSpesometro As New Spesometro

            Dim Sql1 As String = "SELECT * FROM dt_speso WHERE CHIAVE=" & Chiave
            Dim myCommand As New OdbcCommand(Sql1, DBdata)
            If Not DBdataTran Is Nothing Then myCommand = New OdbcCommand(Sql1, DBdata, DBdataTran)
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(myCommand)
            Dim dt As New DataTable
            da.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                objSpesometro = RiempiStrutturaSpesometro(RigheDati)
            End While

            Return objSpesometro

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only check. The transaction is opened only so the worker runs inside one; it is never
    ''' committed, and the connection is closed in Finally.
    ''' </summary>
    Public Function ControllaGenerazioneDatiSpesometro(ByVal ValiditaDa As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Return ControllaGenerazioneDatiSpesometro(DBData, DBDataTran, ValiditaDa)


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function ControllaGenerazioneDatiSpesometro(ByRef DBData As OdbcConnection, ByVal ValiditaDa As Integer) As Boolean
        Try

            Return ControllaGenerazioneDatiSpesometro(DBData, Nothing, ValiditaDa)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no extraction marked as sent, for the current or no company and with empty
    ''' STATO, has a validity range from VALIDITADA to VALIDITAA that contains ValiditaDa. For
    ''' example, a sent row with range 100 to 200 and ValiditaDa 150 counts 1, so the result is
    ''' False.
    ''' </summary>
    Public Function ControllaGenerazioneDatiSpesometro(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ValiditaDa As Integer) As Boolean
        Try

            Dim myComm As OdbcCommand = Nothing
            Dim Sql As String = "SELECT COUNT(*) FROM dt_speso"
            Sql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Sql &= " AND INVIATO=" & Me.Utility.Convert_BooleanToInt(True)
            Sql &= " AND VALIDITADA<=" & ValiditaDa & " AND VALIDITAA>=" & ValiditaDa
            If Not DBdataTran Is Nothing Then
                myComm = New OdbcCommand(Sql, DBData, DBdataTran)
            Else
                myComm = New OdbcCommand(Sql, DBData)
            End If
            myComm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            ' ExecuteScalar returns an Object that is compared late-bound with 0; an error also
            ' yields False, so False doesn't only mean an overlap was found.
            If myComm.ExecuteScalar > 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transactional wrapper as the row insert: a key of 0 or less, or any exception, rolls
    ''' back and returns -1.
    ''' </summary>
    Public Function InserisciEstrazioneSpesometro(ByVal Periodo As Periodo, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal CodIdentificativo As String, ByVal CFDelegato As String, ByVal CodCarica As Integer) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim TempChiave As Integer = InserisciEstrazioneSpesometro(DBData, DBDataTran, Periodo, ValiditaDa, ValiditaA, CodIdentificativo, CFDelegato, CodCarica)
            If TempChiave <= 0 Then Throw New Exception("er_InserisciEstrazioneSpesometro")

            DBDataTran.Commit()
            DBData.Close()

            Return TempChiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Worker insert for a new extraction; it requires a valid license and returns -1 on failure.
    ''' </summary>
    Public Function InserisciEstrazioneSpesometro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Periodo As Periodo, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, _
                                                  ByVal CodIdentificativo As String, ByVal CFDelegato As String, ByVal CodCarica As Integer) As Integer

        Try

            If Not Me.Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Sql As String = ""
            Dim myComm As OdbcCommand = Nothing

            ' As in the row insert, the three ? placeholders are bound in order to session ID,
            ' user and program, and the key comes from MAX(CHIAVE)+1 with 1 for an empty table.
            Sql = "INSERT INTO dt_speso (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,PERIODO,VALIDITADA,VALIDITAA,INVIATO,IDENTIFICATIVO,CFDELEGATO,CODCARICA,PWINUSER,PWINDATE)"
            Sql &= " VALUES(0,?,'',"
            Sql &= "CURRENT_TIMESTAMP,?,?,"
            Sql &= "'" & Me.Utility.ValidateString(Me.Login.Azienda, TelnoVan.TelnoVan.MatchType.alfanumerico) & "','',"
            Sql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_speso AS NEWK),"
            Sql &= Periodo & ","
            Sql &= ValiditaDa & ","
            Sql &= ValiditaA & ","
            ' A new extraction always starts with INVIATO set to 0; ModificaStatoInviatoSpeso
            ' changes it later.
            Sql &= "0,"
            Sql &= "'" & Me.Utility.ValidateString(CodIdentificativo, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            Sql &= "'" & Me.Utility.ValidateString(CFDelegato, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            Sql &= CodCarica & ","
            Sql &= "'" & Me.Utility.ValidateString(Me.Login.Utente, TelnoVan.TelnoVan.MatchType.alfanumerico) & "',"
            Sql &= DateTime.Now.ToString("yyyyMMdd") & ")"

            myComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            myComm.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID & "")
            myComm.Parameters.AddWithValue("@PWUTENTE", Me.Login.Utente & "")
            myComm.Parameters.AddWithValue("@PWPROGRAMMA", Me.Login.ApplicazioneDelTab & "")

            If Not myComm.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciEstrazioneSpesometro")

            Dim NewChiave As Integer = 0
            ' The key is read back by session ID, as in the row insert; a result of 0 means it was
            ' not found.
            Sql = "SELECT MAX(CHIAVE) FROM dt_speso WHERE USERINUSE=?"
            myComm = New OdbcCommand(Sql, DBdata, DBdataTran)
            myComm.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID & "")
            Dim Temp As String = myComm.ExecuteScalar() & ""
            If Temp <> "" Then NewChiave = Int32.Parse(Temp)

            Return NewChiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears INVIATO on one extraction in its own transaction; a worker failure rolls back
    ''' and yields False.
    ''' </summary>
    Public Function ModificaStatoInviatoSpeso(ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not ModificaStatoInviatoSpeso(DBData, DBDataTran, Chiave, Inviato) Then
                Throw New Exception("er_ModificaStatoInviatoSpeso_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaStatoInviatoSpeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Inviato As Boolean) As Boolean
        Try

            Dim myWhere As New Collections.Specialized.StringCollection
            myWhere.Add("CHIAVE=" & Chiave)
            ' SetFlag must report exactly one affected row, so a missing key or duplicate keys are
            ' both treated as failure.
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_speso", Inviato, "INVIATO", myWhere) = 1 Then
                Throw New Exception("er_ModificaStatoInviatoSpeso_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
End Class
