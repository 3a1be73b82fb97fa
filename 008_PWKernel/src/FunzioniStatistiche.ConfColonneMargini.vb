' Reads and writes the margin-report column configurations kept in garrorel_margini_conf, clears
' the tm_rettfatt working table, and maps a yyyyMMdd integer date to a fiscal year, month and
' week. Most operations come as two or three overloads. The short one opens a connection on
' Login.DBAziendaString and, for writes, starts a transaction. It then calls the overload that
' takes the connection, commits on success, rolls back on failure and closes the connection in
' Finally. The inner overloads run the SQL and report failure by returning False, Nothing, 0 or -1
' after logging rather than by throwing, so callers sharing a transaction must check that value
' themselves.
Imports System.Collections
Imports System.Collections.Specialized
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Xml.XPath

Partial Public Class FunzioniStatistiche
#Region "rettifica fatturato"
    ''' <summary>
    ''' Deletes the temporary adjustment rows for one import inside its own transaction, and returns
    ''' True only if the inner overload succeeded and the commit went through.
    ''' </summary>
    Public Function EliminaRettificaFatturatoTemp(ByVal KImport As Integer) As Boolean
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Dim OdbcTransaction1 As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            OdbcTransaction1 = OdbcConnection1.BeginTransaction()
            ' The inner overload logs and returns False instead of throwing, so its failure is
            ' turned into an exception here to reach the rollback path.
            If Not EliminaRettificaFatturatoTemp(OdbcConnection1, OdbcTransaction1, KImport) Then
                Throw New Exception("er_EliminaRettificaFatturatoTemp_" & KImport)
            End If
            OdbcTransaction1.Commit()
            OdbcConnection1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to undo.
            If Not OdbcTransaction1 Is Nothing Then
                OdbcTransaction1.Rollback()
            End If
            Return False
        Finally
            ' Closes the connection if an exception left it open; on the success path it is
            ' already closed.
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on the caller's connection and transaction and neither commits nor rolls back, so the
    ''' outcome is left to the caller.
    ''' </summary>
    Public Function EliminaRettificaFatturatoTemp(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal KImport As Integer) As Boolean
        Try
            Dim filtro As StringCollection = Nothing
            ' A KImport of zero or less builds no KIMPORT filter, and Nothing is passed to
            ' DeleteRecord as the filter.
            If KImport > 0 Then
                filtro = New StringCollection()
                filtro.Add("KIMPORT=" & KImport)
            End If
            ' Only a negative count is a failure, as in EliminaConfColMargini, so deleting zero
            ' rows still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_rettfatt", filtro, True) < 0 Then Throw New Exception("er_EliminaRettificaFatturatoTemp_" & KImport)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "end data"
    ''' <summary>
    ''' Returns Nothing, after logging, when the inner overload yields a zero year or fails.
    ''' </summary>
    Public Function CalcolaAnnoMeseSetFisc(ByVal data As Integer) As FiscalCalendarPoint
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            Dim generica As FiscalCalendarPoint = CalcolaAnnoMeseSetFisc(OdbcConnection1, data)
            If generica.Anno = 0 Then Throw New Exception("er_CalcolaAnnoMeseSetFisc_" & data)
            OdbcConnection1.Close()
            Return generica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Finds the fiscal calendar period that holds the date. data must be a yyyyMMdd integer
    ''' because it is compared against DATAINIZIO and DATAFINE and parsed with that pattern below.
    ''' </summary>
    Public Function CalcolaAnnoMeseSetFisc(ByRef dbDataRead As Odbc.OdbcConnection, ByVal data As Integer) As FiscalCalendarPoint
        Try
            Dim p As New FiscalCalendarPoint
            p = Nothing
            ' A row applies if its DITTA is blank or matches the current company, and only rows
            ' with an empty STATO count.
            Dim selectString As String = "SELECT ANNO,MESE FROM dt_calenfisc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            selectString += " AND DATAINIZIO<=" & data
            selectString += " AND DATAFINE>=" & data
            Dim DbCommand1 As New System.Data.Odbc.OdbcCommand(selectString, dbDataRead)
            ' ODBC binds ? markers by position, so the parameter name is not used; the empty
            ' concatenation turns a Nothing company into an empty string.
            DbCommand1.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim dbDataReader1 As System.Data.Odbc.OdbcDataReader = DbCommand1.ExecuteReader
            While dbDataReader1.Read
                p.Anno = dbDataReader1("ANNO")
                p.Mese = dbDataReader1("MESE")
                ' Only the first matching period is read; further overlapping rows are ignored.
                Exit While
            End While
            dbDataReader1.Close()
            ' With no calendar row, the date's own year and month are used, so the first four
            ' digits of data become Anno and the next two become Mese. A value not in yyyyMMdd
            ' form makes ParseExact throw, and the method then returns Nothing.
            If p.Anno = 0 Then
                Dim dataDate As Date = Date.ParseExact(data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                p.Anno = dataDate.Year
                p.Mese = dataDate.Month
            End If
            ' The week comes from Utility.WeekOfYear on the raw date whether or not a fiscal row
            ' was found.
            p.Sett = Utility.WeekOfYear(data)
            Return p
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region
#Region "margini conf colonne"
    ''' <summary>
    ''' Maps one garrorel_margini_conf row to a ConfColonneMargini.
    ''' </summary>
    Public Function RiempiStrutturaConfColonneMargini(ByVal RigheDati As IEnumerator) As ConfColonneMargini
        Try
            ' Reads the row the enumerator currently points at, so the caller must already have
            ' called MoveNext. Every column named here must exist in the result set, and any read
            ' or conversion error is logged and yields Nothing.
            Return New ConfColonneMargini With {.Chiave = RigheDati.Current("CHIAVE"), .DescSave = RigheDati.Current("DESCSAVE"), _
                                               .Qta = RigheDati.Current("QTA"), .PercQta = RigheDati.Current("PERCQTA"), _
                                               .RicavoNetto = RigheDati.Current("RICAVONETTO"), .CostoDiba = RigheDati.Current("COSTODIBA"), .MargineDiba = RigheDati.Current("MARGINEDIBA"), _
                                               .RicavoServizi = RigheDati.Current("RICAVOSERVIZI"), .CostoServizi = RigheDati.Current("COSTOSERVIZI"), _
                                               .RicavoAgg = RigheDati.Current("RICAVOAGG"), .CostoAgg = RigheDati.Current("COSTOAGG"), _
                                               .RicavoPompe = RigheDati.Current("RICAVOPOMPE"), .CostoPompe = RigheDati.Current("COSTOPOMPE"), .IntPompe = RigheDati.Current("INTPOMPE"), _
                                               .CostoTrasp = RigheDati.Current("COSTOTRASP"), .IntTrasp = RigheDati.Current("INTTRASP"), _
                                               .MargineNetto = RigheDati.Current("MARGINENETTO"), .MargineValore = RigheDati.Current("MARGINEVALORE"), _
                                               .PwInUser = RigheDati.Current("PWINUSER"), .PwInDate = RigheDati.Current("PWINDATE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and loads one configuration by key without a transaction.
    ''' </summary>
    Public Function RecuperaConfColonneMargini(ByVal Chiave As Integer) As ConfColonneMargini
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            Dim generica As ConfColonneMargini
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            generica = RecuperaConfColonneMargini(OdbcConnection1, DBDataTran, Chiave)
            OdbcConnection1.Close()
            Return generica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers holding only a connection; it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaConfColonneMargini(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ConfColonneMargini
        Try
            Return RecuperaConfColonneMargini(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaConfColonneMargini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ConfColonneMargini
        Try
            Dim ric As ConfColonneMargini = Nothing
            ' Chiave is an Integer written straight into the SQL text. This query has no DITTA or
            ' STATO condition, so it returns the row for the key whatever its company or status.
            Dim SelectString As String = "SELECT * FROM garrorel_margini_conf WHERE  CHIAVE=" & Chiave
            Dim DbCommand1 As Odbc.OdbcCommand = New Odbc.OdbcCommand(SelectString, DBdata)
            ' A command on a connection with an open transaction must be enlisted in it, so the
            ' transaction is attached when one is given.
            If Not DBdataTran Is Nothing Then DbCommand1 = New Odbc.OdbcCommand(SelectString, DBdata, DBdataTran)
            Dim DbDataAdapter1 As New Odbc.OdbcDataAdapter(DbCommand1)
            Dim DbDataTablePrezzi As New DataTable()
            DbDataAdapter1.Fill(DbDataTablePrezzi)
            Dim rigaDati As IEnumerator = DbDataTablePrezzi.Rows.GetEnumerator()
            ' Each row overwrites ric, so with several rows the last one wins; with none the
            ' result stays Nothing.
            While rigaDati.MoveNext()
                ric = RiempiStrutturaConfColonneMargini(rigaDati)
            End While
            Return ric
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection and returns the list of active configurations, or Nothing after logging
    ''' on error.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniColonneMargini() As ArrayList
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            Dim Ric As New ArrayList()
            Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Ric = RecuperaListaConfigurazioniColonneMargini(OdbcConnection1, DBDataTran)
            OdbcConnection1.Close()
            Return Ric
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    Public Function RecuperaListaConfigurazioniColonneMargini(ByRef DBdata As Odbc.OdbcConnection) As ArrayList
        Try
            Return RecuperaListaConfigurazioniColonneMargini(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaConfigurazioniColonneMargini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As ArrayList
        Try
            Dim Impostazioni = Utility.GetFunctions("Coge", "", True, False)
            Dim Ric As New ArrayList()
            ' Lists only configurations whose STATO is empty and whose DITTA is blank or the
            ' current company, oldest first by their insertion date PWINDATE.
            Dim SelectString As String = "SELECT CHIAVE FROM garrorel_margini_conf WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            SelectString += " ORDER BY PWINDATE"
            Dim DbCommand1 As System.Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand1 = New System.Data.Odbc.OdbcCommand(SelectString, DBdata)
            Else
                DbCommand1 = New System.Data.Odbc.OdbcCommand(SelectString, DBdata, DBdataTran)
            End If
            DbCommand1.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim dbDataAdapter1 As New System.Data.Odbc.OdbcDataAdapter(DbCommand1)
            Dim dbDataTable1 As New DataTable()
            dbDataAdapter1.Fill(dbDataTable1)
            Dim rigaDati As IEnumerator = dbDataTable1.Rows.GetEnumerator()
            While rigaDati.MoveNext()
                ' Each key is reloaded through the single-row loader on the same connection and
                ' transaction. A failed load adds Nothing to the list rather than stopping it.
                Ric.Add(RecuperaConfColonneMargini(DBdata, DBdataTran, rigaDati.Current("CHIAVE")))
            End While
            Return Ric
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new configuration in its own transaction and returns its key. It returns -1 and
    ''' rolls everything back when the insert fails or the inner overload yields no positive key.
    ''' </summary>
    Public Function InserisciConfColMargini(ByVal DescSave As String, ByVal Qta As Boolean, ByVal PercQta As Boolean, ByVal RicavoNetto As Boolean, ByVal CostoDiba As Boolean, ByVal MarginiDiba As Boolean _
                                            , ByVal RicavoServizi As Boolean, ByVal CostoServizi As Boolean, ByVal RicavoAgg As Boolean, ByVal CostoAgg As Boolean, ByVal RicavoPompe As Boolean, ByVal CostoPompe As Boolean _
                                            , ByVal IntPompe As Boolean, ByVal CostoTrasp As Boolean, ByVal IntTrasp As Boolean, ByVal MargineNetto As Boolean, ByVal MargineValore As Boolean) As Integer
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Dim OdbcTransaction1 As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            OdbcTransaction1 = OdbcConnection1.BeginTransaction()
            Dim CHIAVE As Integer = InserisciConfColMargini(OdbcConnection1, OdbcTransaction1, DescSave, Qta, PercQta, RicavoNetto, CostoDiba, MarginiDiba _
                                                            , RicavoServizi, CostoServizi, RicavoAgg, CostoAgg, RicavoPompe, CostoPompe _
                                                            , IntPompe, CostoTrasp, IntTrasp, MargineNetto, MargineValore)
            ' The inner overload returns -1 on error and 0 when the key cannot be read back, so
            ' both count as failure.
            If Not CHIAVE > 0 Then Throw New Exception("er_InserisciConfColMargini")
            OdbcTransaction1.Commit()
            OdbcConnection1.Close()
            Return CHIAVE
        Catch ex As Exception
            ' This method and the other configuration writers log under the fixed name "PWNET"
            ' rather than the current user.
            Utility.LogRecord(ex, "PWNET")
            If Not OdbcTransaction1 Is Nothing Then OdbcTransaction1.Rollback()
            Return -1
        Finally
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds one INSERT for the whole row on the caller's connection and transaction. It returns
    ''' the new key, 0 if the key cannot be read back, or -1 after logging on any error, including a
    ''' license that is not valid.
    ''' </summary>
    Public Function InserisciConfColMargini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal DescSave As String, ByVal Qta As Boolean, ByVal PercQta As Boolean, ByVal RicavoNetto As Boolean, ByVal CostoDiba As Boolean, ByVal MarginiDiba As Boolean _
                                            , ByVal RicavoServizi As Boolean, ByVal CostoServizi As Boolean, ByVal RicavoAgg As Boolean, ByVal CostoAgg As Boolean, ByVal RicavoPompe As Boolean, ByVal CostoPompe As Boolean _
                                            , ByVal IntPompe As Boolean, ByVal CostoTrasp As Boolean, ByVal IntTrasp As Boolean, ByVal MargineNetto As Boolean, ByVal MargineValore As Boolean) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim QueryS As String = ""
            Dim DbCommand1 As Odbc.OdbcCommand = Nothing
            QueryS = "INSERT INTO  garrorel_margini_conf (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DESCSAVE,QTA,PERCQTA,RICAVONETTO,COSTODIBA,MARGINEDIBA,"
            QueryS += " RICAVOSERVIZI,COSTOSERVIZI,RICAVOAGG,COSTOAGG,RICAVOPOMPE,COSTOPOMPE,INTPOMPE,COSTOTRASP,INTTRASP,MARGINENETTO,MARGINEVALORE,PWINUSER,PWINDATE)  "
            ' INUSE is set to 0 and PRGINUSE left blank. The first ? is USERINUSE, filled with the
            ' session id below, and the key read-back depends on it.
            QueryS += " VALUES(0,?,'',"
            QueryS += "CURRENT_TIMESTAMP,?,?,"
            QueryS += "'" + Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Text) + "','',"
            ' The key is computed inside the INSERT: with a highest CHIAVE of 7 the new row gets
            ' 8, and on an empty table COALESCE turns the NULL maximum into 1.
            QueryS += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM garrorel_margini_conf AS NEWK),"
            QueryS += "'" + Utility.ValidateString(DescSave, _
                        TelnoVan.TelnoVan.MatchType.Text) + "',"
            ' The sixteen flags are written as integers from Convert_BooleanToInt in the same
            ' order as the columns QTA through MARGINEVALORE, so adding or moving a column means
            ' moving its value here too; MarginiDiba fills MARGINEDIBA.
            QueryS += "" & Utility.Convert_BooleanToInt(Qta) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(PercQta) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(RicavoNetto) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(CostoDiba) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(MarginiDiba) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(RicavoServizi) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(CostoServizi) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(RicavoAgg) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(CostoAgg) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(RicavoPompe) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(CostoPompe) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(IntPompe) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(CostoTrasp) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(IntTrasp) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(MargineNetto) & ","
            QueryS += "" & Utility.Convert_BooleanToInt(MargineValore) & ","
            QueryS += "'" + Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Text) + "',"
            ' PWINDATE is today's date as an unquoted yyyyMMdd number, which the list loader sorts
            ' on.
            QueryS += Date.Now.ToString("yyyyMMdd")
            QueryS += ")"
            DbCommand1 = New Odbc.OdbcCommand(QueryS, DBdata, DBdataTran)
            ' These three values must be added in the same order as the ? markers in the VALUES
            ' list, because ODBC binds by position.
            DbCommand1.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DbCommand1.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DbCommand1.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one inserted row is treated as failure.
            If Not DbCommand1.ExecuteNonQuery() = 1 Then Throw New Exception("er_InserisciConfColMargini")
            Dim CHIAVE As Integer = 0
            ' The new key is read back as the highest CHIAVE tagged with this session id. The read
            ' runs in the same transaction so the uncommitted row is visible.
            QueryS = "SELECT MAX(CHIAVE) FROM garrorel_margini_conf WHERE USERINUSE=?"
            DbCommand1 = New Odbc.OdbcCommand(QueryS, DBdata, DBdataTran)
            DbCommand1.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim valCHIAVE As String = DbCommand1.ExecuteScalar() & ""
            ' A NULL result becomes an empty string, which leaves CHIAVE at 0.
            If valCHIAVE <> "" Then
                CHIAVE = Integer.Parse(valCHIAVE)
            End If
            Return CHIAVE
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Removes one configuration by key in its own transaction, and returns True only after the
    ''' inner overload succeeds and the commit completes.
    ''' </summary>
    Public Function EliminaConfColMargini(ByVal Chiave As Integer) As Boolean
        'non prevediamo la cancellazione,ma l'impostazione i loco stato come deleted 
        'per preservare lo storico e consentire il riuso successivo dell'impostazione se ripristinata
        Dim OdbcConnection1 As New System.Data.Odbc.OdbcConnection()
        Dim OdbcTransaction1 As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            OdbcConnection1.ConnectionString = Login.DBAziendaString
            OdbcConnection1.Open()
            OdbcTransaction1 = OdbcConnection1.BeginTransaction()
            ' The inner overload returns False instead of throwing, so this exception is what
            ' triggers the rollback below.
            If Not EliminaConfColMargini(OdbcConnection1, OdbcTransaction1, Chiave) Then
                Throw New Exception("er_EliminaConfColMargini_" & Chiave)
            End If
            OdbcTransaction1.Commit()
            OdbcConnection1.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If Not OdbcTransaction1 Is Nothing Then
                OdbcTransaction1.Rollback()
            End If
            Return False
        Finally
            If Not OdbcConnection1.State = ConnectionState.Closed Then OdbcConnection1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes a CHIAVE filter to Utility.DeleteRecord with its last flag set to True. Only a
    ''' negative count from it is a failure, so a key that matches no row still returns True.
    ''' </summary>
    Public Function EliminaConfColMargini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim filtro As New StringCollection
            filtro.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_margini_conf", filtro, True) < 0 Then Throw New Exception("er_DeleteRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
#End Region
End Class
