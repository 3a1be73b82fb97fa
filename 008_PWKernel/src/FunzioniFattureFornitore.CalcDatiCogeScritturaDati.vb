' Maintains the accounting rows attached to a supplier invoice: the main rows in dt_fatfor_coge
' and the tax rows in dt_fatfor_coim. The public delete methods come as overload chains, where the
' key-only version opens its own connection from Login.DBAziendaString and passes down to the
' overload that does the work. Every method catches its own exceptions, logs them through
' Utility.LogRecord with Login.Utente, and reports failure as False or -1 instead of raising. The
' private calcDatiCOGEFatFor_ helpers run on a connection and transaction that the caller already
' holds, so a caller can clear an invoice's rows, insert new ones and adjust amounts as one unit.
' Inserts stamp USERINUSE with Login.SessionID and then read back the highest CHIAVE for that
' session to learn the new key.
Imports System.Data.Odbc
Imports System.IO
Imports System.Math
Imports System.Net.Mail
Imports System.Web
Imports PW_File_Manager
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports ConvalidateSerialKey.ConvalidateSerialKey

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Opens a connection but begins no transaction, so the delete chain below runs with Nothing as
    ''' its transaction.
    ''' </summary>
    Public Function EliminaCoImDaKFattura(ByVal KFattura As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Ritorno As Boolean = Me.EliminaCoImDaKFattura(DBData, KFattura)
            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally also runs after the Return; on the normal path the connection is already
            ' closed, and this check skips a second Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the work runs on the given connection outside any
    ''' transaction.
    ''' </summary>
    Public Function EliminaCoImDaKFattura(ByRef DBData As OdbcConnection, ByVal KFattura As Integer) As Boolean
        Try
            Return Me.EliminaCoImDaKFattura(DBData, Nothing, KFattura)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the invoice's tax rows with RecuperaListaCoGeImposteFat and then deletes each one by
    ''' its CHIAVE. The first failed delete throws and the method returns False. Rows deleted before
    ''' it stay deleted unless the caller's transaction is rolled back.
    ''' </summary>
    Public Function EliminaCoImDaKFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            'Recuperiamo la lista dei KRIGA da cancellare
            Dim VaxRet As System.Collections.ArrayList
            VaxRet = Me.RecuperaListaCoGeImposteFat(DBData, DBDataTran, KFattura)
            ' An empty list deletes nothing and returns True. Nothing (the read failed) is an error.
            If VaxRet Is Nothing Then Throw New Exception("er_RecuperaListaCoGeImposteFat_" & KFattura)
            If VaxRet IsNot Nothing AndAlso VaxRet IsNot DBNull.Value AndAlso VaxRet.Count > 0 Then
                For Each ElemDaCanc As CoGeImposteFat In VaxRet
                    If Me.EliminaCoImFattura(DBData, DBDataTran, ElemDaCanc.Chiave) = False Then
                        Throw New Exception("er_EliminaCoAnFattura_" & ElemDaCanc.Chiave)
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the delete of one row in its own transaction. The transaction is committed only when
    ''' the inner call returns True. Otherwise the thrown exception reaches the Catch, which rolls
    ''' back. For example, a key with no matching row makes the inner call return False, so nothing
    ''' is committed and the method returns False.
    ''' </summary>
    Public Function EliminaCoImFattura(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Ritorno As Boolean = Me.EliminaCoImFattura(DBData, DBDataTran, Chiave)

            If Ritorno = False Then
                Throw New Exception("er_EliminaCoAnFattura")
            Else
                DBDataTran.Commit()
            End If

            DBData.Close()
            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction threw, so a rollback is
            ' attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Removes one dt_fatfor_coim row using the filter "CHIAVE=&lt;key&gt;". Any return value from
    ''' Utility.DeleteRecord other than 1 is treated as failure, so the method logs and returns
    ''' False.
    ''' </summary>
    Public Function EliminaCoImFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Filtro As New System.Collections.Specialized.StringCollection
            Filtro.Add("CHIAVE=" & CStr(Chiave))
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_coim", Filtro, True) <> 1 Then
                Throw New Exception("er_EliminaCoImFattura_" & CStr(Chiave))
            End If

            Return True

        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every dt_fatfor_coim row of the invoice that belongs to the current company or has
    ''' no company set. Only a negative ExecuteNonQuery result counts as failure, so an invoice with
    ''' no tax rows still returns True. For example, KFattura 57 produces "... AND KFATTURA=57".
    ''' </summary>
    Private Function calcDatiCOGEFatFor_DeleteDatiImp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            Dim Stringa As String = "DELETE FROM dt_fatfor_coim WHERE " & _
                                     "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & CStr(KFattura)
            Dim Command As New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Concatenating "" turns a Nothing company into an empty string, so the single ?
            ' placeholder is never bound to null.
            Command.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            If Command.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE_dt_fatfor_coim_" & CStr(KFattura))
            End If
            Return True
        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the tax rows first and then the main rows of the same invoice, using the same company
    ''' filter. If the tax delete fails, the dt_fatfor_coge rows are left untouched. Both deletes
    ''' run in the caller's transaction, so the caller decides whether to roll back.
    ''' </summary>
    Private Function calcDatiCOGEFatFor_DeleteDati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            'Cancelliamo le voci delle imposte
            If calcDatiCOGEFatFor_DeleteDatiImp(DBdata, DBdataTran, KFattura) = False Then
                Throw New Exception("er_calcDatiCOGEFatFor_DeleteDatiImp_" & CStr(KFattura))
            End If
            'Cancellazione
            Dim Stringa As String = "DELETE FROM dt_fatfor_coge WHERE " & _
                                     "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=" & CStr(KFattura)
            Dim Command As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            If Command.ExecuteNonQuery < 0 Then
                Throw New Exception("er_DELETE_dt_fatfor_coge_" & CStr(KFattura))
            End If
            Return True
        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one dt_fatfor_coge row and returns its CHIAVE. It returns 0 if the read-back yields
    ''' an empty value and -1 on any error. Text values pass through Utility.ValidateString with
    ''' MatchType.Alphanumeric before being quoted into the SQL. Only the session, user and program
    ''' are bound as parameters, in the order of the three ? placeholders.
    ''' </summary>
    Private Function calcDatiCOGEFatFor_insertDati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal kFattura As Integer, ByVal contoClie As String, ByVal ControPartita As String, _
                                                 ByVal Importo As Decimal, ByVal Imposte As Decimal, ByVal codIva As String, _
                                                 ByVal contoIva As String, ByVal omaggio As Boolean, _
                                                 ByVal ImportoVA As Decimal, ByVal ImposteVA As Decimal, _
                                                 ByVal StornoAcc As Boolean) As Integer
        Try
            'Insert into
            Dim Stringa As String = "INSERT INTO dt_fatfor_coge (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Stringa = Stringa & "KFATTURA,CONTOCLIE,CONTROPARTITA,IMPORTO,IMPOSTA,CODIVA,CONTOIVA,OMAGGIO,IMPORTOVA,IMPOSTAVA,STORNOACC)"
            Stringa = Stringa & " VALUES(0,?,'',"
            Stringa = Stringa & "CURRENT_TIMESTAMP,?,?,"
            Stringa = Stringa & "'" & Utility.ValidateString(Login.Azienda, MatchType.Alphanumeric) & "','',"
            ' The new key is one more than the current maximum across the whole table (all
            ' companies), or 1 when the table is empty.
            Stringa = Stringa & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_coge AS NEWK),"
            Stringa = Stringa & CStr(kFattura) & ","
            Stringa = Stringa & "'" & Utility.ValidateString(contoClie, MatchType.Alphanumeric) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(ControPartita, MatchType.Alphanumeric) & "',"
            ' Math.Round on a Decimal rounds half to even, so 2.345 becomes 2.34 and 1234.567
            ' becomes 1234.57. Under a culture with a decimal comma, ToString gives "1234,57", and
            ' the Replace turns it into the SQL literal 1234.57.
            Stringa = Stringa & Round(Importo, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Round(Imposte, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & "'" & Utility.ValidateString(codIva, MatchType.Alphanumeric) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(contoIva, MatchType.Alphanumeric) & "',"
            Stringa = Stringa & Utility.Convert_BooleanToInt(omaggio) & ","
            Stringa = Stringa & Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Round(ImposteVA, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Utility.Convert_BooleanToInt(StornoAcc) & ")"
            Dim Command As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_fatfor_coge")
            End If
            ' Ritorno stays 0 when the read-back gives an empty string.
            Dim Ritorno As Integer = 0
            ' The key is recovered as the highest CHIAVE stamped with this session's ID. This is
            ' the row just inserted only while no row with a higher key carries the same session
            ' ID.
            Stringa = "SELECT MAX(CHIAVE) FROM dt_fatfor_coge WHERE USERINUSE=?"

            Command = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim Chiave$ = CStr(Command.ExecuteScalar & "")
            If Chiave <> "" Then
                Ritorno = Integer.Parse(Chiave)
            End If
            Return Ritorno

        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the four amounts and the audit fields of one dt_fatfor_coge row found by CHIAVE.
    ''' Accounts, VAT code and flags are left as they are. Anything other than exactly one updated
    ''' row, such as a missing key, logs and returns False.
    ''' </summary>
    Private Function calcDatiCOGEFatFor_ModifyDati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal KRiga As Integer, _
                                                 ByVal Importo As Decimal, ByVal Imposte As Decimal, _
                                                 ByVal ImportoVA As Decimal, ByVal ImposteVA As Decimal) As Boolean
        Try
            Dim Stringa As String = "UPDATE dt_fatfor_coge SET "
            ' The timestamp comes from the database clock, not from the client.
            Stringa = Stringa & " PWDATA=CURRENT_TIMESTAMP,"
            Stringa = Stringa & " PWUTENTE=?,"
            Stringa = Stringa & " PWPROGRAMMA=?,"
            Stringa = Stringa & " IMPORTO=" & Round(Importo, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & " IMPOSTA=" & Round(Imposte, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & " IMPORTOVA=" & Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & " IMPOSTAVA=" & Round(ImposteVA, 2).ToString.Replace(",", ".")
            Stringa = Stringa & " WHERE CHIAVE=" & CStr(KRiga)
            Dim Command As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_calcDatiCOGEFatFor_ModifyDati_" & CStr(KRiga))
            End If

            Return True
        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Tax-row counterpart of calcDatiCOGEFatFor_insertDati, writing to dt_fatfor_coim with no
    ''' client account, counter-account or omaggio columns. It uses the same MAX+1 key generation
    ''' and the same session-based read-back. It returns the new key, 0 when the read-back is empty,
    ''' or -1 on error.
    ''' </summary>
    Private Function calcDatiCOGEFatFor_insertDatiImp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal kFattura As Integer, _
                                                 ByVal Importo As Decimal, ByVal Imposte As Decimal, ByVal codIva As String, _
                                                 ByVal contoIva As String, _
                                                 ByVal ImportoVA As Decimal, ByVal ImposteVA As Decimal, _
                                                 ByVal StornoAcc As Boolean) As Integer
        Try
            'Insert into
            Dim Stringa As String = "INSERT INTO dt_fatfor_coim (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Stringa = Stringa & "KFATTURA,CODIVA,CONTOIVA,IMPORTO,IMPOSTA,IMPORTOVA,IMPOSTAVA,STORNOACC)"
            Stringa = Stringa & " VALUES(0,?,'',"
            Stringa = Stringa & "CURRENT_TIMESTAMP,?,?,"
            Stringa = Stringa & "'" & Utility.ValidateString(Login.Azienda, MatchType.Alphanumeric) & "','',"
            Stringa = Stringa & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_coim AS NEWK),"
            Stringa = Stringa & CStr(kFattura) & ","
            Stringa = Stringa & "'" & Utility.ValidateString(codIva, MatchType.Alphanumeric) & "',"
            Stringa = Stringa & "'" & Utility.ValidateString(contoIva, MatchType.Alphanumeric) & "',"
            ' Amounts are rounded and formatted the same way as in the coge insert, so both tables
            ' hold values to two decimals.
            Stringa = Stringa & Round(Importo, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Round(Imposte, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Round(ImportoVA, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Round(ImposteVA, 2).ToString.Replace(",", ".") & ","
            Stringa = Stringa & Utility.Convert_BooleanToInt(StornoAcc) & ")"
            Dim Command As New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_insert_dt_fatfor_coim")
            End If
            Dim Ritorno As Integer = 0
            ' As in the coge insert, the read-back filters on the session ID only, not on the
            ' invoice or the company.
            Stringa = "SELECT MAX(CHIAVE) FROM dt_fatfor_coim WHERE USERINUSE=?"

            Command = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim Chiave$ = CStr(Command.ExecuteScalar & "")
            If Chiave <> "" Then
                Ritorno = Integer.Parse(Chiave)
            End If
            Return Ritorno

        Catch ex As Exception
            'Scriviamo sul log
            Call Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
End Class
