' Stores and reads VAT settlement data for the logged-in company in two ODBC tables, dt_lipe_total
' and dt_infoliqiva. Most operations come in pairs. An outer overload opens a connection from
' Login.DBAziendaString, begins a transaction when it writes, calls the inner overload, and then
' commits or rolls back. The inner overload works on a connection and transaction supplied by the
' caller, so several steps can share one transaction. Inserts compute the next CHIAVE inside the
' INSERT and then read it back by the session id stored in USERINUSE. Errors are logged through
' Utility.LogRecord and returned as -1, False or Nothing instead of being rethrown.
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports System.Data.Odbc
Imports System.IO
Imports System.Data.OleDb
Imports PWKernel.FunzioniSincronizzazione
Imports PWKernel.PWKernel
Imports System.Web.HttpUtility

Partial Public Class FunzioniContabilita


#Region "Liquidazione Iva"

    ''' <summary>
    ''' Writes one totals row for an extraction and VAT period on the caller's connection and
    ''' transaction, and returns the new CHIAVE, or -1 on any error. Nothing is committed here, so
    ''' the caller decides whether the row persists.
    ''' </summary>
    Public Function InserisciTotaliLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KEstrazione As Integer, ByVal PeriodoIva As Periodo, ByVal TotaleOperazAttive As Decimal, ByVal TotaleOperazPassive As Decimal, ByVal IvaEsigibile As Decimal, ByVal IvaDetratta As Decimal, ByVal VersamentiAutoUE As Decimal) As Integer
        Try
            ' The license exception is caught by this method's own handler, so the caller sees -1
            ' rather than an exception.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim SQL As String = ""
            Dim Comando As OdbcCommand = Nothing


            SQL = "INSERT INTO dt_lipe_total (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KESTRAZIONE,PERIODOIVA,TOTATTIVO,TOTPASSIVO,IVAESIG,IVADETR,VERSAMENTIAUTOUE,PWINUSER,PWINDATE)"
            ' The three ? markers are positional under ODBC: USERINUSE gets the session id,
            ' PWUTENTE the user and PWPROGRAMMA the program. The parameters added below must stay
            ' in that order because their names are ignored.
            SQL &= " VALUES(0,?,'',"
            SQL &= "CURRENT_TIMESTAMP,?,?,"
            ' The company code is embedded as a literal after Utility.ValidateString. STATO is
            ' written as an empty string, which is the value the dt_infoliqiva readers and the
            ' update filter on.
            SQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NON_NUMERICO) & "','',"
            ' The key is the highest CHIAVE in the whole table plus one, or 1 when the table is
            ' empty. For example, with existing keys 4 and 7 the new row gets 8.
            SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_lipe_total AS NEWK),"
            SQL &= KEstrazione & ","
            ' PeriodoIva is a Periodo enum, and VB string concatenation writes its numeric value
            ' into the SQL.
            SQL &= PeriodoIva & ","
            ' Each amount is rounded to two decimals with Math.Round's default to-even rule, and
            ' any comma is replaced with a dot so the literal is valid SQL under a decimal-comma
            ' culture. For example, 1234.565 rounds to 1234.56, which it-IT prints as "1234,56"
            ' and the code sends as 1234.56.
            SQL &= Math.Round(TotaleOperazAttive, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(TotaleOperazPassive, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaEsigibile, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaDetratta, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(VersamentiAutoUE, 2).ToString.Replace(",", ".") & ","
            SQL &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.NON_NUMERICO) & "',"
            ' PWINDATE is written as an unquoted eight-digit yyyyMMdd number taken from the local
            ' clock, while PWDATA uses the database's CURRENT_TIMESTAMP.
            SQL &= Date.Now.ToString("yyyyMMdd") & ")"
            Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Comando.Parameters.AddWithValue("@Utente", Login.Utente & "")
            Comando.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            ' Any row count other than exactly one is treated as failure and leads to the -1
            ' return.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciTestataSpesometro")

            Dim Chiave As Integer = 0

            ' The new key is read back as the highest CHIAVE carrying this session id. This works
            ' because the query runs in the same transaction as the insert, and each new key is
            ' larger than every existing one.
            SQL = "SELECT MAX(CHIAVE) FROM dt_lipe_total WHERE USERINUSE=?"
            Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Dim Risultato As String = Comando.ExecuteScalar & ""
            ' A NULL or empty result leaves Chiave at 0, which the caller receives instead of -1.
            If Risultato <> "" Then Chiave = Integer.Parse(Risultato)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete that uses its own connection and transaction. The transaction commits only
    ''' when the inner overload reports success.
    ''' </summary>
    Public Function EliminaTotaleLipe(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload returns False instead of throwing, so its failure is turned into
            ' an exception here to reach the rollback.
            If Not EliminaTotaleLipe(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaTotaleLipe" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            ' The transaction is Nothing when Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs on every path. The state check skips the close when the success path has
            ' already closed the connection.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by CHIAVE through Utility.DeleteRecord. Only a negative return counts as failure, so
    ''' a key with no matching row still returns True.
    ''' </summary>
    Public Function EliminaTotaleLipe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim listaWhere As New StringCollection
            listaWhere.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lipe_total", listaWhere, True) < 0 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new InfoLiquidazIva, so the caller
    ''' must already have called MoveNext. Current is indexed late-bound by column name, which
    ''' requires each element to be a row from the dt_infoliqiva schema. A missing column or a value
    ''' that cannot be converted to its property logs the error and returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaInfoLiquidazIva(ByVal RigheDati As System.Collections.IEnumerator) As InfoLiquidazIva
        Try
            Dim ReturnValue As New InfoLiquidazIva
            ReturnValue.Chiave = RigheDati.Current("CHIAVE")
            ReturnValue.AnnoCont = RigheDati.Current("ANNO")
            ReturnValue.Periodo = RigheDati.Current("PERIODO")
            ReturnValue.DataDa = RigheDati.Current("DATADA")
            ReturnValue.DataA = RigheDati.Current("DATAA")
            ReturnValue.ImpoIvaEsigibile = RigheDati.Current("IMPOIVAESIGIBILE")
            ReturnValue.ImpostaDetrEsigibile = RigheDati.Current("IMPOSTADETRESIG")
            ReturnValue.ImpoIvaAcquisti = RigheDati.Current("IMPOIVAACQUISTI")
            ReturnValue.ImpostaDetrAcquisti = RigheDati.Current("IMPOSTADETREACQ")
            ReturnValue.IvaCreditoDebito = RigheDati.Current("IVACREDDEBITO")
            ReturnValue.CredDebPeriodoPrec = RigheDati.Current("PERIODOPRECCREDDEB")
            ReturnValue.IvaCreditoDebitoPPeriodoPrec = RigheDati.Current("IVACREDDEBITOPPERIODOPREC")
            ReturnValue.CreditoAnnoPrec = RigheDati.Current("CREDITOANNOPREC")
            ReturnValue.CreditoCompensResiduoIniPer = RigheDati.Current("CREDCOMPINIZPERIODO")
            ReturnValue.IvaDedottaCredPrec = RigheDati.Current("IVADEDOTTACREDITOPREC")
            ReturnValue.CreditoCompensResiduoFinePer = RigheDati.Current("CREDITOANNOPRECFINEPER")
            ReturnValue.IvaDaVersare = RigheDati.Current("IVADAVERS")
            ReturnValue.UltimaPaginaStampata = RigheDati.Current("LASTPAGEPRINT")
            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only lookup by key on a private connection, with no transaction. The connection is
    ''' closed on every path.
    ''' </summary>
    Public Function RecuperaInfoLiquidazione(ByVal Chiave As Integer) As InfoLiquidazIva
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As InfoLiquidazIva
            Ritorno = RecuperaInfoLiquidazione(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaInfoLiquidazione(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As InfoLiquidazIva
        Try
            Return RecuperaInfoLiquidazione(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the row with the given CHIAVE. When no row matches, the result is the empty
    ''' InfoLiquidazIva created below, not Nothing; Nothing means an error occurred. Unlike the year
    ''' and period lookup, this query applies no company or STATO filter.
    ''' </summary>
    Public Function RecuperaInfoLiquidazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As InfoLiquidazIva
        Try
            Dim Risultato As New InfoLiquidazIva
            Dim SQL As String = "SELECT * FROM dt_infoliqiva WHERE  CHIAVE=" & Chiave
            Dim oSQLComm As New OdbcCommand(SQL, DBdata)
            ' When a transaction is supplied, the command is rebuilt enlisted in it. ADO.NET
            ' refuses to run a command on a connection with a pending transaction unless the
            ' command is enlisted, and enlisting also lets the read see uncommitted rows.
            If DBdataTran IsNot Nothing Then oSQLComm = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim oSQLDtAdt As New OdbcDataAdapter(oSQLComm)
            Dim oDataTable As New DataTable
            oSQLDtAdt.Fill(oDataTable)
            Dim aRowDati As System.Collections.IEnumerator
            aRowDati = oDataTable.Rows.GetEnumerator()
            ' Each row overwrites the previous result, so when several rows match, the last one
            ' returned wins. If RiempiStrutturaInfoLiquidazIva fails on the last row, the result
            ' becomes Nothing.
            While aRowDati.MoveNext()
                Risultato = RiempiStrutturaInfoLiquidazIva(aRowDati)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lookup by accounting year and period on a private connection with no transaction.
    ''' </summary>
    Public Function RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(ByVal AnnoCont As Integer, ByVal Periodo As Periodo) As InfoLiquidazIva
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As InfoLiquidazIva
            Ritorno = RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(DBdata, Nothing, AnnoCont, Periodo)
            DBdata.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(ByRef DBdata As OdbcConnection, ByVal AnnoCont As Integer, ByVal Periodo As Periodo) As InfoLiquidazIva
        Try
            Return RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(DBdata, Nothing, AnnoCont, Periodo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the settlement row for a year and period among rows that have no company or the
    ''' current company and an empty or NULL STATO. There is no ORDER BY, so when both a
    ''' company-less row and a company row match, the database's row order decides which one the
    ''' loop keeps. No match returns an empty InfoLiquidazIva.
    ''' </summary>
    Public Function RecuperaInfoLiquidazioneIvaDaAnnoPeriodo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoCont As Integer, ByVal Periodo As Periodo) As InfoLiquidazIva
        Try
            Dim Risultato As New InfoLiquidazIva
            Dim SQL As String = "SELECT * FROM dt_infoliqiva WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SQL &= " AND ANNO=" & AnnoCont
            SQL &= " AND PERIODO=" & Periodo
            Dim oSQLComm As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                oSQLComm = New OdbcCommand(SQL, DBdata)
            Else
                oSQLComm = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' The single ? is the company filter. Appending "" turns a Nothing company into an
            ' empty string, which then matches only rows with a blank DITTA.
            oSQLComm.Parameters.AddWithValue("@Azienda", Login.Azienda & "")

            Dim oSQLDtAdt As New OdbcDataAdapter(oSQLComm)
            Dim oDataTable As New DataTable
            oSQLDtAdt.Fill(oDataTable)
            Dim aRowDati As System.Collections.IEnumerator
            aRowDati = oDataTable.Rows.GetEnumerator()
            While aRowDati.MoveNext()
                Risultato = RiempiStrutturaInfoLiquidazIva(aRowDati)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a settlement row in its own transaction and returns the new key. A key of zero or
    ''' less, including the 0 returned when the read-back finds nothing, rolls the insert back and
    ''' returns -1.
    ''' </summary>
    Public Function InserisciInfoLiquidazioneIva(ByVal AnnoCont As Integer, ByVal Periodo As Integer, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal ImpoIvaEsigibile As Decimal, ByVal ImpostaDetrEsigibile As Decimal, ByVal ImpoIvaAcquisti As Decimal, ByVal ImpostaDetrAcquisti As Decimal, ByVal IvaCreditoDebito As Decimal, ByVal CredDebPeriodoPrec As Decimal, ByVal IvaCreditoDebitoPPeriodoPrec As Decimal, ByVal CreditoAnnoPrec As Decimal, ByVal CreditoCompensResiduoIniPer As Decimal, ByVal IvaDedottaCredPrec As Decimal, ByVal CreditoCompensResiduoFinePer As Decimal, ByVal IvaDaVersare As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Chiave As Integer
            Chiave = InserisciInfoLiquidazioneIva(DBdata, DBdataTran, AnnoCont, Periodo, DataDa, DataA, ImpoIvaEsigibile, ImpostaDetrEsigibile, ImpoIvaAcquisti, ImpostaDetrAcquisti, IvaCreditoDebito, CredDebPeriodoPrec, IvaCreditoDebitoPPeriodoPrec, CreditoAnnoPrec, CreditoCompensResiduoIniPer, IvaDedottaCredPrec, CreditoCompensResiduoFinePer, IvaDaVersare)
            If Chiave <= 0 Then Throw New Exception("er_InserisciInfoLiquidazioneIva")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner insert for dt_infoliqiva on the caller's transaction. It follows the same pattern as
    ''' InserisciTotaliLipe: positional session, user and program parameters, a company literal, the
    ''' key computed in the INSERT, and a read-back by session id.
    ''' </summary>
    Public Function InserisciInfoLiquidazioneIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoCont As Integer, ByVal Periodo As Integer, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal ImpoIvaEsigibile As Decimal, ByVal ImpostaDetrEsigibile As Decimal, ByVal ImpoIvaAcquisti As Decimal, ByVal ImpostaDetrAcquisti As Decimal, ByVal IvaCreditoDebito As Decimal, ByVal CredDebPeriodoPrec As Decimal, ByVal IvaCreditoDebitoPPeriodoPrec As Decimal, ByVal CreditoAnnoPrec As Decimal, ByVal CreditoCompensResiduoIniPer As Decimal, ByVal IvaDedottaCredPrec As Decimal, ByVal CreditoCompensResiduoFinePer As Decimal, ByVal IvaDaVersare As Decimal) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim SQL As String = ""
            Dim Comando As OdbcCommand = Nothing

            SQL = "INSERT INTO  dt_infoliqiva (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,ANNO,PERIODO,DATADA,DATAA,IMPOIVAESIGIBILE,IMPOSTADETRESIG,IMPOIVAACQUISTI,IMPOSTADETREACQ,IVACREDDEBITO,PERIODOPRECCREDDEB,"
            SQL &= " IVACREDDEBITOPPERIODOPREC,CREDITOANNOPREC,CREDCOMPINIZPERIODO,IVADEDOTTACREDITOPREC,CREDITOANNOPRECFINEPER,IVADAVERS,LASTPAGEPRINT)"
            SQL &= " VALUES(0,?,'',"
            SQL &= "CURRENT_TIMESTAMP,?,?,"
            SQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NON_NUMERICO) & "','',"
            SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_infoliqiva AS NEWK),"
            SQL &= AnnoCont & ","
            SQL &= Periodo & ","
            ' DataDa and DataA are written unquoted as the integers the caller supplies, for
            ' example the values CostruisciDateDaAnnoPeriodo produces.
            SQL &= DataDa & ","
            SQL &= DataA & ","
            SQL &= Math.Round(ImpoIvaEsigibile, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(ImpostaDetrEsigibile, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(ImpoIvaAcquisti, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(ImpostaDetrAcquisti, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaCreditoDebito, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(CredDebPeriodoPrec, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaCreditoDebitoPPeriodoPrec, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(CreditoAnnoPrec, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(CreditoCompensResiduoIniPer, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaDedottaCredPrec, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(CreditoCompensResiduoFinePer, 2).ToString.Replace(",", ".") & ","
            SQL &= Math.Round(IvaDaVersare, 2).ToString.Replace(",", ".") & ","
            ' LASTPAGEPRINT starts at 0. ModificaInfoLiquidazione changes it later.
            SQL &= "0)"
            Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Comando.Parameters.AddWithValue("@Utente", Login.Utente & "")
            Comando.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciInfoLiquidazioneIva")

            Dim Chiave As Integer = 0

            ' Same read-back as for the totals table. It relies on the insert and this query
            ' sharing DBdataTran.
            SQL = "SELECT MAX(CHIAVE) FROM dt_infoliqiva WHERE USERINUSE=?"
            Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Dim Risultato As String = Comando.ExecuteScalar & ""
            If Risultato <> "" Then Chiave = Integer.Parse(Risultato)

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Records the last printed page for a year and period in its own transaction. It returns False
    ''' and rolls back when the update fails or touches no row.
    ''' </summary>
    Public Function ModificaInfoLiquidazione(ByVal AnnoCont As Integer, ByVal Periodo As Periodo, ByVal LastPagePrint As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not ModificaInfoLiquidazione(DBdata, DBdataTran, AnnoCont, Periodo, LastPagePrint) Then Throw New Exception("er_ModificaInfoLiquidazione_" & AnnoCont & "_" & Periodo)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the audit columns and LASTPAGEPRINT on the caller's transaction. It must run after a
    ''' row exists for the year and period, because an update that affects zero rows is reported as
    ''' failure.
    ''' </summary>
    Public Function ModificaInfoLiquidazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoCont As Integer, ByVal Periodo As Periodo, ByVal LastPagePrint As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim SQL As String = "UPDATE dt_infoliqiva"
            SQL &= " SET PWUTENTE=?,"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWPROGRAMMA=?,"
            SQL &= " LASTPAGEPRINT=" & LastPagePrint
            ' Rows are matched on year and period, limited to rows with no company or the current
            ' company and with an empty STATO. Every matching row gets the new page number.
            SQL &= " WHERE ANNO=" & AnnoCont & " AND PERIODO=" & Periodo
            SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Dim oSQLComm As OdbcCommand = Nothing
            oSQLComm = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' The parameters follow the order of the ? markers: the user and program in SET, then
            ' the company in WHERE.
            oSQLComm.Parameters.AddWithValue("@Utente", Login.Utente & "")
            oSQLComm.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            oSQLComm.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            ' Any count above zero is accepted, so several rows matching the filter all receive
            ' the same page number.
            If oSQLComm.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ModificaInfoLiquidazione_" & AnnoCont & "_" & Periodo)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete of a settlement row by key, committed only when the inner overload
    ''' succeeds.
    ''' </summary>
    Public Function EliminaInfoLiquidazioneIva(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            If Not EliminaInfoLiquidazioneIva(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaInfoLiquidazioneIva_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by CHIAVE with no company filter. Only a negative result from Utility.DeleteRecord
    ''' is a failure, so a missing key still returns True.
    ''' </summary>
    Public Function EliminaInfoLiquidazioneIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim listaWhere As New StringCollection
            listaWhere.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_infoliqiva", listaWhere, True) < 0 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills DataDa and DataA through the overload that takes an open connection, using a private
    ''' connection that is closed on every path. On any error both outputs are set to 0, so a caller
    ''' can treat 0 as no date range.
    ''' </summary>
    Public Sub CostruisciDateDaAnnoPeriodo(ByVal AnnoCont As Integer, ByVal PeriodoEstrazione As Periodo, ByRef DataDa As Integer, ByRef DataA As Integer)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            CostruisciDateDaAnnoPeriodo(DBdata, AnnoCont, PeriodoEstrazione, DataDa, DataA)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex)
            DataDa = 0
            DataA = 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Sub

#End Region

End Class
