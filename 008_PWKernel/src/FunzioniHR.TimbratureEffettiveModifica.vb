' Records, links, edits and deletes attendance entries ("timbrature effettive") in the
' dt_timbr_eff table over ODBC, and starts the entry calculation. Each public operation comes in
' two overloads. The short one opens a connection from the Login strings, begins a transaction and
' calls the overload that takes the connection and transaction; it commits only if that call
' succeeds, and otherwise logs, rolls back and reports failure. The inner overloads never commit
' or roll back themselves: they log, return -1 or False, and leave the transaction to the caller,
' so several of them can be chained inside one transaction.
Imports System.IO
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Math
Imports System.Web
Imports System.Web.HttpServerUtility
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR
#Region "String Const"
#End Region


#Region "Global Var"
#End Region

#Region "TimbrEff"
    ''' <summary>
    ''' Inserts one entry in its own transaction on the archive database and returns the new CHIAVE.
    ''' It returns 0, not -1, on any failure, because the inner overload's -1 is turned into an
    ''' exception and then caught here.
    ''' </summary>
    Public Function InserisciTimbraturaEffettiva(
                                                 ByVal Dipendente As String,
                                                 ByVal Data As Integer,
                                                 ByVal DataInizio As Date,
                                                 ByVal TipoDataInizio As TipoOrario,
                                                 ByVal DataFine As Date,
                                                 ByVal TipoDataFine As TipoOrario,
                                                 ByVal Ore As Double,
                                                 ByVal Risultato As RisultatoPresenza,
                                                 ByVal CodTurno As String,
                                                 ByVal KGiustif As Integer,
                                                 ByVal Alert As Boolean,
                                                 ByVal UsaXCalcolo As Boolean,
                                                 ByVal Osservazioni As String,
                                                 ByVal TipoToll As TipoTolleranza,
                                                 ByVal TipoSf As TipoSforo,
                                                 ByVal AvvisoTolleranza As Boolean
                                                 ) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' effettuo le operazioni
            Dim chiave As Integer
            ' The connection and transaction opened above are handed to the inner overload, so the
            ' INSERT and the key lookup run in this one transaction.
            chiave = Me.InserisciTimbraturaEffettiva(DBData, _
                                                     DBDataTran, _
                                                     Dipendente, _
                                                     Data, _
                                                     DataInizio, _
                                                     TipoDataInizio, _
                                                     DataFine, _
                                                     TipoDataFine, _
                                                     Ore, _
                                                     Risultato, _
                                                     CodTurno, _
                                                     KGiustif, _
                                                     Alert, _
                                                     UsaXCalcolo, _
                                                     Osservazioni, _
                                                     TipoToll, _
                                                     TipoSf, _
                                                     AvvisoTolleranza)
            ' The inner overload returns -1 on failure, and 0 cannot be a valid key, so the check
            ' is "<= 0". Throwing sends control to the Catch block, which rolls back any partial
            ' work.
            If chiave <= 0 Then Throw New Exception("er_InserisciTimbraturaEffettiva_" & Dipendente & "_" & DataInizio & "_" & DataFine)

            ' The commit must come before the close; closing a connection with an open transaction
            ' would discard the insert.
            DBDataTran.Commit()
            DBData.Close()
            Return chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if the failure happened before BeginTransaction, for
            ' example when Open fails. In that case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return 0
        Finally
            ' On success the connection is already closed at this point. This covers the exception
            ' path, so the connection is released whether or not the work succeeded.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' InserisciTimbraturaEffettiva
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Dipendente"></param>
    ''' <param name="Data"></param>
    ''' <param name="DataInizio"></param>
    ''' <param name="TipoDataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <param name="TipoDataFine"></param>
    ''' <param name="Ore"></param>
    ''' <param name="Risultato"></param>
    ''' <param name="CodTurno"></param>
    ''' <param name="KGiustif"></param>
    ''' <param name="Alert"></param>
    ''' <param name="UsaXCalcolo"></param>
    ''' <param name="Osservazioni"></param>
    ''' <param name="TipoToll"></param>
    ''' <returns>Ritorna -1 se non riesce altrimenti la chiave</returns>
    Public Function InserisciTimbraturaEffettiva(
                                                 ByRef DBData As OdbcConnection,
                                                 ByRef DBDataTran As OdbcTransaction,
                                                 ByVal Dipendente As String,
                                                 ByVal Data As Integer,
                                                 ByVal DataInizio As Date,
                                                 ByVal TipoDataInizio As TipoOrario,
                                                 ByVal DataFine As Date,
                                                 ByVal TipoDataFine As TipoOrario,
                                                 ByVal Ore As Double,
                                                 ByVal Risultato As RisultatoPresenza,
                                                 ByVal CodTurno As String,
                                                 ByVal KGiustif As Integer,
                                                 ByVal Alert As Boolean,
                                                 ByVal UsaXCalcolo As Boolean,
                                                 ByVal Osservazioni As String,
                                                 ByVal TipoToll As TipoTolleranza,
                                                 ByVal TipoSf As TipoSforo,
                                                 ByVal AvvisoTolleranza As Boolean
                                                 ) As Integer

        ' Builds one INSERT as literal SQL and then reads back the key it produced, all on the
        ' caller's connection and transaction. Text values pass through Utility.ValidateString
        ' with MatchType.SQLString and are trimmed; appending "" first turns a Nothing argument
        ' into an empty string. Returns the key, or -1 after logging any exception.
        Try
            ' inserisco il rec
            Dim sSQL As String
            ' The column order here must match the value order appended below, one value per
            ' column, ending with AVVISOTOLLERANZA.
            sSQL = "INSERT INTO dt_timbr_eff (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATA, DATAINIZIO, TIPODATAINIZIO, DATAFINE, TIPODATAFINE, ORE, RISULTATO, CODTURNO, KGIUSTIF, ALERT, USAXCALCOLO, OSSERVAZIONI, TIPOTOLL, TIPOSFORO, AVVISOTOLLERANZA) VALUES"
            ' Fixed bookkeeping values: INUSE is 0, USERINUSE is the session id (which the key
            ' lookup below relies on), PRGINUSE and STATO are empty, PWDATA is the database's
            ' current time, and DITTA is the current company.
            sSQL += "(0, '" & Me.Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Me.Login.Utente & "', '" & Me.Login.ApplicazioneDelTab & "', '" & Me.Login.Azienda & "', '',"

            ' The new key is computed inside the INSERT as the highest existing CHIAVE plus one.
            ' For example, a maximum of 41 gives 42. COALESCE yields 1 when the table is empty and
            ' MAX returns NULL.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_eff as NEWK),"
            sSQL += "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            sSQL += Data & ","
            ' Dates are written with a fixed pattern and the invariant culture, so the literal
            ' does not depend on the server's regional settings.
            sSQL += "'" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' Concatenating an enum writes its underlying number, so TIPODATAINIZIO stores the
            ' numeric TipoOrario value. The same applies to Risultato, TipoToll and TipoSf.
            sSQL += TipoDataInizio & ","
            sSQL += "'" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            sSQL += TipoDataFine & ","
            ' Hours are rounded to 6 decimals, away from zero at midpoints, so 2.1234567 becomes
            ' 2.123457. A culture that uses a comma decimal separator would print "7,5", so the
            ' comma is replaced to give the "7.5" that the SQL literal needs.
            sSQL += Math.Round(Ore, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL += Risultato & ","
            sSQL += "'" & Utility.ValidateString((CodTurno & "").Trim, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            sSQL += KGiustif & ","
            ' Boolean flags are written in the integer form returned by
            ' Utility.Convert_BooleanToInt rather than as True/False text.
            sSQL += Utility.Convert_BooleanToInt(Alert) & ","
            sSQL += Utility.Convert_BooleanToInt(UsaXCalcolo) & ","
            sSQL += "'" & Utility.ValidateString((Osservazioni & "").Trim, TelnoVan.TelnoVan.MatchType.SQLString) & "',"
            sSQL += TipoToll & ","
            sSQL += TipoSf & ","
            sSQL += Utility.Convert_BooleanToInt(AvvisoTolleranza)
            sSQL += ");"

            Dim DBACom As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Exactly one row must be affected. Any other count is treated as a failure and
            ' reported through the Catch block.
            If DBACom.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTimbraturaEffettiva")

            ' The key is recovered as the highest CHIAVE among rows stamped with this session's
            ' id, read inside the same transaction that just inserted the row.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_timbr_eff WHERE USERINUSE = '" & Me.Login.SessionID & "'"
            Dim DBACmdMax As OdbcCommand
            DBACmdMax = New OdbcCommand(sSQL, DBData, DBDataTran)
            Dim ValoreDBStr As String
            ValoreDBStr = DBACmdMax.ExecuteScalar

            Dim ValoreInt As Integer = 0
            ' A row that is missing or cannot be parsed leaves ValoreInt at 0, and the next check
            ' turns that into a failure. The exception text carries the lookup query.
            If ValoreDBStr IsNot DBNull.Value Then
                Integer.TryParse((ValoreDBStr & "").Trim, ValoreInt)
            End If
            If ValoreInt <= 0 Then Throw New Exception("er_" & sSQL)


            Return ValoreInt

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Links or unlinks a justification ("giustificativo") on one entry, in its own transaction on
    ''' the archive database. Returns True only after the commit succeeds.
    ''' </summary>
    Public Function LegaGiustificativoATimbratura(ChiaveTimbrEff As Integer, ChiaveGiustif As Integer, Slega As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' effettuo le operazioni
            If Me.LegaGiustificativoATimbratura(DBData,
                                                DBDataTran,
                                                ChiaveTimbrEff,
                                                ChiaveGiustif,
                                                Slega) = False Then Throw New Exception("er_LegaGiustificativoATimbratura_" & ChiaveTimbrEff & "_" & ChiaveGiustif)


            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Loads the entry first and checks that the requested change makes sense, then issues a single
    ''' UPDATE. The caller's transaction is neither committed nor rolled back here.
    ''' </summary>
    Public Function LegaGiustificativoATimbratura(ByRef DBData As OdbcConnection,
                                                  ByRef DBDataTran As OdbcTransaction,
                                                  ByVal ChiaveTimbrEff As Integer,
                                                  ByVal ChiaveGiustif As Integer,
                                                  ByVal Slega As Boolean
                                  ) As Boolean

        Try
            ' controllo come deve essere il giustificativo, se eliminarlo o collegarlo
            Dim tmpTimbrEff As TimbrEff = RecuperaTimbrEff(DBData, DBDataTran, ChiaveTimbrEff)
            ' A loaded entry with a non-positive Chiave is treated as not found, and the operation
            ' stops before anything is updated.
            If tmpTimbrEff.Chiave <= 0 Then Throw New Exception("er_RecuperaTimbrEff_" & ChiaveTimbrEff)

            ' Se la devo slegare prima mi assicuro che sia legata e poi la slego
            If Slega = True Then
                ' To unlink, the entry must currently carry a justification; KGiustif 0 means it
                ' has none.
                If tmpTimbrEff.KGiustif = 0 Then
                    Throw New Exception("er_TimbraturaNonGiustificata_" & tmpTimbrEff.Chiave)
                End If
            Else ' se la devo collegare prima controllo che non sia gia' presente
                ' To link, the entry must not already have a justification. An existing link is
                ' never silently overwritten; it has to be unlinked first.
                If tmpTimbrEff.KGiustif <> 0 Then
                    Throw New Exception("er_TimbraturaGiaGiustificata_" & tmpTimbrEff.Chiave)
                End If

            End If

            Dim sSQL As String
            ' aggiorno
            sSQL = "UPDATE dt_timbr_eff SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Me.Login.Utente & "', PWPROGRAMMA = '" & Me.Login.ApplicazioneDelTab & "',"
            ' The two cases move the flags in opposite directions. Unlinking clears KGIUSTIF and
            ' raises ALERT, while linking stores ChiaveGiustif and clears ALERT. In both cases the
            ' audit columns PWDATA, PWUTENTE and PWPROGRAMMA are refreshed.
            If Slega Then
                sSQL &= " KGIUSTIF = 0,"
                sSQL &= " ALERT = 1"
            Else
                sSQL &= " KGIUSTIF = " & ChiaveGiustif & ","
                sSQL &= " ALERT = 0"
            End If
            ' The UPDATE targets the key read back from the database, not the raw argument, so it
            ' always names the row that was just validated.
            sSQL &= " WHERE CHIAVE = " & tmpTimbrEff.Chiave

            Dim DBACom As New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Anything other than exactly one updated row counts as a failure.
            If DBACom.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaGiustificativoATimbratura_" & tmpTimbrEff.Chiave & "_" & ChiaveGiustif)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Rewrites only the start and end instants of one entry, plus the audit columns, on the
    ''' caller's transaction. All other fields stay as they are. Returns False after logging if the
    ''' row count is not exactly 1.
    ''' </summary>
    Private Function ModificaTimbraturaEff_RicalcoloCartellino(ByRef DBData As OdbcConnection,
                                                               ByRef DBDataTran As OdbcTransaction,
                                                               ByVal Chiave As Integer,
                                                               ByVal DataInizio As Date,
                                                               ByVal DataFine As Date
                                                               ) As Boolean

        Try

            ' aggiorno
            Dim sSQL As String
            sSQL = "UPDATE dt_timbr_eff SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Me.Login.Utente & "', PWPROGRAMMA = '" & Me.Login.ApplicazioneDelTab & "',"
            ' Same fixed date pattern and invariant culture as the INSERT, so values read back
            ' compare consistently.
            sSQL &= " DATAINIZIO= '" & DataInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            sSQL &= " DATAFINE= '" & DataFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSQL &= " WHERE CHIAVE = " & Chiave
            Dim DBACom As New OdbcCommand(sSQL, DBData, DBDataTran)
            If DBACom.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaTimbraturaEff_RicalcoloCartellino_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one entry by key in its own transaction. The connection comes from DBAziendaString.
    ''' </summary>
    Public Function EliminaTimbraturaEffettiva(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' effettuo le operazioni
            If Me.EliminaTimbraturaEffettiva(DBData,
                                             DBDataTran,
                                             Chiave) = False Then Throw New Exception("er_EliminaTimbraturaEffettiva_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a single row through Utility.DeleteRecord and treats any count other than 1 as a
    ''' failure. A key that matches no row therefore returns False.
    ''' </summary>
    Public Function EliminaTimbraturaEffettiva(
                                             ByRef DBData As OdbcConnection,
                                             ByRef DBDataTran As OdbcTransaction,
                                             ByVal Chiave As Integer) As Boolean

        Try

            Dim pWhere As New StringCollection

            ' The WHERE conditions are collected as text fragments that DeleteRecord receives
            ' together with the table name.
            pWhere.Add("CHIAVE = " & Chiave)

            If Me.Utility.DeleteRecord(DBData,
                                       DBDataTran,
                                       "dt_timbr_eff",
                                       pWhere,
                                       True) <> 1 Then Throw New Exception("er_EliminaTimbraturaEffettiva_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes all entries of one employee for one Data value, in its own transaction.
    ''' </summary>
    Public Function EliminaListaTimbratureEffettiva(ByVal Dipendente As String, ByVal Data As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' effettuo le operazioni
            If Me.EliminaListaTimbratureEffettiva(DBData,
                                                  DBDataTran,
                                                  Dipendente,
                                                  Data) = False Then Throw New Exception("er_EliminaListaTimbratureEffettiva_" & Dipendente & "_" & Data)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Bulk delete for one employee and one Data value. Unlike the single-key delete, removing zero
    ''' rows is accepted.
    ''' </summary>
    Public Function EliminaListaTimbratureEffettiva(
                                             ByRef DBData As OdbcConnection,
                                             ByRef DBDataTran As OdbcTransaction,
                                             ByVal Dipendente As String, ByVal Data As Integer) As Boolean

        Try

            Dim pWhere As New StringCollection

            ' Rows with a NULL or empty DITTA match alongside rows of the current company, so rows
            ' without a company are removed as well.
            pWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Me.Login.Azienda & "')")
            pWhere.Add("DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.SQLString) & "'")
            pWhere.Add("DATA = " & Data)

            Dim NrEliminati As Integer = Me.Utility.DeleteRecord(DBData,
                                       DBDataTran,
                                       "dt_timbr_eff",
                                       pWhere,
                                       True)
            ' Only a negative count is treated as an error. A count of 0, meaning nothing to
            ' delete, still returns True.
            If NrEliminati < 0 Then Throw New Exception("er_EliminaListaTimbratureEffettiva_" & Dipendente & "_" & Data)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the entry calculation for a date range and employee, in one committed transaction.
    ''' DBTableRegArr is passed ByRef, so the inner overload can replace the caller's table.
    ''' </summary>
    Public Function CalcolaEffettivi(
                                     ByVal DataInizio As Date,
                                     ByVal DataFine As Date,
                                     ByVal PARAMETRO_MIN As Integer,
                                     ByVal CodiceDipendente As String,
                                     ByRef DBTableRegArr As DataTable,
                                     Optional ByVal DaRicalcolo As Boolean = False,
                                     Optional ByVal UsaRegoleArr As Boolean = True
                                    ) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBPresProgramm As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' A second connection to the same company database is opened. It takes no part in the
            ' transaction begun below, and it is handed to the inner overload alongside DBData.
            DBPresProgramm.ConnectionString = Me.Login.DBAziendaString
            DBPresProgramm.Open()

            ' The transaction is begun only on DBData, after both connections are open, so a
            ' failure to open either one leaves nothing to roll back.
            DBDataTran = DBData.BeginTransaction()

            ' Any False from the inner overload becomes an exception whose text carries both dates
            ' in yyyyMMdd form, and the Catch block then rolls back.
            If Me.CalcolaEffettivi(DBData,
                                   DBDataTran,
                                   DBPresProgramm,
                                   DataInizio,
                                   DataFine,
                                   PARAMETRO_MIN,
                                   CodiceDipendente,
                                   DBTableRegArr,
                                   DaRicalcolo,
                                   UsaRegoleArr) = False Then Throw New Exception("er_CalcolaEffettivi_" & DataInizio.ToString("yyyyMMdd") & "_" & DataFine.ToString("yyyyMMdd"))


            ' The commit applies only to DBData. DBPresProgramm is simply closed afterwards.
            DBDataTran.Commit()
            DBData.Close()
            DBPresProgramm.Close()


            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Both connections are closed here if the exception path left either of them open.
            If DBPresProgramm.State <> ConnectionState.Closed Then DBPresProgramm.Close()
        End Try

    End Function
#End Region


End Class
