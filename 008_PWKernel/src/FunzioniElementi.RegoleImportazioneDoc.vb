' Reads and writes an element's document-import rules, kept as one row of an_enti_rimp keyed by
' DITTA and CODICEELEMENTO. Each operation has a form that opens its own ODBC connection from
' Login.DBAziendaString, and that form delegates to a form that works on a caller's open
' connection and optional transaction. Rows read back are copied through
' RiempiStrutturaRegoleImportazioneDoc. Every method catches its own exceptions, logs them with
' Utility.LogRecord for Login.Utente, and reports failure as Nothing or False instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi
    ''' <summary>
    ''' Copies the current row of an enumerator already advanced with MoveNext into a new
    ''' RegoleImportazioneDoc. None of the three columns is checked for DBNull, and any exception
    ''' while copying is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRegoleImportazioneDoc(ByVal RigheDati As System.Collections.IEnumerator) As RegoleImportazioneDoc
        Try
            Dim NuovoElemento As New RegoleImportazioneDoc
            NuovoElemento.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            NuovoElemento.ImportaDocumenti = RigheDati.Current("IMPORTADOCUMENTI")
            NuovoElemento.DocumentiEsclusiImportazioni = RigheDati.Current("DOCUMENTIESCLUSIIMPORTAZIONI")

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads with no transaction. The Finally block also closes the
    ''' connection when Open fails.
    ''' </summary>
    Public Function RecuperaRegoleImportazioneDoc(ByVal Ditta As String, ByVal CodiceElemento As String) As RegoleImportazioneDoc
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim NuovoElemento As RegoleImportazioneDoc = RecuperaRegoleImportazioneDoc(DBData, Nothing, Ditta, CodiceElemento)

            DBData.Close()

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Form for a caller holding an open connection but no transaction; the connection is left open
    ''' for that caller.
    ''' </summary>
    Public Function RecuperaRegoleImportazioneDoc(ByRef DBdata As Odbc.OdbcConnection, ByVal Ditta As String, ByVal CodiceElemento As String) As RegoleImportazioneDoc
        Try
            Return RecuperaRegoleImportazioneDoc(DBdata, Nothing, Ditta, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty RegoleImportazioneDoc when no row matches, the last row read when several
    ''' match, and Nothing on any error, including a failed copy of that last row.
    ''' </summary>
    Public Function RecuperaRegoleImportazioneDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ditta As String, ByVal CodiceElemento As String) As RegoleImportazioneDoc
        Try
            Dim NuovoElemento As New RegoleImportazioneDoc

            Dim StrSQL As String = "SELECT * FROM an_enti_rimp WHERE DITTA=? AND CODICEELEMENTO=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be enlisted in it,
            ' so the transaction is passed whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position, so DITTA must come before CODICEELEMENTO here. The
            ' & "" turns a Nothing argument into an empty string.
            DBCommand.Parameters.AddWithValue("@Ditta", Ditta & "")
            DBCommand.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")

            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim myDataTable As New System.Data.DataTable

            DbDataAdapter.Fill(myDataTable)

            Dim RigheDati As System.Collections.IEnumerator = myDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                NuovoElemento = RiempiStrutturaRegoleImportazioneDoc(RigheDati)
            End While

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The inner overload returns False instead of throwing, so False is raised as an exception
    ''' here to reach the rollback in Catch.
    ''' </summary>
    Public Function InserisciRegoleImportazioneDoc(ByVal Ditta As String, ByVal CodiceElemento As String, _
                                            ByVal ImportaDocumenti As Boolean, ByVal DocumentiEsclusiImportazioni As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Transazione Apertura
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciRegoleImportazioneDoc(DBData, DBDataTran, Ditta, CodiceElemento, _
                                                  ImportaDocumenti, DocumentiEsclusiImportazioni) Then
                Throw New Exception("er_InserisciRegoleImportazioneDoc")
            End If

            'Transazione Commit
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            'Transazione Rollback
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Needs the caller's open connection and transaction. The row gets cleared in-use flags, an
    ''' empty STATO, a CURRENT_TIMESTAMP audit stamp, and ImportaDocumenti stored through
    ''' Utility.Convert_BooleanToInt.
    ''' </summary>
    Public Function InserisciRegoleImportazioneDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ditta As String, ByVal CodiceElemento As String, _
                                                   ByVal ImportaDocumenti As Boolean, ByVal DocumentiEsclusiImportazioni As String) As Boolean
        Try
            Dim TestoSQL As String = "INSERT an_enti_rimp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEELEMENTO,IMPORTADOCUMENTI,DOCUMENTIESCLUSIIMPORTAZIONI)"
            TestoSQL = TestoSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            TestoSQL = TestoSQL & "?,'',"
            ' CodiceElemento and DocumentiEsclusiImportazioni are embedded as quoted literals
            ' after Utility.ValidateString. Only user, program and company are ? markers, bound
            ' below in that order.
            TestoSQL = TestoSQL & "'" & Utility.ValidateString(CodiceElemento, CType(4, MatchType)) & "',"
            TestoSQL = TestoSQL & Utility.Convert_BooleanToInt(ImportaDocumenti) & ","
            TestoSQL = TestoSQL & "'" & Utility.ValidateString(DocumentiEsclusiImportazioni, CType(4, MatchType)) & "'"
            TestoSQL = TestoSQL & ")"
            Dim DbCommand As New Odbc.OdbcCommand(TestoSQL, DBdata, DBdataTran)
            DbCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            DbCommand.Parameters.AddWithValue("@Ditta", Ditta & "")
            ' Only a count of exactly one inserted row is success.
            If Not DbCommand.ExecuteNonQuery = 1 Then
                Throw New Exception("er_insert_an_enti_rimp")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper as the insert: it commits on success and rolls back on False or an exception.
    ''' </summary>
    Public Function ModificaRegoleImportazioneDoc(ByVal Ditta As String, ByVal CodiceElemento As String, _
                                                  ByVal ImportaDocumenti As Boolean, ByVal DocumentiEsclusiImportazioni As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Transazione Apertura
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRegoleImportazioneDoc(DBData, DBDataTran, Ditta, CodiceElemento, _
                                                 ImportaDocumenti, DocumentiEsclusiImportazioni) Then
                Throw New Exception("er_ModificaRegoleImportazioneDoc")
            End If

            'Transazione Commit
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            'Transazione Rollback
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
End Class
