' Rows in an_banche are updated by their old ABI/CAB, restored by code and counted by ABI/CAB.
' Unit-of-measure rows are read one at a time or as a list, and supplier recoding is wrapped in a
' transaction. Most operations have a wrapper that opens its own connection from
' Login.DBAziendaString and overloads that take the caller's connection and an optional
' transaction; the wrappers delegate to those overloads. The write wrappers open a transaction,
' commit only when the inner call returns True, and roll back otherwise. Failures are logged
' through Utility.LogRecord and returned as False, 0 or Nothing instead of being thrown.
Imports System.Data.Odbc
Imports TelnoVan
Partial Public Class FunzioniAnagrafiche
    ''' <summary>
    ''' The caller owns the connection and any transaction. This method neither commits nor rolls
    ''' back, so any rows it changed before returning False stay pending in the caller's
    ''' transaction.
    ''' </summary>
    Public Function ModificaBancaDaAbiCab(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal OldAbi As String, ByVal OldCab As String, ByVal Codice As String, ByVal Descrizione As String, ByVal Abi As String, ByVal Cab As String, ByVal Localita As String, ByVal Provincia As String, ByVal Indirizzo As String, ByVal Civico As String, ByVal Cap As String, ByVal Nazione As String) As Boolean
        Try
            Dim Sqlstr As String = ""
            Sqlstr = "UPDATE an_banche SET "

            ' Each update sets PWDATA, PWUTENTE and PWPROGRAMMA to the server time, the current
            ' user and Login.ApplicazioneDelTab, and sets DITTA to the current company.
            Sqlstr = Sqlstr & "PWDATA=CURRENT_TIMESTAMP,"
            Sqlstr = Sqlstr & "PWUTENTE='" & Login.Utente & "',"
            Sqlstr = Sqlstr & "PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Sqlstr = Sqlstr & "DITTA='" & Login.Azienda & "',"
            ' Some values are bound as ? parameters and others are put into the text through
            ' Utility.ValidateString, and both styles end up in the same statement.
            Sqlstr = Sqlstr & "CODICE=?,"
            Sqlstr = Sqlstr & "DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Sqlstr = Sqlstr & "ABI=?,"
            Sqlstr = Sqlstr & "CAB=?,"
            Sqlstr = Sqlstr & "LOCALITA='" & Utility.ValidateString(Localita, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Sqlstr = Sqlstr & "PROVINCIA=?,"
            Sqlstr = Sqlstr & "INDIRIZZO='" & Utility.ValidateString(Indirizzo, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Sqlstr = Sqlstr & "CIVICO='" & Utility.ValidateString(Civico, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Sqlstr = Sqlstr & "CAP='" & Utility.ValidateString(Cap, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Sqlstr = Sqlstr & "NAZIONE=?"
            Sqlstr = Sqlstr & " WHERE ABI=?"
            Sqlstr = Sqlstr & " AND CAB=?"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sqlstr, DBdata)
            Else
                Comando = New OdbcCommand(Sqlstr, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, not by name, so these calls must stay in the
            ' order of the ? marks: CODICE, ABI, CAB, PROVINCIA and NAZIONE in SET, then OldAbi
            ' and OldCab in WHERE. A new ? needs its parameter added at the matching position.
            Comando.Parameters.AddWithValue("@CODICE", Codice & "")
            Comando.Parameters.AddWithValue("@ABI", Abi & "")
            Comando.Parameters.AddWithValue("@CAB", Cab & "")
            Comando.Parameters.AddWithValue("@PROVINCIA", Provincia & "")
            Comando.Parameters.AddWithValue("@NAZIONE", Nazione & "")
            Comando.Parameters.AddWithValue("@OLDABI", OldAbi & "")
            Comando.Parameters.AddWithValue("@OLDCAB", OldCab & "")
            ' Exactly one row must change. If OldAbi/OldCab match no bank, the count is 0. If they
            ' match two banks, both are updated and the count is 2. In either case it throws and
            ' returns False.
            If Comando.ExecuteNonQuery() <> 1 Then
                Throw New Exception
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The restore runs in its own transaction, so it either commits in full or is rolled back. A
    ''' False from the inner overload is turned into an exception so that control reaches the
    ''' Rollback.
    ''' </summary>
    Public Function RipristinaBanca(ByVal Codice As String) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DbDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbDataTran = DBdata.BeginTransaction
            If RipristinaBanca(DBdata, DbDataTran, Codice) = False Then
                Throw New Exception("Er_RipristinaBanca_" & Codice)
            End If
            DbDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DbDataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RipristinaBanca(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim CL As New System.Collections.Specialized.StringCollection
            ' Codice & "" turns Nothing into an empty string before validation. The condition goes
            ' into the collection as ready-made SQL text.
            CL.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.CampoValore) & "'")
            ' Utility.SetFlag works on the STATO column of an_banche for the rows matching the
            ' conditions in CL. Any result other than 1 counts as a failure.
            If Utility.SetFlag(DBdata, DBdataTran, "an_banche", "", "STATO", CL) <> 1 Then
                Throw New Exception("Er_RipristinaBanca_" & Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts banks with the given ABI and CAB. When Codice is given, that bank is left out, so
    ''' checking an existing bank does not count itself: with banks A and B on the same ABI/CAB,
    ''' passing "A" gives 1. An error also gives 0, which looks the same as no match.
    ''' </summary>
    Public Function PresenzaAbiCab(ByVal Abi As String, ByVal Cab As String, Optional ByVal Codice As String = "") As Integer
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim OutGo As Integer
            Dim DBdataTransaction As System.Data.Odbc.OdbcTransaction = Nothing
            OutGo = PresenzaAbiCab(DBdata, DBdataTransaction, Abi, Cab, Codice)
            DBdata.Close()
            Return OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function PresenzaAbiCab(ByRef DBdata As OdbcConnection, ByVal Abi As String, ByVal Cab As String, Optional ByVal Codice As String = "") As Integer
        Try
            Return PresenzaAbiCab(DBdata, Nothing, Abi, Cab, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    Public Function PresenzaAbiCab(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Abi As String, ByVal Cab As String, Optional ByVal Codice As String = "") As Integer
        Try
            ' There is no DITTA or STATO filter, so rows of every company and rows with STATO set
            ' are counted.
            Dim Sqlstr As String = "SELECT * FROM an_banche WHERE Abi=? AND CAB=?"
            ' The extra ? and its parameter further down are added under the same test, so
            ' placeholders and parameters stay in step. In VB a Nothing Codice compares equal to
            ' "", so it is treated as empty.
            If Codice <> "" Then Sqlstr += " AND CODICE<>?"
            Dim Cmd As OdbcCommand
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(Sqlstr, DBdata)
            Else
                Cmd = New OdbcCommand(Sqlstr, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("@ABI", Abi & "")
            Cmd.Parameters.AddWithValue("@CAB", Cab & "")
            If Codice <> "" Then Cmd.Parameters.AddWithValue("@CODICE", Codice)
            Dim Adattatore1 As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim Dt1 As New DataTable
            Adattatore1.Fill(Dt1)
            ' Assigning to the function name sets the result, which is returned when End Function
            ' is reached.
            PresenzaAbiCab = Dt1.Rows.Count
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PresenzaAbiCab = 0
        End Try
    End Function

    ''' <summary>
    ''' Values are assigned with no explicit conversion and rely on implicit conversion to each
    ''' field's type. If any column cannot be converted, the error is logged and the whole row gives
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaUnitaMisura(RigheDati As IEnumerator) As UnitaMisura
        Try
            Dim OutGo As New UnitaMisura
            With OutGo
                .Stato = RigheDati.Current("STATO")
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .DecimaliArrotondamento = RigheDati.Current("DECIMALIARROTONDAMENTO")
                .CodiceEdi = RigheDati.Current("CODICEEDI")
            End With
            Return OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaUnitaMisura(ByVal Codice As String) As UnitaMisura
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim OutGo As UnitaMisura
            Dim DBdataTransaction As System.Data.Odbc.OdbcTransaction = Nothing
            OutGo = RecuperaUnitaMisura(DBdata, DBdataTransaction, Codice)
            DBdata.Close()
            RecuperaUnitaMisura = OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUnitaMisura = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaUnitaMisura(ByRef DBData As OdbcConnection, ByVal Codice As String) As UnitaMisura
        Try
            Return RecuperaUnitaMisura(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUnitaMisura = Nothing
        End Try
    End Function
    Public Function RecuperaUnitaMisura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As UnitaMisura
        Try
            Dim OutGo As New UnitaMisura
            Dim Cmd As OdbcCommand
            ' Unlike the other lookups in this class, STATO is not filtered, so units with STATO
            ' set are returned too. Codice is trimmed before matching.
            Dim Sqlstr As String = "SELECT * FROM an_unitmisura WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.CampoValore) & "'"
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sqlstr, DBData)
            Else
                Cmd = New OdbcCommand(Sqlstr, DBData, DBDataTran)
            End If
            Dim Adattatore1 As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim Dt1 As New DataTable
            Adattatore1.Fill(Dt1)
            Dim RigheDati As System.Collections.IEnumerator = Dt1.Rows.GetEnumerator()
            ' Each row overwrites the previous one and there is no ORDER BY. If a shared row and a
            ' company row have the same code, the one that wins depends on the order the database
            ' returns them. With no rows, the empty UnitaMisura created above is returned.
            While RigheDati.MoveNext()
                OutGo = RiempiStrutturaUnitaMisura(RigheDati)
            End While
            Return OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaUnitaMisura = Nothing
        End Try
    End Function

    Public Function RecuperaListaUnitaMisura() As List(Of UnitaMisura)
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim OutGo As List(Of UnitaMisura)
            Dim DBdataTransaction As System.Data.Odbc.OdbcTransaction = Nothing
            OutGo = RecuperaListaUnitaMisura(DBdata, DBdataTransaction)
            DBdata.Close()
            Return OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaUnitaMisura(ByRef DBData As OdbcConnection) As List(Of UnitaMisura)
        Try
            Return RecuperaListaUnitaMisura(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaUnitaMisura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As List(Of UnitaMisura)
        Try
            Dim OutGo As New List(Of UnitaMisura)
            Dim Cmd As OdbcCommand
            ' Returns the shared units (DITTA NULL or empty) plus those of the current company,
            ' with no STATO filter, in the order the database returns them.
            Dim Sqlstr As String = "SELECT * FROM an_unitmisura WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sqlstr, DBData)
            Else
                Cmd = New OdbcCommand(Sqlstr, DBData, DBDataTran)
            End If
            Dim Adattatore1 As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim Dt1 As New DataTable
            Adattatore1.Fill(Dt1)
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of DataRow) = Dt1.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' A row that fails to fill still adds an entry, namely the Nothing returned by
                ' RiempiStrutturaUnitaMisura, so the list keeps one entry per row read.
                OutGo.Add(RiempiStrutturaUnitaMisura(RigheDati))
            End While
            Return OutGo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Recoding runs inside one transaction. It commits only when the overload taking the
    ''' transaction returns True, and any failure rolls back, so partial work from that overload is
    ''' not committed.
    ''' </summary>
    Public Function RicodificaFornitore(ByVal OldCodice As String, ByVal NewCodice As String) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DbDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DbDataTran = DBdata.BeginTransaction
            If RicodificaFornitore(DBdata, DbDataTran, OldCodice, NewCodice) = False Then
                Throw New Exception("er_RicodificaFornitore_OLD_" & OldCodice & "_NEW_" & NewCodice)
            End If
            DbDataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
