' Reads, inserts and deletes complaint communications in dt_reclami_comun, and reads, inserts and
' updates complaint cost records in dt_reclami_cost, using ODBC commands built as SQL text. Most
' operations come in layers: an entry that takes no connection opens its own from
' Login.DBAziendaString, wraps writes in a transaction, and delegates to an overload taking an
' open connection and optional transaction, so callers can share one transaction across several
' calls. When UsaDittaNuovo is true, every read and delete here is narrowed to rows whose DITTA is
' null, empty or Login.Azienda, and inserts stamp DITTA with that company. Errors are logged
' through Utility.LogRecord and reported as Nothing, -1 or False instead of being thrown.
Option Strict Off
Option Explicit On
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Web.Mail
Imports PWPasswordManager
Imports TelnoVan

Imports System.String
Imports System.Math
Imports System.Security.Cryptography
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Net.Mail
Imports System
Imports System.Collections
Imports System.Object
Imports System.Data

Partial Public Class FunzioniReclami

#Region "Comunicazioni"

    ''' <summary>
    ''' Creazione oggetto ComunicazioneReclamo a Partire da una chiave
    ''' </summary>
    Public Function RecuperaObjComunicazioneReclamo(ByVal Chiave As Integer) As FunzioniReclami.ComunicazioneReclamo
        ' Opens a private connection, runs the shared-connection overload with no transaction,
        ' then closes it; any exception is logged and Nothing returned.
        Dim MyDBData As New Odbc.OdbcConnection
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            Dim Tmp As FunzioniReclami.ComunicazioneReclamo = RecuperaObjComunicazioneReclamo(MyDBData, Nothing, Chiave)
            MyDBData.Close()
            Return Tmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            ' Runs after both the normal path and an exception, so a connection left open by a
            ' failed query is still released.
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaObjComunicazioneReclamo(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As FunzioniReclami.ComunicazioneReclamo
        Try
            ' For callers holding an open connection without a transaction; passing Nothing makes
            ' the full overload build a command with no transaction attached.
            Return RecuperaObjComunicazioneReclamo(DBdata, DBdataTran:=Nothing, Chiave:=Chiave)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaObjComunicazioneReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As FunzioniReclami.ComunicazioneReclamo
        Try
            ' Chiave is an Integer, so it is concatenated unquoted; with key 42 the text becomes
            ' SELECT * FROM dt_reclami_comun WHERE CHIAVE=42.
            Dim TmpSQL As String = "SELECT * FROM dt_reclami_comun WHERE CHIAVE=" & Chiave

            ' Rows with a null or empty DITTA stay visible next to the current company's, so
            ' records inserted while the flag was off, which carry DITTA='', are still found.
            If (UsaDittaNuovo) Then
                TmpSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            ' An ODBC command run on a connection that has a pending local transaction must carry
            ' that transaction or execution fails, so the transaction is attached whenever one is
            ' supplied.
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            End If

            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim ResultDt As DataTable = New DataTable()
            ' Fill loads every matching row into the DataTable at once; the rows are then walked
            ' in memory.
            DbAdapter.Fill(ResultDt)
            Dim ObjDati As IEnumerator(Of DataRow) = ResultDt.Rows.GetEnumerator
            Dim ObjTmp As FunzioniReclami.ComunicazioneReclamo = Nothing
            ' If several rows match, each is mapped in turn and only the last one is kept; with no
            ' rows ObjTmp stays Nothing, the same value returned on error.
            While ObjDati.MoveNext
                ' The enumerator itself is handed over, already positioned on the current row by
                ' MoveNext.
                ObjTmp = RiempiStrutturaComunicazioneReclamo(ObjDati)
            End While

            Return ObjTmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaComunicazioniReclamo(ByVal KReclamo As Integer) As ArrayList
        ' Same open-call-close pattern as the single-record lookup, but the result is a list; an
        ' empty ArrayList means the query ran and matched nothing, while Nothing means an error
        ' was logged.
        Dim MyDBData As New Odbc.OdbcConnection
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            Dim Tmp As ArrayList = RecuperaComunicazioniReclamo(MyDBData, KReclamo)
            MyDBData.Close()
            Return Tmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaComunicazioniReclamo(ByRef DBdata As Odbc.OdbcConnection, ByVal KReclamo As Integer) As ArrayList
        Try
            ' Delegates with a Nothing transaction, so the full overload picks the command
            ' constructor without a transaction.
            Return RecuperaComunicazioniReclamo(DBdata, DBdataTran:=Nothing, KReclamo:=KReclamo)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaComunicazioniReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer) As ArrayList
        Try
            Dim Tmp As New ArrayList
            ' Filters on the owning complaint key CHIAVERECLAMO instead of the row key, so one
            ' complaint can yield many communications.
            Dim TmpSQL As String = "SELECT * FROM dt_reclami_comun WHERE CHIAVERECLAMO=" & KReclamo

            If (UsaDittaNuovo) Then
                TmpSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            End If

            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim ResultDt As DataTable = New DataTable()
            DbAdapter.Fill(ResultDt)
            Dim ObjDati As IEnumerator(Of DataRow) = ResultDt.Rows.GetEnumerator
            While ObjDati.MoveNext
                ' Objects are appended in the order the rows come back; the query has no ORDER BY,
                ' so that order is left to the database.
                Tmp.Add(RiempiStrutturaComunicazioneReclamo(ObjDati))
            End While
            Return Tmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova comunicazione reclamo
    ''' </summary>
    Public Function InserisciComunicazioneReclamo(ByVal KReclamo As Integer, ByVal CorpoMail As String, ByVal Destinatario As String, ByVal Tipologia As Tipologia, ByVal CC As String) As Integer
        ' Wraps the insert in its own transaction: the inner overload must return a positive
        ' integer, otherwise an exception sends control to the rollback path and -1 is returned.
        Dim MyDBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            ' The transaction starts only after Open succeeds; if Open throws, DBTran is still
            ' Nothing and the Catch skips the rollback.
            DBTran = MyDBData.BeginTransaction
            Dim Codice As Integer = InserisciComunicazioneReclamo(MyDBData, DBTran, KReclamo, CorpoMail, Destinatario, Tipologia, CC)
            If Codice <= 0 Then
                Throw New Exception("Er_InserisciComunicazioneReclamo")
            End If
            ' Commit happens only after the inner insert and its key lookup both succeeded, so a
            ' failure in the lookup also undoes the inserted row.
            DBTran.Commit()
            MyDBData.Close()
            Return Codice
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return -1
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function InserisciComunicazioneReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal CorpoMail As String, ByVal Destinatario As String, ByVal Tipologia As Tipologia, ByVal CC As String) As Integer
        Try
            ' Works on the caller's connection and transaction and never commits or rolls back;
            ' that decision is left to the caller.
            Dim TmpSQL As String = "INSERT INTO dt_reclami_comun (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVERECLAMO,CORPOMAIL,DESTINATARIO,DATAORAINVIO,TIPOLOGIA,UTENTECREAZIONE,CC,DITTAORIGINE)"
            ' Bookkeeping columns: INUSE 0 with empty USERINUSE and PRGINUSE, PWDATA from the
            ' database clock, PWUTENTE and PWPROGRAMMA from the login, STATO empty.
            TmpSQL &= " VALUES(" & 0 & ",'" & "" & "','" & "" & "',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','',"
            ' DITTA gets the company only in multi-company mode and '' otherwise, while
            ' DITTAORIGINE at the end always receives Login.Azienda.
            If (UsaDittaNuovo) Then
                TmpSQL &= "'" & Login.Azienda & "',"
            Else
                TmpSQL &= "'',"
            End If
            TmpSQL &= KReclamo & ","
            ' Free text passes through Utility.ValidateString before being wrapped in quotes;
            ' appending an empty string first turns a Nothing argument into an empty string.
            TmpSQL &= "'" & Utility.ValidateString(CorpoMail & "", MatchType.SimpleText) & "',"
            TmpSQL &= "'" & Utility.ValidateString(Destinatario & "", MatchType.SimpleText) & "',"
            ' The send time is formatted with the invariant culture at minute precision, so
            ' seconds are dropped and the text does not depend on regional settings.
            TmpSQL &= "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "'," & Tipologia & ",'" & Login.Utente & "',"
            TmpSQL &= "'" & Utility.ValidateString(CC & "", MatchType.SimpleText) & "','" & Login.Azienda & "')"

            Dim DbCommand As New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            ' Exactly one affected row is required; any other count raises an exception that is
            ' logged and turned into -1.
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception()
            End If
            Dim NewKey As Integer = 1

            'Ottengo ultima chiave inserita
            TmpSQL = "SELECT MAX(CHIAVE) FROM dt_reclami_comun"
            DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            Dim LastKey As String = DbCommand.ExecuteScalar & ""
            If LastKey.Trim <> "" Then
                NewKey = Integer.Parse(LastKey) + 1
            End If
            Return NewKey
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Elimina una comunicazione reclamo
    ''' </summary>
    Public Function EliminaComunicazioneReclamo(ByVal Chiave As Integer) As Boolean
        ' Deletes in its own transaction, committing only when the inner overload reports success
        ' and rolling back otherwise.
        Dim MyDBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            ' Opened before the inner call so that the delete runs inside it and can be undone on
            ' failure.
            DBTran = MyDBData.BeginTransaction

            If EliminaComunicazioneReclamo(MyDBData, DBTran, Chiave) = False Then
                Throw New Exception("Er_Delete")
            End If

            DBTran.Commit()
            MyDBData.Close()
            Return True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function EliminaComunicazioneReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            ' Conditions are handed to Utility.DeleteRecord as a list; the company test is wrapped
            ' in parentheses so its ORs stay grouped however the list is combined with the key
            ' test.
            Dim Condizione As New Collections.Specialized.StringCollection
            Condizione.Add("CHIAVE=" & Chiave)
            If (UsaDittaNuovo) Then
                Condizione.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' Any result other than exactly 1 becomes an exception, is logged, and reaches the
            ' caller as False, which makes the transactional wrapper roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_comun", Condizione, True) <> 1 Then
                Throw New Exception("ErrDelete")
            End If
            Return True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Costi Reclamo"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new CostiReclamo; it never calls
    ''' MoveNext, so the retrieval loops keep control of iteration.
    ''' </summary>
    Private Function RiempiStrutturaCostiReclamo(ByVal RigheDati As IEnumerator(Of DataRow)) As FunzioniReclami.CostiReclamo
        Dim objTmp As FunzioniReclami.CostiReclamo
        Try
            objTmp = New FunzioniReclami.CostiReclamo()
            ' Row values come back as Object and, with Option Strict Off, are converted implicitly
            ' to each property's type; a value that cannot convert, such as a database null
            ' assigned to a numeric property, throws and the whole row maps to Nothing after
            ' logging.
            objTmp.Chiave = RigheDati.Current("CHIAVE")
            objTmp.KReclamo = RigheDati.Current("CHIAVERECLAMO")
            objTmp.CostoFisso = RigheDati.Current("COSTOFISSO")
            objTmp.CostoMateriePrime = RigheDati.Current("COSTOMATERIEPRIME")
            objTmp.CostoLavorazione = RigheDati.Current("COSTOLAVORAZIONE")
            objTmp.CostoTrasporto = RigheDati.Current("COSTOTRASPORTO")
            objTmp.CostoImballo = RigheDati.Current("COSTOIMBALLO")
            objTmp.AccreditoACliente = RigheDati.Current("ACCREDITOACLIENTE")
            objTmp.CostoStandard = RigheDati.Current("COSTOSTANDARD")
            objTmp.CostoDistintaBase = RigheDati.Current("COSTODISTINTABASE")
            objTmp.AltriCosti = RigheDati.Current("ALTRICOSTI")
            objTmp.TotCosti = RigheDati.Current("TOTCOSTI")
            objTmp.Nota = RigheDati.Current("NOTA")
            objTmp.DataCompilazione = RigheDati.Current("DATACOMPILAZIONE")
            objTmp.UserCompilazione = RigheDati.Current("USERCOMPILAZIONE")
            Return objTmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Crea oggetto CostiReclamo da chiave database
    ''' </summary>
    Public Function RecuperaCostiReclamo(ByVal Chiave As Integer) As FunzioniReclami.CostiReclamo
        ' Opens a private connection for a single key lookup with no transaction and closes it
        ' afterwards, returning Nothing on any error.
        Dim MyDBData As New Odbc.OdbcConnection
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            Dim Tmp As FunzioniReclami.CostiReclamo = RecuperaCostiReclamo(MyDBData, Nothing, Chiave)
            MyDBData.Close()
            Return Tmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCostiReclamo(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As FunzioniReclami.CostiReclamo
        Try
            ' Passes a Nothing transaction so the full overload builds a plain command.
            Return RecuperaCostiReclamo(DBdata, DBdataTran:=Nothing, Chiave:=Chiave)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupero Costi reclamo partendo da una chiave
    ''' </summary>
    Public Function RecuperaCostiReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As FunzioniReclami.CostiReclamo
        Try
            ' Looks up by the cost row's own key; the company condition mirrors the one used for
            ' communications.
            Dim TmpSQL As String = "SELECT * FROM dt_reclami_cost WHERE CHIAVE=" & Chiave
            If (UsaDittaNuovo) Then
                TmpSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            End If

            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim ResultDt As DataTable = New DataTable()
            DbAdapter.Fill(ResultDt)
            Dim ObjDati As IEnumerator(Of DataRow) = ResultDt.Rows.GetEnumerator
            Dim ObjTmp As FunzioniReclami.CostiReclamo = Nothing
            ' Only the last matching row survives the loop; with no match the result is Nothing.
            While ObjDati.MoveNext
                ObjTmp = RiempiStrutturaCostiReclamo(ObjDati)
            End While

            Return ObjTmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera Costi associati ad un reclamo
    ''' </summary>
    Public Function RecuperaCostiDaKReclamo(ByVal Kreclamo As Integer) As FunzioniReclami.CostiReclamo
        ' Same connection handling as the key lookup, but selects by complaint key.
        Dim MyDBData As New Odbc.OdbcConnection
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            Dim Tmp As FunzioniReclami.CostiReclamo = RecuperaCostiDaKReclamo(MyDBData, Nothing, Kreclamo)
            MyDBData.Close()
            Return Tmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCostiDaKReclamo(ByRef DBdata As Odbc.OdbcConnection, ByVal Kreclamo As Integer) As FunzioniReclami.CostiReclamo
        Try
            ' Delegates with no transaction for callers that already hold an open connection.
            Return RecuperaCostiDaKReclamo(DBdata, DBdataTran:=Nothing, Kreclamo:=Kreclamo)
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaCostiDaKReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Kreclamo As Integer) As FunzioniReclami.CostiReclamo
        Try
            ' Searches by complaint key, so when a complaint has more than one cost row only the
            ' last one returned by the query is kept.
            Dim TmpSQL As String = "SELECT * FROM dt_reclami_cost WHERE CHIAVERECLAMO=" & Kreclamo
            If (UsaDittaNuovo) Then
                TmpSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Dim DbCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata)
            Else
                DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            End If

            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCommand)
            Dim ResultDt As DataTable = New DataTable()
            DbAdapter.Fill(ResultDt)
            Dim ObjDati As IEnumerator(Of DataRow) = ResultDt.Rows.GetEnumerator
            Dim ObjTmp As FunzioniReclami.CostiReclamo = Nothing
            While ObjDati.MoveNext
                ObjTmp = RiempiStrutturaCostiReclamo(ObjDati)
            End While

            Return ObjTmp
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce Costi Reclamo nella base dati
    ''' </summary>
    Public Function InserisciCostiReclamo(ByVal Kreclamo As Integer, ByVal CostoFisso As Decimal, ByVal CostoMateriePrime As Decimal,
                                          ByVal CostoLavorazione As Decimal, ByVal CostoTrasporto As Decimal, ByVal CostoImballo As Decimal,
                                          ByVal AccreditoACliente As Decimal, ByVal CostoStandard As Decimal, ByVal CostoDistintaBase As Decimal,
                                          ByVal AltriCosti As Decimal, ByVal TotCosti As Decimal, ByVal Nota As String,
                                          ByVal DataCompilazione As Integer, ByVal UserCompilazione As String) As Integer
        ' Inserts a cost record inside its own transaction and returns its key, or -1 after
        ' rolling back.
        Dim MyDBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            DBTran = MyDBData.BeginTransaction
            Dim Codice As Integer = InserisciCostiReclamo(MyDBData, DBTran, Kreclamo, CostoFisso, CostoMateriePrime,
                                    CostoLavorazione, CostoTrasporto, CostoImballo, AccreditoACliente, CostoStandard,
                                    CostoDistintaBase, AltriCosti, TotCosti, Nota, DataCompilazione, UserCompilazione)
            ' The check catches both the inner -1 error value and a key of 0 from an empty lookup,
            ' so either one aborts the transaction.
            If Codice <= 0 Then
                Throw New Exception("Er_Insert")
            End If
            DBTran.Commit()
            MyDBData.Close()
            Return Codice
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return -1
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce Costi Reclamo nella base dati esterno ad una transazione
    ''' </summary>
    Public Function InserisciCostiReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Kreclamo As Integer, ByVal CostoFisso As Decimal, ByVal CostoMateriePrime As Decimal,
                                          ByVal CostoLavorazione As Decimal, ByVal CostoTrasporto As Decimal, ByVal CostoImballo As Decimal,
                                          ByVal AccreditoACliente As Decimal, ByVal CostoStandard As Decimal, ByVal CostoDistintaBase As Decimal,
                                          ByVal AltriCosti As Decimal, ByVal TotCosti As Decimal, ByVal Nota As String,
                                          ByVal DataCompilazione As Integer, ByVal UserCompilazione As String) As Integer

        Try
            ' Runs on the caller's connection and transaction; committing or rolling back is left
            ' to the caller.
            Dim TmpSQL As String = "INSERT INTO dt_reclami_cost(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
            TmpSQL &= "CHIAVERECLAMO,COSTOFISSO,COSTOMATERIEPRIME,COSTOLAVORAZIONE,COSTOTRASPORTO,COSTOIMBALLO,ACCREDITOACLIENTE,COSTOSTANDARD,COSTODISTINTABASE,"
            TmpSQL &= "ALTRICOSTI,TOTCOSTI,NOTA,DATACOMPILAZIONE,USERCOMPILAZIONE,DITTAORIGINE) "
            ' USERINUSE is stamped with the session ID instead of being left empty; the key lookup
            ' after the insert depends on that stamp to find this session's rows.
            TmpSQL &= "VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','',"
            ' As for communications, DITTA is filled only in multi-company mode, while
            ' DITTAORIGINE always gets Login.Azienda.
            If (UsaDittaNuovo) Then
                TmpSQL &= "'" & Login.Azienda & "',"
            Else
                TmpSQL &= "'',"
            End If
            TmpSQL &= Kreclamo & ","
            ' Each amount is rounded to six decimals and formatted with the current culture, then
            ' commas become points so the literal is valid SQL; 12.3456789 becomes 12.345679,
            ' printed 12,345679 under a comma-decimal culture and sent as 12.345679.
            TmpSQL &= Math.Round(CostoFisso, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoMateriePrime, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoLavorazione, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoTrasporto, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoImballo, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(AccreditoACliente, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoStandard, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(CostoDistintaBase, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(AltriCosti, 6).ToString.Replace(",", ".") & ","
            TmpSQL &= Math.Round(TotCosti, 6).ToString.Replace(",", ".") & ","
            ' Free-text note and user go through Utility.ValidateString, with Nothing first turned
            ' into an empty string by the concatenation.
            TmpSQL &= "'" & Utility.ValidateString(Nota & "", MatchType.SimpleText) & "',"
            ' DataCompilazione is an Integer and is written unquoted, unlike the quoted timestamp
            ' text used for communications.
            TmpSQL &= DataCompilazione & ","
            TmpSQL &= "'" & Utility.ValidateString(UserCompilazione & "", MatchType.SimpleText) & "',"
            TmpSQL &= "'" & Login.Azienda & "')"
            Dim DbCommand As New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)

            ' Any affected-row count other than one is treated as a failed insert and reported as
            ' -1.
            If DbCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciCostiReclamo")
            End If
            Dim NewKey As Integer = 0
            ' The highest key among rows stamped with this session ID is taken as the new row's
            ' key; the query runs in the same transaction, so it sees the row just inserted before
            ' commit.
            TmpSQL = "SELECT MAX(CHIAVE) FROM dt_reclami_cost WHERE USERINUSE='" & Login.SessionID & "'"
            DbCommand = New Odbc.OdbcCommand(TmpSQL, DBdata, DBdataTran)
            Dim LastKey As String = DbCommand.ExecuteScalar & ""
            ' A NULL maximum becomes an empty string through the concatenation above, leaving the
            ' key at 0, which the transactional wrapper treats as failure and rolls back.
            If LastKey <> "" Then
                NewKey = Integer.Parse(LastKey)
            End If
            Return NewKey
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates the cost row identified by Chiave inside a new transaction by delegating to the
    ''' overload that takes the connection and transaction; a False result from it is turned into an
    ''' exception, so the rollback path runs and False is returned.
    ''' </summary>
    Public Function ModificaCostiReclamo(ByVal Chiave As Integer, ByVal CostoFisso As Decimal, ByVal CostoMateriePrime As Decimal,
                                        ByVal CostoLavorazione As Decimal, ByVal CostoTrasporto As Decimal, ByVal CostoImballo As Decimal,
                                        ByVal AccreditoACliente As Decimal, ByVal CostoStandard As Decimal, ByVal CostoDistintaBase As Decimal,
                                        ByVal AltriCosti As Decimal, ByVal TotCosti As Decimal, ByVal Nota As String,
                                        ByVal DataCompilazione As Integer, ByVal UserCompilazione As String) As Boolean
        Dim MyDBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()
            ' The transaction is started before the update so that a failed update leaves the
            ' stored costs unchanged.
            DBTran = MyDBData.BeginTransaction
            If ModificaCostiReclamo(MyDBData, DBTran, Chiave, CostoFisso, CostoMateriePrime,
                                    CostoLavorazione, CostoTrasporto, CostoImballo, AccreditoACliente, CostoStandard,
                                    CostoDistintaBase, AltriCosti, TotCosti, Nota, DataCompilazione, UserCompilazione) = False Then
                Throw New Exception("Er_Edit")
            End If

            ' Commit is reached only when the inner update reported success; every error path goes
            ' through Rollback and the Finally close.
            DBTran.Commit()
            MyDBData.Close()
            Return True
        Catch excp As Exception
            Utility.LogRecord(excp, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If MyDBData.State <> ConnectionState.Closed Then
                MyDBData.Close()
            End If
        End Try
    End Function

#End Region

End Class
