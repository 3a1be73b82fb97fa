' Converts an accounting year and period into yyyyMMdd integer date bounds, and reads, inserts,
' updates, deletes and locks header rows of the dt_calc_conai table. Most operations come in
' pairs. One overload opens its own connection from Login.DBAziendaString, plus a transaction for
' writes, and commits or rolls back. It delegates to an overload that takes the caller's
' connection and transaction, so several steps can share one unit of work. Reads flow through
' Utility.GetIEnumerator into RiempiStrutturaTestataRiepilogoCONAI. Failures are logged with
' Utility.LogRecord and returned as Nothing, -1, False, zeroed dates or Visualizza instead of
' being rethrown.
Imports System.Math
Imports System.Collections.Generic
Imports Ionic.Zip
Imports System.Collections.Specialized
Imports TelnoVan

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Builds each bound by joining year, month and day as text, which is then implicitly converted
    ''' to Integer. For example, AnnoCont 2024 with PrimoTrimestre gives DataDa 20240101 and DataA
    ''' "2024"&amp;"03"&amp;"31" = 20240331. The ByRef outputs are only assigned in matched
    ''' branches, so an unmatched period leaves the caller's values unchanged.
    ''' </summary>
    Public Sub CostruisciDateDaAnnoPeriodo(ByVal Dbdata As Odbc.OdbcConnection, ByVal AnnoCont As Integer, ByVal PeriodoEstrazione As Periodo, ByRef DataDa As Integer, ByRef DataA As Integer)
        Try
            Dim Utility As New FunzioniPegasoWeb(Me.Login)
            ' The accounting calendar setting is read for every period but only consulted by the
            ' monthly cases; a failure reading it still zeroes both dates through the catch below.
            Dim CalendarioContabile As String = Utility.RecuperaValoreDefConfConta(Dbdata, "CALENDCONT")

            Select Case PeriodoEstrazione
                Case Periodo.PrimoTrimestre
                    DataDa = AnnoCont & "0101"
                    ' DaysInMonth supplies the real last day, and it throws for a year outside
                    ' 1..9999, which ends in the zeroed-date path.
                    DataA = AnnoCont & "03" & DateTime.DaysInMonth(AnnoCont, 3)
                Case Periodo.SecondoTrimestre
                    DataDa = AnnoCont & "0401"
                    DataA = AnnoCont & "06" & DateTime.DaysInMonth(AnnoCont, 6)
                Case Periodo.TerzoTrimestre
                    DataDa = AnnoCont & "0701"
                    DataA = AnnoCont & "09" & DateTime.DaysInMonth(AnnoCont, 9)
                Case Periodo.QuartoTrimestre
                    DataDa = AnnoCont & "1001"
                    DataA = AnnoCont & "12" & DateTime.DaysInMonth(AnnoCont, 12)
                Case Periodo.Periodo01
                    ' Monthly periods are computed only when the CALENDCONT setting, trimmed, is
                    ' exactly "solare" (case-sensitive, with Nothing treated as empty). For any
                    ' other calendar, DataDa and DataA keep the values passed in.
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0101"
                        DataA = AnnoCont & "01" & DateTime.DaysInMonth(AnnoCont, 1)
                    End If
                Case Periodo.Periodo02
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0201"
                        ' February follows leap years: AnnoCont 2024 gives 20240229 and 2023 gives
                        ' 20230228.
                        DataA = AnnoCont & "02" & DateTime.DaysInMonth(AnnoCont, 2)
                    End If
                Case Periodo.Periodo03
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0301"
                        DataA = AnnoCont & "03" & DateTime.DaysInMonth(AnnoCont, 3)
                    End If
                Case Periodo.Periodo04
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0401"
                        DataA = AnnoCont & "04" & DateTime.DaysInMonth(AnnoCont, 4)
                    End If
                Case Periodo.Periodo05
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0501"
                        DataA = AnnoCont & "05" & DateTime.DaysInMonth(AnnoCont, 5)
                    End If
                Case Periodo.Periodo06
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0601"
                        DataA = AnnoCont & "06" & DateTime.DaysInMonth(AnnoCont, 6)
                    End If
                Case Periodo.Periodo07
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0701"
                        DataA = AnnoCont & "07" & DateTime.DaysInMonth(AnnoCont, 7)
                    End If
                Case Periodo.Periodo08
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0801"
                        DataA = AnnoCont & "08" & DateTime.DaysInMonth(AnnoCont, 8)
                    End If
                Case Periodo.Periodo09
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "0901"
                        DataA = AnnoCont & "09" & DateTime.DaysInMonth(AnnoCont, 9)
                    End If
                Case Periodo.Periodo10
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "1001"
                        DataA = AnnoCont & "10" & DateTime.DaysInMonth(AnnoCont, 10)
                    End If
                Case Periodo.Periodo11
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "1101"
                        DataA = AnnoCont & "11" & DateTime.DaysInMonth(AnnoCont, 11)
                    End If
                Case Periodo.Periodo12
                    If If(CalendarioContabile, "").Trim = "solare" Then
                        DataDa = AnnoCont & "1201"
                        DataA = AnnoCont & "12" & DateTime.DaysInMonth(AnnoCont, 12)
                    End If
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Zero in both outputs is the only failure signal, since the exception is logged and
            ' not rethrown.
            DataDa = 0
            DataA = 0
        End Try
    End Sub

