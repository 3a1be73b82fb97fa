' Maintains summary-account rows in an_contiriep (identified by CODICE plus PIANO), loads and
' clears the companion tm_contiriep table, and inserts and reads pw_confcauscont configuration
' rows. Most operations come in pairs. The public overload opens a connection from
' Login.DBAziendaString and begins a transaction. It then calls the overload that takes a
' connection and transaction, commits when that call succeeds, and rolls back otherwise. The inner
' overloads build SQL text and run it, and they never let exceptions escape: they log through
' Utility.LogRecord and return False, -1 or Nothing. Because of this, callers can chain several
' inner calls inside one transaction they own.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Web
Imports FileManager.FileManager
Imports System.Math
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class FunzioniAnagraficheCoge
#Region "TM_ContiRiep"
    ''' <summary>
    ''' Updates the description, type, level and parent of one summary account and stamps PWDATA,
    ''' PWUTENTE and PWPROGRAMMA with the current time, user and program. The caller owns the
    ''' transaction, so nothing is committed here. Success means exactly one row changed. Zero rows
    ''' (no matching code and plan) or several rows raise the exception below, which is logged here,
    ''' and the caller only sees False.
    ''' </summary>
    Public Function ModificaContoRiepilogo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceConto As String, Piano As Integer, Descrizione As String, TipoConto As TipoConto,
                                            Livello As Integer, CodContoRiepPadre As String) As Boolean
        Dim DBCommand As OdbcCommand
        Dim SQLstring As String

        Try
            SQLstring = "UPDATE an_contiriep"
            SQLstring = SQLstring & " SET PWDATA= CURRENT_TIMESTAMP,"
            SQLstring = SQLstring & " PWUTENTE= '" & Login.Utente & "',"
            SQLstring = SQLstring & " PWPROGRAMMA= '" & Login.ApplicazioneDelTab & "',"
            SQLstring = SQLstring & " DESCRIZIONE= '" & Utility.ValidateString(Descrizione & "", MatchType.NumberAndText) & "',"
            ' The TipoConto enum is stored as its integer value, not its name.
            SQLstring = SQLstring & " TIPOCONTO=" & CInt(TipoConto) & ","
            SQLstring = SQLstring & " LIVELLO=" & Livello & ","
            SQLstring = SQLstring & " CODCONTORIEPPADRE= '" & Utility.ValidateString(CodContoRiepPadre & "", MatchType.NumberAndText) & "'"
            ' Unlike the delete, cancel and restore methods, the code is not trimmed here, so
            ' trailing spaces in CodiceConto prevent a match and make the update fail.
            SQLstring = SQLstring & " WHERE CODICE = '" & Utility.ValidateString(CodiceConto & "", MatchType.NumberAndText) & "' AND PIANO=" & Piano
            DBCommand = New OdbcCommand(SQLstring, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery() = 1 Then Return True Else Throw New Exception("er_UPDATE an_contiriep")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained variant: opens its own connection and transaction, commits only when the
    ''' inner delete reports exactly one deleted row, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function EliminaContoRiepilogo(CodiceConto As String, Piano As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If EliminaContoRiepilogo(DBData, DBTran, CodiceConto, Piano) Then
                DBTran.Commit()
                ' The Finally block closes the connection again only if it is still open, so an
                ' exception thrown before this line still releases it.
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_EliminaContoRiepilogo_" & CodiceConto & "_" & Piano)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction actually exists.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the row physically by passing CODICE and PIANO conditions to Utility.DeleteRecord. A
    ''' return of exactly 1 is success; any other count is turned into a logged exception and False,
    ''' leaving rollback to the caller.
    ''' </summary>
    Public Function EliminaContoRiepilogo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceConto As String, Piano As Integer) As Boolean
        Try
            Dim ConditionFields As New Collections.Specialized.StringCollection
            ' Appending an empty string turns a Nothing code into "" before Trim, so Trim cannot
            ' fail on a null reference.
            ConditionFields.Add("CODICE = '" & Utility.ValidateString((CodiceConto & "").Trim, MatchType.NumberAndText) & "'")
            ConditionFields.Add("PIANO=" & Piano)


            If Utility.DeleteRecord(DBData, DBDataTran, "an_contiriep", ConditionFields, True) = 1 Then
                Return True
            Else
                Throw New Exception("er_EliminaContoRiepilogo_" & CodiceConto & "_" & Piano)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained logical cancellation: the row stays in the table, and only its STATO flag is
    ''' changed by the inner overload inside a private transaction.
    ''' </summary>
    Public Function AnnullaContoRiepilogo(CodiceConto As String, Piano As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If AnnullaContoRiepilogo(DBData, DBTran, CodiceConto, Piano) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_AnnullaContoRiepilogo")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Marks the account as cancelled by writing "A" into STATO through Utility.SetFlag. Exactly
    ''' one affected row is required, otherwise False is returned. RipristinaContoRiepilogo reverses
    ''' this by writing an empty STATO.
    ''' </summary>
    Public Function AnnullaContoRiepilogo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceConto As String, Piano As Integer) As Boolean

        Try
            Dim ConditionFields As New Collections.Specialized.StringCollection
            ConditionFields.Add("CODICE = '" & Utility.ValidateString((CodiceConto & "").Trim, MatchType.NumberAndText) & "'")
            ConditionFields.Add("PIANO =" & Piano)
            If Utility.SetFlag(DBData, DBDataTran, "an_contiriep", "A", "STATO", ConditionFields) = 1 Then
                Return True
            Else
                Throw New Exception("er_AnnullaContoRiepilogo_" & CodiceConto)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained restore: the same open, transact, commit-or-rollback pattern as the other
    ''' wrappers, around the inner restore.
    ''' </summary>
    Public Function RipristinaContoRiepilogo(CodiceConto As String, Piano As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If RipristinaContoRiepilogo(DBData, DBTran, CodiceConto, Piano) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_RipristinaContoRiepilogo")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RipristinaContoRiepilogo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceConto As String, Piano As Integer) As Boolean

        Try
            Dim ConditionFields As New Collections.Specialized.StringCollection
            ConditionFields.Add("CODICE = '" & Utility.ValidateString((CodiceConto & "").Trim, MatchType.NumberAndText) & "'")
            ConditionFields.Add("PIANO =" & Piano)
            ' An empty STATO is the value inserted for new rows elsewhere in this class, so
            ' restoring puts the row back into that state; a row that matches nothing still counts
            ' as a failure.
            If Utility.SetFlag(DBData, DBDataTran, "an_contiriep", "", "STATO", ConditionFields) = 1 Then
                Return True
            Else
                Throw New Exception("er_RipristinaContoRiepilogo_" & CodiceConto)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "BloccoContoRiepilogo"

    ''' <summary>
    ''' Self-contained lock: the lock write is committed at once so that other sessions can see it.
    ''' </summary>
    Public Function BloccaRecordContoRiep(ByVal CodiceConto As String, Piano As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If BloccaRecordContoRiep(DBData, DBTran, CodiceConto, Piano) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_BloccaRecordContoRiep_" & CodiceConto)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Locks the account row for the current session and the program name AnagraficheCoge. The
    ''' existing lock state is read first, and Utility.DBRecordLock is called only when the row is
    ''' not already locked. An already-locked row therefore returns True without a second lock call,
    ''' and a failed lock call returns False.
    ''' </summary>
    Public Function BloccaRecordContoRiep(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceConto As String, Piano As Integer) As Boolean
        Try
            Dim ConditionFields As New Collections.Specialized.StringCollection
            ' Here the code is validated but not trimmed, unlike in the delete, cancel and restore
            ' methods.
            ConditionFields.Add("CODICE='" & Utility.ValidateString(CodiceConto & "", MatchType.NumberAndText) & "'")
            ConditionFields.Add("PIANO =" & Piano)

            Dim isLock As Boolean = Utility.IsDBRecordLock(DBdata, DBdataTran, ConditionFields, "an_contiriep", True).isLock
            If Not isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_contiriep", ConditionFields, True, Login.SessionID, "AnagraficheCoge", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default SessionID is the literal text "SessionID", which the inner overload reads as
    ''' "use the current Login.SessionID" rather than as a real session id.
    ''' </summary>
    Public Function SbloccaRecordContoRiep(SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            ' The SessionID argument is passed on unchanged, so the default sentinel is
            ' interpreted in the inner overload.
            If SbloccaRecordContoRiep(DBData, DBTran, SbloccaInteroLogin, SessionID) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_SbloccaRecordContoRiep")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases locks held by this program on an_contiriep. The rows are selected by USERINUSE,
    ''' either for the whole login or for one session, and by PRGINUSE. Utility.DBRecordLock is then
    ''' called with its lock flag set to False, and a False return from it becomes a logged
    ''' exception and False.
    ''' </summary>
    Public Function SbloccaRecordContoRiep(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ConditionFields As New Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' LIKE with a trailing % matches every USERINUSE value that starts with
                ' Login.IDLogin, so all sessions opened under this login are released in one call.
                ConditionFields.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The sentinel comparison decides between the caller's own session and an
                ' explicitly supplied session id.
                If SessionID = "SessionID" Then
                    ConditionFields.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ConditionFields.Add("USERINUSE='" & SessionID & "'")
                End If

            End If
            ' Limits the release to locks set by this program, so locks that other programs hold
            ' on the same rows are not matched.
            ConditionFields.Add("PRGINUSE='AnagraficheCoge'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_contiriep", ConditionFields, False, "SessionID", "AnagraficheCoGe", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "TM_ContiRiep"
    ''' <summary>
    ''' Self-contained insert of one tm_contiriep row in its own transaction. NrRiga and Esito are
    ''' stored in RIGAFILE and ESITO next to the account data.
    ''' </summary>
    Public Function InserisciTM_ContoRiep(Codice As String, Piano As Integer, Desc As String, TipoConto As TipoConto, ContoRiepPadre As String, NrRiga As Integer, Esito As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If InserisciTM_ContoRiep(DBData, DBTran, Codice, Piano, Desc, TipoConto, ContoRiepPadre, NrRiga, Esito) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_InserisciTM_ContoRiep")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Computes the next CHIAVE and inserts one row into tm_contiriep. DBdataTran may be Nothing,
    ''' in which case both commands run on the connection alone. Exactly one inserted row is
    ''' success. Failures are logged under the fixed user "PWNET" instead of Login.Utente.
    ''' </summary>
    Public Function InserisciTM_ContoRiep(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Piano As Integer, Desc As String, TipoConto As TipoConto, ContoRiepPadre As String, NrRiga As Integer,
                                          Esito As String) As Boolean
        Try
            Dim NewK As Integer = 0

            ' MAX over an empty table is NULL, so COALESCE makes the first key 1. With keys 1 to 7
            ' present, the result is 7+1 = 8. The key is read in a separate statement from the
            ' insert that uses it.
            Dim SQLString As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_contiriep  "
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            ' Concatenating with "" turns the scalar into text, so NewK is parsed only from a
            ' non-empty result and otherwise stays 0.
            Dim right As String = DBCommand.ExecuteScalar & ""

            If right <> "" Then NewK = Integer.Parse(right)

            SQLString = "INSERT INTO tm_contiriep(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICE,PIANO,DESCRIZIONE,TIPOCONTO,"
            SQLString = SQLString & "CODCONTORIEPPADRE,RIGAFILE,ESITO) "
            ' INUSE 0 with empty USERINUSE and PRGINUSE inserts the row unlocked, and the empty
            ' STATO that follows inserts it active.
            SQLString = SQLString & " VALUES(0,'','',"
            SQLString = SQLString & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString = SQLString & "'" & Login.Azienda & "','',"
            SQLString = SQLString & NewK & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Codice & "", MatchType.NumberAndText) & "',"
            SQLString = SQLString & Piano & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Desc & "", MatchType.NumberAndText) & "',"
            ' As in the update, TipoConto is written as its enum integer. Piano and NrRiga are
            ' numeric and go in unquoted.
            SQLString = SQLString & CInt(TipoConto) & ","
            SQLString = SQLString & "'" & Utility.ValidateString(ContoRiepPadre & "", MatchType.NumberAndText) & "',"
            SQLString = SQLString & NrRiga & ","
            SQLString = SQLString & "'" & Utility.ValidateString(Esito & "", MatchType.NumberAndText) & "')"

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(SQLString, DBdata)
            Else
                DBCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            If DBCommand.ExecuteNonQuery = 1 Then Return True Else Throw New Exception("er_insert_tm_contiriep")

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained clearing of tm_contiriep, committed in its own transaction.
    ''' </summary>
    Public Function EliminaRigheTempContiRiep() As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If EliminaRigheTempContiRiep(DBData, DBTran) Then
                DBTran.Commit()
                DBData.Close()
                Return True
            Else
                Throw New Exception("er_EliminaRigheTempContiRiep")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears tm_contiriep within the caller's transaction. It refuses to run without a valid
    ''' license and then asks Utility.DeleteRecord to delete with no condition fields.
    ''' </summary>
    Public Function EliminaRigheTempContiRiep(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' Only a negative count is a failure, so deleting zero rows from an already empty
            ' table still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_contiriep", Nothing, True) < 0 Then Throw New Exception("er_EliminaRigheTempContiRiep")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#End Region

#Region "Configurazione causali contabili"
    ''' <summary>
    ''' Riempie la struttra dati ConfCausCont con l'ultima riga letta con l'enumerator passato in argomento.
    ''' </summary>
    ''' <remarks>E' necessario invocare MoveNext prima che la funzione venga richiamata.</remarks>
    Private Function RiempiStrutturaConfCausCont(ByVal RigheDati As System.Collections.IEnumerator) As ConfCausCont
        ' Copies the columns of the row currently under the enumerator into a new ConfCausCont.
        ' Each field is read by column name from Current and converted implicitly to the
        ' structure's field type. A missing column or a value that cannot be converted is logged,
        ' and Nothing is returned instead of a partly filled structure.
        Dim ConfCausCont As ConfCausCont
        Try
            With RigheDati
                ConfCausCont = New ConfCausCont With {.Chiave = RigheDati.Current("CHIAVE"),
                .CodCausCont = RigheDati.Current("CODICECAUSCONT"),
                .Ciclo = RigheDati.Current("CICLO"),
                .TipoCausale = RigheDati.Current("TIPOCAUSALE"),
                .LocaleEst = RigheDati.Current("LOCALEESTERO"),
                .FattEle = RigheDati.Current("FATTELE"),
                .Elemento = RigheDati.Current("ELEMENTO"),
                .NoIva = RigheDati.Current("NOIVA")}
            End With

            Return ConfCausCont
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserisce una riga di configurazione della causale contabile.
    ''' </summary>
    ''' <returns>La chiave della riga nuova. -1 in caso di errore.</returns>
    Public Function InserisciConfCausCont(CodCausCont As String, Ciclo As TipoCausale, TipoCausale As String, LocaleEst As LocaEst, FattEle As StatoPresenzaFattEle, Elemento As String, NoIva As Boolean) As Integer
        ' Self-contained insert that returns the new key. The inner overload's result is returned
        ' as it is, and -1 is returned when opening the connection, starting the transaction or
        ' committing throws.
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            Dim Chiave As Integer = InserisciConfCausCont(DBData, DBTran, CodCausCont, Ciclo, TipoCausale, LocaleEst, FattEle, Elemento, NoIva)
            DBTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one pw_confcauscont row and returns its key. The key is generated inside the INSERT,
    ''' and the row is tagged with the current session in USERINUSE. The same transaction then reads
    ''' back the highest CHIAVE carrying that session id. For example, if the table's highest key is
    ''' 41, the new row gets 42 and the follow-up query returns 42.
    ''' </summary>
    Public Function InserisciConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodCausCont As String, Ciclo As TipoCausale, TipoCausale As String, LocaleEst As LocaEst, FattEle As StatoPresenzaFattEle, Elemento As String, NoIva As Boolean) As Integer

        Try
            ' The license check runs before any SQL, so with an invalid license nothing is
            ' inserted and -1 is returned.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim SQLstring As String = "INSERT INTO pw_confcauscont(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE,CODICECAUSCONT,CICLO,TIPOCAUSALE,LOCALEESTERO,FATTELE,ELEMENTO,NOIVA"
            SQLstring &= ") VALUES"
            ' USERINUSE receives Login.SessionID rather than an empty string because the SELECT
            ' after the insert finds the new row through that value.
            SQLstring &= "(0, '" & Login.SessionID & "',''," ''INUSE, USERINUSE, PRGINUSE, 
            SQLstring &= "CURRENT_TIMESTAMP,'" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," 'PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, 
            ' The subquery computes MAX(CHIAVE)+1 at insert time, or 1 on an empty table, so no
            ' separate read of the key is needed before inserting.
            SQLstring &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_confcauscont AS NEWK ),"
            SQLstring &= "'" & Utility.ValidateString(CodCausCont & "", MatchType.NumberAndText) & "'," 'CODICECAUSCONT
            ' Ciclo, LocaleEst and FattEle are enums stored as their integer values, while NoIva
            ' is converted to an integer by Utility.Convert_BooleanToInt.
            SQLstring &= CInt(Ciclo) & "," 'CICLO
            SQLstring &= "'" & Utility.ValidateString(TipoCausale & "", MatchType.NumberAndText) & "'," 'TIPOCAUSALE
            SQLstring &= CInt(LocaleEst) & "," 'LOCALEESTERO
            SQLstring &= CInt(FattEle) & "," 'FATTELE
            SQLstring &= "'" & Utility.ValidateString(Elemento & "", MatchType.NumberAndText) & "'," 'ELEMENTO
            SQLstring &= Utility.Convert_BooleanToInt(NoIva) & ")" 'NOIVA

            Dim DBCommand As New OdbcCommand(SQLstring, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT INTO pw_confcauscont")

            ' The read-back must run on the same connection and transaction as the insert so that
            ' it sees the uncommitted row.
            SQLstring = "SELECT MAX(CHIAVE) FROM pw_confcauscont WHERE USERINUSE = '" & Login.SessionID & "'"
            Dim Chiave As Integer = 0
            DBCommand = New OdbcCommand(SQLstring, DBData, DBDataTran)
            ' The scalar is converted implicitly to Integer, so a NULL result throws and ends up
            ' as -1. A result of zero or less is also rejected as a failure.
            Chiave = DBCommand.ExecuteScalar
            If Chiave <= 0 Then Throw New Exception("er_SELECT MAX(CHIAVE) FROM pw_confcauscont")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Funzione di overloading. Recupera la riga indicata di pw_confcauscont sotto forma di struttura dati.
    ''' </summary>
    Public Function RecuperaConfCausCont(KConf As Integer) As ConfCausCont
        ' Opens a connection without a transaction for a read-only lookup. The connection is
        ' closed on success, in the Catch block and, if still open, in Finally.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As ConfCausCont = RecuperaConfCausCont(DBData, KConf)
            DBData.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione di overloading. Recupera la riga indicata di pw_confcauscont sotto forma di struttura dati.
    ''' </summary>
    Public Function RecuperaConfCausCont(ByRef DBData As OdbcConnection, KConf As Integer) As ConfCausCont
        ' Delegates with a Nothing transaction, which the three-argument overload accepts by
        ' building the command without one.
        Try
            Return RecuperaConfCausCont(DBData, Nothing, KConf)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recupera la riga indicata di pw_confcauscont sotto forma di struttura dati.
    ''' </summary>
    Public Function RecuperaConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KConf As Integer) As ConfCausCont
        Try
            Dim sqlstring As String
            ' The integer key is written as quoted text. For example, KConf 42 produces WHERE
            ' CHIAVE = '42'.
            sqlstring = "SELECT * FROM pw_confcauscont WHERE CHIAVE = '" & Utility.ValidateString((KConf & "").Trim, MatchType.NumberAndText) & "'"
            Dim DBCommand As OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied, so this overload serves both
            ' transactional and plain callers.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(sqlstring, DBData)
            Else
                DBCommand = New OdbcCommand(sqlstring, DBData, DBDataTran)
            End If

            ' The data adapter loads every matching row into a DataTable, and the rows are then
            ' walked with an enumerator.
            Dim DBAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            Dim DBEnum As IEnumerator = DBTable.Rows.GetEnumerator
            Dim ConfCausCont As ConfCausCont = Nothing
            ' Each MoveNext is followed by a fill, as RiempiStrutturaConfCausCont requires. If
            ' several rows match, the last one wins. If none match, the result stays Nothing, the
            ' same value returned on error.
            While DBEnum.MoveNext
                ConfCausCont = RiempiStrutturaConfCausCont(DBEnum)
            End While
            Return ConfCausCont
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
End Class
