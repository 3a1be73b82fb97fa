' Keeps contract records in dt_contrass and their forecast rows per product (dt_contrass_prev) and
' per family (dt_contrass_prev_fam), and picks the product code to charge for a report from
' an_rapportini_conf. Every operation except CalcolaCodiceProdotto comes as a pair of overloads.
' The outer one opens its own connection from Login.DBAziendaString, begins a transaction, calls
' the inner one and commits. The inner one only runs SQL on the connection and transaction it is
' handed, so a caller can chain several of them in one transaction. Inner overloads log and return
' a failure value instead of throwing; outer ones turn that value into an exception so their catch
' block rolls back.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.IO
Imports System.Collections.Specialized
Partial Public Class FunzioniRapportini

#Region "Contratti"
    ''' <summary>
    ''' Closes a contract in its own transaction. Returns True only after the inner overload updated
    ''' exactly one row and the commit succeeded.
    ''' </summary>
    Public Function DisattivaContrattoRapportino(Chiave As Integer, DataChiusura As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is opened before the inner call so that, if it fails, the Rollback
            ' in the catch block undoes any partial write.
            DBDataTran = DBData.BeginTransaction
            ' The inner overload never throws; its False return is turned into an exception here
            ' so the commit is skipped and the rollback runs.
            If Not DisattivaContrattoRapportino(DBData, DBDataTran, Chiave, DataChiusura) Then Throw New Exception("Er_DisattivaContrattoRapportino_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran stays Nothing when Open or BeginTransaction fails, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers every exit path, including one where the exception came from Commit or
            ' Rollback.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Marks the contract closed: STATOCONTR becomes 1 and DATACHIUSURA takes the integer passed
    ''' in. It also rewrites DITTA with the current Login.Azienda. Unlike most inner overloads here,
    ''' it accepts a Nothing transaction.
    ''' </summary>
    Public Function DisattivaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, DataChiusura As Integer) As Boolean
        Try
            Dim StrSql = "UPDATE dt_contrass SET"
            StrSql += " PWDATA=CURRENT_TIMESTAMP,"
            StrSql += " PWUTENTE='" & Login.Utente & "',"
            StrSql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql += " DITTA='" & Login.Azienda & "',"
            StrSql += " STATOCONTR=" & 1 & ","
            StrSql += " DATACHIUSURA = " & DataChiusura
            StrSql += " WHERE CHIAVE=" & Chiave
            Dim Comm As OdbcCommand = Nothing
            ' With no transaction the command runs on the bare connection, so the update takes
            ' effect on its own without a commit.
            If DBdataTran Is Nothing Then
                Comm = New OdbcCommand(StrSql, DBdata)
            Else
                Comm = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            ' Any count other than exactly one row, including 0 for an unknown CHIAVE, counts as
            ' failure.
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reopens a contract in its own transaction, following the same open, call, commit and
    ''' rollback pattern as DisattivaContrattoRapportino.
    ''' </summary>
    Public Function RiattivaContrattoRapportino(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RiattivaContrattoRapportino(DBData, DBDataTran, Chiave) Then Throw New Exception("Er_RiattivaContrattoRapportino_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Undoes DisattivaContrattoRapportino: STATOCONTR goes back to 0 and DATACHIUSURA to 0. It
    ''' also accepts a Nothing transaction.
    ''' </summary>
    Public Function RiattivaContrattoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim StrSql = "UPDATE dt_contrass SET"
            StrSql += " PWDATA=CURRENT_TIMESTAMP,"
            StrSql += " PWUTENTE='" & Login.Utente & "',"
            StrSql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql += " DITTA='" & Login.Azienda & "',"
            StrSql += " STATOCONTR=" & 0 & ","
            StrSql += " DATACHIUSURA = 0"
            StrSql += " WHERE CHIAVE=" & Chiave
            Dim Comm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comm = New OdbcCommand(StrSql, DBdata)
            Else
                Comm = New OdbcCommand(StrSql, DBdata, DBdataTran)
            End If
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the product code for a report, or "" when any step throws. It has no outer overload
    ''' and runs only inside the caller's transaction. Only the first row of the query result is
    ''' read, and the columns are chosen by start hour and weekday. Urgenza, and then InSede,
    ''' override the time-based choice.
    ''' </summary>
    Public Function CalcolaCodiceProdotto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Operatore As String, OraInizio As Decimal, Data As Integer, Urgenza As Boolean, InSede As Boolean, tipoAtt As TipoRapportino) As String
        Try
            Dim Prodotto As String = ""
            ' DESC sorting puts a row naming the operator before the generic row, whose OPERATORE
            ' is empty. The operator-specific configuration therefore wins whenever it exists.
            Dim StrSql As String = "SELECT * FROM an_rapportini_conf WHERE (OPERATORE LIKE ? OR OPERATORE='') ORDER BY OPERATORE DESC"
            Dim commRecordsetA = New OdbcCommand(StrSql, DBData, DBDataTran)
            ' OPERATORE holds a comma-delimited list of operator codes, as RecuperaConfRappOperatore
            ' reads it, so the code is matched whole between commas.
            commRecordsetA.Parameters.AddWithValue("@Operatore", "%," & Operatore & ",%")
            ' Data is an integer in yyyyMMdd form. It is converted to text for ParseExact, and a
            ' value that is not a valid date throws, so the method returns "".
            Dim TempDate As Date = Date.ParseExact(Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
            Dim DAdapter As New OdbcDataAdapter(commRecordsetA)
            Dim DTable As New DataTable
            DAdapter.Fill(DTable)
            Dim RecordProdotto As DataRowCollection = DTable.Rows
            Prodotto = ""
            Dim i As System.Collections.IEnumerator = RecordProdotto.GetEnumerator
            ' At most one specific row plus the generic one is expected. Zero rows, or more than
            ' two (several rows naming the same operator), raise an error, and
            ' the method returns "".
            If DTable.Rows.Count > 2 OrElse DTable.Rows.Count = 0 Then Throw New Exception("er_recuperaprodottonumerooperatori")
            ' Only the first enumerated row is used. If the result is somehow empty after the
            ' count check, Prodotto stays "".
            If i.MoveNext() Then
                ' Daytime weekday band: Monday to Friday with a start hour of at least 7 and below
                ' 18. For example, 17.5 falls here, while 18 falls into the evening band.
                If Decimal.Parse(OraInizio) >= 7 AndAlso Decimal.Parse(OraInizio) < 18 AndAlso (TempDate.DayOfWeek <> DayOfWeek.Saturday AndAlso TempDate.DayOfWeek <> DayOfWeek.Sunday) Then
                    ' Concatenating with "" turns a DBNull column into an empty string, so a
                    ' missing specific code falls through to OREST instead of throwing.
                    If tipoAtt = TipoRapportino.HelpDesk Then 'lun-ven diurne 
                        If (i.Current("HELPDESK") & "").trim <> "" Then Prodotto = i.Current("HELPDESK")
                    ElseIf tipoAtt = TipoRapportino.Istruzione Then
                        If (i.Current("ISTRUZIONE") & "").trim <> "" Then Prodotto = i.Current("ISTRUZIONE")
                    End If

                    ' Also reached for any tipoAtt other than HelpDesk or Istruzione, which have
                    ' no dedicated column.
                    If Prodotto.Trim = "" Then Prodotto = i.Current("OREST") 'caso in cui quello specifico non viene popolato prendo quello generico
                ElseIf (Decimal.Parse(OraInizio) >= 18 AndAlso Decimal.Parse(OraInizio) < 22 AndAlso (TempDate.DayOfWeek <> DayOfWeek.Saturday AndAlso TempDate.DayOfWeek <> DayOfWeek.Sunday)) OrElse _
                    (Decimal.Parse(OraInizio) >= 8 AndAlso Decimal.Parse(OraInizio) < 18 AndAlso TempDate.DayOfWeek = DayOfWeek.Saturday) Then 'lun-ven notturne, sabato diurne
                    ' Covers weekday starts from 18 up to but not including 22, and Saturday
                    ' starts from 8 up to but not including 18. For example, 19.5 on a Tuesday or
                    ' 9 on a Saturday gives EXTRA1.
                    Prodotto = i.Current("EXTRA1")
                Else
                    ' Everything else lands here: weekday starts before 7 or from 22, Saturday
                    ' starts outside 8 to 18, and all of Sunday. For example, 7.5 on a Saturday
                    ' gives EXTRA2.
                    Prodotto = i.Current("EXTRA2")
                End If


                ' Overrides the time-band result whatever band was chosen.
                If Urgenza = True Then
                    'urgenza per uno dei giorni specificati
                    Prodotto = i.Current("URGENZA")
                End If
                ' Checked last, so InSede wins even over Urgenza when both are True.
                If InSede = True Then
                    Prodotto = i.Current("USCITA")
                End If
            End If
            ' An empty result is ambiguous. It can mean an error was logged, or that the chosen
            ' column was empty.
            Return Prodotto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

#Region "Previsto Contratto"
    ''' <summary>
    ''' Returns the CHIAVE of the new forecast row, or -1 on failure. The inner overload reports
    ''' failure as 0, and that is converted to -1 here.
    ''' </summary>
    Public Function InserisciRigaPrevistoContratto(ChiaveContratto As Integer, Prodotto As String, QtaPrevista As Decimal) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim RiferimentoNuovo As Integer = InserisciRigaPrevistoContratto(DBData, DBDataTran, ChiaveContratto, Prodotto, QtaPrevista)
            ' The <= 0 test also catches the inner overload's 0 failure value, which forces the
            ' rollback.
            If RiferimentoNuovo <= 0 Then Throw New Exception("Er_InserisciRigaPrevistoContratto")
            DBDataTran.Commit()
            DBData.Close()
            Return RiferimentoNuovo
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one product forecast row and returns its new CHIAVE, or 0 on failure. INUSE,
    ''' USERINUSE, PRGINUSE and STATO start empty or zero.
    ''' </summary>
    Public Function InserisciRigaPrevistoContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveContratto As Integer, Prodotto As String, QtaPrevista As Decimal) As Integer
        Try
            ' The key is computed as the current maximum plus one, inside the caller's
            ' transaction. An empty table gives 1 through COALESCE; a table whose highest CHIAVE
            ' is 41 gives 42.
            Dim MaxChiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_contrass_prev", DBdata, DBdataTran).ExecuteScalar)
            ' The quantity is rounded to 6 decimals and any comma is replaced by a dot for SQL.
            ' For example, 2.5 printed as "2,5" under a comma-decimal culture is sent as 2.5, and
            ' 1.23456789 is sent as 1.234568. The product code passes through
            ' Utility.ValidateString before being quoted.
            Dim StrSql As String = "INSERT INTO dt_contrass_prev (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECONTR,CODPRODOTTO,QTAPREVISTA) VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & MaxChiave & "," & ChiaveContratto & ",'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.NumericType) & "'," & Math.Round(QtaPrevista, 6).ToString.Replace(",", ".") & ")"
            Dim Comm As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            ' The computed key is returned rather than read back, because the INSERT itself used
            ' that value.
            Return MaxChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Updates a product forecast row in its own transaction and returns True only when exactly one
    ''' row changed and the commit succeeded.
    ''' </summary>
    Public Function ModificaRigaPrevistoContratto(Chiave As Integer, Prodotto As String, QtaPrevista As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaRigaPrevistoContratto(DBData, DBDataTran, Chiave, Prodotto, QtaPrevista) Then Throw New Exception("er_ModificaRigaPrevistoContratto_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the product and quantity of one forecast row by CHIAVE. Unlike
    ''' DisattivaContrattoRapportino, it leaves DITTA as it was.
    ''' </summary>
    Public Function ModificaRigaPrevistoContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Prodotto As String, QtaPrevista As Decimal) As Boolean
        Try
            Dim StrSql = "UPDATE dt_contrass_prev SET"
            StrSql += " PWDATA=CURRENT_TIMESTAMP,"
            StrSql += " PWUTENTE='" & Login.Utente & "',"
            StrSql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Same handling as the insert: the code passes through ValidateString before being
            ' quoted.
            StrSql += " CODPRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.NumericType) & "',"
            ' Same rounding and comma-to-dot conversion as the insert, so both paths store the
            ' quantity alike.
            StrSql += " QTAPREVISTA = " & Math.Round(QtaPrevista, 6).ToString.Replace(",", ".")
            StrSql += " WHERE CHIAVE=" & Chiave
            Dim Comm As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one product forecast row in its own transaction and returns True only after the
    ''' commit.
    ''' </summary>
    Public Function EliminaPrevistoContratto(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaPrevistoContratto(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaPrevistoContratto_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Chiave is ByRef but is only read here. The delete condition is built as the single text
    ''' clause CHIAVE=n.
    ''' </summary>
    Public Function EliminaPrevistoContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim CollCondDelete As New Collections.Specialized.StringCollection
            CollCondDelete.Add("CHIAVE=" & Chiave)
            ' Utility.DeleteRecord's return is compared to 1, so a missing row fails just like an
            ' error.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_prev", CollCondDelete, True) <> 1 Then Throw New Exception("er_delete_dt_contrass_rows_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Previsto Contratto Famiglia"
    ''' <summary>
    ''' Family counterpart of InserisciRigaPrevistoContratto, with the same -1 failure value.
    ''' </summary>
    Public Function InserisciRigaPrevistoFamigliaContratto(ChiaveContratto As Integer, Famiglia As String, QtaPrevista As Decimal) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim RiferimentoNuovo As Integer = InserisciRigaPrevistoFamigliaContratto(DBData, DBDataTran, ChiaveContratto, Famiglia, QtaPrevista)
            If RiferimentoNuovo <= 0 Then Throw New Exception("Er_InserisciRigaPrevistoFamigliaContratto")
            DBDataTran.Commit()
            DBData.Close()
            Return RiferimentoNuovo
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one family forecast row into dt_contrass_prev_fam and returns its new CHIAVE, or 0
    ''' on failure.
    ''' </summary>
    Public Function InserisciRigaPrevistoFamigliaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveContratto As Integer, Famiglia As String, QtaPrevista As Decimal) As Integer
        Try
            ' Keys for dt_contrass_prev_fam are numbered separately from dt_contrass_prev, using
            ' the same maximum-plus-one rule with 1 for an empty table.
            Dim MaxChiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_contrass_prev_fam", DBdata, DBdataTran).ExecuteScalar)
            Dim StrSql As String = "INSERT INTO dt_contrass_prev_fam (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVECONTR,FAMIGLIA,QTAPREVISTA) VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & MaxChiave & "," & ChiaveContratto & ",'" & Utility.ValidateString(Famiglia, TelnoVan.TelnoVan.MatchType.NumericType) & "'," & Math.Round(QtaPrevista, 6).ToString.Replace(",", ".") & ")"
            Dim Comm As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return MaxChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Updates a family forecast row in its own transaction and returns True only when exactly one
    ''' row changed and the commit succeeded.
    ''' </summary>
    Public Function ModificaRigaPrevistoFamigliaContratto(Chiave As Integer, Famiglia As String, QtaPrevista As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaRigaPrevistoFamigliaContratto(DBData, DBDataTran, Chiave, Famiglia, QtaPrevista) Then Throw New Exception("er_ModificaRigaPrevistoFamigliaContratto_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites FAMIGLIA and QTAPREVISTA of one family row, with the same validation and number
    ''' formatting as the insert.
    ''' </summary>
    Public Function ModificaRigaPrevistoFamigliaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Famiglia As String, QtaPrevista As Decimal) As Boolean
        Try
            Dim StrSql = "UPDATE dt_contrass_prev_fam SET"
            StrSql += " PWDATA=CURRENT_TIMESTAMP,"
            StrSql += " PWUTENTE='" & Login.Utente & "',"
            StrSql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StrSql += " FAMIGLIA='" & Utility.ValidateString(Famiglia, TelnoVan.TelnoVan.MatchType.NumericType) & "',"
            StrSql += " QTAPREVISTA = " & Math.Round(QtaPrevista, 6).ToString.Replace(",", ".")
            StrSql += " WHERE CHIAVE=" & Chiave
            Dim Comm As New OdbcCommand(StrSql, DBdata, DBdataTran)
            If Comm.ExecuteNonQuery <> 1 Then Throw New Exception()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one family forecast row in its own transaction and returns True only after the
    ''' commit.
    ''' </summary>
    Public Function EliminaPrevistoFamigliaContratto(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'configurazione DB DATA
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaPrevistoFamigliaContratto(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaPrevistoFamigliaContratto_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same single-row delete rule as EliminaPrevistoContratto, applied to dt_contrass_prev_fam.
    ''' </summary>
    Public Function EliminaPrevistoFamigliaContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim CollCondDelete As New Collections.Specialized.StringCollection
            CollCondDelete.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_contrass_prev_fam", CollCondDelete, True) <> 1 Then Throw New Exception("er_dt_contrass_prev_fam_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Places a lock on one contract row in its own transaction.
    ''' </summary>
    Public Function BloccaRecordContratto(ChiaveContratto As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            If Not BloccaRecordContratto(DBdata, DBDataTran, ChiaveContratto) Then Throw New Exception("er_BloccaRecordContratto_" & ChiaveContratto)
            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Here the log is written before the rollback; the outcome is the same as in the other
            ' wrappers.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True both when this call placed the lock and when the record was already locked. It
    ''' fails only if the check or the lock call throws, or if the lock call returns False.
    ''' </summary>
    Public Function BloccaRecordContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveContratto As Integer) As Boolean
        Try
            Dim CollCond As New StringCollection
            CollCond.Add("CHIAVE=" & ChiaveContratto)
            ' The check runs first, so an existing lock is left untouched and no second lock is
            ' requested.
            Dim isLockPerCheck = Utility.IsDBRecordLock(DBdata, DBdataTran, CollCond, "dt_contrass", True)
            If Not isLockPerCheck.isLock Then
                ' The text values "SessionID" and "GestioneRapportini" are passed as literals, not
                ' as the values of any variable.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_contrass", CollCond, True, "SessionID", "GestioneRapportini", True) Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes dt_contrass locks in its own transaction. SbloccaInteroLogin and the optional
    ''' SessionID are handed unchanged to the inner overload.
    ''' </summary>
    Public Function SbloccaRecordContratto(SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            If Not SbloccaRecordContratto(DBdata, DBDataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordContratto")
            DBDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function SbloccaRecordContratto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Try
            ' A Nothing SessionID goes on to UnLockDBRecord as is. In the failure message it adds
            ' no text.
            If Not Utility.UnLockDBRecord(DBdata, DBdataTran, "dt_contrass", SbloccaInteroLogin, SessionID, True) Then Throw New Exception("er_Unlock_dt_contrass " & SessionID)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
