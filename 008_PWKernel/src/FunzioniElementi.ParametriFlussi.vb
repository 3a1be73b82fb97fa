' Stores and reads the EDI flow settings of each element in the an_enti_flussiedi table: EDI and
' NAD codes, document flags, flow type and the electronic invoice flag. Each public operation has
' up to three layers. One opens its own ODBC connection from Login.DBAziendaString, and for writes
' also a transaction it commits or rolls back. One takes the caller's connection and passes
' Nothing as the transaction. A worker takes both and runs the SQL. Every method catches its own
' errors, logs them with Utility.LogRecord under the current user and returns Nothing, False or -1
' instead of rethrowing.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Imports PWKernel.CGlobals
Imports TelnoVan.TelnoVan
Imports System.XML
Imports System.Linq
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports PWPasswordManager
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO


Partial Public Class FunzioniElementi

#Region "Enti Flussi Edi"
    ''' <summary>
    ''' Copies the row at the enumerator's current position into a new ParametriFlussi, so the
    ''' caller must already have called MoveNext. Current is typed Object, so each column is
    ''' converted at run time. Note that the UTILZFATTELE column feeds UtilizzaFattElettronica.
    ''' </summary>
    Private Function RiempiStrutturaParametriFlussi(RigheDati As IEnumerator) As ParametriFlussi
        Try
            Return New ParametriFlussi With {
                    .Inuse = RigheDati.Current("INUSE"),
                    .UserInuse = RigheDati.Current("USERINUSE"),
                    .PrgInuse = RigheDati.Current("PRGINUSE"),
                    .PWData = RigheDati.Current("PWDATA"),
                    .PWUtente = RigheDati.Current("PWUTENTE"),
                    .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                    .Stato = RigheDati.Current("STATO"),
                    .Codice = RigheDati.Current("CODICE"),
                    .Elemento = RigheDati.Current("ELEMENTO"),
                    .CodEdi = RigheDati.Current("CODEDI"),
                    .CodNad = RigheDati.Current("CODNAD"),
                    .Cooccl = RigheDati.Current("COOCCL"),
                    .Coocclas = RigheDati.Current("COOCCLAS"),
                    .DDTVen = RigheDati.Current("DDTVEN"),
                    .FtVen = RigheDati.Current("FTVEN"),
                    .Nccl = RigheDati.Current("NCCL"),
                    .DDTTra = RigheDati.Current("DDTTRA"),
                    .TipoFlusso = RigheDati.Current("TIPOFLUSSO"),
                    .UtilizzaFattElettronica = RigheDati.Current("UTILZFATTELE")
                    }
        Catch ex As Exception
            ' Any conversion error ends here, so one bad row yields Nothing rather than a partly
            ' filled object.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained read: it opens a connection of its own for the duration of the call and hands
    ''' it to the worker with no transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaParametriFlussi(CodiceElemento As String) As ParametriFlussi
        Dim Db_Connection As New OdbcConnection
        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            Dim Transazione As OdbcTransaction = Nothing
            ' Assigning to the function name keeps the result while the connection is closed on
            ' the next line.
            PrelevaAnagraficaParametriFlussi = PrelevaAnagraficaParametriFlussi(Db_Connection, Transazione, CodiceElemento)
            Db_Connection.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Reached on both the success and the error path. It closes the connection only if it
            ' is still open, for example when the worker or Open itself threw.
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it simply supplies
    ''' Nothing for the transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaParametriFlussi(ByRef DBdata As OdbcConnection, CodiceElemento As String) As ParametriFlussi
        Try
            Return PrelevaAnagraficaParametriFlussi(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorno starts as an empty ParametriFlussi. When no row matches, the caller therefore gets
    ''' an empty object, and Nothing means an error occurred. Rows are matched on the current
    ''' company or on a blank or NULL company, and rows with STATO 'A' are excluded.
    ''' </summary>
    Public Function PrelevaAnagraficaParametriFlussi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceElemento As String) As ParametriFlussi
        Try
            Dim Ritorno As New ParametriFlussi

            ' ODBC binds '?' markers by position, not by name. The parameters below must therefore
            ' be added in query order: first DITTA, then ELEMENTO.
            Dim Query_Dati As String = "SELECT * FROM an_enti_flussiedi WHERE"
            Query_Dati &= " (DITTA='' OR DITTA IS NULL OR DITTA=?) AND STATO<>'A' AND " &
                "ELEMENTO = ?"
            Dim DbCommand_Dati As OdbcCommand = Nothing
            ' The transaction is attached to the command only when the caller supplied one, so the
            ' read runs in the caller's transaction when there is one.
            If DBdataTran Is Nothing Then
                DbCommand_Dati = New OdbcCommand(Query_Dati, DBdata)
            Else
                DbCommand_Dati = New OdbcCommand(Query_Dati, DBdata, DBdataTran)
            End If
            ' A Nothing company or element code is sent as an empty string. With an empty company,
            ' the DITTA=? test matches the same rows as DITTA=''.
            DbCommand_Dati.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            DbCommand_Dati.Parameters.AddWithValue("ELEMENTO", If(CodiceElemento, ""))
            Dim DbDataAdapter_Dati As New OdbcDataAdapter(DbCommand_Dati)
            Dim DT_Dati As New DataTable
            DbDataAdapter_Dati.Fill(DT_Dati)
            Dim RigheDati As IEnumerator = DT_Dati.Rows.GetEnumerator()
            ' There is no ORDER BY and each row overwrites Ritorno. If several rows match, the
            ' last one the driver returns wins.
            While RigheDati.MoveNext()
                Ritorno = RiempiStrutturaParametriFlussi(RigheDati)
            End While
            Return Ritorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts inside a transaction of its own and returns the new CODICE, or -1 on any failure, in
    ''' which case nothing is committed.
    ''' </summary>
    Public Function InserisciParametroFlussi(Elemento As String, CodEdi As String, CodNad As String, Cooccl As Boolean, Coocclas As Boolean, DDTVen As Boolean, FtVen As Boolean, Nccl As Boolean, TipoFlusso As String, UtilizFattEle As Boolean, DDTTra As Boolean) As Integer
        Dim Db_Connection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing

        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            ' Both the code lookup and the INSERT run in this transaction, so a failure in either
            ' is rolled back together.
            DbTransaction = Db_Connection.BeginTransaction()

            Dim ReturnValue As Integer = Me.InserisciParametroFlussi(Db_Connection,
                                                                     DbTransaction,
                                                                     Elemento,
                                                                     CodEdi,
                                                                     CodNad,
                                                                     Cooccl,
                                                                     Coocclas,
                                                                     DDTVen,
                                                                     FtVen,
                                                                     Nccl,
                                                                     TipoFlusso,
                                                                     UtilizFattEle,
                                                                     DDTTra)
            ' The worker reports failure as -1 rather than throwing. Turning that into an
            ' exception sends control to the Catch, which rolls back.
            If ReturnValue <= 0 Then
                Throw New Exception("er_InserisciParametroFlussi")
            End If

            DbTransaction.Commit()
            Db_Connection.Close()
            Return ReturnValue
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DbTransaction IsNot Nothing Then
                ' DbTransaction is still Nothing if Open or BeginTransaction failed, so there is
                ' nothing to roll back in that case.
                DbTransaction.Rollback()
            End If
            Return -1
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and neither commits nor rolls back; on -1 the caller
    ''' must undo its own work. A failure is logged twice: once by the worker and once here.
    ''' </summary>
    Public Function InserisciParametroFlussi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Elemento As String, CodEdi As String, CodNad As String, Cooccl As Boolean, Coocclas As Boolean, DDTVen As Boolean, FtVen As Boolean, Nccl As Boolean, TipoFlusso As String, UtilizFattEle As Boolean, DDTTra As Boolean) As Integer
        Try
            Dim ReturnValue As Integer = Me.InserisciParametroFlussi_Dati(DBdata, DBdataTran, Elemento, CodEdi, CodNad, Cooccl, Coocclas, DDTVen, FtVen, Nccl, TipoFlusso, UtilizFattEle, DDTTra)
            If ReturnValue <= 0 Then
                Throw New Exception("er_InserisciParametroFlussi")
            End If
            Return ReturnValue
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Refuses to write without a valid license. It then picks the next code as MAX(CODICE)+1 and
    ''' inserts one row with that code, returning it.
    ''' </summary>
    Private Function InserisciParametroFlussi_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Elemento As String, CodEdi As String, CodNad As String, Cooccl As Boolean, Coocclas As Boolean, DDTVen As Boolean, FtVen As Boolean, Nccl As Boolean, TipoFlusso As String, UtilizFattEle As Boolean, DDTTra As Boolean) As Integer
        Try
            If Not Me.Login.validLicense Then Throw New Exception("er_validLicence")
            Dim NewCodice As Integer = 1
            Dim Query As String = "SELECT MAX(CODICE) FROM an_enti_flussiedi"
            Dim DbCommand As New OdbcCommand(Query, DBdata, DBdataTran)
            ' On an empty table MAX returns NULL. Concatenating that with "" gives "", so
            ' NewCodice stays 1. If the current maximum is 41, n is "41" and NewCodice becomes 42.
            Dim n As String = DbCommand.ExecuteScalar() & ""
            If n <> "" Then NewCodice = Integer.Parse(n) + 1

