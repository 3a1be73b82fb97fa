' Reads, inserts, updates and deletes course notice rows in dt_hr_corsi_avv, and reads employee
' course notice rows in dt_hr_dip_corsi_avv. Each row becomes an AvvisoAnagraficaCorso or
' AvvisoCorsoDipendente object. Most operations come as layered overloads. The outer one opens its
' own connection from Login.DBAziendaString, and for insert and delete also a transaction. The
' middle one passes Nothing as the transaction, and the inner one builds the SQL and runs it on
' the caller's connection through Utility helpers. Failures are logged with Utility.LogRecord and
' returned as Nothing, False or 0 instead of being rethrown, so callers must check the return
' values.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "GESTIONE AVVISO ANAGRAFICA CORSO"

    ''' <summary>
    ''' Reads Current, so the enumerator must already sit on a row after a successful MoveNext. If a
    ''' column is absent or a value cannot be converted to its property's type, the error is logged
    ''' and Nothing is returned instead of a half-filled object.
    ''' </summary>
    Private Function RiempiStrutturaAvvisoAnagraficaCorso(ByVal RigheDati As System.Collections.IEnumerator) As AvvisoAnagraficaCorso
        Try
            RiempiStrutturaAvvisoAnagraficaCorso = New AvvisoAnagraficaCorso
            ' CBool turns a numeric flag into a Boolean, so 0 gives False and any non-zero value
            ' gives True. The other columns are assigned through late-bound conversion to the
            ' property types.
            RiempiStrutturaAvvisoAnagraficaCorso.Inuse = CBool(RigheDati.Current("INUSE"))
            RiempiStrutturaAvvisoAnagraficaCorso.UserInuse = RigheDati.Current("USERINUSE")
            RiempiStrutturaAvvisoAnagraficaCorso.PrgInuse = RigheDati.Current("PRGINUSE")
            RiempiStrutturaAvvisoAnagraficaCorso.PWData = RigheDati.Current("PWDATA")
            RiempiStrutturaAvvisoAnagraficaCorso.PWUtente = RigheDati.Current("PWUTENTE")
            RiempiStrutturaAvvisoAnagraficaCorso.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            RiempiStrutturaAvvisoAnagraficaCorso.Stato = RigheDati.Current("STATO")
            RiempiStrutturaAvvisoAnagraficaCorso.Ditta = RigheDati.Current("DITTA")
            'Chiavi
            RiempiStrutturaAvvisoAnagraficaCorso.Chiave = RigheDati.Current("CHIAVE")
            RiempiStrutturaAvvisoAnagraficaCorso.ChiaveAnagrafica = RigheDati.Current("CHIAVEANAGRAFICA")
            'Avviso
            RiempiStrutturaAvvisoAnagraficaCorso.TipoAvviso = RigheDati.Current("TIPOAVVISO")
            RiempiStrutturaAvvisoAnagraficaCorso.AvvisoDecorrenza = RigheDati.Current("AVVISODECORRENZA")
            RiempiStrutturaAvvisoAnagraficaCorso.Periodo = RigheDati.Current("PERIODO")
            RiempiStrutturaAvvisoAnagraficaCorso.TipoPeriodo = RigheDati.Current("TIPOPERIODO")
            RiempiStrutturaAvvisoAnagraficaCorso.Messaggio = RigheDati.Current("MESSAGGIO")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates to the three-argument overload with no transaction.
    ''' A connection failure and a key with no row both give Nothing.
    ''' </summary>
    Function RecuperaAvvisoAnagraficaCorso(ByVal Chiave As Integer) As AvvisoAnagraficaCorso
        RecuperaAvvisoAnagraficaCorso = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAvvisoAnagraficaCorso = RecuperaAvvisoAnagraficaCorso(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' CBool(State) is False only for ConnectionState.Closed, which is 0. The connection is
            ' therefore closed again whenever an exception left it open or in another non-closed
            ' state.
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but have no transaction.
    ''' </summary>
    Function RecuperaAvvisoAnagraficaCorso(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AvvisoAnagraficaCorso
        Try
            Return RecuperaAvvisoAnagraficaCorso(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaAvvisoAnagraficaCorso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AvvisoAnagraficaCorso
        Try
            ' Accepts rows for the current company (Login.Azienda) and also shared rows whose
            ' DITTA is empty or null.
            Dim Sql As String = "SELECT * FROM dt_hr_corsi_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE='" & Chiave & "'"

            Dim RecordSet As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            ' A Nothing enumerator is treated as a query failure. The SQL text goes into the
            ' logged message, and the caller receives Nothing, just as when no row matches.
            If RecordSet Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            RecuperaAvvisoAnagraficaCorso = Nothing
            ' When several rows match, each one overwrites the previous result, so the last row
            ' read is returned. When no row matches, the result stays Nothing.
            While RecordSet.MoveNext
                RecuperaAvvisoAnagraficaCorso = RiempiStrutturaAvvisoAnagraficaCorso(RecordSet)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and returns the notices for one ChiaveAnagrafica, filtered by the
    ''' decorrenza flag. The result is Nothing if anything fails.
    ''' </summary>
    Function RecuperaListaAvvisiAnagraficaCorso(ByVal ChiaveAnagrafica As Integer, ByVal Decorrenza As Boolean) As List(Of AvvisoAnagraficaCorso)
        RecuperaListaAvvisiAnagraficaCorso = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaAvvisiAnagraficaCorso = RecuperaListaAvvisiAnagraficaCorso(DBData, Nothing, ChiaveAnagrafica, Decorrenza)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same list lookup on a caller-owned connection, run without a transaction.
    ''' </summary>
    Function RecuperaListaAvvisiAnagraficaCorso(ByRef DBdata As OdbcConnection, ByVal ChiaveAnagrafica As Integer, ByVal Decorrenza As Boolean) As List(Of AvvisoAnagraficaCorso)
        Try
            Return RecuperaListaAvvisiAnagraficaCorso(DBdata, Nothing, ChiaveAnagrafica, Decorrenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaListaAvvisiAnagraficaCorso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAnagrafica As Integer, ByVal Decorrenza As Boolean) As List(Of AvvisoAnagraficaCorso)
        Try
            ' The Boolean is stored as an integer column, so Convert_BooleanToInt turns Decorrenza
            ' into the value compared with AVVISODECORRENZA.
            Dim Sql As String = "SELECT * FROM dt_hr_corsi_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVEANAGRAFICA = " & ChiaveAnagrafica & " AND AVVISODECORRENZA = " & Utility.Convert_BooleanToInt(Decorrenza)

            Dim RecordSet As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If RecordSet Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            ' The list is created before the loop, so no matching rows gives an empty list while a
            ' failure gives Nothing. A row that fails mapping is still added, as a Nothing
            ' element.
            RecuperaListaAvvisiAnagraficaCorso = New List(Of AvvisoAnagraficaCorso)
            While RecordSet.MoveNext
                RecuperaListaAvvisiAnagraficaCorso.Add(RiempiStrutturaAvvisoAnagraficaCorso(RecordSet))
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts inside its own transaction and reports only success. The new key returned by the
    ''' inner overload is used only to detect failure (0), which triggers the rollback.
    ''' </summary>
    Public Function InserisciAvvisoAnagraficaCorso(ByVal ChiaveAnagrafica As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal AvvisoDecorrenza As Boolean, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If InserisciAvvisoAnagraficaCorso(DBData, DBDataTran, ChiaveAnagrafica, TipoAvviso, AvvisoDecorrenza, Periodo, TipoPeriodo, Messaggio) = 0 Then Throw New Exception("er_InserisciAvvisoAnagraficaCorso_" & ChiaveAnagrafica)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one notice and returns its new CHIAVE, or 0 on any error. Audit columns are filled
    ''' from Login: INUSE 0, the session ID in USERINUSE, the user, the application, the company and
    ''' the current timestamp. PRGINUSE and STATO are left empty.
    ''' </summary>
    Public Function InserisciAvvisoAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveAnagrafica As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal AvvisoDecorrenza As Boolean, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Integer
        Try

            Dim Sql As String
            'INSERISCE IN NUOVO CORSO AVVISO ALL'INTERNO DELLA TABELLA dt_hr_corsi_avv
            Sql = "INSERT INTO dt_hr_corsi_avv (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEANAGRAFICA, TIPOAVVISO, AVVISODECORRENZA, PERIODO, TIPOPERIODO, MESSAGGIO) VALUES "
            Sql += " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the INSERT as the table-wide maximum plus one. For
            ' example, existing keys 1, 4 and 7 give 8. On an empty table MAX is null, so COALESCE
            ' yields 1.
            Sql += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_corsi_avv AS NEWK),"
            Sql += " " & ChiaveAnagrafica & ","
            ' The TipoAvvisoCorso and TipoPeriodo enums are concatenated as their underlying
            ' numeric values.
            Sql += " " & TipoAvviso & ","
            Sql += " " & Utility.Convert_BooleanToInt(AvvisoDecorrenza) & ","
            Sql += " " & Periodo & ","
            Sql += " " & TipoPeriodo & ","
            ' A null Messaggio becomes an empty string. It is then trimmed and passed through
            ' Utility.ValidateString before it is quoted.
            Sql += " '" & Utility.ValidateString(If(Messaggio, "").Trim) & "'"
            Sql += ");"

            Dim DbComand As New OdbcCommand(Sql, DBData, DBDataTran)

            ' Anything other than exactly one inserted row is raised as an error, so the caller
            ' gets 0.
            If Not DbComand.ExecuteNonQuery() = 1 Then Throw New Exception("er_InserisciAvvisoAnagraficaCorso_" & ChiaveAnagrafica)

            Dim MaxChiave As Integer = 0
            ' Runs on the same connection and transaction, so it sees the uncommitted row just
            ' inserted. Because new keys are always MAX+1, this session's highest key is the row
            ' just added.
            Sql = "SELECT MAX(CHIAVE) FROM dt_hr_corsi_avv WHERE USERINUSE = '" & Login.SessionID & "'"
            DbComand = New OdbcCommand(Sql, DBData, DBDataTran)
            MaxChiave = DbComand.ExecuteScalar
            Return MaxChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Changes only type, period, period type and message. ChiaveAnagrafica, AvvisoDecorrenza,
    ''' DITTA and the audit columns keep their stored values. The caller supplies the connection and
    ''' the transaction.
    ''' </summary>
    Public Function ModificaAvvisoAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer, ByVal TipoAvviso As TipoAvvisoCorso, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal Messaggio As String) As Boolean
        Try

            Dim Sql As String
            Sql = "UPDATE dt_hr_corsi_avv SET "
            Sql += " TIPOAVVISO = " & TipoAvviso & ","
            Sql += " PERIODO = " & Periodo & ","
            Sql += " TIPOPERIODO =" & TipoPeriodo & ","
            Sql += " MESSAGGIO = '" & Utility.ValidateString(If(Messaggio, "").Trim) & "'"
            ' The row is selected by CHIAVE alone, with no DITTA condition. Zero affected rows (an
            ' unknown key) makes the method return False.
            Sql += " WHERE CHIAVE = " & ChiaveAvviso

            Dim CommandUpdate As New OdbcCommand(Sql, DBData, DBDataTran)
            If Not CommandUpdate.ExecuteNonQuery() = 1 Then Throw New Exception("er_ModificaAvvisoCorsoDipendente_" & ChiaveAvviso)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes inside its own transaction and commits only when the inner overload reports success.
    ''' Otherwise it logs, rolls back and returns False.
    ''' </summary>
    Public Function EliminaAvvisoAnagraficaCorso(ByVal ChiaveAvviso As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If EliminaAvvisoAnagraficaCorso(DBData, DBDataTran, ChiaveAvviso) Then
                DBDataTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_EliminaAvvisoCorsoDipendente_" & ChiaveAvviso)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions as a StringCollection of expressions for Utility.DeleteRecord
    ''' and interprets the row count it returns.
    ''' </summary>
    Public Function EliminaAvvisoAnagraficaCorso(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveAvviso As Integer) As Boolean
        Try
            Dim Query As New System.Collections.Specialized.StringCollection
            Query.Add("CHIAVE = " & ChiaveAvviso)
            ' A count above 1, or the error value -1, is treated as an error. Deleting zero or one
            ' row returns True, so a key that is already gone still counts as success.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_corsi_avv", Query, True)
            If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_EliminaAvvisoCorsoDipendente_" & ChiaveAvviso)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "GESTIONE CORSO AVVISO DIPENDENTE"

    ''' <summary>
    ''' Same mapping pattern for employee course notices. This row carries CHIAVECORSO and
    ''' CHIAVEAVVISODEF, which fills ChiaveAvvisoDefault, instead of an anagrafica key and a
    ''' decorrenza flag.
    ''' </summary>
    Private Function RiempiStrutturaAvvisoCorsoDipendente(ByVal RigheDati As System.Collections.IEnumerator) As AvvisoCorsoDipendente
        Try
            RiempiStrutturaAvvisoCorsoDipendente = New AvvisoCorsoDipendente
            RiempiStrutturaAvvisoCorsoDipendente.Inuse = CBool(RigheDati.Current("INUSE"))
            RiempiStrutturaAvvisoCorsoDipendente.UserInuse = RigheDati.Current("USERINUSE")
            RiempiStrutturaAvvisoCorsoDipendente.PrgInuse = RigheDati.Current("PRGINUSE")
            RiempiStrutturaAvvisoCorsoDipendente.PWData = RigheDati.Current("PWDATA")
            RiempiStrutturaAvvisoCorsoDipendente.PWUtente = RigheDati.Current("PWUTENTE")
            RiempiStrutturaAvvisoCorsoDipendente.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            RiempiStrutturaAvvisoCorsoDipendente.Stato = RigheDati.Current("STATO")
            RiempiStrutturaAvvisoCorsoDipendente.Ditta = RigheDati.Current("DITTA")
            'CHIAVI
            RiempiStrutturaAvvisoCorsoDipendente.Chiave = RigheDati.Current("CHIAVE")
            RiempiStrutturaAvvisoCorsoDipendente.ChiaveCorso = RigheDati.Current("CHIAVECORSO")
            RiempiStrutturaAvvisoCorsoDipendente.TipoAvviso = RigheDati.Current("TIPOAVVISO")
            RiempiStrutturaAvvisoCorsoDipendente.Periodo = RigheDati.Current("PERIODO")
            RiempiStrutturaAvvisoCorsoDipendente.TipoPeriodo = RigheDati.Current("TIPOPERIODO")
            RiempiStrutturaAvvisoCorsoDipendente.Messaggio = RigheDati.Current("MESSAGGIO")
            RiempiStrutturaAvvisoCorsoDipendente.ChiaveAvvisoDefault = RigheDati.Current("CHIAVEAVVISODEF")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates to the three-argument overload with no transaction,
    ''' closing the connection in Finally whatever the outcome.
    ''' </summary>
    Function RecuperaAvvisoCorsoDipendente(ByVal Chiave As Integer) As AvvisoCorsoDipendente
        RecuperaAvvisoCorsoDipendente = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAvvisoCorsoDipendente = RecuperaAvvisoCorsoDipendente(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers holding an open connection without a transaction.
    ''' </summary>
    Function RecuperaAvvisoCorsoDipendente(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AvvisoCorsoDipendente
        Try
            Return RecuperaAvvisoCorsoDipendente(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Function RecuperaAvvisoCorsoDipendente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AvvisoCorsoDipendente
        Try
            Dim Sql As String

            ' Same company filter as the course notices, applied to dt_hr_dip_corsi_avv. Here
            ' CHIAVE is compared as a number.
            Sql = "SELECT * FROM dt_hr_dip_corsi_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            Dim RecordSet As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If RecordSet Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            RecuperaAvvisoCorsoDipendente = Nothing
            ' When several rows match, the last one read is returned. When none match, the result
            ' is Nothing.
            While RecordSet.MoveNext
                RecuperaAvvisoCorsoDipendente = RiempiStrutturaAvvisoCorsoDipendente(RecordSet)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and passes Corso and Personalizzati unchanged to the overload
    ''' that takes a transaction, with Nothing as the transaction. The result is Nothing on any
    ''' failure.
    ''' </summary>
    Function RecuperaListaAvvisiCorsoDipendente(ByVal Corso As Integer, ByVal Personalizzati As Boolean) As List(Of AvvisoCorsoDipendente)
        RecuperaListaAvvisiCorsoDipendente = Nothing
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaAvvisiCorsoDipendente = RecuperaListaAvvisiCorsoDipendente(DBData, Nothing, Corso, Personalizzati)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CBool(DBData.State) Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same list lookup on a caller-owned connection, with Nothing as the transaction.
    ''' </summary>
    Function RecuperaListaAvvisiCorsoDipendente(ByRef DBdata As OdbcConnection, ByVal Corso As Integer, ByVal Personalizzati As Boolean) As List(Of AvvisoCorsoDipendente)
        Try
            Return RecuperaListaAvvisiCorsoDipendente(DBdata, Nothing, Corso, Personalizzati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
