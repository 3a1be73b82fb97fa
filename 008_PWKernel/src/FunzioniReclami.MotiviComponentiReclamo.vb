' Reads and writes complaint reasons, complaint components and related lookups on the company
' database through ODBC. Most operations come as a set of overloads: one opens its own connection
' from Login.DBAziendaString (and, for writes, its own transaction), one takes an already open
' connection, and one takes a connection plus an optional transaction and runs the SQL. Errors are
' logged with Utility.LogRecord and returned as Nothing, False or stResult.KO rather than thrown,
' so callers must check the return value. When UsaDittaNuovo is set, component queries are limited
' to rows whose DITTA is empty, null or the current Login.Azienda.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports FileManager

Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Opens its own connection, delegates to the three-argument overload with no transaction, and
    ''' closes the connection. The Finally block also closes it when opening or the lookup throws.
    ''' Returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaListaMotiviReclami(ByVal DescMultilingua As Boolean) As Dictionary(Of String, Motivo)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lRet As Dictionary(Of String, Motivo)

            lRet = RecuperaListaMotiviReclami(DBdata, DBdataTran:=Nothing, DescMultilingua)

            DBdata.Close()

            Return lRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Uses a connection the caller owns, which must already be open; the connection is left open
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaListaMotiviReclami(ByRef DBdata As OdbcConnection, ByVal DescMultilingua As Boolean) As Dictionary(Of String, Motivo)
        Try
            Return RecuperaListaMotiviReclami(DBdata, DBdataTran:=Nothing, DescMultilingua)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a dictionary keyed by CODICE of every reason whose STATO is empty or null and whose
    ''' DITTA is empty, null or the current company. Unlike the component queries, this company
    ''' filter does not depend on UsaDittaNuovo. Each value comes from a separate RecuperaMotivo
    ''' call on the same connection and transaction.
    ''' </summary>
    Public Function RecuperaListaMotiviReclami(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal DescMultilingua As Boolean) As Dictionary(Of String, Motivo)
        Try
            Dim Risultato As New Dictionary(Of String, Motivo)
            Dim Query As String

            Query = "SELECT * FROM an_reclami_motivi " & _
                    "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') " & _
                    "AND (STATO IS NULL OR STATO='')  "

            Dim oDBCom As OdbcCommand = Nothing

            ' When a transaction is active on the connection it must be attached to the command.
            ' With Nothing, the command runs outside any transaction.
            If DBdataTran Is Nothing Then
                oDBCom = New OdbcCommand(Query, DBdata)
            Else
                oDBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            Dim odbcDa As New OdbcDataAdapter(oDBCom)
            Dim dTable As New DataTable

            ' Filling a DataTable first means no reader is left open on DBdata while
            ' RecuperaMotivo runs its own queries on the same connection.
            odbcDa.Fill(dTable)

            For Each drow As DataRow In dTable.Rows
                ' A duplicate CODICE makes Dictionary.Add throw ArgumentException, which the Catch
                ' turns into a Nothing result for the whole list.
                Risultato.Add(drow("CODICE"), RecuperaMotivo(DBdata, DBdataTran, drow("CODICE"), DescMultilingua))
            Next

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Configurazione Reclami"

    ''' <summary>
    ''' Opens a connection just for the check. Returns stResult.KO if the connection or the query
    ''' fails, and the Finally block closes the connection.
    ''' </summary>
    Public Function VerificaPresenzaConfigurazione() As TelnoVan.TelnoVan.stResult
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return VerificaPresenzaConfigurazione(DBdata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.KO
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reports stResult.True when an_reclami_casist holds at least one row and stResult.False when
    ''' it is empty. Any row counts, with no DITTA or STATO filter, and the command is created
    ''' without a transaction.
    ''' </summary>
    Public Function VerificaPresenzaConfigurazione(ByRef DBdata As OdbcConnection) As TelnoVan.TelnoVan.stResult
        Try
            Dim QUery As String

            QUery = "SELECT COUNT(*) from an_reclami_casist"

            Dim cmd As New OdbcCommand(QUery, DBdata)

            ' COUNT(*) comes back as an Object and is compared to 0 through late binding: a count
            ' of 3 gives True, and 0 gives False.
            If cmd.ExecuteScalar > 0 Then
                Return stResult.[True]
            Else
                Return stResult.[False]
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.KO
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Maps the current reader row to a ComponenteReclamo, so the reader must already be positioned
    ''' on a row by Read. If any column is missing or cannot be converted to its property type, the
    ''' exception is logged and Nothing is returned instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaComponenteReclamo(ByRef DBRead As OdbcDataReader) As ComponenteReclamo
        Try
            Return New ComponenteReclamo With {.Chiave = DBRead("CHIAVE"), _
                                               .KReclamo = DBRead("CHIAVERECLAMO"), _
                                               .Componente = DBRead("CODICEPRODOTTO"), _
                                               .Fornitore = DBRead("CODICEELEMENTO"), _
                                               .ChiaveLotto = DBRead("CHIAVELOTTO"), _
                                               .NumeroLotto = DBRead("NUMEROLOTTO"), _
                                               .Quantita = DBRead("QTA")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a single lookup by CHIAVE and closes it in every path.
    ''' </summary>
    Public Function RecuperaComponenteReclamo(ByVal Chiave As Integer) As ComponenteReclamo
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lRet As ComponenteReclamo

            lRet = RecuperaComponenteReclamo(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return lRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaComponenteReclamo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ComponenteReclamo
        Try
            Return RecuperaComponenteReclamo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one component by its key without filtering on STATO. A component whose STATO is set
    ''' can therefore still be read here, while RecuperaComponentiReclamo skips it. Returns Nothing
    ''' when no row matches or on error.
    ''' </summary>
    Public Function RecuperaComponenteReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ComponenteReclamo
        Try
            Dim Query As String

            Query = "SELECT * FROM dt_reclami_comp WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Dim oDBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                oDBCom = New OdbcCommand(Query, DBdata)
            Else
                oDBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = oDBCom.ExecuteReader()
            Dim Componente As ComponenteReclamo = Nothing

            ' If several rows match, the loop keeps the last one read; with none, Componente stays
            ' Nothing.
            While DBRead.Read
                Componente = RiempiStrutturaComponenteReclamo(DBRead)
            End While

            ' Closing the reader frees the connection for the caller's next command.
            DBRead.Close()

            Return Componente

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, returns the components of complaint Chiave, and closes the
    ''' connection in every path.
    ''' </summary>
    Public Function RecuperaComponentiReclamo(ByVal Chiave As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lRet As ArrayList

            lRet = RecuperaComponentiReclamo(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return lRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaComponentiReclamo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ArrayList
        Try
            Return RecuperaComponentiReclamo(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of ComponenteReclamo for the complaint whose key is Chiave, matched on
    ''' CHIAVERECLAMO and limited to rows with empty or null STATO. No matching rows give an empty
    ''' list; an error gives Nothing.
    ''' </summary>
    Public Function RecuperaComponentiReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ArrayList
        Try
            Dim Query As String

            Query = "SELECT * FROM dt_reclami_comp WHERE (STATO IS NULL OR STATO='')"
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' The complaint key is an Integer, so its string form is always a plain number in the
            ' SQL text.
            Query &= " AND CHIAVERECLAMO=" & Chiave

            Dim oDBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                oDBCom = New OdbcCommand(Query, DBdata)
            Else
                oDBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            Dim Risultato As New ArrayList
            Dim DBRead As OdbcDataReader = oDBCom.ExecuteReader()

            While DBRead.Read
                ' A row that fails to map adds Nothing to the list, so items can be Nothing even
                ' when the call as a whole succeeds.
                Risultato.Add(RiempiStrutturaComponenteReclamo(DBRead))
            End While

            DBRead.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert inside its own transaction: it opens the connection, begins the transaction,
    ''' calls the transactional overload, commits and closes. Any failure rolls back and returns
    ''' False.
    ''' </summary>
    Public Function InserisciComponenteReclamo(ByVal KReclamo As Integer, ByVal Fornitore As String, ByVal Componente As String, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal Qta As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports failure by returning False rather than throwing. The
            ' False is turned into an exception here so that control reaches the rollback path.
            If Not InserisciComponenteReclamo(DBdata, DBdataTran, KReclamo, Fornitore, Componente, ChiaveLotto, NumeroLotto, Qta) Then
                Throw New Exception("er_InserisciComponenteReclamo")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure happened before BeginTransaction, and
            ' then there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one component row for complaint KReclamo inside the caller's transaction, which is
    ''' passed straight to the command. The caller owns commit and rollback; this method returns
    ''' True only when exactly one row was written.
    ''' </summary>
    Public Function InserisciComponenteReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReclamo As Integer, ByVal Fornitore As String, ByVal Componente As String, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal Qta As Decimal) As Boolean
        Try
            Dim Query As String

            ' The VALUES list below must follow this column order exactly: INUSE 0, empty
            ' USERINUSE and PRGINUSE, the audit columns, DITTA, empty STATO, then the component
            ' data and DITTAORIGINE.
            Query = "INSERT INTO dt_reclami_comp (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO,  CHIAVERECLAMO, CODICEELEMENTO, CODICEPRODOTTO, CHIAVELOTTO, NUMEROLOTTO,QTA,DITTAORIGINE)"
            Query &= " VALUES(0,'','',"
            Query &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA holds the company only when UsaDittaNuovo is set and is empty otherwise, while
            ' DITTAORIGINE always receives Login.Azienda.
            If UsaDittaNuovo Then
                Query &= "'" & Login.Azienda & "',"
            Else
                Query &= "'',"
            End If
            Query &= "'',"
            Query &= KReclamo & ","
            Query &= "'" & Utility.ValidateString(Fornitore, MatchType.Sql) & "',"
            Query &= "'" & Utility.ValidateString(Componente, MatchType.Sql) & "',"
            Query &= "'" & Utility.ValidateString(ChiaveLotto, MatchType.Sql) & "',"
            Query &= "'" & Utility.ValidateString(NumeroLotto, MatchType.Sql) & "',"
            ' Quantity is rounded to six decimals, using Math.Round's default round-half-to-even,
            ' and any comma decimal separator from the current culture becomes a period. For
            ' example, 2,5000004 under an Italian culture yields 2.500000.
            Query &= Math.Round(Qta, 6).ToString().Replace(",", ".") & ","
            Query &= "'" & Login.Azienda & "')"

            Dim oDBCom As New OdbcCommand(Query, DBdata, DBdataTran)

            ' Any affected-row count other than one fails the insert; the exception is logged and
            ' False is returned.
            If Not oDBCom.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_inseriscicomponente")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same open, begin, commit and rollback pattern as the insert wrapper, here for a
    ''' full update of one component.
    ''' </summary>
    Public Function ModificaComponenteReclamo(ByVal KComponente As Integer, ByVal Fornitore As String, ByVal Componente As String, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal Qta As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaComponenteReclamo(DBdata, DBdataTran, KComponente, Fornitore, Componente, ChiaveLotto, NumeroLotto, Qta) Then
                Throw New Exception("er_ModificaComponenteReclamo")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the product, supplier, lot and quantity of the component whose CHIAVE is
    ''' KComponente and stamps the audit columns, all inside the caller's transaction.
    ''' </summary>
    Public Function ModificaComponenteReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KComponente As Integer, ByVal Fornitore As String, ByVal Componente As String, ByVal ChiaveLotto As Integer, ByVal NumeroLotto As String, ByVal Qta As Decimal) As Boolean
        Try
            Dim Query As String

            Query = "UPDATE dt_reclami_comp SET"
            Query &= " PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE='" & Login.Utente & "',"
            Query &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' ODBC parameters are positional: the ? markers are bound in the order of the
            ' AddWithValue calls, and the @ names are ignored. The SQL placeholders and the
            ' AddWithValue order must therefore change together.
            Query &= " CODICEPRODOTTO=?,"
            Query &= " CODICEELEMENTO=?,"
            Query &= " NUMEROLOTTO=?,"
            Query &= " CHIAVELOTTO=" & ChiaveLotto & ","
            Query &= " QTA=" & Qta.ToSql(6)
            Query &= " WHERE CHIAVE = " & KComponente
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Dim oDBCom As New OdbcCommand(Query, DBdata, DBdataTran)
            ' Nothing strings are stored as empty strings rather than NULL.
            oDBCom.Parameters.AddWithValue("@CODICEPRODOTTO", If(Componente, ""))
            oDBCom.Parameters.AddWithValue("@CODICEELEMENTO", If(Fornitore, ""))
            oDBCom.Parameters.AddWithValue("@NUMEROLOTTO", If(NumeroLotto, ""))

            ' A key that matches no row, or a row excluded by the DITTA filter, affects zero rows
            ' and makes the update report False.
            If Not oDBCom.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction for a quantity-only update. The key is put in the
    ''' exception text so the log shows which component failed.
    ''' </summary>
    Public Function ModificaQtaComponenteReclamo(ByVal Chiave As Integer, ByVal Qta As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaQtaComponenteReclamo(DBdata, DBdataTran, Chiave, Qta) Then
                Throw New Exception("er_ModificaQtaComponenteReclamo_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates only QTA and the audit columns of one component within the caller's transaction, and
    ''' succeeds only when exactly one row changes.
    ''' </summary>
    Public Function ModificaQtaComponenteReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Qta As Decimal) As Boolean
        Try
            Dim Query As String

            Query = "UPDATE dt_reclami_comp SET"
            Query &= " PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE='" & Login.Utente & "',"
            Query &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Query &= " QTA=" & Qta.ToSql(6)
            Query &= " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Dim oDBCom As New OdbcCommand(Query, DBdata, DBdataTran)

            If Not oDBCom.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_modifica_dt_reclami_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one component in its own transaction. The key arrives as text and is parsed by the
    ''' transactional overload.
    ''' </summary>
    Public Function EliminaComponenteReclamo(ByVal ChiaveComponente As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaComponenteReclamo(DBdata, DBdataTran, ChiaveComponente) Then
                Throw New Exception("er_EliminaComponenteReclamo")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function EliminaComponenteReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveComponente As String) As Boolean
        Try
            Dim Condizioni As New Collections.Specialized.StringCollection

            ' NumberStyles.Integer with the invariant culture accepts surrounding whitespace and a
            ' leading sign, so " 42 " gives 42. Text such as "4a" throws FormatException, which is
            ' logged and returns False before any SQL runs. Writing the parsed Long back into the
            ' condition keeps only digits in the SQL text.
            Dim KComponente As Long = Long.Parse(ChiaveComponente, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)

            Condizioni.Add("CHIAVE=" & KComponente.ToString(Globalization.CultureInfo.InvariantCulture))
            If UsaDittaNuovo Then Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

            ' Utility.DeleteRecord receives the table name and the condition list. A result that
            ' is not above zero is treated as failure, so the wrapper rolls back.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_comp", Condizioni, True) > 0 Then
                Throw New Exception("er_delete_dt_reclami_comp_" & ChiaveComponente)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the numeric reason code to text with CStr, so 7 becomes "7", and resolves it on a
    ''' connection of its own.
    ''' </summary>
    Public Function RecuperaCausalevenitaDaMotivoReclamo(ByVal CodiceMotivo As Integer) As String
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim lRet As String

            lRet = RecuperaCausalevenitaDaMotivoReclamo(DBdata, Nothing, CStr(CodiceMotivo))

            DBdata.Close()

            Return lRet

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCausalevenitaDaMotivoReclamo(ByRef DBdata As OdbcConnection, ByVal CodiceMotivo As String) As String
        Try
            Return RecuperaCausalevenitaDaMotivoReclamo(DBdata, Nothing, CodiceMotivo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the sales reason code linked to a complaint reason, falling back to a generic entry
    ''' whose CODICERECLAMO is empty when no specific one exists. Only rows with empty or null STATO
    ''' and with DITTA empty, null or the current company are considered.
    ''' </summary>
    Public Function RecuperaCausalevenitaDaMotivoReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceMotivo As String) As String
        Try
            Dim Query As String

            Query = "SELECT CODICECAUSALE FROM pw_reclami_causaliven WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            Query &= " AND CODICERECLAMO IN ('',?)"
            ' Sorting CODICERECLAMO in descending order puts the specific code before the empty
            ' generic one, and ExecuteScalar takes only the first row. With rows for '12' and ''
            ' and CodiceMotivo "12", the causale of '12' wins.
            Query &= " ORDER BY CODICERECLAMO DESC"

            Dim oDBCom As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                oDBCom = New OdbcCommand(Query, DBdata)
            Else
                oDBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If

            ' Nothing is bound as an empty string, and the lookup then reduces to the generic
            ' entry.
            oDBCom.Parameters.AddWithValue("@CODICERECLAMO", If(CodiceMotivo, ""))

            ' When no row matches, ExecuteScalar returns Nothing, which concatenates to an empty
            ' string. The caller therefore gets "" rather than Nothing, and Nothing is returned
            ' only on error.
            Return (oDBCom.ExecuteScalar() & "").trim

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores invoice key KFatt in KFATTURA of complaint Chiave on dt_reclami, within the caller's
    ''' transaction. There is no self-contained overload, so commit and rollback stay with the
    ''' caller. Returns False when the update does not touch exactly one row.
    ''' </summary>
    Public Function LegaNotaAccreditoaReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KFatt As Integer) As Boolean
        Try
            Dim Query As String

            Query = "UPDATE dt_reclami SET"
            Query &= " PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE='" & Login.Utente & "',"
            Query &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Query &= " KFATTURA=" & KFatt
            Query &= " WHERE CHIAVE=" & Chiave
            If UsaDittaNuovo Then Query &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            Dim oDBCom As New OdbcCommand(Query, DBdata, DBdataTran)

            If Not oDBCom.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_update_dt_reclami")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