#Region "Query FNC"
            ' The VALUES list below must follow this column order exactly. Here DDTTRA precedes
            ' FTVEN, which differs from the parameter order, and the appends follow the columns.
            Query = "INSERT INTO an_enti_flussiedi" &
                    " (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,ELEMENTO,CODEDI,CODNAD,COOCCL,COOCCLAS,DDTVEN,DDTTRA,FTVEN,NCCL,TIPOFLUSSO,UTILZFATTELE)"
            ' The row is written with INUSE 0, empty lock fields and the current timestamp. The
            ' user and the application of the tab are recorded as the author.
            Query &= "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "',"
            ' Company, element, codes and flow type are passed through ValidateString with
            ' MatchType.ToExactly before being placed inside single quotes.
            Query &= "'" & Me.Utility.ValidateString(Me.Login.Azienda, TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            ' STATO is written as an empty string, so the new row passes the STATO<>'A' filter
            ' used by the reads.
            Query &= "'',"
            Query &= NewCodice & ","
            Query &= "'" & Me.Utility.ValidateString(If(Elemento, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            Query &= "'" & Me.Utility.ValidateString(If(CodEdi, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            Query &= "'" & Me.Utility.ValidateString(If(CodNad, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            ' Flags are written as unquoted numeric literals produced by Convert_BooleanToInt.
            Query &= Me.Utility.Convert_BooleanToInt(Cooccl) & ","
            Query &= Me.Utility.Convert_BooleanToInt(Coocclas) & ","
            Query &= Me.Utility.Convert_BooleanToInt(DDTVen) & ","
            Query &= Me.Utility.Convert_BooleanToInt(DDTTra) & ","
            Query &= Me.Utility.Convert_BooleanToInt(FtVen) & ","
            Query &= Me.Utility.Convert_BooleanToInt(Nccl) & ","
            Query &= "'" & Me.Utility.ValidateString(If(TipoFlusso, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            Query &= Me.Utility.Convert_BooleanToInt(UtilizFattEle)
            Query &= ")"
#End Region
            DbCommand = New OdbcCommand(Query, DBdata, DBdataTran)

            ' Exactly one inserted row counts as success. Any other count becomes an exception,
            ' and the method returns -1.
            If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciParametroFlussi_Dati")

            ' This code is what the public overloads pass back to callers as the identifier of the
            ' new row.
            Return NewCodice
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one row in a transaction of its own. It returns True only if the worker reports
    ''' success and the commit goes through.
    ''' </summary>
    Public Function ModificaParametroFlussi(Codice As Integer, CodEdi As String, CodNad As String, Cooccl As Boolean, Coocclas As Boolean, DDTVen As Boolean, FtVen As Boolean, Nccl As Boolean, TipoFlusso As String, UtilizFattEle As Boolean, DDTTra As Boolean) As Boolean
        Dim Db_Connection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing

        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            DbTransaction = Db_Connection.BeginTransaction()

            ' A False from the worker is turned into an exception so that the Catch rolls back.
            ' The message carries the code that failed.
            If Not Me.ModificaParametroFlussi(Db_Connection, DbTransaction, Codice, CodEdi, CodNad, Cooccl, Coocclas, DDTVen, FtVen, Nccl, TipoFlusso, UtilizFattEle, DDTTra) Then
                Throw New Exception("er_ModificaParametroFlussi_" & Codice)
            End If

            DbTransaction.Commit()
            Db_Connection.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DbTransaction IsNot Nothing Then
                DbTransaction.Rollback()
            End If
            Return False
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The row is found by CODICE alone, regardless of company or state. ELEMENTO and DITTA are
    ''' left unchanged, while the audit columns PWDATA, PWUTENTE and PWPROGRAMMA are refreshed.
    ''' </summary>
    Public Function ModificaParametroFlussi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As Integer, CodEdi As String, CodNad As String, Cooccl As Boolean, Coocclas As Boolean, DDTVen As Boolean, FtVen As Boolean, Nccl As Boolean, TipoFlusso As String, UtilizFattEle As Boolean, DDTTra As Boolean) As Boolean
        Try
            If Not Me.Login.validLicense Then Throw New Exception("er_validLicence")

            Dim Query As String = "UPDATE an_enti_flussiedi"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE='" & Me.Login.Utente & "',"
            Query &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            ' CODEDI and CODNAD are bound through '?' markers. The AddWithValue calls below must
            ' keep this same order, because ODBC binds by position.
            Query &= " CODEDI=?,"
            Query &= " CODNAD=?,"
            Query &= " COOCCL=" & Me.Utility.Convert_BooleanToInt(Cooccl) & ","
            Query &= " COOCCLAS=" & Me.Utility.Convert_BooleanToInt(Coocclas) & ","
            Query &= " DDTVEN=" & Me.Utility.Convert_BooleanToInt(DDTVen) & ","
            Query &= " DDTTRA=" & Me.Utility.Convert_BooleanToInt(DDTTra) & ","
            Query &= " FTVEN=" & Me.Utility.Convert_BooleanToInt(FtVen) & ","
            Query &= " NCCL=" & Me.Utility.Convert_BooleanToInt(Nccl) & ","
            Query &= " TIPOFLUSSO='" & Me.Utility.ValidateString(If(TipoFlusso, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "',"
            Query &= " UTILZFATTELE=" & Me.Utility.Convert_BooleanToInt(UtilizFattEle)
            Query &= " WHERE CODICE=" & Codice

            Dim DbCommand As New OdbcCommand(Query, DBdata, DBdataTran)
            DbCommand.Parameters.AddWithValue("CODEDI", If(CodEdi, ""))
            DbCommand.Parameters.AddWithValue("CODNAD", If(CodNad, ""))
            Dim ReturnValue As Integer = DbCommand.ExecuteNonQuery()
            ' Zero affected rows, such as an unknown code, or more than one both count as failure
            ' and make the method return False.
            If ReturnValue <> 1 Then Throw New Exception("ER_ModificaParametroFlussi_" & Codice)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one row in a transaction of its own. With no declared return type, the True or False
    ''' result is returned as Object.
    ''' </summary>
    Public Function EliminaParametroFlussi(Codice As Integer)
        Dim Db_Connection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing

        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            DbTransaction = Db_Connection.BeginTransaction()

            ' A False from the worker is raised as an exception, so that the Catch rolls back
            ' before returning False.
            If Not Me.EliminaParametroFlussi(Db_Connection, DbTransaction, Codice) Then
                Throw New Exception("er_EliminaParametroFlussi_" & Codice)
            End If

            DbTransaction.Commit()
            Db_Connection.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DbTransaction IsNot Nothing Then
                DbTransaction.Rollback()
            End If
            Return False
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the single condition "CODICE=n" for Utility.DeleteRecord. Anything other than exactly
    ''' one deleted row is treated as an error and returns False.
    ''' </summary>
    Public Function EliminaParametroFlussi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As Integer)
        Try
            If Not Me.Login.validLicense Then Throw New Exception("er_validLicence")
            Dim TWRecord As System.Collections.Specialized.StringCollection = New System.Collections.Specialized.StringCollection
            TWRecord.Add("CODICE=" & Codice)
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_flussiedi", TWRecord, True) <> 1 Then Throw New Exception("er_EliminaParametroFlussi_" & Codice)

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the element linked to a flow type and NAD code and loads its full registry data. The
    ''' Recupero* flags decide which related data are loaded along with it.
    ''' </summary>
    Public Function RecuperaElementoDaTipoFlussoNAD(CodiceFlusso As String, CodNad As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Dim Db_Connection As New OdbcConnection
        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            Dim Transazione As OdbcTransaction = Nothing
            RecuperaElementoDaTipoFlussoNAD = RecuperaElementoDaTipoFlussoNAD(Db_Connection, Transazione, CodiceFlusso, CodNad, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperaEsenzioniCONAI)
            Db_Connection.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that hold a connection but no transaction; it passes Nothing through to the
    ''' worker.
    ''' </summary>
    Public Function RecuperaElementoDaTipoFlussoNAD(ByRef DBdata As OdbcConnection, CodiceFlusso As String, CodNad As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Return RecuperaElementoDaTipoFlussoNAD(DBdata, Nothing, CodiceFlusso, CodNad, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperaEsenzioniCONAI)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorno starts empty, so the result is an empty AnagraficaElementi when no flow row matches.
    ''' Nothing means an error occurred.
    ''' </summary>
    Public Function RecuperaElementoDaTipoFlussoNAD(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceFlusso As String, CodNad As String, RecuperoIndirizzi As ModalitaRecuperoindirizzi, RecuperoContatti As Boolean, RecuperoParametriFinanziari As Boolean, RecuperoDichiarazioniEsenzione As Boolean, Optional RecuperaEsenzioniCONAI As Boolean = False) As AnagraficaElementi
        Try
            Dim Ritorno As New AnagraficaElementi
            ' The company and state condition is produced by Utility.SQL_DittaStato. The flow type
            ' and NAD code are escaped with ValidateString and quoted.
            Dim Query_Dati As String = "SELECT ELEMENTO FROM an_enti_flussiedi WHERE " & Me.Utility.SQL_DittaStato(True, True, "DITTA", "")
            Query_Dati &= "  AND TIPOFLUSSO = '" & Me.Utility.ValidateString(If(CodiceFlusso, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "'"
            Query_Dati &= "  AND CODNAD = '" & Me.Utility.ValidateString(If(CodNad, ""), TelnoVan.TelnoVan.MatchType.ToExactly) & "'"
            Dim Dbc_Enumerator As IEnumerator(Of DataRow) = Me.Utility.GetIEnumerator(DBdata, DBdataTran, Query_Dati, Nothing)
            ' Each matching row loads a complete element through PrelevaAnagraficaElementi, on the
            ' same connection and transaction. When several rows match, the last one loaded is
            ' returned.
            While Dbc_Enumerator.MoveNext()
                Ritorno = Me.PrelevaAnagraficaElementi(DBdata, DBdataTran, Dbc_Enumerator.Current("ELEMENTO"), RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, True, RecuperaEsenzioniCONAI)
            End While
            Return Ritorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained check of whether an element has a non-annulled flow row for the current or a
    ''' blank company.
    ''' </summary>
    Public Function PresenzaEntitaInFlussi(CodiceElemento As String) As Boolean
        Dim Db_Connection As New OdbcConnection
        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            Dim Transazione As OdbcTransaction = Nothing
            PresenzaEntitaInFlussi = PresenzaEntitaInFlussi(Db_Connection, Transazione, CodiceElemento)
            Db_Connection.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    Public Function PresenzaEntitaInFlussi(ByRef DBdata As OdbcConnection, CodiceElemento As String) As Boolean
        Try
            Return PresenzaEntitaInFlussi(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same company, state and element filter as the read worker, but counts the matching
    ''' rows.
    ''' </summary>
    Public Function PresenzaEntitaInFlussi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceElemento As String) As Boolean
        Try
            Dim Query As String = "SELECT COUNT(*) FROM an_enti_flussiedi WHERE"
            Query &= " (DITTA='' OR DITTA IS NULL OR DITTA=?) AND STATO<>'A' AND " &
                "ELEMENTO = ?"
            Dim Dbc_Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Dbc_Command = New OdbcCommand(Query, DBdata)
            Else
                Dbc_Command = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' The parameters are added in marker order, DITTA then ELEMENTO, because ODBC binds by
            ' position.
            Dbc_Command.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            Dbc_Command.Parameters.AddWithValue("ELEMENTO", If(CodiceElemento, ""))
            Dim Ret As Integer = Dbc_Command.ExecuteScalar()
            ' A count of 0 means absent and 1 means present. Two or more raise an exception, which
            ' is logged and returned as False, so to callers a duplicated element looks the same
            ' as a missing one.
            Select Case Ret
                Case Is = 0
                    Return False
                Case Is = 1
                    Return True
                Case Else
                    Throw New Exception("er_FlussiPiuEntitaUguali_CodEntita_" & CodiceElemento)
            End Select
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload taking a connection and a
    ''' transaction, passing Nothing for the transaction. On error the result is Nothing.
    ''' </summary>
    Public Function PrelevaEdiDaCodiceElemento(CodiceElemento As String) As String
        Dim Db_Connection As New OdbcConnection
        Try
            ' Apre in modo condiviso il database 
            Db_Connection.ConnectionString = Me.Login.DBAziendaString
            Db_Connection.Open()
            Dim Transazione As OdbcTransaction = Nothing
            ' The result is kept in the function name while the connection is closed on the next
            ' line. The Finally block closes the connection instead if an error skipped that line.
            PrelevaEdiDaCodiceElemento = PrelevaEdiDaCodiceElemento(Db_Connection, Transazione, CodiceElemento)
            Db_Connection.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Db_Connection.State <> ConnectionState.Closed Then
                Db_Connection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection; it supplies Nothing as the transaction to
    ''' the three-argument overload.
    ''' </summary>
    Public Function PrelevaEdiDaCodiceElemento(ByRef DBdata As OdbcConnection, CodiceElemento As String) As String
        Try
            Return PrelevaEdiDaCodiceElemento(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
