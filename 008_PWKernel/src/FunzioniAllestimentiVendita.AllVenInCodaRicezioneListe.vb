' Keeps two company-scoped database queues keyed by CHIAVE: ws_allven_ric_queue, where each row
' holds a JSON payload whose CHIAVEDDT, ETICHETTE and CHIAVEFATTURA columns start at zero and are
' later set by updates, and dt_allven_prel_queue, which tracks a send count, an insert date and a
' processed flag. Most operations come in layers: a wrapper opens its own connection (and, for
' writes, a transaction), calls the overload taking a caller-owned connection and transaction,
' then commits or rolls back. The inner overloads never open, commit or close anything, so callers
' can batch several steps in one transaction. Failures are logged through Utility.LogRecord and
' reported as Nothing, False, stResult.errore or -1 rather than thrown.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports Ionic.Zip
Imports System.Web

Partial Public Class FunzioniAllestimentiVendita


#Region "Allestimenti Vendita Coda Ricezione"
    ''' <summary>
    ''' Opens a private connection without a transaction and delegates to the full overload; the
    ''' three flags narrow the rows returned as described there.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaRicezione(ByVal CreaDDT As Boolean, ByVal Etichette As Boolean, ByVal CreaFattura As Boolean) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Liste As ArrayList = RecuperaListaAllVenInCodaRicezione(DBData, Nothing, CreaDDT, Etichette, CreaFattura)
            ' An empty list is not Nothing and is returned normally; only a failed query becomes
            ' an exception, so it is logged here and the Finally block still closes the
            ' connection.
            If Liste Is Nothing Then Throw New Exception("er_RecuperaListaAllVenInCodaRicezione")

            DBData.Close()

            Return Liste
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both the success and the error path, so the connection never stays open
            ' after this method returns.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' The caller owns DBData and must have opened it; this overload only supplies a Nothing
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByVal CreaDDT As Boolean, ByVal Etichette As Boolean, ByVal CreaFattura As Boolean) As ArrayList
        Try
            Return RecuperaListaAllVenInCodaRicezione(DBData, Nothing, CreaDDT, Etichette, CreaFattura)
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads pending received rows for the current company, oldest first, and turns each into a
    ''' structure through RiempiStrutturaAllVenInCodaRicezione.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CreaDDT As Boolean, ByVal Etichette As Boolean, ByVal CreaFattura As Boolean) As ArrayList
        Try
            ' Rows with an empty or null DITTA are visible to every company, and only rows with an
            ' empty or null STATO are returned.
            Dim SQLString As String = "SELECT * FROM ws_allven_ric_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            If CreaDDT Then SQLString &= " AND CHIAVEDDT = 0"
            ' The flags add conditions with AND, so asking for CreaDDT and Etichette together
            ' yields CHIAVEDDT = 0 AND CHIAVEDDT > 0, which always returns an empty list;
            ' Etichette alone picks rows that already have a DDT but no labels.
            If Etichette Then SQLString &= " AND CHIAVEDDT > 0 AND ETICHETTE = 0"
            If CreaFattura Then SQLString &= " AND CHIAVEFATTURA = 0"
            ' Ascending DATARIC makes callers handle entries in the order they were received.
            SQLString &= " ORDER BY DATARIC ASC"

            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            ' A Nothing enumerator is converted to an exception so the catch logs the failing SQL
            ' text and the method returns Nothing.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)

            Dim LCons As New ArrayList
            While Righe.MoveNext
                LCons.Add(RiempiStrutturaAllVenInCodaRicezione(Righe))
            End While

            Return LCons
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper returning stResult.trovato or non_trovato; stResult.errore from the inner call is
    ''' rethrown only to be logged here, and errore is returned again.
    ''' </summary>
    Public Function ControllaPresenzaAllVenInCodaRicezione(ByVal ChiaveAll As Integer) As stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As stResult = ControllaPresenzaAllVenInCodaRicezione(DBData, Nothing, ChiaveAll)
            If Result = stResult.errore Then Throw New Exception("er_ControllaPresenzaAllVenInCodaRicezione_" & ChiaveAll)

            DBData.Close()

            Return Result
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByVal ChiaveAll As Integer) As stResult
        Try
            Return ControllaPresenzaAllVenInCodaRicezione(DBData, Nothing, ChiaveAll)
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return stResult.errore
        End Try
    End Function
    ''' <summary>
    ''' Unlike the dt_allven_prel_queue check, this count does not filter on DITTA, so a CHIAVE held
    ''' by any company counts as present.
    ''' </summary>
    Public Function ControllaPresenzaAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer) As stResult
        Try
            Dim SQLString As String = "SELECT COUNT(*) FROM ws_allven_ric_queue WHERE CHIAVE = " & ChiaveAll
            Dim DBRS As OdbcCommand = Nothing
            ' With no transaction the command is built on the bare connection; with one, it must
            ' be attached or the command would not run inside it.
            If DBDataTran Is Nothing Then DBRS = New OdbcCommand(SQLString, DBData) Else DBRS = New OdbcCommand(SQLString, DBData, DBDataTran)
            ' Any count above zero, e.g. 2 duplicate rows, is reported as trovato; exactly 0 gives
            ' non_trovato.
            If DBRS.ExecuteScalar > 0 Then Return stResult.trovato Else Return stResult.non_trovato
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return stResult.errore
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and a transaction of its own, so the insert is committed only when the
    ''' inner overload returns True and is rolled back otherwise.
    ''' </summary>
    Public Function InserisciAllVenInCodaRicezione(ByVal ChiaveAll As Integer, ByVal JSON As String, ByVal DataRic As Date) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciAllVenInCodaRicezione(DBData, DBDataTran, ChiaveAll, JSON, DataRic) Then Throw New Exception("er_InserisciAllVenInCodaRicezione_" & ChiaveAll & "_" & JSON & "_" & DataRic)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection failed, so the rollback is
            ' skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Adds one new row with STATO empty and CHIAVEDDT, ETICHETTE, CHIAVEFATTURA, MAILDDT and
    ''' MAILFAT all zero, so it matches the CreaDDT filter of the list query right away.
    ''' </summary>
    Public Function InserisciAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer, ByVal JSON As String, ByVal DataRic As Date) As Boolean
        Try
            Dim SQLString As String
            SQLString = "INSERT INTO ws_allven_ric_queue(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT,ETICHETTE,CHIAVEFATTURA,DATARIC,JSON,MAILDDT,MAILFAT) VALUES"
            ' DataRic is formatted with the invariant culture so the timestamp text does not
            ' depend on the server locale; a Nothing JSON is stored as an empty string after
            ' trimming and passing through Utility.ValidateString.
            SQLString &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', " & ChiaveAll & ", 0, 0, 0, '" & DataRic.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Utility.ValidateString(If(JSON, "").Trim, MatchType.SqlString) & "',0,0);"

            Dim DBRS As New OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC binds ? markers by position, not by name, so these three AddWithValue calls
            ' must stay in the same order as PWUTENTE, PWPROGRAMMA and DITTA in the column list.
            DBRS.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBRS.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            DBRS.Parameters.AddWithValue("DITTA", "" & Login.Azienda)
            If DBRS.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciAllVenInCodaRicezione_" & ChiaveAll)

            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that runs the update in its own transaction and rolls back if the inner overload
    ''' reports anything but success.
    ''' </summary>
    Public Function ModificaAllVenInCodaRicezione(ByVal ChiaveAll As Integer, ByVal ChiaveDDT As Integer, ByVal Etichette As Boolean, ByVal ChiaveFattura As Integer, ByVal MailDDT As Integer, ByVal MailFAT As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaAllVenInCodaRicezione(DBData, DBDataTran, ChiaveAll, ChiaveDDT, Etichette, ChiaveFattura, MailDDT, MailFAT) Then Throw New Exception("er_ModificaAllVenInCodaRicezione_" & ChiaveAll)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every stage column at once, so callers must pass the current values of the stages
    ''' they do not mean to change; for example, marking labels done needs the existing ChiaveDDT
    ''' and ChiaveFattura, or those columns return to whatever value is passed.
    ''' </summary>
    Public Function ModificaAllVenInCodaRicezione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer, ByVal ChiaveDDT As Integer, ByVal Etichette As Boolean, ByVal ChiaveFattura As Integer, ByVal MailDDT As Integer, ByVal MailFAT As Integer) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE ws_allven_ric_queue SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            SQLString &= " CHIAVEDDT = " & ChiaveDDT & ","
            ' Etichette is stored as an integer flag through Utility.Convert_BooleanToInt,
            ' matching the ETICHETTE = 0 test in the list query.
            SQLString &= " ETICHETTE = " & Utility.Convert_BooleanToInt(Etichette) & ","
            SQLString &= " CHIAVEFATTURA = " & ChiaveFattura & ","
            SQLString &= " MAILDDT = " & MailDDT & ","
            SQLString &= " MAILFAT = " & MailFAT
            SQLString &= " WHERE CHIAVE = " & ChiaveAll
            Dim DBRS As New OdbcCommand(SQLString, DBData, DBDataTran)
            ' Only two ? markers exist here, so only the first two parameters are bound, again by
            ' position.
            DBRS.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBRS.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            ' Exactly one row must change: an unknown CHIAVE (0 rows) or duplicated CHIAVE (2 or
            ' more rows) both count as failure and make the wrapper roll back.
            If DBRS.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAllVenInCoda_" & ChiaveAll)
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Allestimenti Vendita Coda Listini"
    ''' <summary>
    ''' Maps the current row to an AllVenInCodaListe; DATAINS and DATAELAB are read as integers,
    ''' matching the yyyyMMdd number written at insert and the 0 stored until processing.
    ''' </summary>
    Private Function RiempiStrutturaAllVenInCodaListe(ByVal RigheDati As IEnumerator) As AllVenInCodaListe
        Try
            Return New AllVenInCodaListe With {
                .ChiaveAll = CInt(RigheDati.Current("CHIAVE")),
                .NumInvii = CInt(RigheDati.Current("NUMINVII")),
                .DataIns = CInt(RigheDati.Current("DATAINS")),
                .DataElab = CInt(RigheDati.Current("DATAELAB")),
                .Elaborato = CBool(RigheDati.Current("ELABORATO"))
            }
        Catch pE As Exception
            ' A conversion failure on any column returns Nothing for this row instead of stopping
            ' the whole read.
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that opens its own connection and returns the unprocessed entries, or Nothing on any
    ''' failure.
    ''' </summary>
    Public Function RecuperaListaAllVenInCodaListeNonInviati() As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Liste As Hashtable = RecuperaListaAllVenInCodaListeNonInviati(DBData)
            If Liste Is Nothing Then Throw New Exception("er_RecuperaListaAllVenInCodaListeNonInviati")

            DBData.Close()

            Return Liste
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaAllVenInCodaListeNonInviati(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Return RecuperaListaAllVenInCodaListeNonInviati(DBData, Nothing)
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaAllVenInCodaListeNonInviati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable
        Try
            ' Only rows with ELABORATO = 0 are read, and there is no ORDER BY, since the result
            ' goes into a Hashtable, which keeps no order.
            Dim SQLString As String = "SELECT * FROM dt_allven_prel_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND ELABORATO = 0"

            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)

            Dim LCons As New Hashtable
            While Righe.MoveNext
                ' Rows are keyed by their CHIAVE value; a second row with the same CHIAVE makes
                ' Hashtable.Add throw, so the whole method returns Nothing. A row that fails to
                ' map is stored with a Nothing value.
                LCons.Add(Righe.Current("CHIAVE"), RiempiStrutturaAllVenInCodaListe(Righe))
            End While

            Return LCons
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one entry in its own transaction, committing only on success.
    ''' </summary>
    Public Function InserisciAllVenInCodaListe(ByVal ChiaveAll As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not InserisciAllVenInCodaListe(DBData, DBDataTran, ChiaveAll) Then Throw New Exception("er_InserisciAllVenInCodaListe_" & ChiaveAll)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function InserisciAllVenInCodaListe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer) As Boolean
        Try
            Dim SQLString As String
            SQLString = "INSERT INTO dt_allven_prel_queue(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMINVII,DATAINS,DATAELAB,ELABORATO) VALUES"
            ' NUMINVII, DATAELAB and ELABORATO start at zero, and DATAINS is today's date as an
            ' eight-digit number built as year*10000 + month*100 + day, which CInt reads back in
            ' RiempiStrutturaAllVenInCodaListe.
            SQLString &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', " & ChiaveAll & ", 0, " & DateTime.Today.ToString("yyyyMMdd") & ", 0, 0);"

            Dim DBRS As New OdbcCommand(SQLString, DBData, DBDataTran)
            DBRS.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBRS.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            DBRS.Parameters.AddWithValue("DITTA", "" & Login.Azienda)
            ' Zero affected rows is treated as failure so the calling wrapper rolls back.
            If DBRS.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciAllVenInCodaListe_" & ChiaveAll)

            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper running the update in a transaction; DataElaborazione is expected as the same
    ''' integer date form that DATAINS uses.
    ''' </summary>
    Public Function ModificaAllVenInCodaListe(ByVal ChiaveAll As Integer, ByVal NumInvii As Integer, ByVal DataElaborazione As Integer, ByVal Elaborato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaAllVenInCodaListe(DBData, DBDataTran, ChiaveAll, NumInvii, DataElaborazione, Elaborato) Then Throw New Exception("er_ModificaAllVenInCodaListe_" & ChiaveAll)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sets the send count, processing date and processed flag together; once Elaborato is True the
    ''' row no longer appears in RecuperaListaAllVenInCodaListeNonInviati.
    ''' </summary>
    Public Function ModificaAllVenInCodaListe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer, ByVal NumInvii As Integer, ByVal DataElaborazione As Integer, ByVal Elaborato As Boolean) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE dt_allven_prel_queue SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            SQLString &= " NUMINVII = " & NumInvii & ","
            SQLString &= " DATAELAB = " & DataElaborazione & ","
            SQLString &= " ELABORATO = " & Utility.Convert_BooleanToInt(Elaborato)
            SQLString &= " WHERE CHIAVE = " & ChiaveAll
            Dim DBRS As New OdbcCommand(SQLString, DBData, DBDataTran)
            DBRS.Parameters.AddWithValue("PWUTENTE", "" & Login.Utente)
            DBRS.Parameters.AddWithValue("PWPROGRAMMA", "" & Login.ApplicazioneDelTab)
            ' As with the received-queue update, exactly one row must match CHIAVE or the change
            ' is reported as failed.
            If DBRS.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaAllVenInCoda_" & ChiaveAll)
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes an entry in its own transaction, rolling back if the inner delete does not report
    ''' exactly one row.
    ''' </summary>
    Public Function EliminaAllVenInCodaListe(ByVal ChiaveAll As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaAllVenInCodaListe(DBData, DBDataTran, ChiaveAll) Then Throw New Exception("er_EliminaAllVenInCodaListe_" & ChiaveAll)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaAllVenInCodaListe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAll As Integer) As Boolean
        Try
            Dim strWHERE As New StringCollection
            ' The condition is built from the integer key alone, with no DITTA filter, so the
            ' delete matches on CHIAVE regardless of company.
            strWHERE.Add("CHIAVE=" & ChiaveAll)
            ' Any result other than 1 from Utility.DeleteRecord is treated as failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_allven_prel_queue", strWHERE) <> 1 Then Throw New Exception("er_EliminaAllVenInCodaListe_" & ChiaveAll)
            Return True
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw row count for KAll, or -1 on error; the wrapper passes -1 from the inner
    ''' call through without rethrowing it.
    ''' </summary>
    Public Function ControllaPresenzaAllVenInCodaListe(ByVal KAll As Integer) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Result As Integer = ControllaPresenzaAllVenInCodaListe(DBData, Nothing, KAll)
            DBData.Close()

            Return Result
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaPresenzaAllVenInCodaListe(ByRef DBData As OdbcConnection, ByVal KAll As Integer) As Integer
        Try
            Return ControllaPresenzaAllVenInCodaListe(DBData, Nothing, KAll)
        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            Return -1
        End Try
    End Function
    Public Function ControllaPresenzaAllVenInCodaListe(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KAll As Integer) As Integer
        Try
            ' DITTA is bound through the single ? marker, so the count includes shared rows with
            ' blank DITTA and rows of the current company only.
            Dim SQLString As String = "SELECT COUNT(*) FROM dt_allven_prel_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE = " & KAll
            Dim DBRS As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then DBRS = New OdbcCommand(SQLString, DBData) Else DBRS = New OdbcCommand(SQLString, DBData, DBDataTran)
            DBRS.Parameters.AddWithValue("DITTA", "" & Login.Azienda)

            ' The scalar COUNT result is returned as the Integer count; 0 means absent, 1 or more
            ' means present.
            Return DBRS.ExecuteScalar

        Catch pE As Exception
            Utility.LogRecord(pE, Login.Utente)
            ' On error this overload returns -1, like the other overloads, so it is not mistaken
            ' for "not found".
            Return -1
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Opens a connection and transaction, passes an empty string as the fourth argument of the
    ''' four-parameter UnisciRotte overload, and commits only if that call returns True.
    ''' </summary>
    Public Function UnisciRotte(ByVal ListaChiaviAllestimenti As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not UnisciRotte(DBData, DBDataTran, ListaChiaviAllestimenti, "") Then Throw New Exception("er_UnisciRotte")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch pE As Exception
            ' The rollback runs before logging here, but the outcome is the same as in the other
            ' wrappers: nothing from the failed call is kept.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(pE, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
End Class
