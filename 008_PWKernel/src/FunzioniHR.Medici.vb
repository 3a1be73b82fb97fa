' Reads, locks, inserts, edits, cancels, restores and deletes doctor rows in an_hr_medici, checks
' whether a doctor is still referenced before deletion, and reads the warning rows of
' dt_hr_vismed_avv. Most operations come in pairs: a public wrapper opens a connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes a connection and
' transaction, and then commits or rolls back. The inner overloads work inside the caller's
' transaction, so a caller can combine several of them in one atomic unit. Errors are logged with
' Login.Utente and returned as False, Nothing or stResult.ERRORE rather than thrown.
' Company-scoped queries match rows whose DITTA is blank, null or equal to Login.Azienda.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Builds a Medico from the rows returned for Chiave. If no row matches, the result is a
    ''' default new Medico, not Nothing; Nothing only signals an error. If several rows came back,
    ''' the last one read would win, because each loop pass overwrites MyRecord.
    ''' </summary>
    Public Function RecuperaMedico(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Medico
        Try
            Dim SQL As String

            SQL = "SELECT * FROM an_hr_medici WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            Dim DatiLocali As IEnumerator(Of DataRow)
            DatiLocali = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            ' A null enumerator is treated as a query failure, and the SQL text goes into the
            ' exception message so the log shows the statement that failed.
            If DatiLocali Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim MyRecord As New Medico()
            While DatiLocali.MoveNext
                MyRecord = RiempiStrutturaMedico(DatiLocali)
            End While
            Return MyRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#Region "Blocco / Sblocco Record"
    ''' <summary>
    ''' Takes the lock in its own transaction and commits only when the inner overload returned
    ''' True, so the lock written by Utility.DBRecordLock is either kept or rolled back as a whole.
    ''' True means the current session holds the lock.
    ''' </summary>
    Public Function BloccaRecordMedico(ChiaveMedico As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not BloccaRecordMedico(DBData, DBTrans, ChiaveMedico) Then Throw New Exception("er_BloccaRecordEnteFormazione_" & ChiaveMedico)

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTrans is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction exists.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            ' On the success path the connection was already closed above, so the State check
            ' makes this close act only on the error paths.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction. The lock is identified by the table name an_hr_medici
    ''' together with the key conditions in MyKey.
    ''' </summary>
    Public Function BloccaRecordMedico(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveMedico As Integer) As Boolean
        Try
            Dim MyKey As New StringCollection()


            ' The key is passed to the lock helpers as a condition fragment, for example
            ' ChiaveMedico 42 gives "CHIAVE=42".
            MyKey.Add("CHIAVE=" & ChiaveMedico)
            ' A new lock is taken only when the record is not already reported as locked. When this
            ' session already holds it, the method still returns True without taking a new one; a
            ' lock of another session is a failure.
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, MyKey, "an_hr_medici", True)
            If Not RecordLock.isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_hr_medici", MyKey, True, "SessionID", "GestioneMedico", True) Then Throw New Exception("er_BloccaRecord")
            ElseIf RecordLock.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases locks on an_hr_medici in its own transaction. SbloccaInteroLogin and SessionID are
    ''' passed unchanged to the inner overload and then to Utility.UnLockDBRecord, which decides
    ''' what they select.
    ''' </summary>
    Public Function SbloccaRecordMedico(ByVal SbloccaInteroLogin As Boolean, Optional SessionID As String = Nothing) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not SbloccaRecordMedico(DBData, DBTrans, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordMedico")

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function SbloccaRecordMedico(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional SessionID As String = Nothing) As Boolean
        Try
            ' The session id is appended to the error text so the log shows which release failed;
            ' with the default Nothing, the suffix is empty.
            If Not Utility.UnLockDBRecord(DBdata, DBdataTran, "an_hr_medici", SbloccaInteroLogin, SessionID, True) Then Throw New Exception("er_Unlock_an_hr_medici_" & SessionID)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Inserimento"
    ''' <summary>
    ''' Inserts a doctor in its own transaction. A False from the inner overload becomes an
    ''' exception here, so nothing is committed.
    ''' </summary>
    Public Function InserisciMedico(Nome As String, Cognome As String, Telefono As String, Mail As String, Note As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not InserisciMedico(DBData, DBTrans, Nome, Cognome, Telefono, Mail, Note) Then Throw New Exception("er_InserisciMedico")

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT that fills the bookkeeping columns from Login: INUSE 0, USERINUSE the
    ''' session id, PWDATA the server's CURRENT_TIMESTAMP, PWUTENTE the user, PWPROGRAMMA the
    ''' application tab, and DITTA the company. STATO starts empty, the same value that
    ''' RipristinaMedico writes back.
    ''' </summary>
    Public Function InserisciMedico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Nome As String, Cognome As String, Telefono As String, Mail As String, Note As String) As Boolean
        Dim Stringa As String

        Try
            Stringa = "INSERT INTO an_hr_medici (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, NOME, COGNOME, TELEFONO, MAIL, NOTE) VALUES "
            Stringa &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The new key is computed inside the statement as the highest CHIAVE plus one, or 1 on
            ' an empty table. For example, existing keys 3 and 7 give 8. The subquery has no DITTA
            ' filter, so keys are numbered across the whole table, not per company.
            Stringa &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_medici AS NEWK),"

            ' A null argument becomes an empty string before trimming, so a missing value is
            ' stored as '' instead of failing. Each value passes through Utility.ValidateString
            ' before it is wrapped in quotes.
            Stringa &= " '" & Utility.ValidateString(If(Nome, "").Trim) & "',"
            Stringa &= " '" & Utility.ValidateString(If(Cognome, "").Trim) & "',"
            Stringa &= " '" & Utility.ValidateString(If(Telefono, "").Trim) & "',"
            Stringa &= " '" & Utility.ValidateString(If(Mail, "").Trim) & "',"
            Stringa &= " '" & Utility.ValidateString(If(Note, "").Trim) & "'"

            Stringa &= ");"

            Dim MyCommand As New OdbcCommand(Stringa, DBData, DBDataTran)
            ' Only exactly one inserted row counts as success. Any other count raises an error, so
            ' the wrapper rolls back.
            If MyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMedico")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Modifica"
    ''' <summary>
    ''' Has no wrapper of its own, so the caller must supply the connection and transaction. It
    ''' overwrites all five text fields, storing nulls as empty strings, and leaves the bookkeeping
    ''' and STATO columns unchanged. The WHERE clause uses only CHIAVE, and success needs exactly
    ''' one updated row, so an unknown key (0 rows) returns False.
    ''' </summary>
    Public Function ModificaMedico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, Nome As String, Cognome As String, Telefono As String, Mail As String, Note As String) As Boolean
        Dim Stringa As String

        Try
            Stringa = "UPDATE an_hr_medici SET "
            Stringa &= " NOME = '" & Utility.ValidateString(If(Nome, "").Trim) & "',"
            Stringa &= " COGNOME = '" & Utility.ValidateString(If(Cognome, "").Trim) & "',"
            Stringa &= " TELEFONO = '" & Utility.ValidateString(If(Telefono, "").Trim) & "',"
            Stringa &= " MAIL = '" & Utility.ValidateString(If(Mail, "").Trim) & "',"
            Stringa &= " NOTE = '" & Utility.ValidateString(If(Note, "").Trim) & "'"

            Stringa &= " WHERE CHIAVE = " & Chiave

            Dim MyCommand As New OdbcCommand(Stringa, DBData, DBDataTran)
            If MyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaMedico_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Annullamento"
    ''' <summary>
    ''' Cancels a doctor in its own transaction. The row is only marked, not removed; see the inner
    ''' overload.
    ''' </summary>
    Public Function AnnullaMedico(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not AnnullaMedico(DBData, DBTrans, Chiave) Then Throw New Exception("er_AnnullaMedico_" & Chiave)

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Marks the row as cancelled by writing "A" into STATO through Utility.SetFlag for the
    ''' condition CHIAVE=n. The row stays in the table. The result of SetFlag must be 1, so an
    ''' unknown key gives False.
    ''' </summary>
    Public Function AnnullaMedico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Dim MySelKey As StringCollection

        Try
            MySelKey = New StringCollection
            MySelKey.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_medici", "A", "STATO", MySelKey) <> 1 Then Throw New Exception("er_AnnullaMedico_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Ripristino"
    ''' <summary>
    ''' Restores a cancelled doctor in its own transaction, mirroring AnnullaMedico.
    ''' </summary>
    Public Function RipristinaMedico(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not RipristinaMedico(DBData, DBTrans, Chiave) Then Throw New Exception("er_RipristinaMedico_" & Chiave)

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes an empty string back into STATO, the same value a new row gets in InserisciMedico,
    ''' which undoes the "A" set by AnnullaMedico. The same one-row rule applies.
    ''' </summary>
    Public Function RipristinaMedico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Dim MySelKey As StringCollection

        Try
            MySelKey = New StringCollection
            MySelKey.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_medici", "", "STATO", MySelKey) <> 1 Then Throw New Exception("er_RipristinaMedico_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Eliminazione"
    ''' <summary>
    ''' Physically removes the doctor row in its own transaction. The delete does not itself call
    ''' MedicoEliminabile, so callers that need the reference check must run it first.
    ''' </summary>
    Public Function EliminaMedico(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            If Not EliminaMedico(DBData, DBTrans, Chiave) Then Throw New Exception("er_EliminaMedico_" & Chiave)

            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function EliminaMedico(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Dim MyKey As StringCollection

        Try
            MyKey = New StringCollection
            ' For example, Chiave 5 gives the condition "CHIAVE = 5", which Utility.DeleteRecord
            ' applies to an_hr_medici.
            MyKey.Add("CHIAVE = " & Chiave)

            ' A delete count above one, or the error value -1, counts as a failure. A key that
            ' matches no row still returns True.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_hr_medici", MyKey, True)
            If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_EliminaMedico_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Eliminabilità"
    ''' <summary>
    ''' Runs the check in its own transaction. ERRORE is turned into an exception so the transaction
    ''' rolls back and ERRORE is returned. OK and KO are committed and passed through unchanged.
    ''' </summary>
    Public Function MedicoEliminabile(Chiave As Integer) As stResult
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction

            Dim RiprEliminabile As stResult = MedicoEliminabile(DBData, DBTrans, Chiave)
            If RiprEliminabile = stResult.ERRORE Then Throw New Exception("er_MedicoEliminabile_" & Chiave)

            DBTrans.Commit()
            DBData.Close()
            Return RiprEliminabile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return stResult.ERRORE
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a doctor can be deleted. It returns OK when neither dt_hr_dip_vismed nor
    ''' an_hr_vismed, within the company scope, has a row whose MEDICO equals Chiave. It returns KO
    ''' when either table has such a row, and ERRORE for a key of zero or below or for any failure.
    ''' For example, 0 rows in the first table and 2 in the second give KO.
    ''' </summary>
    Public Function MedicoEliminabile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As stResult
        Dim SQL As String
        Dim cmd As OdbcCommand
        Dim Elementi As Integer

        Try
            ' Keys of zero or below are rejected before any query runs, so the result is ERRORE,
            ' not OK.
            If Chiave <= 0 Then Throw New Exception("er_ChiaveInput")

            Dim ChiaviCorsi As New List(Of Integer)
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBData, DBDataTran, ChiaviCorsi, Chiave)

            'controllo se presente in dt_hr_dip_vismed
            SQL = "SELECT COUNT(*) FROM dt_hr_dip_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            SQL &= " AND MEDICO = " & Chiave
            cmd = New OdbcCommand(SQL, DBData, DBDataTran)
            ' COUNT(*) always returns exactly one row, so ExecuteScalar yields a number that CInt
            ' can convert.
            Elementi = CInt(cmd.ExecuteScalar)
            ' The second table is queried only when the first has no reference. One reference in
            ' dt_hr_dip_vismed is already enough for KO.
            If Elementi = 0 Then
                'controllo se presente in an_hr_vismed
                SQL = "SELECT COUNT(*) FROM an_hr_vismed WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
                SQL &= " AND MEDICO = " & Chiave
                cmd = New OdbcCommand(SQL, DBData, DBDataTran)
                Elementi = CInt(cmd.ExecuteScalar)

                Return If(Elementi = 0, stResult.OK, stResult.KO)
            Else
                Return stResult.KO
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERRORE
        End Try
    End Function

#End Region

#Region "ANAGRAFICA_AVVISI SCADENZA_VISITA"
    ''' <summary>
    ''' Maps the current row to an AvvisoAnagraficaVisita. Every column goes through CBool, CStr,
    ''' CDate, CInt or CType, so a DBNull in any column raises a cast error; it is logged and the
    ''' function returns Nothing. TIPOAVVISO and TIPOPERIODO are converted to their enum types
    ''' without a range check, so a stored number outside the enum's members is kept as it is.
    ''' </summary>
    Private Function RiempiStrutturaAvvisoAnagraficaVisita(ByVal RigheDati As IEnumerator) As AvvisoAnagraficaVisita
        Dim Avviso As AvvisoAnagraficaVisita

        Try
            Avviso = New AvvisoAnagraficaVisita With {
                .Inuse = CBool(RigheDati.Current("INUSE")),
                .UserInuse = CStr(RigheDati.Current("USERINUSE")),
                .PrgInuse = CStr(RigheDati.Current("PRGINUSE")),
                .PWData = CDate(RigheDati.Current("PWDATA")),
                .PWUtente = CStr(RigheDati.Current("PWUTENTE")),
                .PWProgramma = CStr(RigheDati.Current("PWPROGRAMMA")),
                .Stato = CStr(RigheDati.Current("STATO")),
                .Ditta = CStr(RigheDati.Current("DITTA")),
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .ChiaveAnagrafica = CInt(RigheDati.Current("CHIAVEANAGRAFICA")),
                .TipoAvviso = CType(RigheDati.Current("TIPOAVVISO"), TipoAvvisoCorso),
                .Periodo = CInt(RigheDati.Current("PERIODO")),
                .TipoPeriodo = CType(RigheDati.Current("TIPOPERIODO"), TipoPeriodo),
                .Messaggio = CStr(RigheDati.Current("MESSAGGIO"))
            }
            Return Avviso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, reads one warning by key and closes the
    ''' connection. It returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaAvvisoAnagraficaVisita(Chiave As Integer) As AvvisoAnagraficaVisita
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Struttura As AvvisoAnagraficaVisita

            Struttura = RecuperaAvvisoAnagraficaVisita(DBData, Nothing, Chiave)

            DBData.Close()

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller that has an open connection but no transaction reuse it, by passing Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaAvvisoAnagraficaVisita(ByRef DBdata As OdbcConnection, Chiave As Integer) As AvvisoAnagraficaVisita
        Try
            Return RecuperaAvvisoAnagraficaVisita(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as RecuperaMedico: a default new object when no row matches, the
    ''' last row read when several match, and Nothing only on error.
    ''' </summary>
    Public Function RecuperaAvvisoAnagraficaVisita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As AvvisoAnagraficaVisita
        Try
            Dim SQL As String

            SQL = "SELECT * FROM dt_hr_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE='" & Chiave & "'"

            Dim DatiLocali As IEnumerator(Of DataRow)
            DatiLocali = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            If DatiLocali Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim MyRecord As New AvvisoAnagraficaVisita()
            While DatiLocali.MoveNext
                ' If mapping a row fails, RiempiStrutturaAvvisoAnagraficaVisita returns Nothing,
                ' and that becomes the result when it is the last row.
                MyRecord = RiempiStrutturaAvvisoAnagraficaVisita(DatiLocali)
            End While
            Return MyRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction, reads all warnings of one record and closes
    ''' the connection. It returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaAvvisiAnagraficaVisita(ChiaveAnagrafica As Integer) As List(Of AvvisoAnagraficaVisita)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim List As List(Of AvvisoAnagraficaVisita)

            List = RecuperaListaAvvisiAnagraficaVisita(DBData, Nothing, ChiaveAnagrafica)

            DBData.Close()

            Return List
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lets a caller reuse an open connection by passing Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaAvvisiAnagraficaVisita(ByRef DBdata As OdbcConnection, ChiaveAnagrafica As Integer) As List(Of AvvisoAnagraficaVisita)
        Try
            Return RecuperaListaAvvisiAnagraficaVisita(DBdata, Nothing, ChiaveAnagrafica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every warning whose CHIAVEANAGRAFICA matches, within the company scope. It gives an
    ''' empty list when none match and Nothing only on error.
    ''' </summary>
    Public Function RecuperaListaAvvisiAnagraficaVisita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAnagrafica As Integer) As List(Of AvvisoAnagraficaVisita)
        Try
            Dim SQL As String

            SQL = "SELECT * FROM dt_hr_vismed_avv WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVEANAGRAFICA = " & ChiaveAnagrafica

            Dim DatiLocali As IEnumerator(Of DataRow)
            DatiLocali = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            If DatiLocali Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

            Dim List As New List(Of AvvisoAnagraficaVisita)

            While DatiLocali.MoveNext
                ' A row that fails mapping is added as a Nothing element instead of stopping the
                ' loop, so callers iterating the list may meet null entries.
                List.Add(RiempiStrutturaAvvisoAnagraficaVisita(DatiLocali))
            End While

            Return List
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


End Class
