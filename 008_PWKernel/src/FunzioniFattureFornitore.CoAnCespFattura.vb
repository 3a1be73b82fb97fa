' Reads, groups, splits and deletes the analytic-account (coan) lines and the asset (cesp) lines
' that belong to a supplier invoice, through ODBC on the company database. Most public operations
' come as overload chains. The shortest overload opens its own connection from
' Login.DBAziendaString, and a Finally block closes it. The middle overload passes Nothing as the
' transaction. The longest overload does the work and can join the caller's transaction. Every row
' query is filtered by invoice key and by company, where DITTA is null, empty or Login.Azienda.
' Errors are logged with Utility.LogRecord and returned as Nothing or False instead of being
' rethrown, so callers must check the result.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

#Region "Proprieta'"

#End Region

#Region "Conto Analitico"

    ''' <summary>
    ''' Builds one CoAnFattura for each row of the invoice, highest CHIAVE first. An empty list
    ''' means no rows and Nothing means the read failed, so callers can tell the two apart.
    ''' </summary>
    Public Function RecuperaListaCoAnFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattura As Integer) As ArrayList
        Try
            Dim Lista As ArrayList = New ArrayList
            ' KFattura is an Integer and is concatenated into the SQL, so only the company code
            ' needs a parameter. Rows whose DITTA is null or empty match whatever company is
            ' logged in.
            Dim Codice As String = "SELECT * FROM dt_fatfor_coan WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KFATTURA = " & KFattura & " ORDER BY CHIAVE DESC"
            Dim com As OdbcCommand = Nothing
            ' When a transaction is active, the command is enlisted in it, so the read runs inside
            ' that transaction and sees its uncommitted inserts and deletes.
            If DBDataTran IsNot Nothing Then
                com = New OdbcCommand(Codice, DBData, DBDataTran)
            Else
                com = New OdbcCommand(Codice, DBData)
            End If
            ' ODBC binds ? markers by position, so the parameter name has no effect. Appending ""
            ' turns a Nothing company into an empty string instead of a null parameter.
            com.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da = New OdbcDataAdapter(com)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)

            ' The enumerator itself is passed to the mapper, which reads the row through Current,
            ' so MoveNext must come before each call.
            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Lista.Add(RiempiStrutturaCoAnFattura(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCoAnFatturaRaggrConto(KFattura As Integer, EscludiContoClie As Boolean) As Dictionary(Of String, ArrayList)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ritorno As Dictionary(Of String, ArrayList) = RecuperaListaCoAnFatturaRaggrConto(DBData, KFattura, EscludiContoClie)
            DBData.Close()
            Return Ritorno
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
    ''' Runs the grouped read outside any transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function RecuperaListaCoAnFatturaRaggrConto(ByRef DBData As OdbcConnection, KFattura As Integer, EscludiContoClie As Boolean) As Dictionary(Of String, ArrayList)
        Try
            Return RecuperaListaCoAnFatturaRaggrConto(DBData, Nothing, KFattura, EscludiContoClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's coan rows keyed by trimmed CONTROPARTITA. For example, rows with
    ''' CONTROPARTITA "601 ", "601" and "702" give key "601" with two items and key "702" with one
    ''' item.
    ''' </summary>
    Public Function RecuperaListaCoAnFatturaRaggrConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattura As Integer, EscludiContoClie As Boolean) As Dictionary(Of String, ArrayList)
        Try
            Dim Lista As Dictionary(Of String, ArrayList) = New Dictionary(Of String, ArrayList)
            ' There is no ORDER BY, so the order of items inside each group is whatever order the
            ' database returns.
            Dim Codice As String = "SELECT * FROM dt_fatfor_coan WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KFATTURA = " & KFattura
            ' The test is CONTOCLIE='' and not IS NULL, so rows where CONTOCLIE is NULL are
            ' excluded as well as rows that have a value.
            If EscludiContoClie Then
                Codice &= " AND CONTOCLIE=''"
            End If

            Dim com As OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                com = New OdbcCommand(Codice, DBData, DBDataTran)
            Else
                com = New OdbcCommand(Codice, DBData)
            End If
            com.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da = New OdbcDataAdapter(com)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)

            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                If Not Lista.ContainsKey((RigheDati.Current("CONTROPARTITA") & "").Trim) Then
                    Dim temp As New ArrayList
                    temp.Add(RiempiStrutturaCoAnFattura(RigheDati))
                    Lista.Add((RigheDati.Current("CONTROPARTITA") & "").Trim, temp)
                Else
                    Dim TempLista As ArrayList = Lista.Item((RigheDati.Current("CONTROPARTITA") & "").Trim)
                    TempLista.Add(RiempiStrutturaCoAnFattura(RigheDati))
                End If
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Function che suddivide le voci di conto analitico della fattura tra le combinazioni indicate
    ''' (conto;centro di costo;voce di costo;strategia) e segna la fattura come suddivisa.
    ''' </summary>
    Public Function SuddividiVociCoan(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjfatFor As TestataFatturaFornitore, CombiPerIns As Dictionary(Of String, Decimal)) As Boolean
        ' CombiPerIns maps keys of the form "conto;cdc;vdc;strategia" to amounts in the main
        ' currency. One coan row is inserted for each entry, and then the invoice header is
        ' flagged as split. Everything runs in the caller's transaction, so any False result
        ' should lead to a rollback.
        Try
            Dim TempConto As String = ""
            Dim TempCdc As String = ""
            Dim TempVdc As String = ""
            Dim TempStrategia As String = ""
            Dim TempAmountValMain As Decimal = 0
            Dim TempAmountValLoc As Decimal = 0
            '--Faccio il calcolo di tutte le righe  installazione 
            '-Cont,centroc,vocec,strategia:xxx;importo
            For Each ItemIns As KeyValuePair(Of String, Decimal) In CombiPerIns
                ' Each key must split into at least four parts. A shorter key raises
                ' IndexOutOfRangeException, which ends in the Catch and returns False. Parts after
                ' the fourth are ignored.
                TempConto = (ItemIns.Key & "").Trim.Split(";"c)(0)
                TempCdc = (ItemIns.Key & "").Trim.Split(";"c)(1)
                TempVdc = (ItemIns.Key & "").Trim.Split(";"c)(2)
                TempStrategia = (ItemIns.Key & "").Trim.Split(";"c)(3)
                TempAmountValMain = ItemIns.Value
                ' The local amount is the main amount divided by the exchange rate, rounded to 6
                ' decimals with halves rounded away from zero. For example, 100 / 1.2 = 83.333333.
                ' A Cambio of zero throws DivideByZeroException, and the method returns False.
                TempAmountValLoc = Convert.ToDecimal(Math.Round(TempAmountValMain / ObjfatFor.Cambio, 6, MidpointRounding.AwayFromZero))

                ' A result of zero or less from the insert counts as failure. The exception stops
                ' the loop, and the rows inserted before it stay in the transaction until the
                ' caller commits or rolls back.
                If calcDatiCOANFatFor_insertDati(DBdata, DBdataTran, ObjfatFor.Chiave, "", TempConto, TempCdc, TempVdc, TempAmountValMain, TempAmountValLoc, TempStrategia) <= 0 Then
                    Throw New Exception("er_calcDatiCOANObjfatFor_insertDati_Conto_" & TempConto & "_Cdc_" & TempCdc & "_Vdc_" & TempVdc)
                End If
            Next

            Dim strSql As String

            ' The same statement stamps the audit columns (timestamp, user, program) and sets
            ' ESEGUITOSUDDCOAN=1, so the flag and the audit data always change together.
            strSql = "UPDATE dt_fatfor_head"
            strSql += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSql += " PWUTENTE=?,"
            strSql += " PWPROGRAMMA=?,"
            strSql += " ESEGUITOSUDDCOAN=1"

            strSql += " WHERE CHIAVE=" & ObjfatFor.Chiave
            Dim cmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one header row must change. Zero rows (unknown key) or more than one both
            ' raise an error, so the invoice is never half-flagged.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_EseguitoSuddCoanFattura_" & ObjfatFor.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction, so each single delete takes effect as it runs. A
    ''' failure partway through leaves the earlier rows deleted.
    ''' </summary>
    Public Function EliminaCoAnDaKFattura(KFattura As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ritorno As Boolean = EliminaCoAnDaKFattura(DBData, KFattura)
            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes outside any transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function EliminaCoAnDaKFattura(ByRef DBData As OdbcConnection, KFattura As Integer) As Boolean
        Try
            Return EliminaCoAnDaKFattura(DBData, Nothing, KFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the invoice's coan rows and then deletes them one at a time by CHIAVE, inside the
    ''' given transaction when there is one. The first failed delete throws, so later rows are not
    ''' touched.
    ''' </summary>
    Public Function EliminaCoAnDaKFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattura As Integer) As Boolean
        Try
            Dim lista As ArrayList = RecuperaListaCoAnFattura(DBData, DBDataTran, KFattura)
            ' A Nothing list means the read failed. Turning it into an exception stops it from
            ' being treated as an invoice with nothing to delete.
            If lista Is Nothing Then
                Throw New Exception("er_RecuperaListaCoAnFattura_" & KFattura)
            End If
            ' When the invoice has zero coan rows, nothing is deleted and the method still returns
            ' True.
            If Not lista Is Nothing AndAlso Not lista Is System.DBNull.Value AndAlso lista.Count > 0 Then
                For Each Riga As CoAnFattura In lista
                    If Not EliminaCoAnFattura(DBData, DBDataTran, Riga.Chiave) Then
                        Throw New Exception("er_EliminaCoAnFattura_" & Riga.Chiave)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one coan row in a transaction that it owns. It commits only when the inner delete
    ''' reports success and rolls back on any other path.
    ''' </summary>
    Public Function EliminaCoAnFattura(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaCoAnFattura(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaCoAnFattura")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' tried only when a transaction was actually started.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Utility.DeleteRecord receives the key as "CHIAVE=n" conditions, and its return value is
    ''' compared with 1. A row that is already gone gives 0 and is reported as failure.
    ''' </summary>
    Public Function EliminaCoAnFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim RecordKey As Specialized.StringCollection = New Specialized.StringCollection()
            RecordKey.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, DBTable.CoAnFattura, RecordKey) <> 1 Then
                Throw New Exception("er_EliminaCoAnFattura_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Cespiti Fattura"

    ''' <summary>
    ''' Copies the current row's columns, read by name, into a CespFattura. If any assignment fails
    ''' to convert, the method returns Nothing, and the caller adds that Nothing to its list as an
    ''' item.
    ''' </summary>
    Private Function RiempiStrutturaCespFattura(RigheDati As IEnumerator) As CespFattura
        Try
            Return New CespFattura With {
            .Chiave = RigheDati.Current("CHIAVE"),
            .KFattura = RigheDati.Current("KFATTURA"),
            .Contropartita = RigheDati.Current("CONTROPARTITA"),
            .CespiteRif = RigheDati.Current("CESPITERIF"),
            .Qta = RigheDati.Current("QTA"),
            .Importo = RigheDati.Current("IMPORTO"),
            .CostoAgg = RigheDati.Current("COSTOAGG")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for the asset read and closes it in Finally on every path.
    ''' </summary>
    Public Function RecuperaListaCespDaKFattura(KFattura As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ritorno As ArrayList = RecuperaListaCespDaKFattura(DBData, KFattura)
            DBData.Close()
            Return Ritorno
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
    ''' Reads the asset rows outside any transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function RecuperaListaCespDaKFattura(ByRef DBData As OdbcConnection, KFattura As Integer) As ArrayList
        Try
            Return RecuperaListaCespDaKFattura(DBData, Nothing, KFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice's asset rows, highest CHIAVE first. The same Nothing-versus-empty rule
    ''' as the coan read applies.
    ''' </summary>
    Public Function RecuperaListaCespDaKFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattura As Integer) As ArrayList
        Try
            Dim Lista As ArrayList = New ArrayList
            ' Uses the same company filter and integer concatenation as the coan query, but on the
            ' asset table.
            Dim Codice As String = "SELECT * FROM dt_fatfor_cesp WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KFATTURA = " & KFattura & " ORDER BY CHIAVE DESC"
            Dim com As OdbcCommand = Nothing
            If DBDataTran IsNot Nothing Then
                com = New OdbcCommand(Codice, DBData, DBDataTran)
            Else
                com = New OdbcCommand(Codice, DBData)
            End If
            ' The single ? marker is bound by position to the logged-in company, with "" replacing
            ' Nothing.
            com.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da = New OdbcDataAdapter(com)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)

            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Lista.Add(RiempiStrutturaCespFattura(RigheDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction, so asset rows deleted before a failure stay deleted.
    ''' </summary>
    Public Function EliminaCespDaKFattura(KFattura As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ritorno As Boolean = EliminaCespDaKFattura(DBData, KFattura)
            DBData.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes outside any transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function EliminaCespDaKFattura(ByRef DBData As OdbcConnection, KFattura As Integer) As Boolean
        Try
            Return EliminaCespDaKFattura(DBData, Nothing, KFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the invoice's asset rows and then deletes them one by one by CHIAVE. The first failure
    ''' throws and returns False, and the caller's transaction decides whether the earlier deletes
    ''' are kept.
    ''' </summary>
    Public Function EliminaCespDaKFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KFattura As Integer) As Boolean
        Try
            Dim lista As ArrayList = RecuperaListaCespDaKFattura(DBData, DBDataTran, KFattura)
            ' Turns a failed read into an error so it is not taken for an invoice with no assets.
            If lista Is Nothing Then
                Throw New Exception("er_RecuperaListaCespDaKFattura_" & KFattura)
            End If
            If Not lista Is Nothing AndAlso Not lista Is System.DBNull.Value AndAlso lista.Count > 0 Then
                For Each Riga As CespFattura In lista
                    If Not EliminaCespFattura(DBData, DBDataTran, Riga.Chiave) Then
                        Throw New Exception("er_EliminaCespFattura_" & Riga.Chiave)
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one asset row in a transaction that it owns, committing on success and rolling back
    ''' on any failure.
    ''' </summary>
    Public Function EliminaCespFattura(Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaCespFattura(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaCespFattura")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' A rollback is tried only when BeginTransaction actually returned a transaction.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The delete must affect exactly one row of the asset table. Zero rows, such as a key that is
    ''' already deleted, raise an error and return False.
    ''' </summary>
    Public Function EliminaCespFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim RecordKey As Specialized.StringCollection = New Specialized.StringCollection()
            RecordKey.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, DBTable.CespFattura, RecordKey) <> 1 Then
                Throw New Exception("er_EliminaCespFattura_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
