' Reads, inserts, updates and deletes rows of the dt_fatven_esezconai table for the partial class
' FunzioniFattureVendita, turning each fetched row into an EsenzioneConaiFTVE through
' RiempiStrutturaEsenzioneConai. Most operations come as a chain of overloads: one opens its own
' connection from Login.DBAziendaString (and, for writes, its own transaction), one takes a
' caller's connection, and the last takes a connection plus an optional transaction and does the
' SQL. The write methods check Login.validLicense before touching the table and let the caller
' commit, so several calls can share one transaction. Every method catches its own exceptions,
' logs them with Utility.LogRecord and reports failure by its return value (Nothing, 0, -1 or
' False) instead of rethrowing.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita


#Region " Funzioni "

#Region " Dichiarazioni"

#End Region


#Region " Gestione Esenzione Conai "

    ''' <summary>
    ''' Passes Nothing as the transaction, so the command runs outside any transaction on the given
    ''' connection.
    ''' </summary>
    Public Function RecuperaEsenzioneConai(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As EsenzioneConaiFTVE
        Try
            Return RecuperaEsenzioneConai(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks a row up by its key alone, with no DITTA or STATO filter, unlike the other readers in
    ''' this file.
    ''' </summary>
    Public Function RecuperaEsenzioneConai(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As EsenzioneConaiFTVE
        Try
            Dim EsenzCONAI As New EsenzioneConaiFTVE

            ' The key is an Integer, so it is concatenated as a plain number literal.
            Dim Where As String = "SELECT * FROM dt_fatven_esezconai WHERE CHIAVE=" & Chiave

            Dim DBcommand As OdbcCommand = Nothing
            ' A command built without the transaction argument only works on a connection that has
            ' no open transaction, hence the two constructors.
            If (DBdataTran Is Nothing) Then
                DBcommand = New OdbcCommand(Where, DBdata)
            Else
                DBcommand = New OdbcCommand(Where, DBdata, DBdataTran)
            End If
            Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBDatatable As New DataTable()
            DBDataAdapter.Fill(DBDatatable)
            Dim DBRow As DataRow
            ' If more than one row came back, the last one wins; with no rows the freshly created,
            ' unfilled EsenzioneConaiFTVE is returned instead of Nothing.
            For Each DBRow In DBDatatable.Rows
                EsenzCONAI = RiempiStrutturaEsenzioneConai(DBRow)
            Next

            Return EsenzCONAI
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection: it opens one, delegates, and the Finally block closes it on both the
    ''' normal and the exception path.
    ''' </summary>
    Private Function RecuperaListaRigheEsenzioniCONAIDaFattura(ByVal ChiaveFattura As Integer) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Temp As Hashtable = RecuperaListaRigheEsenzioniCONAIDaFattura(DBdata, Nothing, ChiaveFattura)
            DBdata.Close()
            Return Temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    Private Function RecuperaListaRigheEsenzioniCONAIDaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As Hashtable
        Try
            Return RecuperaListaRigheEsenzioniCONAIDaFattura(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable keyed by each row's CODICEVOCESPESA value, with the filled
    ''' EsenzioneConaiFTVE as the value.
    ''' </summary>
    Private Function RecuperaListaRigheEsenzioniCONAIDaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Hashtable
        Try
            Dim ListaCONAI As New Hashtable

            ' Keeps only rows with no DITTA or with the current company's DITTA, and with an empty
            ' or null STATO; the single ? is bound positionally to Login.Azienda below, since ODBC
            ' ignores the parameter name.
            Dim Where As String = "SELECT * FROM dt_fatven_esezconai WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=" & ChiaveFattura

            Dim DBcommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBcommand = New OdbcCommand(Where, DBdata)
            Else
                DBcommand = New OdbcCommand(Where, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBDatatable As New DataTable()
            DBDataAdapter.Fill(DBDatatable)
            Dim DBRow As DataRow
            ' Hashtable.Add throws on a key it already holds, so two matching rows with the same
            ' CODICEVOCESPESA make the whole method log and return Nothing rather than a partial
            ' table.
            For Each DBRow In DBDatatable.Rows
                ListaCONAI.Add(DBRow("CODICEVOCESPESA"), RiempiStrutturaEsenzioneConai(DBRow))
            Next

            Return ListaCONAI
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the transactional overload; returns Nothing on
    ''' any failure.
    ''' </summary>
    Public Function RecuperaRigaEsenzioniCONAIDaRigaFattura(ByVal ChiaveRigaFattura As Integer) As EsenzioneConaiFTVE
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Temp As EsenzioneConaiFTVE = RecuperaRigaEsenzioniCONAIDaRigaFattura(DBdata, Nothing, ChiaveRigaFattura)
            DBdata.Close()
            Return Temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigaEsenzioniCONAIDaRigaFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaFattura As Integer) As EsenzioneConaiFTVE
        Try
            Return RecuperaRigaEsenzioniCONAIDaRigaFattura(DBdata, Nothing, ChiaveRigaFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same DITTA and STATO filter as the invoice-level lookup, but matched on CHIAVERIGAFATTURA;
    ''' only one structure is returned even if several rows match.
    ''' </summary>
    Public Function RecuperaRigaEsenzioniCONAIDaRigaFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As EsenzioneConaiFTVE
        Try
            Dim EsenzCONAI As New EsenzioneConaiFTVE

            Dim Where As String = "SELECT * FROM dt_fatven_esezconai WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Where &= " AND CHIAVERIGAFATTURA=" & ChiaveRigaFattura

            Dim DBcommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBcommand = New OdbcCommand(Where, DBdata)
            Else
                DBcommand = New OdbcCommand(Where, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBDatatable As New DataTable()
            DBDataAdapter.Fill(DBDatatable)
            Dim DBRow As DataRow
            ' With several matches the last row read is kept; with none the empty
            ' EsenzioneConaiFTVE created above is returned.
            For Each DBRow In DBDatatable.Rows
                EsenzCONAI = RiempiStrutturaEsenzioneConai(DBRow)
            Next

            Return EsenzCONAI
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' DataDa and DataA are integers compared directly against DATAFATTURA, so both must use the
    ''' same numeric encoding as that column.
    ''' </summary>
    Public Function RecuperaRigaEsenzioniCONAIDaData(ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Temp As ArrayList = RecuperaRigaEsenzioniCONAIDaData(DBdata, Nothing, DataDa, DataA)
            DBdata.Close()
            Return Temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaRigaEsenzioniCONAIDaData(ByRef DBdata As OdbcConnection, ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Try
            Return RecuperaRigaEsenzioniCONAIDaData(DBdata, Nothing, DataDa, DataA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of structures for every matching row whose invoice header falls in the
    ''' range; an empty list when nothing matches, Nothing on error.
    ''' </summary>
    Public Function RecuperaRigaEsenzioniCONAIDaData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal DataDa As Integer, ByVal DataA As Integer) As ArrayList
        Try
            Dim ListaCONAI As New ArrayList

            ' Although written as a LEFT JOIN, the DATAFATTURA conditions are false when no header
            ' row matches, so rows without a header are dropped. SELECT * brings back columns of
            ' both tables; where names repeat, the DataTable keeps the first occurrence (the
            ' exemption table's) under the plain name and gives later ones a numbered name.
            Dim Where As String = "SELECT * FROM dt_fatven_esezconai AS ESENZCONAI LEFT JOIN dt_fatven_head AS TESTATA on ESENZCONAI.CHIAVEFATTURA = TESTATA.CHIAVE WHERE (ESENZCONAI.DITTA IS NULL OR ESENZCONAI.DITTA='' OR ESENZCONAI.DITTA=?) AND (ESENZCONAI.STATO IS NULL OR ESENZCONAI.STATO='') "
            Where &= " AND TESTATA.DATAFATTURA >= " & DataDa & " AND TESTATA.DATAFATTURA <= " & DataA

            Dim DBcommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBcommand = New OdbcCommand(Where, DBdata)
            Else
                DBcommand = New OdbcCommand(Where, DBdata, DBdataTran)
            End If
            DBcommand.Parameters.AddWithValue("@DITTA", Login.Azienda)
            Dim DBDataAdapter As New OdbcDataAdapter(DBcommand)
            Dim DBDatatable As New DataTable()
            DBDataAdapter.Fill(DBDatatable)
            Dim DBRow As DataRow
            For Each DBRow In DBDatatable.Rows
                ListaCONAI.Add(RiempiStrutturaEsenzioneConai(DBRow))
            Next

            Return ListaCONAI
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, commits only when the inner insert returns a
    ''' positive key, and otherwise rolls back and returns -1. The inner overload returns 0 on
    ''' failure, so callers of the two overloads see different failure values.
    ''' </summary>
    Public Function InserisciRigaEsenzCONAI(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceCliente As String, ByVal ClasseConai As String, ByVal PercEsenzione As Decimal, ByVal PesoConai As Decimal, ByVal ValoreNetto As Decimal, ByVal ValoreTotale As Decimal, ByVal VoceSpesa As String, ByVal Cambio As Decimal, ByVal ValoreTotaleValuta As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Temp As Integer = InserisciRigaEsenzCONAI(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, CodiceCliente, ClasseConai, PercEsenzione, PesoConai, ValoreNetto, ValoreTotale, VoceSpesa, Cambio, ValoreTotaleValuta)
            ' The inner overload reports failure by returning 0 instead of throwing, so this check
            ' turns that into an exception to reach the rollback.
            If Temp <= 0 Then
                Throw New Exception("er_InserisciRigaEsenzCONAI")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return Temp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return -1
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does not commit: the caller owns DBdataTran and must commit or roll back. Returns the new
    ''' row's CHIAVE, or 0 on any error.
    ''' </summary>
    Public Function InserisciRigaEsenzCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal CodiceCliente As String, ByVal ClasseConai As String, ByVal PercEsenzione As Decimal, ByVal PesoConai As Decimal, ByVal ValoreNetto As Decimal, ByVal ValoreTotale As Decimal, ByVal VoceSpesa As String, ByVal Cambio As Decimal, ByVal ValoreTotaleValuta As Decimal) As Integer
        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim SqlString As String
            ' The values below must stay in the same order as this column list; ELEMENTO receives
            ' CodiceCliente and PRGINUSE an empty string.
            SqlString = "INSERT INTO dt_fatven_esezconai (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ELEMENTO,CHIAVEFATTURA,CLASSECONAI,PERCESENZIONE,PESOCONAI,VALORENETTO,VALORETOTALE,CHIAVERIGAFATTURA,"
            SqlString += "CODICEVOCESPESA,CAMBIO,VALORETOTALEVALUTA)"
            ' The three ? markers are, in order, USERINUSE, PWUTENTE and PWPROGRAMMA, and must
            ' match the order of the three AddWithValue calls, because ODBC binds by position.
            SqlString += " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,'" & Utility.ValidateString(Login.Azienda) & "','',"
            ' The new key is computed inside the statement as the current maximum plus one, or 1
            ' when the table is empty.
            SqlString += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_esezconai AS NEWK),"
            SqlString += "'" & Utility.ValidateString(CodiceCliente) & "',"
            SqlString += Utility.ValidateString(ChiaveFattura) & ","
            SqlString += "'" & Utility.ValidateString(ClasseConai) & "',"
            ' Each Decimal is rounded to six places and any comma turned into a dot, so a culture
            ' with a comma decimal separator still yields an SQL number: 12.3456789 becomes
            ' "12,345679" under such a culture and then "12.345679".
            SqlString += Utility.ValidateString(Math.Round(PercEsenzione, 6).ToString.Replace(",", ".")) & ","
            SqlString += Utility.ValidateString(Math.Round(PesoConai, 6).ToString.Replace(",", ".")) & ","
            SqlString += Utility.ValidateString(Math.Round(ValoreNetto, 6).ToString.Replace(",", ".")) & ","
            SqlString += Utility.ValidateString(Math.Round(ValoreTotale, 6).ToString.Replace(",", ".")) & ","
            SqlString += Utility.ValidateString(ChiaveRigaFattura) & ","
            SqlString += "'" & Utility.ValidateString(VoceSpesa) & "',"
            SqlString += Utility.ValidateString(Math.Round(Cambio, 6).ToString.Replace(",", ".")) & ","
            SqlString += Utility.ValidateString(Math.Round(ValoreTotaleValuta, 6).ToString.Replace(",", "."))
            SqlString += ")"

            Dim Command As New OdbcCommand(SqlString, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Exactly one inserted row counts as success; anything else is treated as a failure.
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaEsenzCONAI")
            End If

            ' Reads back the key through USERINUSE, which the insert set to Login.SessionID.
            ' Because it runs in the same transaction it sees the uncommitted row, and the highest
            ' key for this session is the one just created.
            SqlString = "SELECT COALESCE(MAX(CHIAVE),0) FROM dt_fatven_esezconai WHERE USERINUSE = ?"
            Command = New OdbcCommand(SqlString, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@USERINUSE", Login.SessionID)
            ' Appending "" turns a null scalar into an empty string before Trim; COALESCE already
            ' yields 0 when no row matches, and any parse error falls to the catch and returns 0.
            Return Int32.Parse(CStr(Command.ExecuteScalar & "").Trim)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional update in its own connection and transaction; True only when exactly
    ''' one row was changed and committed.
    ''' </summary>
    Public Function ModificaRigaEsenzCONAI(ByVal Chiave As Integer, ByVal ChiaveRigaFattura As Integer, ByVal PesoConai As Decimal, ByVal ValoreNetto As Decimal, ByVal ValoreTotale As Decimal, ByVal PercEsenzione As Decimal, ByVal Cambio As Decimal, ByVal ValoreTotaleValuta As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload returns False instead of throwing, so this raises an exception to
            ' reach the rollback.
            If Not ModificaRigaEsenzCONAI(DBdata, DBdataTran, Chiave, ChiaveRigaFattura, PesoConai, ValoreNetto, ValoreTotale, PercEsenzione, Cambio, ValoreTotaleValuta) Then
                Throw New Exception("er_ModificaInserisciRigaEsenzCONAI_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the row's invoice line key, the amounts and the audit columns; the key, company,
    ''' invoice key, CONAI class and expense item are left unchanged. The caller must commit.
    ''' </summary>
    Public Function ModificaRigaEsenzCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveRigaFattura As Integer, ByVal PesoConai As Decimal, ByVal ValoreNetto As Decimal, ByVal ValoreTotale As Decimal, ByVal PercEsenzione As Decimal, ByVal Cambio As Decimal, ByVal ValoreTotaleValuta As Decimal) As Boolean
        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim Sqlstring As String
            Sqlstring = "UPDATE dt_fatven_esezconai"
            Sqlstring &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' The two ? markers are PWUTENTE then PWPROGRAMMA, matched by position to the
            ' parameters added below.
            Sqlstring &= " PWUTENTE=?,"
            Sqlstring &= " PWPROGRAMMA=?,"
            Sqlstring &= " CHIAVERIGAFATTURA=" & ChiaveRigaFattura & ","
            ' Same six-decimal rounding and comma-to-dot conversion as the insert, so values
            ' written by either method are stored alike.
            Sqlstring &= " PESOCONAI=" & Math.Round(PesoConai, 6).ToString.Replace(",", ".") & ","
            Sqlstring &= " VALORENETTO=" & Math.Round(ValoreNetto, 6).ToString.Replace(",", ".") & ","
            Sqlstring &= " VALORETOTALE=" & Math.Round(ValoreTotale, 6).ToString.Replace(",", ".") & ","
            Sqlstring &= " PERCESENZIONE=" & Math.Round(PercEsenzione, 6).ToString.Replace(",", ".") & ","
            Sqlstring &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            Sqlstring &= " VALORETOTALEVALUTA=" & Math.Round(ValoreTotaleValuta, 6).ToString.Replace(",", ".")
            Sqlstring &= " WHERE CHIAVE=" & Chiave

            Dim Command As New OdbcCommand(Sqlstring, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' A key that matches no row gives 0 affected rows and so makes the method return
            ' False.
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaInserisciRigaEsenzCONAI")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single row by key in its own transaction, rolling back if the delete does not
    ''' affect exactly one row.
    ''' </summary>
    Private Function EliminaRigaEsenzCONAI(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRigaEsenzCONAI(DBdata, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaRigaEsenzCONAI_" & Chiave)
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If (Not DBdata.State = ConnectionState.Closed) Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the transaction; the license check comes first so nothing runs when it
    ''' fails.
    ''' </summary>
    Private Function EliminaRigaEsenzCONAI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSql As String = "DELETE FROM dt_fatven_esezconai WHERE CHIAVE = " & Chiave
            Dim Command As New OdbcCommand(sSql, DBdata, DBdataTran)
            ' Zero rows (key not found) is a failure here, unlike the delete by invoice key below.
            If Command.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_EliminaRigaEsenzCONAI")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every exemption row of an invoice, with no DITTA or STATO filter; the caller
    ''' commits.
    ''' </summary>
    Private Function EliminaRigheEsenzioneDaChiaveFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSql As String = "DELETE FROM dt_fatven_esezconai WHERE CHIAVEFATTURA = " & ChiaveFattura
            Dim Command As New OdbcCommand(sSql, DBdata, DBdataTran)
            ' Only a negative count is an error, so an invoice with no exemption rows still
            ' returns True; this lets the method run unconditionally before the rows are
            ' rewritten.
            If Command.ExecuteNonQuery < 0 Then
                Throw New Exception("er_ElinaRigheEsenzioneDaChiaveFattura_" & ChiaveFattura)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#End Region

End Class
