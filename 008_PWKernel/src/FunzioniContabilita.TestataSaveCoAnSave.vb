' Reads and updates accounting rows in two tables: dt_coge_lg_save (header and journal rows) and
' dt_coge_lg_an_save (analytic cost rows). Most operations come as a pair of overloads. The short
' overload opens its own ODBC connection on Login.DBAziendaString, starts a transaction when it
' writes, and calls the overload that takes a connection and transaction; it then commits or rolls
' back. The inner overloads never commit. They report failure by logging and returning False,
' Nothing or -1, so a caller that chains several of them on one transaction must check every
' result itself. The ODBC "?" placeholders are bound by position, so AddWithValue calls must
' follow their order in the SQL.
Imports System.IO
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Standalone form of the KREGTESTATA update: it owns its connection and transaction, so the
    ''' change is committed alone. It returns False after logging and rolling back when the inner
    ''' update fails or anything throws.
    ''' </summary>
    Public Function AttribuisciKregTestataSave(ByVal Kreg As Integer, ByVal KRegTestata As Integer) As Boolean

        Dim DBOLEDB1 As New OdbcConnection
        Dim cTransaction As OdbcTransaction = Nothing

        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            cTransaction = DBOLEDB1.BeginTransaction
            ' The inner overload signals failure with False rather than an exception, so this
            ' throw is what routes a failed update into the Catch and its rollback.
            If (AttribuisciKregTestataSave(DBOLEDB1, cTransaction, Kreg, KRegTestata)) = False Then
                Throw New Exception("er_AttribuisciKregTestataSave_" & Kreg)
            End If
            ' Commit comes before Close. The Finally block closes the connection again only when
            ' it is still open, which happens when an exception skipped this line.
            cTransaction.Commit()
            DBOLEDB1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' cTransaction stays Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only if a transaction really began.
            If Not (cTransaction Is Nothing) Then
                cTransaction.Rollback()
            End If
            Return False
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets KREGTESTATA on the dt_coge_lg_save row whose CHIAVE equals Kreg and stamps it with
    ''' user, server timestamp and program. It works on the caller's connection and transaction and
    ''' leaves the commit to the caller.
    ''' </summary>
    Public Function AttribuisciKregTestataSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal KRegTestata As Integer) As Boolean

        Try
            Dim SQLStringa As String = "UPDATE dt_coge_lg_save"
            ' The two "?" placeholders are bound in the order of the AddWithValue calls below,
            ' PWUTENTE first and PWPROGRAMMA second. Reordering the SET clauses means reordering
            ' those calls too.
            SQLStringa &= " SET PWUTENTE=?,"
            SQLStringa &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLStringa &= " PWPROGRAMMA=?,"
            SQLStringa &= " KREGTESTATA=" & KRegTestata
            SQLStringa &= " WHERE CHIAVE=" & Kreg
            Dim CmdOleDb1 As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            ' Concatenating with "" turns a Nothing value into an empty string, so the parameter
            ' is never bound as null.
            CmdOleDb1.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdOleDb1.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Zero affected rows means no row has that CHIAVE, and that counts as failure. For
            ' example, Kreg 999 with no matching row makes ExecuteNonQuery return 0, the method
            ' returns False, and the wrapper rolls back.
            If (CmdOleDb1.ExecuteNonQuery()) <= 0 Then
                Throw New Exception("er_AttribuisciKregTestataSave_" & Kreg)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone, self-committing form of the protocol-number update, using the same open,
    ''' delegate, commit-or-rollback pattern as the methods above.
    ''' </summary>
    Public Function ModificaNumProtoTestataSave(ByVal Kreg As Integer, ByVal NumProto As String, ByVal CodContatoreProto As String) As Boolean

        Dim DBOLEDB1 As New OdbcConnection
        Dim cTransaction As OdbcTransaction = Nothing

        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            cTransaction = DBOLEDB1.BeginTransaction
            If (ModificaNumProtoTestataSave(DBOLEDB1, cTransaction, Kreg, NumProto, CodContatoreProto)) = False Then
                Throw New Exception("er_ModificaNumProtoTestataSave_" & Kreg)
            End If
            cTransaction.Commit()
            DBOLEDB1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not (cTransaction Is Nothing) Then
                cTransaction.Rollback()
            End If
            Return False
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes NumProto into the NUMPRIVA column and CodContatoreProto into CODICECONTNUMPROTO on
    ''' the row with CHIAVE = Kreg. Both values go through Utility.ValidateString in OnlyNumbers
    ''' mode and are quoted into the SQL as text literals rather than bound as parameters.
    ''' </summary>
    Public Function ModificaNumProtoTestataSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal NumProto As String, ByVal CodContatoreProto As String) As Boolean

        Try
            Dim SQLStringa As String = "UPDATE dt_coge_lg_save"
            SQLStringa &= " SET PWUTENTE=?,"
            SQLStringa &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLStringa &= " PWPROGRAMMA=?,"
            SQLStringa &= " NUMPRIVA='" & Utility.ValidateString(NumProto, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            SQLStringa &= " CODICECONTNUMPROTO='" & Utility.ValidateString(CodContatoreProto, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "'"
            SQLStringa &= " WHERE CHIAVE=" & Kreg
            Dim CmdOleDb1 As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            CmdOleDb1.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdOleDb1.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' As in the other updates, a key with no matching row gives 0 affected rows and ends
            ' in False.
            If (CmdOleDb1.ExecuteNonQuery()) <= 0 Then
                Throw New Exception("er_ModificaNumProtoTestataSave")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone, self-committing form of the NUMDOC update; it returns False after rollback when
    ''' the inner call fails.
    ''' </summary>
    Public Function ModificaNumDocTestataSave(ByVal Kreg As Integer, ByVal NumDoc As String) As Boolean

        Dim DBOLEDB1 As New OdbcConnection
        Dim cTransaction As OdbcTransaction = Nothing

        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            cTransaction = DBOLEDB1.BeginTransaction
            If (ModificaNumDocTestataSave(DBOLEDB1, cTransaction, Kreg, NumDoc)) = False Then
                Throw New Exception("er_ModificaNumDocTestataSave" & Kreg)
            End If
            cTransaction.Commit()
            DBOLEDB1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not (cTransaction Is Nothing) Then
                cTransaction.Rollback()
            End If
            Return False
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces NUMDOC on the row with CHIAVE = Kreg. The value passes through ValidateString in
    ''' OnlyNumbers mode and is written as a quoted literal; only user and program are bound
    ''' parameters.
    ''' </summary>
    Public Function ModificaNumDocTestataSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal NumDoc As String) As Boolean

        Try
            Dim SQLStringa As String = "UPDATE dt_coge_lg_save"
            SQLStringa &= " SET PWUTENTE=?,"
            SQLStringa &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLStringa &= " PWPROGRAMMA=?,"
            SQLStringa &= " NUMDOC='" & Utility.ValidateString(NumDoc, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "'"
            SQLStringa &= " WHERE CHIAVE=" & Kreg
            Dim CmdOleDb1 As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            CmdOleDb1.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdOleDb1.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If (CmdOleDb1.ExecuteNonQuery()) <= 0 Then
                Throw New Exception("er_ModificaNumDocTestataSave")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone, self-committing form of the state change. Because every journal row of the
    ''' registration is updated inside one transaction, any failing row rolls back all of them.
    ''' </summary>
    Public Function ModificaStatoRegistrazioneSave(ByVal KReg As Integer, ByVal NewStato As String) As Boolean

        Dim DBOLEDB1 As New OdbcConnection
        Dim cTransaction As OdbcTransaction = Nothing

        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            cTransaction = DBOLEDB1.BeginTransaction
            If (ModificaStatoRegistrazioneSave(DBOLEDB1, cTransaction, KReg, NewStato)) = False Then
                Throw New Exception("er_ModificaStatoRegistrazioneSave_" & KReg)
            End If
            cTransaction.Commit()
            DBOLEDB1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not (cTransaction Is Nothing) Then
                cTransaction.Rollback()
            End If
            Return False
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other updates, this is keyed by registration and not by row. It loads every
    ''' dt_coge_lg_save row of KReg and issues one UPDATE of STATOREG per row, keyed by that row's
    ''' own CHIAVE. A registration with no rows returns True and changes nothing.
    ''' </summary>
    Public Function ModificaStatoRegistrazioneSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReg As Integer, ByVal NewStato As String) As Boolean

        Try
            Dim RecordGiornali As Collections.ArrayList
            ' A Nothing result here would make the Count access throw, which lands in the Catch
            ' and returns False.
            RecordGiornali = RecuperaListaRecordDaKRegistrazioneSave(DBdata, DBdataTran, KReg, "")
            If RecordGiornali.Count > 0 Then
                For Each CurrRecordGiornale As RecordGiornaleSave In RecordGiornali
                    Dim SQLStringa As String = "UPDATE dt_coge_lg_save"
                    SQLStringa &= " SET PWUTENTE=?,"
                    SQLStringa &= " PWDATA=CURRENT_TIMESTAMP,"
                    SQLStringa &= " PWPROGRAMMA=?,"
                    ' A Nothing NewStato is replaced by an empty string before ValidateString, so
                    ' the call never receives Nothing.
                    SQLStringa &= " STATOREG='" & Utility.ValidateString((If(NewStato Is Nothing, "", NewStato)), TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "'"
                    SQLStringa &= " WHERE CHIAVE=" & CurrRecordGiornale.Chiave
                    Dim CmdOleDb1 As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
                    CmdOleDb1.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                    CmdOleDb1.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                    ' A row that disappears between the read and this update affects 0 rows. That
                    ' aborts the loop with False, and earlier rows stay updated until the caller
                    ' rolls back.
                    If (CmdOleDb1.ExecuteNonQuery()) <= 0 Then
                        Throw New Exception("er_ModificaStatoRegistrazioneSave")
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function


    ''#######################
    ''#### CO_AN_SAVE #######


    ''
    '' RiempiStrutturaRecordGiornaleCoAnSave 
    ''
    Public Function RiempiStrutturaRecordGiornaleCoAnSave(ByVal RigheDati As IEnumerator) As RecordGiornaleCoAnSave

        ' Copies the row at the enumerator's current position into a new RecordGiornaleCoAnSave by
        ' column name, so the caller must already have called MoveNext successfully. Current is
        ' typed Object, so each lookup is a late-bound call on the DataRow's default indexer. A
        ' missing column or a failed conversion is logged and yields Nothing.
        Try
            Return New RecordGiornaleCoAnSave With {.Chiave = RigheDati.Current("CHIAVE"), _
                                                    .KReg = RigheDati.Current("KREG"), _
                                                    .ContoDiCosto = RigheDati.Current("CONTODICOSTO"), _
                                                    .Contropartita = RigheDati.Current("CONTROPARTITA"), _
                                                    .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"), _
                                                    .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"), _
                                                    .Importo = RigheDati.Current("IMPORTO"), _
                                                    .ImportoVa = RigheDati.Current("IMPORTOVA"), _
                                                    .DataReg = RigheDati.Current("DATAREG"), _
                                                    .DataComp = RigheDati.Current("DATACOMP"), _
                                                    .SegnoRecord = RigheDati.Current("SEGNORECORD"), _
                                                    .PwInUser = RigheDati.Current("PWINUSER"), _
                                                    .PwInDate = RigheDati.Current("PWINDATE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''
    '' RecuperaRecordGiornaleCoAnSave 
    ''
    Public Function RecuperaRecordGiornaleCoAnSave(ByVal Chiave As Integer) As RecordGiornaleCoAnSave

        ' Opens a dedicated connection and reads without a transaction by passing Nothing. The
        ' Finally block closes the connection even when the read throws.
        Dim DBOLEDB1 As New OdbcConnection
        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            Dim RisultatiRecord As RecordGiornaleCoAnSave
            RisultatiRecord = RecuperaRecordGiornaleCoAnSave(DBOLEDB1, Nothing, Chiave)
            DBOLEDB1.Close()
            Return RisultatiRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. It delegates with
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCoAnSave(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RecordGiornaleCoAnSave
        Try
            Return RecuperaRecordGiornaleCoAnSave(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the analytic row with the given CHIAVE. When no row matches, it returns the freshly
    ''' created empty RecordGiornaleCoAnSave and not Nothing; Nothing comes back only on error. If
    ''' several rows shared the key, the loop would overwrite the result and keep the last one.
    ''' </summary>
    Public Function RecuperaRecordGiornaleCoAnSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RecordGiornaleCoAnSave

        Try
            Dim RisultatoRecord As New RecordGiornaleCoAnSave
            Dim SQLStringa As String = "SELECT * FROM dt_coge_lg_an_save WHERE CHIAVE=" & Chiave
            ' The command is rebuilt with the transaction only when one is given. It then runs
            ' inside the caller's transaction and sees that transaction's uncommitted rows.
            Dim CmdOleDb As New OdbcCommand(SQLStringa, DBdata)
            If Not (DBdataTran Is Nothing) Then
                CmdOleDb = New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            End If
            Dim DadAdapter As New OdbcDataAdapter(CmdOleDb)
            Dim DatSet1 As New DataTable
            DadAdapter.Fill(DatSet1)
            Dim RigheDati As IEnumerator = DatSet1.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                RisultatoRecord = RiempiStrutturaRecordGiornaleCoAnSave(RigheDati)
            End While
            Return RisultatoRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''
    '' RecuperaListaRecordCoAnDaKRegistrazioneSave 
    ''
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSave(ByVal KRegCont As Integer) As Collections.ArrayList

        ' Dedicated-connection form of the list read; it returns Nothing on failure and closes the
        ' connection in every case.
        Dim DBOLEDB1 As New OdbcConnection
        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            Dim RisultatiArray As Collections.ArrayList
            RisultatiArray = RecuperaListaRecordCoAnDaKRegistrazioneSave(DBOLEDB1, Nothing, KRegCont)
            DBOLEDB1.Close()
            Return RisultatiArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSave(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As Collections.ArrayList
        Try
            Return RecuperaListaRecordCoAnDaKRegistrazioneSave(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the analytic rows of a registration that belong to the current company and have an
    ''' empty or null STATO, ordered by CONTROPARTITA descending. With Login.Azienda "01", rows with
    ''' DITTA '01', '' or NULL match and DITTA '02' does not. It returns an empty list when nothing
    ''' matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As Collections.ArrayList

        Try
            Dim RisultatiArray As New Collections.ArrayList
            Dim SQLStringa As String = "SELECT * FROM dt_coge_lg_an_save WHERE  "
            SQLStringa &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQLStringa &= " AND KREG=" & KRegCont
            SQLStringa &= " ORDER BY CONTROPARTITA DESC"

            Dim CmdOleDb As New OdbcCommand(SQLStringa, DBdata)
            If Not (DBdataTran Is Nothing) Then
                CmdOleDb = New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            End If
            ' DITTA is the only "?" in this query, so exactly one parameter is bound; the
            ' registration key is concatenated as an integer literal.
            CmdOleDb.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DadAdapter As New OdbcDataAdapter(CmdOleDb)
            Dim DatSet1 As New DataTable
            DadAdapter.Fill(DatSet1)
            Dim RigheDati As IEnumerator = DatSet1.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' If the mapper fails on a row, it returns Nothing and that Nothing is still added
                ' to the list, so consumers may meet Nothing entries.
                Dim cDati As RecordGiornaleCoAnSave = RiempiStrutturaRecordGiornaleCoAnSave(RigheDati)
                RisultatiArray.Add(cDati)
            End While
            Return RisultatiArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''
    '' RecuperaListaRecordCoAnDaKRegistrazioneSaveConto 
    ''
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSaveConto(ByVal KRegCont As Integer, _
                                                                     ByVal CodConto As String, _
                                                                     ByVal SegnoRecord As SegnoRecord) As Collections.ArrayList

        ' Dedicated-connection form of the account-filtered list; it returns Nothing on failure
        ' and closes the connection in every case.
        Dim DBOLEDB1 As New OdbcConnection
        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            Dim RisultatiArray As Collections.ArrayList
            RisultatiArray = RecuperaListaRecordCoAnDaKRegistrazioneSaveConto(DBOLEDB1, Nothing, KRegCont, CodConto, SegnoRecord)
            DBOLEDB1.Close()
            Return RisultatiArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSaveConto(ByRef DBdata As OdbcConnection, _
                                                                      ByVal KRegCont As Integer, _
                                                                      ByVal CodConto As String, _
                                                                      ByVal SegnoRecord As SegnoRecord) As Collections.ArrayList
        Try
            Return RecuperaListaRecordCoAnDaKRegistrazioneSaveConto(DBdata, Nothing, KRegCont, CodConto, SegnoRecord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same company, STATO and registration filter as RecuperaListaRecordCoAnDaKRegistrazioneSave,
    ''' further restricted to one CONTROPARTITA and optionally to one SEGNORECORD. Because every
    ''' result shares the same CONTROPARTITA, the ORDER BY clause leaves the row order to the
    ''' database.
    ''' </summary>
    Public Function RecuperaListaRecordCoAnDaKRegistrazioneSaveConto(ByRef DBdata As OdbcConnection, _
                                                                     ByRef DBdataTran As OdbcTransaction, _
                                                                     ByVal KRegCont As Integer, _
                                                                     ByVal CodConto As String, _
                                                                     ByVal SegnoRecord As SegnoRecord) As Collections.ArrayList

        Try
            Dim RisultatiArray As New Collections.ArrayList
            Dim SQLStringa As String = "SELECT * FROM dt_coge_lg_an_save WHERE  "
            SQLStringa &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQLStringa &= " AND KREG=" & KRegCont
            ' A Nothing CodConto becomes an empty string before ValidateString, so the filter
            ' compares against a quoted literal.
            SQLStringa &= " AND CONTROPARTITA='" & Utility.ValidateString(If(CodConto, ""), TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "'"
            ' SegnoRecord.Nessuno turns the sign filter off. Any other member is concatenated as
            ' its underlying number, because the VB & operator converts the enum through its
            ' numeric value and not its name.
            If Not (SegnoRecord = SegnoRecord.Nessuno) Then
                SQLStringa &= " AND SEGNORECORD=" & SegnoRecord
            End If
            SQLStringa &= " ORDER BY CONTROPARTITA DESC"

            Dim CmdOleDb As New OdbcCommand(SQLStringa, DBdata)
            If Not (DBdataTran Is Nothing) Then
                CmdOleDb = New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            End If
            CmdOleDb.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DadAdapter As New OdbcDataAdapter(CmdOleDb)
            Dim DatSet1 As New DataTable
            DadAdapter.Fill(DatSet1)
            Dim RigheDati As IEnumerator = DatSet1.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                Dim cDati As RecordGiornaleCoAnSave = RiempiStrutturaRecordGiornaleCoAnSave(RigheDati)
                RisultatiArray.Add(cDati)
            End While
            Return RisultatiArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''
    '' InserisciRecordGiornaleCoAnSave 
    ''
    Public Function InserisciRecordGiornaleCoAnSave(ByVal KReg As Integer, _
                                                    ByVal ContoDiCosto As String, _
                                                    ByVal ControPartita As String, _
                                                    ByVal CentroDiCosto As String, _
                                                    ByVal VoceDiCosto As String, _
                                                    ByVal Importo As Decimal, _
                                                    ByVal ImportoVa As Decimal, _
                                                    ByVal DataReg As Integer, _
                                                    ByVal DataComp As Integer, _
                                                    ByVal SegnoRecord As SegnoRecord) As Integer

        ' Standalone insert: it owns its connection and transaction and returns the new CHIAVE, or
        ' -1 after rollback. The inner call returns 0 when the key read-back finds nothing and -1
        ' on error, and both values are rejected here.
        Dim DBOLEDB1 As New OdbcConnection
        Dim cTransaction As OdbcTransaction = Nothing
        Try
            DBOLEDB1.ConnectionString = Login.DBAziendaString
            DBOLEDB1.Open()
            cTransaction = DBOLEDB1.BeginTransaction
            Dim KMovGiorn As Integer = InserisciRecordGiornaleCoAnSave(DBOLEDB1, cTransaction, _
                                                                       KReg, _
                                                                       ContoDiCosto, _
                                                                       ControPartita, _
                                                                       CentroDiCosto, _
                                                                       VoceDiCosto, _
                                                                       Importo, _
                                                                       ImportoVa, _
                                                                       DataReg, _
                                                                       DataComp, _
                                                                       SegnoRecord)
            ' A key of 0 means the row was inserted but its key could not be read back. It is
            ' treated as failure, so the insert is rolled back rather than committed without a
            ' known key.
            If KMovGiorn <= 0 Then
                Throw New Exception("er_InserisciRecordGiornaleCoAnSave")
            End If
            cTransaction.Commit()
            DBOLEDB1.Close()
            Return KMovGiorn
        Catch ex As Exception
            If Not (cTransaction Is Nothing) Then
                cTransaction.Rollback()
            End If
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBOLEDB1.State <> ConnectionState.Closed Then
                DBOLEDB1.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts one analytic row on the caller's transaction and returns its CHIAVE. The key is
    ''' computed inside the INSERT itself and then read back by session, so the caller must commit
    ''' afterwards. It returns -1 on any error, including an invalid license.
    ''' </summary>
    Public Function InserisciRecordGiornaleCoAnSave(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal KReg As Integer, _
                                                    ByVal ContoDiCosto As String, _
                                                    ByVal ControPartita As String, _
                                                    ByVal CentroDiCosto As String, _
                                                    ByVal VoceDiCosto As String, _
                                                    ByVal Importo As Decimal, _
                                                    ByVal ImportoVa As Decimal, _
                                                    ByVal DataReg As Integer, _
                                                    ByVal DataComp As Integer, _
                                                    ByVal SegnoRecord As SegnoRecord) As Integer
        Try
            ' VERIFICA DELLA LICENZA
            If Login.validLicense = False Then
                ' The license check runs before any SQL is built, so with an invalid license
                ' nothing reaches the database and the method returns -1.
                Throw New Exception("er_validLicense")
            End If

            Dim SQLstring As String = ""
            Dim cmdOLEDB As OdbcCommand = Nothing

            SQLstring = "INSERT INTO  dt_coge_lg_an_save (" & _
                "INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA" & _
                ",DITTA,STATO" & _
                ",CHIAVE" & _
                ",KREG,CONTODICOSTO,CONTROPARTITA,CENTRODICOSTO,VOCEDICOSTO," & _
                "IMPORTO,IMPORTOVA,DATAREG,DATACOMP,SEGNORECORD" & _
                ",PWINUSER,PWINDATE)  "
            ' The first six values fill INUSE with 0, USERINUSE with "?", PRGINUSE with '', PWDATA
            ' with the server timestamp, and PWUTENTE and PWPROGRAMMA with "?". These three
            ' placeholders must match, in order, the three AddWithValue calls that follow the
            ' statement.
            SQLstring &= " VALUES(0,?,'',"
            SQLstring &= "CURRENT_TIMESTAMP,?,?,"
            SQLstring &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',''," 'STATO
            ' The key is the current maximum plus one, read from the same table under the alias
            ' NEWK. With existing keys up to 41, the new row gets 42; on an empty table MAX is
            ' null and COALESCE yields 1.
            SQLstring &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_lg_an_save AS NEWK),"
            SQLstring &= KReg & ","
            SQLstring &= "'" & Utility.ValidateString(ContoDiCosto, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            SQLstring &= "'" & Utility.ValidateString(ControPartita, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            SQLstring &= "'" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            SQLstring &= "'" & Utility.ValidateString(VoceDiCosto, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            ' Math.Round on a Decimal rounds half to even by default, so 10.125 becomes 10.12.
            ' ToString follows the current culture, and under a comma-decimal culture 1234.5
            ' prints as "1234,5"; the Replace turns it into the SQL literal 1234.5.
            SQLstring &= Math.Round(Importo, 2).ToString.Replace(",", ".") & ","
            SQLstring &= Math.Round(ImportoVa, 2).ToString.Replace(",", ".") & ","
            ' DataReg and DataComp are written as integers, and SegnoRecord is written as its
            ' underlying numeric value by the & conversion.
            SQLstring &= DataReg & "," & DataComp & "," & SegnoRecord & ","
            SQLstring &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.OnlyNumbers) & "',"
            ' PWINDATE is taken from the local application clock as an eight-digit year-month-day
            ' number, while PWDATA uses the database server's CURRENT_TIMESTAMP.
            SQLstring &= System.DateTime.Now.ToString("yyyyMMdd") & ")"
            cmdOLEDB = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            cmdOLEDB.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            cmdOLEDB.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdOLEDB.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one inserted row is expected; any other count is raised as an error and ends
            ' in -1.
            If cmdOLEDB.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_InserisciRecordGiornaleCoAn")
            End If
            Dim kReturn As Integer = 0
            ' The new key is found as the highest CHIAVE among rows whose USERINUSE matches this
            ' session. The read runs in the same transaction, so the uncommitted row is visible to
            ' it.
            SQLstring = "SELECT MAX(CHIAVE) FROM dt_coge_lg_an_save" & _
            " WHERE USERINUSE=?"
            cmdOLEDB = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            cmdOLEDB.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim kStr As String
            ' When no row matches, ExecuteScalar yields DBNull or Nothing, and concatenating with
            ' "" turns either into an empty string. kReturn then stays 0, which the standalone
            ' wrapper treats as failure.
            kStr = cmdOLEDB.ExecuteScalar() & ""
            If kStr <> "" Then
                kReturn = Integer.Parse(kStr)
            End If
            Return kReturn
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

End Class