#Region "TestataRiepilogoCONAI"
    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. Only Descrizione is converted explicitly; the other columns rely on
    ''' implicit late-bound conversion. Any missing column or failed conversion is logged and yields
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataRiepilogoCONAI(ByVal RigheDati As System.Collections.IEnumerator) As FunzioniContabilita.TestataRiepilogoCONAI
        Try
            Return New FunzioniContabilita.TestataRiepilogoCONAI With {
             .Chiave = RigheDati.Current("CHIAVE"),
             .Descrizione = CType(RigheDati.Current("DESCRIZIONE"), String),
             .DataDa = RigheDati.Current("DATADA"),
             .DataA = RigheDati.Current("DATAA"),
             .DataCreazione = RigheDati.Current("DATACREAZIONE"),
             .UserCreazione = RigheDati.Current("USERCREAZIONE"),
             .ChiaveDoc = RigheDati.Current("CHIAVEDOC"),
             .Inviato = RigheDati.Current("INVIATO")
             }
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and reads without a transaction by passing Nothing to the
    ''' three-argument overload. The Finally block closes the connection even when the catch returns
    ''' early.
    ''' </summary>
    Public Function RecuperaTestataRiepilogoCONAI(ByVal Chiave As Integer) As FunzioniContabilita.TestataRiepilogoCONAI

        Dim cn As New Odbc.OdbcConnection
        Dim rs As Odbc.OdbcDataReader = Nothing
        Dim cmd As Odbc.OdbcCommand

        Dim struttura As FunzioniContabilita.TestataRiepilogoCONAI
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            struttura = Me.RecuperaTestataRiepilogoCONAI(cn, Nothing, Chiave)
            cn.Close()
            Return struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection but still passes Nothing as the transaction, so the read
    ''' is not enlisted in any transaction the caller holds.
    ''' </summary>
    Public Function RecuperaTestataRiepilogoCONAI(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer) As FunzioniContabilita.TestataRiepilogoCONAI
        Dim struttura As FunzioniContabilita.TestataRiepilogoCONAI
        Try
            struttura = Me.RecuperaTestataRiepilogoCONAI(DBData, Nothing, Chiave)
            Return struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaTestataRiepilogoCONAI(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As FunzioniContabilita.TestataRiepilogoCONAI

        Dim rs As System.Collections.IEnumerator
        Dim query As String
        Dim struttura As FunzioniContabilita.TestataRiepilogoCONAI
        Try
            ' A row matches when DITTA is empty, null or the current company (single quotes
            ' doubled), and STATO is empty or null. Chiave is an Integer, so quoting it as a
            ' literal adds only digits to the text.
            query = "SELECT * FROM dt_calc_conai WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Me.Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '') "
            query = query & " AND CHIAVE = '" & Chiave & "'"

            rs = Me.Utility.GetIEnumerator(DBData, DBDataTran, query, Nothing)
            If Not rs Is Nothing Then
                struttura = Nothing
                ' If more than one row matches, the last one read wins; with no rows the result
                ' stays Nothing.
                While rs.MoveNext()
                    struttura = Me.RiempiStrutturaTestataRiepilogoCONAI(rs)
                End While
                Return struttura
            Else
                ' A null enumerator is turned into an exception carrying the query text, which the
                ' catch below logs before returning Nothing.
                Throw New Exception("er_GetIEnumerator_" & query)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the new key, or -1. Rollback only runs for exceptions raised in this method itself,
    ''' because the inner overload reports its own failures by returning -1 rather than throwing.
    ''' </summary>
    Public Function InserisciTestataRiepilogoCONAI(ByVal Descrizione As String, ByVal DataDa As Integer, ByVal DataA As Integer) As Integer
        Dim cn As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction
            Dim ChiaveDocumento As Integer = Me.InserisciTestataRiepilogoCONAI(cn, tr, Descrizione, DataDa, DataA)
            tr.Commit()
            cn.Close()
            Return ChiaveDocumento
        Catch ex As Exception
            If Not tr Is Nothing Then tr.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Requires a valid license, inserts one header row marked INUSE '0' with empty STATO, and
    ''' returns its key. The key is read back as the highest CHIAVE whose USERINUSE equals this
    ''' session ID. A failure returns -1; an empty read-back returns 0.
    ''' </summary>
    Public Function InserisciTestataRiepilogoCONAI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Descrizione As String, ByVal DataDa As Integer, ByVal DataA As Integer) As Integer
        Try
            If Me.Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If
            Dim query As String
            Dim cmd As Odbc.OdbcCommand = Nothing

            query = "INSERT INTO  dt_calc_conai(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,STATO,DITTA,CHIAVE,DESCRIZIONE,DATADA,DATAA,DATACREAZIONE,USERCREAZIONE,CHIAVEDOC,INVIATO) VALUES "
            ' The ? markers are positional under ODBC, so the parameters added below must stay in
            ' the order USERINUSE, DITTA, USERCREAZIONE; their names are not used for binding.
            query = query & " ('0',?,'','',CURRENT_TIMESTAMP,'','',?,"
            ' The key is computed across all companies: with keys 1..7 present the new row gets 8,
            ' and on an empty table COALESCE turns the null MAX into 1.
            query = query & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_calc_conai AS NEWK),"

            ' The description is embedded as a quoted literal after ValidateString, while the
            ' dates are embedded as bare numbers.
            query = query & "'" & Me.Utility.ValidateString(Descrizione, 4) & "',"
            query = query & DataDa & ","
            query = query & DataA & ","
            query = query & "CURRENT_TIMESTAMP,"
            query = query & "?,"                          'UtenteCreatore
            ' Accounting document key and sent flag start at 0 for every new header.
            query = query & "0,"                          'ChiaveDocumentoContabile
            query = query & "0"                           'Inviato
            query = query & ")"
            cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID)
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda)
            cmd.Parameters.AddWithValue("@USERCREAZIONE", Me.Login.Utente)
            Dim AffectedRow As Integer = cmd.ExecuteNonQuery()
            ' Exactly one inserted row counts as success; anything else is raised and reported as
            ' -1.
            If AffectedRow <> 1 Then Throw New Exception("er_InserisciRecordAnalisiRAE")

            Dim id As Integer = 0
            ' Running on the same connection and transaction, this read sees the row just
            ' inserted, so its key is the maximum for this session.
            query = "SELECT MAX(CHIAVE) FROM dt_calc_conai WHERE USERINUSE=?"
            cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", Me.Login.SessionID)
            ' Appending "" turns an empty scalar into "", leaving id at 0 instead of failing in
            ' Integer.Parse.
            Dim str As String = cmd.ExecuteScalar & ""
            If str <> "" Then id = Integer.Parse(str)
            Return id
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' A False result from the inner update is converted into an exception so that the transaction
    ''' is rolled back and False is returned.
    ''' </summary>
    Public Function ModificaTestataRiepilogoCONAI(ByVal Chiave As Integer, ByVal DataDa As Integer, ByVal DataA As Integer) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing

        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction

            If Me.ModificaTestataRiepilogoCONAI(cn, tr, Chiave, DataDa, DataA) = False Then
                Throw New Exception("er_InserisciAnalisiRae")
            End If
            tr.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If Not tr Is Nothing Then tr.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes only DATADA and DATAA for the given key, with no company or lock filter. Success
    ''' requires exactly one affected row, so an unknown key returns False after logging.
    ''' </summary>
    Public Function ModificaTestataRiepilogoCONAI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal DataDa As Integer, ByVal DataA As Integer) As Boolean
        Try
            If Me.Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If
            Dim query As String
            Dim cmd As Odbc.OdbcCommand = Nothing

            query = "UPDATE dt_calc_conai SET "
            query = query & " DATADA = " & DataDa & ","
            query = query & " DATAA = " & DataA
            query = query & " WHERE CHIAVE = " & Chiave
            cmd = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            Dim AffectedRow As Integer = cmd.ExecuteNonQuery()
            If AffectedRow <> 1 Then Throw New Exception("er_InserisciRecordAnalisiRAE")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the delete in its own transaction; an inner False is raised so the rollback path runs.
    ''' </summary>
    Public Function EliminaTestataRiepilogoCONAI(ByVal Chiave As Integer) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction
            If Me.EliminaTestataRiepilogoCONAI(cn, tr, Chiave) = False Then
                Throw New Exception("er_InserisciAnalisiRae")
            End If
            tr.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If Not tr Is Nothing Then tr.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the single condition CHIAVE=&lt;key&gt; through Utility.DeleteRecord, and treats
    ''' a zero or negative result as failure, so deleting a missing key returns False.
    ''' </summary>
    Public Function EliminaTestataRiepilogoCONAI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            If Me.Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim ListDelete As New Specialized.StringCollection()
            ListDelete.Add("CHIAVE=" & Chiave)
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_calc_conai", ListDelete, True) <= 0 Then
                Throw New Exception("er_DeleteRecord_dt_calc_conai_CHIAVE_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The ChiaveFattura argument is passed as the header key to the inner overload. Any failure
    ''' falls back to Visualizza, the read-only mode.
    ''' </summary>
    Public Function ImpostaModalitaTestataRiepilogoCONAI(ByVal ChiaveFattura As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim cn As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = Me.ImpostaModalitaTestataRiepilogoCONAI(cn, tr, ChiaveFattura, RecordLock, ModalitaDaImpostare)
            tr.Commit()
            cn.Close()
            Return Modalita
        Catch ex As Exception
            If Not tr Is Nothing Then tr.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizza
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides the form mode from the lock state of the row. If this session holds the lock,
    ''' "visualizza" releases it and shows read-only (staying Modifica if the release fails); any
    ''' other request keeps Modifica. If another session holds it, the mode is Visualizza. If the
    ''' row is unlocked, only "modifica" tries to take the lock, giving Modifica on success and
    ''' Visualizza otherwise. The requested mode is compared in lower case.
    ''' </summary>
    Public Function ImpostaModalitaTestataRiepilogoCONAI(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda
            ' Every branch below overwrites this value, so the enum's default is never returned.
            Modalita = Nothing
            Dim ListLock As New Specialized.StringCollection()
            ListLock.Add("CHIAVE=" & Chiave)
            ' RecordLock is passed ByRef, so the caller receives the lock details found here,
            ' including the owner when another session holds it.
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, ListLock, "dt_calc_conai", True)
            If RecordLock.isLock Then
                If RecordLock.UserCode = Me.Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' The release outcome decides the mode: if the lock cannot be dropped, the
                        ' session still owns the row and stays in Modifica.
                        If Me.SbloccaRecordTestataRiepilogoCONAI(DBdata, DBdataTran, False, Nothing) Then
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                        Else
                            Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' Edit mode is granted only if the lock is actually acquired; otherwise the
                    ' form opens read-only.
                    If Me.BloccaRecordTestataRiepilogoCONAI(DBdata, DBdataTran, Chiave) Then
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                    End If
                Else
                    Modalita = TelnoVan.TelnoVan.ModalitaScheda.Visualizza
                End If
            End If
            Return Modalita
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizza
        End Try
    End Function

    ''' <summary>
    ''' Wraps the unlock in its own transaction. An inner False is raised so the rollback runs and
    ''' False is returned to the caller.
    ''' </summary>
    Public Function SbloccaRecordTestataRiepilogoCONAI(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim cn As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Me.Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction
            If Me.SbloccaRecordTestataRiepilogoCONAI(cn, tr, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordFattureVendita")
            End If
            tr.Commit()
            cn.Close()
            Return True
        Catch ex As Exception
            If Not tr Is Nothing Then tr.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

#End Region

End Class
