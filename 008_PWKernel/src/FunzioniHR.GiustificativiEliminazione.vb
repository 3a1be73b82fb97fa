' Deletes dt_giustif rows, clearing the dt_timbr_eff links to each row before deleting it. Rows
' can be picked by key, by the KGIUSTIF values on one day's dt_timbr_eff rows, by GIORNOLAV plus
' ORIGINE, or in bulk over a list of codes and dates, with CalcolaRecap run again for each day
' touched. Most operations come in two overloads. The first opens its own connections and one
' transaction, calls the overload that takes them, commits on True, and rolls back on False or on
' an exception. The overloads that take a connection never commit or roll back, and they log any
' error and return False, so every caller must check the Boolean.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniHR.LeggiDati
Imports System.Web
Imports FirmaturaDigitale

Partial Public Class FunzioniHR

#Region "Campi"
#End Region

#Region "Funzioni"
#Region "Giustificativisave"


#Region "Giustificativi"
    ''' <summary>
    ''' Deletes one dt_giustif row by key inside the caller's transaction. First it fetches the
    ''' dt_timbr_eff rows that reference the key and calls LegaGiustificativoATimbratura with the
    ''' flag True for each one; the error text names this unlinking. Only then does it delete the
    ''' row itself.
    ''' </summary>
    Public Function EliminaGiustificativo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim listTimbrEff As ArrayList
            listTimbrEff = RecuperaListaTimbrEffDaGiustif(DBData, DBDataTran, Chiave)

            ' Nothing counts as a failure, but an empty list is fine: the loop is skipped and the
            ' delete still runs.
            If listTimbrEff Is Nothing Then
                Throw New Exception("er_RecuperaListaTimbrEffDaGiustif_" & Chiave)
            End If

            ' The links are cleared while the dt_giustif row still exists. The first link that
            ' fails stops the method, and any links already cleared stay pending in the caller's
            ' transaction.
            For Each element As TimbrEff In listTimbrEff
                If LegaGiustificativoATimbratura(DBData, DBDataTran, element.Chiave, element.KGiustif, True) = False Then
                    Throw New Exception("er_SlegaGiustificativoATimbratura_" & element.Chiave & "_" & element.KGiustif)
                End If

            Next

            Dim Where As New Collections.Specialized.StringCollection
            Where.Add("CHIAVE = " & Chiave)

            ' The delete must affect exactly one row. A key that is already gone (0 rows) is a
            ' failure, so deleting the same key twice in one transaction fails on the second call.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_giustif", Where, True) <> 1 Then
                Throw New Exception("er_EliminaGiustificativo_" & Chiave)
            End If

            EliminaGiustificativo = True

        Catch ex As Exception
            ' There is no rollback here. Everything already done stays in the transaction, and the
            ' caller must roll it back when False comes back.
            Utility.LogRecord(ex, Login.Utente)
            EliminaGiustificativo = False
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Opens two connections on the company database, with a transaction only on DBData, and
    ''' commits only after the inner overload returns True.
    ''' </summary>
    Public Function EliminaGiustificativiDaEffettivi(ByVal Dipendente As String, ByVal Data As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBDataTran = DBData.BeginTransaction
            If EliminaGiustificativiDaEffettivi(DBData, DBDataTran, DBDataRead, Dipendente, Data) = False Then
                Throw New Exception("er_EliminaGiustificativiDaEffettivi_" & Dipendente & "_" & Data)
            Else
                DBDataTran.Commit()
                DBData.Close()
                DBDataRead.Close()
            End If
            EliminaGiustificativiDaEffettivi = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction threw, so Rollback is
            ' guarded.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            EliminaGiustificativiDaEffettivi = False
        Finally
            ' Finally closes whatever the success path or the catch left open, including when Open
            ' failed halfway.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds every distinct nonzero KGIUSTIF on the employee's dt_timbr_eff rows for day Data, then
    ''' deletes each one through EliminaGiustificativo in the caller's transaction. Data is rejected
    ''' up front when Utility.IsDate does not accept its string form.
    ''' </summary>
    Public Function EliminaGiustificativiDaEffettivi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal Dipendente As String, ByVal Data As Integer) As Boolean
        Try
            If Utility.IsDate(CStr(Data)) = False Then
                Throw New Exception("er_data")
            End If

            ' Rows with an empty or NULL DITTA match every company. Only rows with an empty or
            ' NULL STATO are considered.
            Dim SQLtext As String = "SELECT DISTINCT KGIUSTIF FROM dt_timbr_eff WHERE (DITTA IS NULL OR DITTA = '' OR DITTA= '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            SQLtext &= " AND DIPENDENTE = '" & Utility.ValidateString(Trim(Dipendente), MatchType.Sicuro) & "'"
            SQLtext &= " AND DATA = " & Data
            ' Rows whose KGIUSTIF is zero or negative are skipped, so they never reach
            ' EliminaGiustificativo.
            SQLtext &= " AND KGIUSTIF > 0"

            Dim cm As OdbcCommand = Nothing

            ' When the connection has an open local transaction, ADO.NET requires the command to
            ' be enlisted in it. A command built without the transaction would fail.
            If DBDataTran Is Nothing Then
                cm = New OdbcCommand(SQLtext, DBData)
            Else
                cm = New OdbcCommand(SQLtext, DBData, DBDataTran)
            End If

            Dim da As New Odbc.OdbcDataAdapter(cm)
            Dim dt As New DataTable

            ' Every key is buffered in the DataTable before any delete runs. DISTINCT matters
            ' here: if three dt_timbr_eff rows share KGIUSTIF 42, key 42 is deleted once, and
            ' EliminaGiustificativo's exactly-one check does not fail on a repeat.
            da.Fill(dt)

            Dim dce As IEnumerator = dt.Rows.GetEnumerator

            Dim lista As New ArrayList
            While dce.MoveNext
                ' The first failure stops the loop. Deletions made before it are left for the
                ' caller's rollback.
                If EliminaGiustificativo(DBData, DBDataTran, dce.Current("KGIUSTIF")) = False Then
                    Throw New Exception("er_EliminaGiustificativo_" & dce.Current("KGIUSTIF"))
                End If
            End While

            EliminaGiustificativiDaEffettivi = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaGiustificativiDaEffettivi = False
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Same open, commit and rollback wrapper as above, on one company database connection.
    ''' </summary>
    Public Function EliminaGiustificativiDaDataOrigine(ByVal Dipendente As String, ByVal DataGiorno As Integer, ByVal Origine As OrigineGiustif) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If EliminaGiustificativiDaDataOrigine(DBData, DBDataTran, Dipendente, DataGiorno, Origine) = False Then
                Throw New Exception("er_EliminaGiustificativiDaDataOrigine_" & Dipendente & "_" & DataGiorno & "_" & Origine)
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If
            EliminaGiustificativiDaDataOrigine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            EliminaGiustificativiDaDataOrigine = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes directly every dt_giustif row of the employee for day DataGiorno with the given
    ''' ORIGINE. Unlike EliminaGiustificativo, it does not clear dt_timbr_eff links first.
    ''' </summary>
    Public Function EliminaGiustificativiDaDataOrigine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal DataGiorno As Integer, ByVal Origine As OrigineGiustif) As Boolean
        Try

            Dim SQLWhere As New Specialized.StringCollection

            SQLWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            SQLWhere.Add("(STATO IS NULL OR STATO = '')")
            SQLWhere.Add("DIPENDENTE = '" & Utility.ValidateString(Trim(Dipendente), MatchType.Sicuro) & "'")
            SQLWhere.Add("GIORNOLAV = " & DataGiorno)
            ' Concatenating an enum converts it to its numeric value, so ORIGINE is compared as a
            ' number.
            SQLWhere.Add("ORIGINE = " & Origine)

            Dim result As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_giustif", SQLWhere, True)
            ' Only a negative count is an error. Zero matching rows counts as success, unlike the
            ' exactly-one rule in EliminaGiustificativo.
            If result < 0 Then
                Throw New Exception("er_EliminaGiustificativiDaDataOrigine_" & Dipendente & "_" & DataGiorno & "_" & Origine)
            End If

            EliminaGiustificativiDaDataOrigine = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaGiustificativiDaDataOrigine = False
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Wrapper like the others, but both connections use the archive connection string rather than
    ''' the company one.
    ''' </summary>
    Public Function EliminaGiustificativiDiMassa(ByVal Dipendente As String,
                                                 ByVal CodiciGiustificativi As String,
                                                 ByVal DataInizio As Date,
                                                 ByVal DataFine As Date,
                                                 ByVal ListaDate As List(Of Date),
                                                 ByVal PARAMETRO_MIN As Integer) As Boolean
        Dim DBDataRead As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBDataRead.ConnectionString = Login.DBArchivioString
            DBDataRead.Open()
            DBData.ConnectionString = Login.DBArchivioString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If EliminaGiustificativiDiMassa(DBDataRead, DBData, DBDataTran, Dipendente, CodiciGiustificativi, DataInizio, DataFine, ListaDate, PARAMETRO_MIN) = False Then
                Throw New Exception("er_EliminaGiustificativiDiMassa_")
            Else
                DBDataTran.Commit()
                DBData.Close()
                DBDataRead.Close()
            End If


            EliminaGiustificativiDiMassa = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            EliminaGiustificativiDiMassa = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the employee's dt_giustif rows whose code is in the comma-separated
    ''' CodiciGiustificativi, within the chosen dates. Each day's deletions are followed by
    ''' RiempiHashNoteRicalcolo and CalcolaRecap for that day.
    ''' </summary>
    Public Function EliminaGiustificativiDiMassa(ByRef DBDataRead As OdbcConnection,
                                                 ByRef DBData As OdbcConnection,
                                                 ByRef DBDataTran As OdbcTransaction,
                                                 ByVal Dipendente As String,
                                                 ByVal CodiciGiustificativi As String,
                                                 ByVal DataInizio As Date,
                                                 ByVal DataFine As Date,
                                                 ByVal ListaDate As List(Of Date),
                                                 ByVal PARAMETRO_MIN As Integer) As Boolean
        Try
            Dim filtroDate As String = ""
            ' A non-empty ListaDate takes priority and becomes an IN list; the range parameters
            ' are then ignored. Otherwise both range ends must be set. Equal ends give an equality
            ' test, and different ends give BETWEEN.
            If ListaDate IsNot Nothing AndAlso ListaDate.Count > 0 Then
                filtroDate = " AND GIORNOLAV IN (" & String.Join(",", ListaDate.Select(Function(d) d.ToInt()).ToArray()) & ")"
            Else
                ' Comparing a Date with Nothing tests it against the default Date value. If either
                ' end is unset and there is no list, the method throws rather than run without a
                ' date filter.
                If DataInizio <> Nothing AndAlso DataFine <> Nothing Then
                    If DataInizio <> DataFine Then
                        filtroDate = " AND GIORNOLAV BETWEEN " & DataInizio.ToInt() & " AND " & DataFine.ToInt()
                    Else
                        filtroDate = "AND GIORNOLAV  = " & DataInizio.ToInt()
                    End If
                Else
                    Throw New Exception("er_NessunFiltroDateApplicato")
                End If
            End If

            Dim ListaNote As Hashtable = Nothing
            Dim dataPrecedente As Date = Nothing
            ' The query orders rows by GIORNOLAV so that rows for the same day arrive together,
            ' which the day-change logic below depends on. Each code is trimmed only by
            ' ValidateString after splitting, so "A,B" becomes IN ('A','B').
            Dim sel As String = "SELECT CHIAVE, GIORNOLAV FROM dt_giustif " &
            "WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
            " AND DIPENDENTE = '" & Utility.ValidateString(Trim(Dipendente), MatchType.Sicuro) & "'" &
            " AND GIUSTIFICATIVO IN ('" & String.Join("','", CodiciGiustificativi.Split(",").Select(Function(g) Utility.ValidateString(g, MatchType.Sicuro)).ToArray) & "')" &
            filtroDate & " ORDER BY GIORNOLAV"

            ' The select runs on DBData inside the transaction. A Nothing enumerator is treated as
            ' a failure.
            Dim dce As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sel, Nothing)
            If dce Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & sel)
            End If
            While dce.MoveNext
                ' GIORNOLAV must hold exactly yyyyMMdd. Any other value makes ParseExact throw and
                ' fails the whole run.
                Dim giorno As Date = Date.ParseExact(dce.Current("GIORNOLAV"), "yyyyMMdd", Nothing)
                If dataPrecedente = Nothing Then dataPrecedente = giorno

                ' A recap runs only when the day changes, so it always follows the deletion of
                ' every row of the previous day. For rows on days 3, 3 and 5: both day-3 rows are
                ' deleted, the first day-5 row triggers the recap for day 3, then the day-5 row is
                ' deleted.
                If dataPrecedente <> giorno Then
                    ' The notes are read through DBDataRead, which sits outside the transaction.
                    ' The start and end dates are the same day.
                    ListaNote = RiempiHashNoteRicalcolo(DBDataRead, dataPrecedente, dataPrecedente, Trim(Dipendente))
                    If ListaNote Is Nothing Then
                        Throw New Exception("er_RiempiHashNoteRicalcolo_" & dataPrecedente & "_" & Trim(Dipendente))
                    End If

                    If CalcolaRecap(DBData, DBDataTran, DBDataRead, dataPrecedente, dataPrecedente, PARAMETRO_MIN, Trim(Dipendente), ListaNote) = False Then
                        Throw New Exception("er_CalcolaRecap_" & dataPrecedente & "_" & Dipendente)
                    End If

                    dataPrecedente = giorno
                End If

                If EliminaGiustificativo(DBData, DBDataTran, dce.Current("CHIAVE")) = False Then
                    Throw New Exception("er_EliminaGiustificativo_" & dce.Current("CHIAVE"))
                End If
            End While

            ' The last day never sees a day change, so its recap runs here. If no row matched,
            ' dataPrecedente stays unset, nothing is recalculated, and the method still returns
            ' True.
            If dataPrecedente <> Nothing Then

                ListaNote = RiempiHashNoteRicalcolo(DBDataRead, dataPrecedente, dataPrecedente, Trim(Dipendente))
                If ListaNote Is Nothing Then
                    Throw New Exception("er_RiempiHashNoteRicalcolo_" & dataPrecedente & "_" & Trim(Dipendente))
                End If

                If CalcolaRecap(DBData, DBDataTran, DBDataRead, dataPrecedente, dataPrecedente, PARAMETRO_MIN, Trim(Dipendente), ListaNote) = False Then
                    Throw New Exception("er_CalcolaRecap_" & dataPrecedente & "_" & Dipendente)
                End If
            End If

            EliminaGiustificativiDiMassa = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaGiustificativiDiMassa = False
        Finally

        End Try
    End Function

#End Region

#Region "Giustificativi Nuovo"

    ''' <summary>
    ''' Opens two company database connections with a transaction on DBData and delegates to the
    ''' insertion overload that takes them. It commits on True and rolls back on False or on an
    ''' exception. Origine defaults to Calendario.
    ''' </summary>
    Public Function InserisciNuovoGiustificativoDaCalendario(ByVal Dipendente As String,
                                                 ByVal Giustif As String,
                                                 ByVal DataDa As Date,
                                                 ByVal DataA As Date,
                                                 ByVal OraDa As TimeSpan,
                                                 ByVal OraA As TimeSpan,
                                                 ByVal ValInMM As Integer,
                                                 ByVal Nota As String,
                                                 ByVal StatoApprovazione As Approvazione,
                                                 ByVal UtenteApprovazione As String,
                                                 ByVal DataApprovazione As Date,
                                                 Optional ByVal Origine As OrigineGiustif = OrigineGiustif.Calendario) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.ConnectionString = Login.DBAziendaString

            DBData.Open()
            DBDataRead.Open()

            DBDataTran = DBData.BeginTransaction

            If InserisciNuovoGiustificativoDaCalendario(DBData, DBDataTran, DBDataRead, Dipendente, Giustif, DataDa, DataA, OraDa, OraA, ValInMM, Nota, StatoApprovazione, UtenteApprovazione, DataApprovazione, Origine) = False Then
                Throw New Exception("er_InserisciNuovoGiustificativoDaCalendario_" & Dipendente & "_" & DataDa & "_" & DataA)
            Else
                DBDataTran.Commit()
                DBData.Close()
                DBDataRead.Close()
            End If

            InserisciNuovoGiustificativoDaCalendario = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs only if the transaction was started; an exception from Open leaves
            ' DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            InserisciNuovoGiustificativoDaCalendario = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

#End Region


#End Region

#End Region

End Class
