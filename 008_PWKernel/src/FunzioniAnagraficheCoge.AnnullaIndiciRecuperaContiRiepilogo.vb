' Deletes, cancels, restores and links balance-sheet indices, and reads summary accounts, always
' restricted to rows of the current company (Login.Azienda) or rows with no company. Most
' operations come as a pair: a public overload opens its own connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes connection and
' transaction, then commits or rolls back. The inner overload builds the WHERE conditions, runs
' the statement, and on any error logs it and returns False, so the outer one can roll back. Read
' methods chain the other way: connection-only overloads pass Nothing as the transaction, and the
' innermost one decides whether to bind the command to it.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Gives the two deletes in the inner overload one transaction, so a model and its columns are
    ''' removed together or not at all. If Open or BeginTransaction fails, DBdataTran is still
    ''' Nothing and the Catch skips the rollback.
    ''' </summary>
    Public Function EliminaModVisIndice(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload has already logged its own error and returns False instead of
            ' throwing. Raising here sends control to the Catch, so the rollback happens and the
            ' failure is logged a second time.
            If Not EliminaModVisIndice(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaModVisIndice_" & Chiave)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            ' On success the connection was already closed inside the Try, so this only acts on
            ' the failure path.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The model delete must remove exactly one row. Zero rows (the key is missing or belongs to
    ''' another company) counts as failure, and so does more than one. The column delete accepts any
    ''' count of zero or more, so a model without columns still succeeds. Shared rows with an empty
    ''' or NULL DITTA match the company condition and are deleted too.
    ''' </summary>
    Public Function EliminaModVisIndice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim WhereClause As New Specialized.StringCollection From {
                String.Concat("(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "')"),
                String.Concat("CHIAVE = ", Chiave)
            }
            ' Example: key 5 present once gives a result of 1 and the method goes on to the
            ' columns. If key 5 is absent the result is 0, the method throws and returns False,
            ' and the caller rolls back.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_indicidibilancio_modelli", WhereClause, True) <> 1 Then
                Throw New Exception(String.Concat("er_EliminaModVisIndice_", Chiave))
            End If
            WhereClause = New Specialized.StringCollection() From {
                String.Concat("(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "')"),
                String.Concat("CHIAVEMODELLO = ", Chiave)
            }
            ' Columns are tied to the model through CHIAVEMODELLO, which holds the model's CHIAVE.
            ' Only a negative result is treated as an error here.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_indicidibilancio_colonne", WhereClause, True) < 0 Then
                Throw New Exception(String.Concat("er_EliminaModVisIndice_Colonne_", Chiave))
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open/transaction/commit wrapper, for removing one column of a model.
    ''' </summary>
    Public Function EliminaColonnaModVisIndice(ChiaveColonna As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaColonnaModVisIndice(DBdata, DBdataTran, ChiaveColonna) Then
                Throw New Exception("er_EliminaColonnaModVisIndice_" & ChiaveColonna)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Exactly one column row with this CHIAVE must be removed. Any other count logs the error,
    ''' returns False, and makes the outer overload roll back.
    ''' </summary>
    Public Function EliminaColonnaModVisIndice(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveColonna As Integer) As Boolean
        Try
            Dim WhereClause As New Specialized.StringCollection
            WhereClause.Add(String.Concat("(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "')"))
            WhereClause.Add(String.Concat("CHIAVE = ", ChiaveColonna))
            If Utility.DeleteRecord(DBData, DBDataTran, "an_indicidibilancio_colonne", WhereClause, True) <> 1 Then
                Throw New Exception(String.Concat("er_EliminaColonnaModVisIndice_", ChiaveColonna))
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper running the restore in its own transaction; it is the counterpart of
    ''' AnnullaIndiceBilancio.
    ''' </summary>
    Public Function RipristinaIndiceBilancio(CodIndice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not RipristinaIndiceBilancio(DBdata, DBdataTran, CodIndice) Then
                Throw New Exception("er_RipristinaIndice_" & CodIndice)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes an empty value for the STATO column to Utility.SetFlag. AnnullaIndiceBilancio passes
    ''' "A" through the same call, so the two methods differ only in that value.
    ''' </summary>
    Public Function RipristinaIndiceBilancio(DBData As OdbcConnection, DBDataTran As OdbcTransaction, CodIndice As String) As Boolean
        Try
            Dim WhereClause As New Specialized.StringCollection
            WhereClause.Add(String.Concat("(DITTA IS NULL OR DITTA ='' OR DITTA ='", Login.Azienda, "')"))
            ' A Nothing code becomes "" and single quotes are doubled before the code is embedded
            ' as a literal. For example, O'K is written as 'O''K'.
            WhereClause.Add(String.Concat("CODICE = '", If(CodIndice, "").Replace("'", "''"), "'"))
            ' The result must be exactly 1. If the same code exists both as a shared row and as a
            ' row of the current company, the condition matches both, the result is not 1, and the
            ' change is rolled back.
            If Utility.SetFlag(DBData, DBDataTran, "an_indicidibilancio", "", "STATO", WhereClause) <> 1 Then
                Throw New Exception(String.Concat("er_RipristinaIndice_", CodIndice))
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper running the cancellation in its own transaction.
    ''' </summary>
    Public Function AnnullaIndiceBilancio(CodIndice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not AnnullaIndiceBilancio(DBdata, DBdataTran, CodIndice) Then
                Throw New Exception("er_AnnullaIndice_" & CodIndice)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function AnnullaIndiceBilancio(DBData As OdbcConnection, DBDataTran As OdbcTransaction, CodIndice As String) As Boolean
        Try
            Dim WhereClause As New Specialized.StringCollection
            WhereClause.Add(String.Concat("(DITTA IS NULL OR DITTA ='' OR DITTA ='", Login.Azienda, "')"))
            WhereClause.Add(String.Concat("CODICE = '", If(CodIndice, "").Replace("'", "''"), "'"))
            ' The only difference from the restore is the "A" value passed for STATO. The
            ' exactly-one rule is the same.
            If Utility.SetFlag(DBData, DBDataTran, "an_indicidibilancio", "A", "STATO", WhereClause) <> 1 Then
                Throw New Exception(String.Concat("er_AnnullaIndice_", CodIndice))
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with its own transaction. Its error text does not include the codes involved.
    ''' </summary>
    Public Function EliminaRifIndiceAConto(CodConto As String, TipoConto As TipologiaContoGeRiep, CodIndice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaRifIndiceAConto(DBdata, DBdataTran, CodConto, TipoConto, CodIndice) Then
                Throw New Exception("er_EliminaRifIndiceAConto")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes account-to-index links from dt_conti_indici. With only an account code, every index
    ''' of that account and type is unlinked. With only an index code, that index is unlinked from
    ''' every account. With both, just that pair is removed. Deleting zero rows still counts as
    ''' success.
    ''' </summary>
    Public Function EliminaRifIndiceAConto(DBData As OdbcConnection, DBDataTran As OdbcTransaction, CodConto As String, TipoConto As TipologiaContoGeRiep, CodIndice As String) As Boolean
        Try
            ' Requiring at least one code keeps the delete from matching every link of the
            ' company. In VB, a Nothing string compares equal to "", so Nothing is rejected here
            ' as well.
            If CodConto = "" AndAlso CodIndice = "" Then
                Throw New Exception("er_EliminaRifIndiceAConto")
            End If
            Dim WhereClause As New Specialized.StringCollection
            WhereClause.Add(String.Concat("(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "')"))
            If CodConto <> "" Then
                ' Account code and account type form a single condition. The enum is written as
                ' its integer, so a member with value 2 adds TIPOCONTO = 2.
                WhereClause.Add(String.Concat("CODICECONTO = '", Utility.ValidateString(Trim(CodConto), TelnoVan.TelnoVan.MatchType.SqlString), "' AND TIPOCONTO = ", CStr(CInt(TipoConto))))
            End If
            If CodIndice <> "" Then
                WhereClause.Add(String.Concat("CODICEINDICE = '", Utility.ValidateString(Trim(CodIndice), TelnoVan.TelnoVan.MatchType.SqlString), "'"))
            End If
            Return Utility.DeleteRecord(DBData, DBDataTran, "dt_conti_indici", WhereClause, True) >= 0
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with its own transaction. It throws only so that control reaches the rollback.
    ''' </summary>
    Public Function AggiungiRifIndiceAConto(CodConto As String, TipoConto As TipologiaContoGeRiep, CodIndice As String, DaEscludere As Boolean, IsDestinazione As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not AggiungiRifIndiceAConto(DBdata, DBdataTran, CodConto, TipoConto, CodIndice, DaEscludere, IsDestinazione) Then
                Throw New Exception("er_InserisciContoRiepilogo")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If Not IsNothing(DBdataTran) Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both codes are required. User, program, company and the two codes are bound as ODBC
    ''' positional ? parameters. ODBC ignores the names given to AddWithValue, so the order of the
    ''' Add calls must match the order of the placeholders in the column list.
    ''' </summary>
    Public Function AggiungiRifIndiceAConto(DBData As OdbcConnection, DBDataTran As OdbcTransaction, CodConto As String, TipoConto As TipologiaContoGeRiep, CodIndice As String, DaEscludere As Boolean, IsDestinazione As Boolean) As Boolean
        Try
            If CodConto = "" OrElse CodIndice = "" Then
                Throw New Exception("er_AggiungiRifIndiceAConto_valorevouto_" & CodConto & "_" & CodIndice)
            End If
            ' PWDATA comes from the database's CURRENT_TIMESTAMP. TipoConto goes into the text as
            ' a quoted integer, and the two Boolean flags are written as the integers returned by
            ' Utility.Convert_BooleanToInt.
            Dim StrSql As String = "INSERT INTO dt_conti_indici (PWDATA, PWUTENTE, PWPROGRAMMA,DITTA, CODICECONTO, TipoConto, CODICEINDICE,DAESCLUDERE,ISDESTINAZIONE) VALUES(CURRENT_TIMESTAMP,?, ?,?,?,'" & CStr(CInt(TipoConto)) & "',?," & CStr(Utility.Convert_BooleanToInt(DaEscludere)) & "," & CStr(Utility.Convert_BooleanToInt(IsDestinazione)) & ")"
            Dim Cmd As New OdbcCommand(StrSql, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@CODICECONTO", If(CodConto, ""))
            Cmd.Parameters.AddWithValue("@CODICEINDICE", If(CodIndice, ""))
            ' Exactly one row must be inserted; anything else fails and the caller rolls back.
            If Cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_INSERT INTO dt_conti_indici")
            End If
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether an index code exists for the current company or as a shared row. Any error
    ''' also returns False, so the caller cannot tell a failed query from a missing code. It uses
    ''' its own connection with no transaction.
    ''' </summary>
    Public Function ControllaEsistenzaCodice(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Cmd As New OdbcCommand("Select COUNT(*) FROM an_indicidibilancio WHERE (DITTA Is NULL Or DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICE = ?", DBdata)
            Cmd.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            ' COUNT(*) returns a single integer. A Nothing code was bound as "", which only
            ' matches rows whose CODICE is empty.
            Dim Conta As Integer = CInt(Cmd.ExecuteScalar())
            DBdata.Close()
            Return Conta > 0
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator is positioned on into a ContoRiepilogo, so the caller must
    ''' already have called MoveNext successfully. A DBNull in any of these columns makes CStr or
    ''' CInt throw; the error is logged and Nothing is returned for that row.
    ''' </summary>
    Private Function RiempiStrutturaContoRiepilogo(RigheDati As IEnumerator) As ContoRiepilogo
        Try
            Return New ContoRiepilogo With {
                .Codice = CStr(RigheDati.Current("CODICE")),
                .Piano = CInt(RigheDati.Current("PIANO")),
                .Stato = CStr(RigheDati.Current("STATO")),
                .Descrizione = CStr(RigheDati.Current("DESCRIZIONE")),
                .TipoConto = CType(CInt(RigheDati.Current("TIPOCONTO")), TipoConto),
                .Livello = CInt(RigheDati.Current("LIVELLO")),
                .CodContoRiepPadre = CStr(RigheDati.Current("CODCONTORIEPPADRE"))
            }
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and delegates. On error it closes in the Catch, and
    ''' Finally checks the state again.
    ''' </summary>
    Public Function RecuperaContoRiepilogo(Codice As String, Piano As Integer) As ContoRiepilogo
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Conto As ContoRiepilogo = RecuperaContoRiepilogo(DBdata, Codice, Piano)
            DBdata.Close()
            Return Conto
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            DBdata.Close()
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction so the innermost overload builds a command without one.
    ''' </summary>
    Public Function RecuperaContoRiepilogo(ByRef DBData As OdbcConnection, Codice As String, Piano As Integer) As ContoRiepilogo
        Try
            Return RecuperaContoRiepilogo(DBData, Nothing, Codice, Piano)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads only active accounts (STATO NULL or empty) with the given code and plan. No row and an
    ''' error both give Nothing.
    ''' </summary>
    Public Function RecuperaContoRiepilogo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String, Piano As Integer) As ContoRiepilogo
        Try
            Dim StrSql As String = "SELECT * FROM an_contiriep WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            ' The code is trimmed and passed through Utility.ValidateString before being put into
            ' the literal.
            StrSql = StrSql & " AND CODICE = '" & Utility.ValidateString(Trim(Codice), TelnoVan.TelnoVan.MatchType.SqlString) & "'"
            StrSql = StrSql & " AND PIANO=" & Piano
            Dim Cmd As OdbcCommand = Nothing
            ' In ADO.NET, a command on a connection with a pending local transaction must be given
            ' that transaction, so the transaction is attached whenever one is passed in.
            If IsNothing(DBDataTran) Then
                Cmd = New OdbcCommand(StrSql, DBData)
            Else
                Cmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Conto As ContoRiepilogo
            Conto = Nothing
            ' Each row overwrites the previous result, so only the last row is kept. If both a
            ' shared row and a company row match, the one returned last wins, and there is no
            ' ORDER BY to fix that order.
            While Righe.MoveNext()
                Conto = RiempiStrutturaContoRiepilogo(Righe)
            End While
            Return Conto
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns from inside the Try. The Finally closes the connection only after the inner overload
    ''' has filled and returned the list.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadri(Piano As Integer, Tipo As TipoConto, VisualSoloAttivi As Boolean, Optional FiltroContoRiep As String = "") As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return RecuperaContiRiepilogoPadri(DBdata, Piano, Tipo, VisualSoloAttivi, FiltroContoRiep)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            DBdata.Close()
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction to the innermost overload.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadri(ByRef DBData As OdbcConnection, Piano As Integer, Tipo As TipoConto, VisualSoloAttivi As Boolean, Optional FiltroContoRiep As String = "") As ArrayList
        Try
            Return RecuperaContiRiepilogoPadri(DBData, Nothing, Piano, Tipo, VisualSoloAttivi, FiltroContoRiep)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the top-level summary accounts of a plan and type, ordered by code. The result is an
    ''' empty list when nothing matches and Nothing on error. A row that fails to map adds a Nothing
    ''' entry.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Piano As Integer, Tipo As TipoConto, VisualSoloAttivi As Boolean, Optional FiltroContoRiep As String = "") As ArrayList
        Try
            Dim Conti As New ArrayList
            Dim StrSql As String = "SELECT * FROM an_contiriep WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            If VisualSoloAttivi Then StrSql &= " AND (STATO IS NULL OR STATO = '') "
            If Trim(FiltroContoRiep) <> "" Then
                ' FiltroContoRiep is a comma-separated list of codes. For example, "A01,B02"
                ' becomes CODICE IN ('A01','B02'). Quotes are doubled before commas are replaced.
                ' Spaces around items are kept, so "A01, B02" looks for ' B02'.
                StrSql = StrSql & " AND CODICE IN ('" & Trim(FiltroContoRiep).ToString().Replace("'", "''").Replace(",", "','") & "')"
            End If
            ' Top-level means an empty parent code. A NULL parent does not equal '' in SQL, so
            ' such rows are excluded.
            StrSql &= " AND CODCONTORIEPPADRE = ''"
            StrSql = StrSql & " AND PIANO=" & Piano
            StrSql = StrSql & " AND TIPOCONTO=" & CInt(Tipo)
            StrSql &= " ORDER BY CODICE"
            Dim Cmd As OdbcCommand = Nothing
            If IsNothing(DBDataTran) Then
                Cmd = New OdbcCommand(StrSql, DBData)
            Else
                Cmd = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator()
            While Righe.MoveNext()
                Conti.Add(RiempiStrutturaContoRiepilogo(Righe))
            End While
            Return Conti
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and delegates; the connection is closed in Finally
    ''' after the list is built.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadriDaSezConto(Tipo As TipoConto, VisualSoloAttivi As Boolean, SezConto As SezConto, LivelloRiclassificato As Integer, Optional FiltroContoRiep As String = "", Optional FiltroContoGe As String = "") As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return RecuperaContiRiepilogoPadriDaSezConto(DBdata, Tipo, VisualSoloAttivi, SezConto, LivelloRiclassificato, FiltroContoRiep, FiltroContoGe)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            DBdata.Close()
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction to the overload that reads the configuration.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadriDaSezConto(ByRef DBData As OdbcConnection, Tipo As TipoConto, VisualSoloAttivi As Boolean, SezConto As SezConto, LivelloRiclassificato As Integer, Optional FiltroContoRiep As String = "", Optional FiltroContoGe As String = "") As ArrayList
        Try
            Return RecuperaContiRiepilogoPadriDaSezConto(DBData, Nothing, Tipo, VisualSoloAttivi, SezConto, LivelloRiclassificato, FiltroContoRiep, FiltroContoGe)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the three plan numbers PIANORICL1, PIANORICL2 and PIANORICL3 from the accounting
    ''' configuration, on the same connection and transaction. It then passes them to the overload
    ''' that takes them explicitly.
    ''' </summary>
    Public Function RecuperaContiRiepilogoPadriDaSezConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Tipo As TipoConto, VisualSoloAttivi As Boolean, SezConto As SezConto, LivelloRiclassificato As Integer, Optional FiltroContoRiep As String = "", Optional FiltroContoGe As String = "") As ArrayList
        Try
            Dim FunzPW As New FunzioniPegasoWeb(Login)
            ' CInt fails if a configured value cannot be converted to an integer. The error is
            ' logged and the method returns Nothing.
            Dim PianoRicl1 As Integer = CInt(FunzPW.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL1"))
            Dim PianoRicl2 As Integer = CInt(FunzPW.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL2"))
            Dim PianoRicl3 As Integer = CInt(FunzPW.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL3"))
            Return RecuperaContiRiepilogoPadriDaSezConto(DBData, DBDataTran, Tipo, VisualSoloAttivi, SezConto, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, FiltroContoRiep, FiltroContoGe)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
