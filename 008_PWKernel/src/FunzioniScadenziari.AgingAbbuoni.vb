' Keeps two kinds of records in the company database reached through Login.DBAziendaString: saved
' aging-search configurations in pw_conf_aging, and abbuoni in dt_scad_abb, each tied to a
' scadenza in dt_scad. Each public operation has a wrapper that opens its own connection and calls
' an overload taking a connection and transaction. The writing wrappers begin a transaction,
' commit on success and roll back on failure. The reading wrappers pass Nothing as the
' transaction. Inserting or deleting an abbuono also adjusts IMPABBUONO and PAGAMENTO on the
' scadenza and, for invoice scadenze, refreshes invoice payments in the same transaction. Errors
' are logged through Utility.LogRecord and reported as False, Nothing or -1 instead of being
' rethrown.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Math

#End Region

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Runs the delete in its own transaction, so the configuration row is either removed and
    ''' committed or left untouched.
    ''' </summary>
    Public Function EliminaRicercaAging(ByVal KSearch As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The overload reports failure by returning False instead of throwing, so the result
            ' is turned into an exception here to reach the rollback in the Catch.
            If EliminaRicercaAging(DBData, DBDataTran, KSearch) = False Then Throw New Exception("er_EliminaRicercaAging")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection or beginning the transaction
            ' failed, so there is nothing to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Leaves commit and rollback to the caller; a False result means the caller's transaction
    ''' should be rolled back.
    ''' </summary>
    Public Function EliminaRicercaAging(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KSearch As Integer) As Boolean

        Try
            Dim Ncmd As Integer = 0

            Dim coll_to_err As New StringCollection
            coll_to_err.Add("CHIAVE=" & KSearch)
            ' Deletes by the single condition CHIAVE=KSearch; only a negative count is treated as
            ' an error, so a key that matches no row still returns True.
            Ncmd = Utility.DeleteRecord(DBData, DBDataTran, "pw_conf_aging", coll_to_err, True)
            If Ncmd < 0 Then Throw New Exception("er_delete")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clearing the old default and setting the new one share a transaction, so a failure in either
    ''' step restores the previous default on rollback.
    ''' </summary>
    Public Function ImpostaDefaultRicercaAging(ByVal KSearch As Integer, ByVal TipoScadenziario As TipoScadenziario) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If ImpostaDefaultRicercaAging(DBData, DBDataTran, KSearch, TipoScadenziario) = False Then Throw New Exception("er_ImpostaDefaultRicercaAging " & KSearch)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Clears CONFDEFAULT only within the given TipoScadenziario and then sets it on KConf, so each
    ''' scadenziario type keeps its own default.
    ''' </summary>
    Public Function ImpostaDefaultRicercaAging(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KConf As Integer, ByVal TipoScadenziario As TipoScadenziario) As Boolean

        Try
            Dim st_sql As String
            st_sql = "UPDATE pw_conf_aging SET"
            st_sql &= " CONFDEFAULT = 0"
            st_sql &= " WHERE TIPOSCADENZIARIO = " & CInt(TipoScadenziario) & " AND CONFDEFAULT = 1"
            Dim DBCommand As New OdbcCommand(st_sql, DBData, DBDataTran)
            ' Clears any current default of this TipoScadenziario. Finding none or several rows
            ' is accepted, so a new default can be set either way.
            If DBCommand.ExecuteNonQuery() < 0 Then Throw New Exception("er_ImpostaDefaultConfigurazioneAging 0")

            st_sql = "UPDATE pw_conf_aging SET"
            st_sql &= " CONFDEFAULT = 1"
            st_sql &= " WHERE CHIAVE = " & KConf
            DBCommand = New OdbcCommand(st_sql, DBData, DBDataTran)
            ' Exactly one row must match KConf. A missing key throws after the old default was
            ' already cleared, and the caller's rollback is what restores it.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ImpostaDefaultConfigurazioneAging 1")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Riempie struttura Abbuono
    ''' </summary>
    ''' <param name="RigheDati">enumeratore delle righe del datasource</param>
    Private Function RiempiStrutturaAbbuono(ByVal RigheDati As IEnumerator) As Abbuono
        ' Reads the row at the enumerator's current position, so the caller must already have
        ' called MoveNext. Any column that fails to convert, such as a DBNull, makes this return
        ' Nothing.
        Try
            Dim ObjAbbuono As New Abbuono
            ObjAbbuono.Chiave = CInt(RigheDati.Current.Item("CHIAVE"))
            ObjAbbuono.ChiaveScadenza = CInt(RigheDati.Current.Item("CHIAVESCAD"))
            ObjAbbuono.Importo = CDec(RigheDati.Current.Item("IMPORTO"))
            ObjAbbuono.Cambio = CInt(RigheDati.Current.Item("CAMBIO"))
            ObjAbbuono.KRegCont = CStr(RigheDati.Current.Item("KREGCONT"))
            ObjAbbuono.DataDoc = CInt(RigheDati.Current.Item("DATADOC"))
            ObjAbbuono.DataReg = CInt(RigheDati.Current.Item("DATAREG"))
            Return ObjAbbuono
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un abbuono in formato struttura
    ''' </summary>
    Public Function RecuperaAbbuono(ByVal Chiave As Integer) As Abbuono
        ' Read-only lookup, so no transaction is begun; the Nothing passed below makes the
        ' overload build its command without one.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ObjReturn = RecuperaAbbuono(DBData, DBDataTran, Chiave)
            DBData.Close()
            Return ObjReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaAbbuono(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Abbuono
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAbbuono(DBdata, DBdataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un abbuono in formato struttura
    ''' </summary>
    ''' <param name="Chiave">chiave</param>
    Public Function RecuperaAbbuono(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Abbuono
        Try
            Dim ObjReturn As New Abbuono
            Dim Sql As String
            ' Matches rows whose DITTA is null, empty, or the current company, which is bound to
            ' the ? placeholder below.
            Sql = "SELECT * FROM dt_scad_abb WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBDataTran)
            End If
            ' Concatenating with "" passes an empty string instead of Nothing when Login.Azienda
            ' is unset.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBAdapt As New OdbcDataAdapter(Cmd)
            Dim TabDittaOriginal As New DataTable
            DBAdapt.Fill(TabDittaOriginal)
            Dim RigheDati As IEnumerator = TabDittaOriginal.Rows.GetEnumerator
            While RigheDati.MoveNext()
                ' Each row overwrites the previous one, so the last row read wins. With no row,
                ' the unfilled Abbuono built above is returned, and EliminaAbbuono treats a Chiave
                ' of zero or less as not found.
                ObjReturn = RiempiStrutturaAbbuono(RigheDati)
            End While
            Return ObjReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un array list degli abbuoni collegati al una chiave scadenza
    ''' </summary>
    Public Function RecuperaAbbuoniDaChiaveScadenza(ByVal ChiaveScadenza As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ObjReturn = RecuperaAbbuoniDaChiaveScadenza(DBData, DBDataTran, ChiaveScadenza)
            DBData.Close()
            Return ObjReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAbbuoniDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByVal ChiaveScadenza As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAbbuoniDaChiaveScadenza(DBdata, DBdataTran, ChiaveScadenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un array list degli abbuoni collegati al una chiave scadenza
    ''' </summary>
    Public Function RecuperaAbbuoniDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer) As ArrayList
        Try
            Dim Listato As New ArrayList
            Dim Sql As String
            ' Applies the same DITTA filter as RecuperaAbbuono, but keeps every matching row; an
            ' empty result gives an empty list, not Nothing.
            Sql = "SELECT * FROM dt_scad_abb WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVESCAD=" & ChiaveScadenza
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBAdapt As New OdbcDataAdapter(Cmd)
            Dim TabDittaOriginal As New DataTable
            DBAdapt.Fill(TabDittaOriginal)
            Dim RigheDati As IEnumerator = TabDittaOriginal.Rows.GetEnumerator
            While RigheDati.MoveNext()
                ' A row that RiempiStrutturaAbbuono could not convert is added as a Nothing entry,
                ' so callers iterating the list may meet Nothing items.
                Listato.Add(RiempiStrutturaAbbuono(RigheDati))
            End While
            Return Listato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna un array list degli abbuoni collegati al kregcont
    ''' </summary>
    Public Function RecuperaAbbuoniDaKregCont(ByVal KregCont As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ObjReturn = RecuperaAbbuoniDaKregCont(DBData, DBDataTran, KregCont)
            DBData.Close()
            Return ObjReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAbbuoniDaKregCont(ByRef DBdata As OdbcConnection, ByVal KregCont As Integer) As ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAbbuoniDaKregCont(DBdata, DBdataTran, KregCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Ritorna un array list degli abbuoni collegati al kregcont
    ''' </summary>
    Public Function RecuperaAbbuoniDaKregCont(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KregCont As Integer) As ArrayList
        Try
            Dim Listato As New ArrayList
            Dim Sql As String
            ' Selects by the accounting-registration key stored in KREGCONT instead of by the
            ' scadenza.
            Sql = "SELECT * FROM dt_scad_abb WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KREGCONT=" & KregCont
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBdata)
            Else
                Cmd = New OdbcCommand(Sql, DBdata, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim DBAdapt As New OdbcDataAdapter(Cmd)
            Dim TabDittaOriginal As New DataTable
            DBAdapt.Fill(TabDittaOriginal)
            Dim RigheDati As IEnumerator = TabDittaOriginal.Rows.GetEnumerator
            While RigheDati.MoveNext()
                Listato.Add(RiempiStrutturaAbbuono(RigheDati))
            End While
            Return Listato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un abbuono legato ad una chiave scadenza
    ''' </summary>
    Public Function InserisciAbbuono(ByVal ChiaveScadenza As Integer, ByVal Importo As Decimal, ByVal Cambio As Integer, ByVal DataDoc As Integer, ByVal DataReg As Integer) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ObjReturn = InserisciAbbuono(DBData, DBDataTran, ChiaveScadenza, Importo, Cambio, DataDoc, DataReg)

            ' The overload signals failure with -1, and a key of 0 is never valid, so anything not
            ' positive aborts the transaction.
            If ObjReturn <= 0 Then Throw New Exception("er_InserisciAbbuono")

            DBDataTran.Commit()
            DBData.Close()

            Return ObjReturn

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un abbuono legato ad una chiave scadenza
    ''' </summary>
    Public Function InserisciAbbuono(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer, ByVal Importo As Decimal, ByVal Cambio As Integer, ByVal DataDoc As Integer, ByVal DataReg As Integer) As Integer
        Try
            'aggiornamento dati dt_scad e prelevo i dati della scadenza che mi serviranno entrambe le operazioni
            Dim scad As Scadenza = PrelevaScadenza(DBData, DBDataTran, CStr(ChiaveScadenza))
            ' A Chiave of zero or less from PrelevaScadenza means the scadenza was not found, so
            ' nothing is inserted.
            If scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ChiaveScadenza)

            Dim sql As String = "INSERT INTO dt_scad_abb(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVESCAD, IMPORTO, CAMBIO, KREGCONT,DATADOC,DATAREG)VALUES"
            ' The new CHIAVE is computed in the INSERT as MAX(CHIAVE)+1, or 1 when the table is
            ' empty. Amounts are rounded to 2 decimals and any comma is turned into a dot so the
            ' literal is valid SQL whatever the culture. KREGCONT starts at 0.
            sql &= "(0, ?, '', CURRENT_TIMESTAMP, '', '', ?, ''," & _
                    " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_scad_abb AS NEWK)," & _
                    ChiaveScadenza & "," & Round(Importo, 2).ToString.Replace(",", ".") & "," & Round(CDec(Cambio), 2).ToString.Replace(",", ".") & "," & _
                    "0," & DataDoc & "," & DataReg & ")"
            Dim DBCommand As New OdbcCommand(sql, DBData, DBDataTran)
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(sql, DBData)
            Else
                DBCommand = New OdbcCommand(sql, DBData, DBDataTran)
            End If
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            If DBCommand.ExecuteNonQuery < 1 Then Throw New Exception("er_InserisciAbbuono")

            'recupero la chiave appena inserita
            sql = "SELECT MAX(CHIAVE) FROM dt_scad_abb WHERE USERINUSE = ?"
            DBCommand = New OdbcCommand(sql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.ExecuteScalar()

            Dim KreturnA As Integer = 0
            ' The session's highest CHIAVE is taken as the key just inserted. A null result leaves
            ' KreturnA at 0, which raises below.
            Dim sKA As String = (DBCommand.ExecuteScalar & "").trim
            If sKA <> "" Then KreturnA = Integer.Parse(sKA)
            If KreturnA <= 0 Then Throw New Exception("er_recuperachiave_abbuono")

            'calcolo lo stato della scadenza
            Dim statoP As String = "N"
            ' Compares the residual due, including this abbuono, with zero. For example, with
            ' Importo 100, TotalePagato 60, ImportoAbbuono 0 and a new abbuono of 40, the residual
            ' is 0, so the state is 'P' ('A' for causale ANT). An abbuono of 30 leaves 10, giving
            ' 'Z', as does any residual other than zero.
            If scad.Importo - scad.TotalePagato - scad.ImportoAbbuono - Importo = 0 Then
                If scad.Causale = "ANT" Then
                    statoP = "A"
                Else
                    statoP = "P"
                End If
            Else
                statoP = "Z"
            End If

            'aggiornamento alla scadenza
            sql = "UPDATE dt_scad SET "
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            ' IMPABBUONO is incremented in SQL instead of being overwritten, so earlier abbuoni on
            ' the same scadenza stay counted.
            sql &= " PAGAMENTO='" & statoP & "',IMPABBUONO =IMPABBUONO+ " & Round(Importo, 6).ToString.Replace(",", ".") & " WHERE CHIAVE = " & ChiaveScadenza
            DBCommand = New OdbcCommand(sql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If DBCommand.ExecuteNonQuery < 1 Then Throw New Exception("er_update")

            'se abbiamo modificato una scadenza di fatture allora aggiorniamo il tabellone pagamenti fatture
            If scad.ChiaveFattura > 0 Then
                ' Only scadenze linked to an invoice trigger the invoice payment refresh; its
                ' failure aborts the whole insert through the caller's rollback.
                If Not AggiornaPagamentoFattura(DBData, DBDataTran, CInt(scad.ChiaveFattura), True, scad.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura")
            End If

            Return KreturnA

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Elimina eventualmente la registrazione contabile legata ad un abbuono e poi elimina l'abbuono
    ''' </summary>
    Public Function EliminaAbbuono(ByVal KAbbuono As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If EliminaAbbuono(DBData, DBDataTran, KAbbuono, EliminaRegContabilita) = False Then Throw New Exception("er_EliminaAbbuono_" & KAbbuono)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Elimina un abbuono
    ''' </summary>
    ''' <param name="EliminaRegContabilita">Se true elimina la registrazione contabile legata all'abbuono.</param>
    Public Function EliminaAbbuono(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KAbbuono As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Try
            'recupero l'abbuono da eliminare
            Dim ObjAbbuono = RecuperaAbbuono(DBdata, DBDataTran, KAbbuono)
            ' Also catches a missing abbuono: RecuperaAbbuono returns an unfilled Abbuono when no
            ' row matches, and Nothing on error, which throws here and ends in False.
            If ObjAbbuono.Chiave <= 0 Then Throw New Exception("er_RecuperaAbbuono_" & KAbbuono)
            'cancello l'abbuono
            If EliminaAbbuono(DBdata, DBDataTran, ObjAbbuono, EliminaRegContabilita) = False Then Throw New Exception("er_EliminaAbbuono_" & ObjAbbuono.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Elimina un abbuono
    ''' </summary>
    ''' <param name="EliminaRegContabilita">Se true elimina la registrazione contabile legata all'abbuono.</param>
    Public Function EliminaAbbuono(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjAbbuono As Abbuono, ByVal EliminaRegContabilita As Boolean) As Boolean
        ' Order matters: the accounting registration is removed first, then the abbuono row, then
        ' the scadenza is updated from the amount held in ObjAbbuono.
        Try
            Dim ObjContabilita As New FunzioniContabilita(Login)

            'elimino l'eventuale registrazione contabile associata
            If EliminaRegContabilita Then
                ' Rows written by InserisciAbbuono start with KREGCONT 0, so for them this step is
                ' skipped unless the column was set afterwards.
                If ObjAbbuono.KRegCont > 0 Then
                    If ObjContabilita.EliminaRegistrazione(DBdata, DBDataTran, CInt(ObjAbbuono.KRegCont), True, False, False, False, False, True, False, False, False) = False Then Throw New Exception("er_EliminaRegistrazioneAbbuono_" & ObjAbbuono.KRegCont)
                End If
            End If

            Dim coll_to_err As New StringCollection
            coll_to_err.Add("CHIAVE=" & ObjAbbuono.Chiave)
            Dim Ncmd As Integer = Utility.DeleteRecord(DBdata, DBDataTran, "dt_scad_abb", coll_to_err, True)
            ' Exactly one row must be deleted; zero means the key no longer exists and aborts the
            ' operation.
            If Ncmd <> 1 Then Throw New Exception("er_EliminaAbbuono_" & ObjAbbuono.Chiave)

            'modifico stato e importo liquidato della scadenza
            Dim scad As Scadenza = PrelevaScadenza(DBdata, DBDataTran, CStr(ObjAbbuono.ChiaveScadenza))
            If scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ObjAbbuono.ChiaveScadenza)

            ' Payments plus abbuoni left after removing this one. For example, TotalePagato 0,
            ' ImportoAbbuono 40 and an abbuono of 40 give 0, so the state is 'N'; with
            ' TotalePagato 60 the result is 60, giving 'Z'.
            Dim SaldoS As Decimal = scad.TotalePagato + scad.ImportoAbbuono - ObjAbbuono.Importo

            Dim sql As String = "UPDATE dt_scad SET"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            sql &= " IMPABBUONO=IMPABBUONO - " & Round(ObjAbbuono.Importo, 6).ToString.Replace(",", ".") & ","
            ' A scadenza with an effetto key is always set to 'Z', whatever SaldoS is.
            If scad.ChiaveEffetto > 0 Then
                sql &= " PAGAMENTO='Z'"
            Else

                If SaldoS <> 0 Then
                    'se non l'ha insoluto e non lo ha portato allora mettiamo la scadenza a pagamento parziale altrimenti la mettiamo a pagamento nullo
                    sql &= "PAGAMENTO='Z'"
                Else
                    sql &= "PAGAMENTO='N'"
                End If
            End If
            sql &= " WHERE CHIAVE =" & scad.Chiave
            Dim DBCommand As New OdbcCommand(sql, DBdata, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The scadenza was just found by PrelevaScadenza, so updating no row is treated as a
            ' failure and rolls back the deletion.
            If DBCommand.ExecuteNonQuery < 1 Then Throw New Exception("er_update")

            'se abbiamo modificato una scadenza di fatture allora aggiorniamo il tabellone pagamenti fatture
            If scad.ChiaveFattura > 0 Then
                ' Keeps the invoice payment data in step with the reduced IMPABBUONO, as
                ' InserisciAbbuono does after an insert.
                If Not AggiornaPagamentoFattura(DBdata, DBDataTran, CInt(scad.ChiaveFattura), True, scad.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
