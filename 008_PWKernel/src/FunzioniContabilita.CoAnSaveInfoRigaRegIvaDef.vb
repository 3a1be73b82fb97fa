' Provides data-access routines for the accounting class in three groups. The first group stamps a
' date column on, or deletes, rows of dt_coge_lg_an_save. The second reads rows of dt_regiva_def
' into InfoRigaRegIvaDef structures, and the third runs a register transfer check. Most operations
' come as overload pairs or triples: a self-contained one opens its own connection from
' Login.DBAziendaString and, for writes, its own transaction. It then delegates to an overload
' that takes the caller's connection and optional transaction, so several steps can share one unit
' of work. Errors are logged through Utility.LogRecord and reported as False, Nothing or an error
' string rather than thrown. All reads convert each fetched row through
' RiempiStrutturaInfoRigaRegIvaDef.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class FunzioniContabilita

#Region "Variabili Private Della Classe"


#End Region

#Region "Gestione Variazione Date"

    ''' <summary>
    ''' Self-contained variant that wraps the update in its own transaction. It commits only when
    ''' the inner overload returns True, otherwise it rolls back, so the caller sees either the
    ''' whole update or none of it.
    ''' </summary>
    Public Function ModificaDateRecordCOANSave(Kreg As Integer, ColonnaData As String, ValoreData As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload logs and returns False instead of throwing, so its failure is
            ' turned into an exception here to reach the rollback in the Catch block.
            If ModificaDateRecordCOANSave(DBData, DBDataTran, Kreg, ColonnaData, ValoreData) = False Then
                Throw New Exception("er_ModificaDateRecordCOANSave_" & Kreg)
            End If
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so the rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' State is a ConnectionState value where Closed is 0, so any non-zero state counts as
            ' True and closes the connection on the exception paths; the normal path has already
            ' closed it.
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the column named by ColonnaData to ValoreData on every row with the given KREG, and
    ''' stamps user, timestamp and program. A column name cannot be bound as a parameter, so it is
    ''' concatenated into the SQL after the identifier check below.
    ''' </summary>
    Public Function ModificaDateRecordCOANSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Kreg As Integer, ColonnaData As String, ValoreData As Integer) As Boolean
        Try

            ' Accepts only a letter or underscore followed by letters, digits or underscores. For
            ' example "DATA_DOC" passes, while "DATA DOC" or a Nothing value (which becomes "") is
            ' rejected before any SQL is built.
            If Not Regex.IsMatch(ColonnaData & "", "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Throw New Exception("er_ModificaDateRecordCOANSave")
            End If

            Dim strSQL As String = "UPDATE dt_coge_lg_an_save"
            strSQL &= " SET PWUTENTE=?,"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWPROGRAMMA=?,"
            ' With ColonnaData "COL1" and ValoreData 123 this appends " COL1=123". The value is an
            ' Integer, so only digits and a sign can reach the SQL text.
            strSQL &= " " & ColonnaData & "=" & ValoreData
            strSQL &= " WHERE KREG=" & Kreg
            Dim myCMD As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds the ? markers by position, not by name, so these two parameters must be
            ' added in the same order as PWUTENTE and PWPROGRAMMA appear in the SQL.
            myCMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            myCMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Only a negative count is treated as failure; an update that matches zero rows still
            ' returns True.
            If myCMD.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_ModificaDateRecordCOANSave")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Eliminazione Registrazione"

    ''' <summary>
    ''' Deletes every row of a registration inside one transaction, so a failure on any row rolls
    ''' back the rows already deleted.
    ''' </summary>
    Public Function EliminaRecordsCoAnSave(KRegCont As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If EliminaRecordsCoAnSave(DBData, DBDataTran, KRegCont) = False Then
                Throw New Exception("er_EliminaRecordsCoAnSave_" & KRegCont)
            End If
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the registration's rows with RecuperaListaRecordCoAnDaKRegistrazioneSave and deletes
    ''' them one by one by Chiave, stopping at the first failure. An empty list returns True; a
    ''' Nothing list makes Count throw, which is logged and returns False.
    ''' </summary>
    Public Function EliminaRecordsCoAnSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, KRegCont As Integer) As Boolean
        Try

            Dim RigheRecord As ArrayList
            RigheRecord = RecuperaListaRecordCoAnDaKRegistrazioneSave(DBdata, DBdataTran, KRegCont)

            If RigheRecord.Count > 0 Then
                ' A row deleted earlier in this loop stays deleted inside the shared transaction
                ' until the caller rolls back.
                For Each RigaScrittura As FunzioniContabilita.RecordGiornaleCoAnSave In RigheRecord
                    If Not EliminaRecordCoAnSave(DBdata, DBdataTran, RigaScrittura.Chiave) Then
                        Throw New Exception("er_EliminaRecordCoAnSave_" & RigaScrittura.Chiave)
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-row counterpart of EliminaRecordsCoAnSave that opens, commits or rolls back its own
    ''' transaction.
    ''' </summary>
    Public Function EliminaRecordCoAnSave(Key As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If EliminaRecordCoAnSave(DBData, DBDataTran, Key) = False Then
                Throw New Exception("er_EliminaRecordCoAn_" & Key)
            End If
            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Requires exactly one affected row. A key already gone (0 rows) counts as a failure, so it
    ''' also fails the whole batch in EliminaRecordsCoAnSave.
    ''' </summary>
    Public Function EliminaRecordCoAnSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Key As Integer) As Boolean
        Try

            Dim strSQL As String = "DELETE FROM dt_coge_lg_an_save WHERE CHIAVE=" & Key
            Dim myCMD As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If myCMD.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_EliminaRecordCoAnSave_" & Key)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Tabella Stampa Registri"

    ''' <summary>
    ''' Copies the enumerator's current row into a new InfoRigaRegIvaDef by column name through late
    ''' binding. The caller must already have called MoveNext. A missing column or a value that
    ''' cannot convert to its field's type is logged, and Nothing is returned.
    ''' </summary>
    Public Function RiempiStrutturaInfoRigaRegIvaDef(RigheDati As IEnumerator) As FunzioniContabilita.InfoRigaRegIvaDef
        Try

            Dim RigaRegIva = New FunzioniContabilita.InfoRigaRegIvaDef With
                                        {
                                            .Chiave = RigheDati.Current("CHIAVE"),
                                            .CodRegIva = RigheDati.Current("CODREGIVA"),
                                            .AnnoCont = RigheDati.Current("ANNO"),
                                            .Periodo = CType(RigheDati.Current("PERIODO"), FunzioniContabilita.Periodo),
                                            .DataDa = RigheDati.Current("DATADA"),
                                            .DataA = RigheDati.Current("DATAA"),
                                            .CodIva = RigheDati.Current("CODICEIVA"),
                                            .Imponibile = RigheDati.Current("IMPONIBILE"),
                                            .Imposta = RigheDati.Current("IMPOSTA"),
                                            .ImpostaDetr = RigheDati.Current("IMPOSTADETR"),
                                            .CodNumeratore = RigheDati.Current("CODNUMERATORE"),
                                            .LastPagePrint = RigheDati.Current("LASTPAGEPRINT"),
                                            .LastRowPrint = RigheDati.Current("LASTROWPRINT")
                                            }
            Return RigaRegIva
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup by key on a connection of its own, with no transaction.
    ''' </summary>
    Public Function RecuperaInfoRigaRegIvaDef(Chiave As Integer) As FunzioniContabilita.InfoRigaRegIvaDef

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RigaRegIva As FunzioniContabilita.InfoRigaRegIvaDef
            RigaRegIva = RecuperaInfoRigaRegIvaDef(DBData, Nothing, Chiave)

            DBData.Close()

            Return RigaRegIva
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaInfoRigaRegIvaDef(ByRef DBdata As OdbcConnection, Chiave As Integer) As FunzioniContabilita.InfoRigaRegIvaDef
        Try
            Return RecuperaInfoRigaRegIvaDef(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty InfoRigaRegIvaDef when no row matches rather than Nothing. If several
    ''' rows share the key, the last one read wins. If the row cannot be converted, the result is
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaInfoRigaRegIvaDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As FunzioniContabilita.InfoRigaRegIvaDef
        Try

            Dim RigaRegIva = New FunzioniContabilita.InfoRigaRegIvaDef

            Dim strSQL As String = "SELECT * FROM dt_regiva_def WHERE  CHIAVE=" & Chiave

            ' A command on a connection with an open transaction must be enlisted in it, so the
            ' command is rebuilt with DBdataTran whenever one is supplied.
            Dim MyCommand As New OdbcCommand(strSQL, DBdata)
            If Not DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim MyAdapter As New OdbcDataAdapter(MyCommand)
            Dim MyTable As New DataTable
            MyAdapter.Fill(MyTable)

            Dim RigheDati As IEnumerator = MyTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                RigaRegIva = RiempiStrutturaInfoRigaRegIvaDef(RigheDati)
            End While

            Return RigaRegIva
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant that opens a connection just for the query and closes it afterwards,
    ''' whether it succeeds or fails.
    ''' </summary>
    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoRegistro(AnnoCont As Integer, CodRegIva As String) As ArrayList

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RigheDati As ArrayList
            RigheDati = RecuperaListaRecordInfoRigaRegIvaDefDaAnnoRegistro(DBData, Nothing, AnnoCont, CodRegIva)

            DBData.Close()

            Return RigheDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoRegistro(ByRef DBdata As OdbcConnection, AnnoCont As Integer, CodRegIva As String) As ArrayList
        Try
            Return RecuperaListaRecordInfoRigaRegIvaDefDaAnnoRegistro(DBdata, Nothing, AnnoCont, CodRegIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the register's rows for one year, limited to rows whose DITTA is empty or equals
    ''' Login.Azienda and whose STATO is empty. Results are ordered by year, period and register
    ''' code. No match gives an empty list. A row that fails conversion is added as a Nothing entry,
    ''' so callers must expect Nothing items.
    ''' </summary>
    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoRegistro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, AnnoCont As Integer, CodRegIva As String) As ArrayList
        Try

            Dim ArrRigheDati As New ArrayList

            Dim strSQL As String = "SELECT * FROM dt_regiva_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND ANNO=" & AnnoCont
            strSQL &= " AND CODREGIVA=?"
            strSQL &= " ORDER BY ANNO,PERIODO,CODREGIVA"

            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(strSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Added first because the DITTA marker precedes the CODREGIVA marker in the SQL.
            MyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The register code is trimmed and passed through Utility.ValidateString before
            ' binding; a Nothing code becomes "" first.
            MyCommand.Parameters.AddWithValue("@CODREGIVA", Utility.ValidateString((CodRegIva & "").Trim(), TelnoVan.TelnoVan.MatchType.Any) & "")
            Dim MyAdapter As New OdbcDataAdapter(MyCommand)
            Dim MyTable As New DataTable
            MyAdapter.Fill(MyTable)

            Dim RigheDati As IEnumerator = MyTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ArrRigheDati.Add(RiempiStrutturaInfoRigaRegIvaDef(RigheDati))
            End While

            Return ArrRigheDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(AnnoCont As Integer, Periodo As FunzioniContabilita.Periodo, CodRegIva As String) As ArrayList

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RigheDati As ArrayList
            RigheDati = RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(DBData, Nothing, AnnoCont, Periodo, CodRegIva)

            DBData.Close()

            Return RigheDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(ByRef DBdata As OdbcConnection, AnnoCont As Integer, Periodo As FunzioniContabilita.Periodo, CodRegIva As String) As ArrayList
        Try
            Return RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(DBdata, Nothing, AnnoCont, Periodo, CodRegIva)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same filters as the year-only lookup plus PERIODO. A blank or Nothing CodRegIva drops the
    ''' register filter, so all registers for that year and period are returned.
    ''' </summary>
    Public Function RecuperaListaRecordInfoRigaRegIvaDefDaAnnoPeriodoRegistro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, AnnoCont As Integer, Periodo As FunzioniContabilita.Periodo, CodRegIva As String) As ArrayList
        Try

            Dim ArrRigheDati As New ArrayList

            Dim strSQL As String = "SELECT * FROM dt_regiva_def WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND ANNO=" & AnnoCont
            strSQL &= " AND PERIODO=" & Periodo
            ' The CODREGIVA marker and its parameter are added under the same condition, so the
            ' number of ? markers always matches the bound parameters.
            If (CodRegIva & "").Trim() <> "" Then
                strSQL &= " AND CODREGIVA=?"
            End If
            strSQL &= " ORDER BY ANNO,PERIODO,CODREGIVA"

            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(strSQL, DBdata)
            Else
                MyCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            MyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If (CodRegIva & "").Trim() <> "" Then
                MyCommand.Parameters.AddWithValue("@CODREGIVA", Utility.ValidateString((CodRegIva & "").Trim(), TelnoVan.TelnoVan.MatchType.Any) & "")
            End If
            Dim MyAdapter As New OdbcDataAdapter(MyCommand)
            Dim MyTable As New DataTable
            MyAdapter.Fill(MyTable)

            Dim RigheDati As IEnumerator = MyTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                ArrRigheDati.Add(RiempiStrutturaInfoRigaRegIvaDef(RigheDati))
            End While

            Return ArrRigheDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Gestione Controllo Trasferimento Registro"

    ''' <summary>
    ''' Opens a connection and returns the string produced by the connection-based overload, passing
    ''' CodProtocollo on to it. Any exception is logged and reported as "er_generico".
    ''' </summary>
    Public Function ControllaTrasfRegistro(CodRegistroIva As String, DataDa As Integer, DataA As Integer, ByRef CodProtocollo As String, ControlloDefinitiva As Boolean, LanguageConta As Dictionary(Of String, String)) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim strResult As String = ControllaTrasfRegistro(DBData, CodRegistroIva, DataDa, DataA, CodProtocollo, ControlloDefinitiva, LanguageConta)

            DBData.Close()
            Return strResult
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_generico"
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

#End Region

End Class
