' Reads employee course rows from dt_hr_dip_corsi, always restricted to rows whose DITTA is empty,
' null or the current Login.Azienda, and returns them as CorsoDipendente values, key lists,
' employee-code lists or a comma-joined code string. Most lookups come in pairs: one overload
' opens its own connection from Login.DBAziendaString and closes it in Finally, and the other runs
' on a caller's connection and optional transaction so it can join the caller's work. Queries are
' built by string concatenation with single quotes doubled and read through
' Utility.GetIEnumerator. Rows that become CorsoDipendente values are filled by
' RiempiStrutturaCorsoDipendente. Failures are logged with Utility.LogRecord against Login.Utente
' and reported as Nothing, an empty string or -1 rather than thrown, so callers must check the
' returned value.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports PWDataDefinition
Imports TelnoVan.TelnoVan
Imports RSA
Imports System.Web

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Overload for callers without a transaction; it passes Nothing as the transaction. The inner
    ''' overload already catches and logs its own errors, so this Catch only sees errors raised by
    ''' the call itself.
    ''' </summary>
    Public Function RecuperaListaCorsiDipendente(ByRef DBdata As OdbcConnection,
                                                 ByVal Dipendente As String,
                                                 ByVal Anagrafica As Integer) As List(Of CorsoDipendente)

        Try
            Return RecuperaListaCorsiDipendente(DBdata, Nothing, Dipendente, Anagrafica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every course row of the given employees, optionally limited to one course family.
    ''' Dipendente may hold several codes separated by commas, and an empty string means all
    ''' employees. Anagrafica &lt;= 0 drops the course filter. The result is an empty list when
    ''' nothing matches and Nothing on any error.
    ''' </summary>
    Public Function RecuperaListaCorsiDipendente(ByRef DBdata As OdbcConnection,
                                                 ByRef DBdataTran As OdbcTransaction,
                                                 ByVal Dipendente As String,
                                                 ByVal Anagrafica As Integer) As List(Of CorsoDipendente)

        Dim Sql As String = ""

        Dim xReader As IEnumerator(Of DataRow)

        Try
            Dim ListaCorsiPrincipali As New List(Of Integer)
            ' The key list is only needed for the CHIAVEANAGRAFICA filter below, so it is filled
            ' only when that filter will be applied; RecuperaListaChiaviCorsiDaCorsoIniziale adds
            ' to the list it is given.
            If Anagrafica > 0 Then
                RecuperaListaChiaviCorsiDaCorsoIniziale(DBdata, DBdataTran, ListaCorsiPrincipali, Anagrafica)
            End If

            Sql = "SELECT * FROM dt_hr_dip_corsi"
            ' Rows with no company apply to every company. Doubling the quotes keeps a company
            ' code that contains an apostrophe from ending the SQL literal early; the same filter
            ' recurs in every query here.
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            If Dipendente <> "" Then
                ' Each code is quoted separately by turning every comma into ',' so "A01,B02"
                ' becomes IN ('A01','B02'). Spaces are kept, so "A01, B02" looks for ' B02' with a
                ' leading blank.
                Sql = Sql & " AND CODDIPENDENTE IN ('" & Replace(Dipendente, "'", "''").Replace(",", "','") & "')"
            End If
            If Anagrafica > 0 Then
                ' SQL_ChiaviCorsiIniziali builds the text placed inside IN (...) from the
                ' collected keys and Anagrafica.
                Sql = Sql & " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ListaCorsiPrincipali, Anagrafica) & ")"
            End If

            xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            ' A Nothing enumerator means the query failed. The SQL text is logged and thrown, so
            ' the Catch below returns Nothing instead of an empty list, which lets callers tell a
            ' failure apart from no rows.
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of CorsoDipendente)
            While xReader.MoveNext()
                ' RiempiStrutturaCorsoDipendente reads the enumerator's current row, so it may
                ' only be called after MoveNext has returned True.
                Lista.Add(RiempiStrutturaCorsoDipendente(xReader))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the distinct row keys (CHIAVE) of all employee course rows for one course record in
    ''' the current company: an empty list if there are none, Nothing on error.
    ''' </summary>
    Public Function RecuperaListaChiaviCorsiDipendenteDaAnagraficaCorso(ByRef DBdata As OdbcConnection,
                                                                        ByRef DBdataTran As OdbcTransaction,
                                                                        ByVal ChiaveAnagrafica As Integer) As List(Of Integer)

        Dim Sql As String = ""

        Try
            Sql = "SELECT DISTINCT CHIAVE FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVEANAGRAFICA = '" & ChiaveAnagrafica & "'"

            Dim xReader As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of Integer)
            While xReader.MoveNext()
                ' CHIAVE arrives as an Object and is converted to Integer by late binding; a null
                ' value would make the conversion throw, and the whole call would then return
                ' Nothing.
                Lista.Add(xReader.Current.Item("CHIAVE"))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection for callers outside a transaction. It returns -1 on any error,
    ''' including a failure to open.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteIniziale(ByVal Dipendente As String,
                                                    ByVal ChiaveAnagrafica As Integer) As Integer

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As Integer = RecuperaCorsoDipendenteIniziale(DBdata, Nothing, Dipendente, ChiaveAnagrafica)

            ' Closed here on success; the Finally closes again only when an exception skipped this
            ' line.
            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Finds the employee's row for the course that this course record names as its starting course
    ''' (CorsoIniziale). Results: -1 on error or when the course record cannot be loaded; 0 when the
    ''' course has no starting course or the employee has no row for it; otherwise the CHIAVE of the
    ''' matching row with the latest DATASCADENZA.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteIniziale(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal Dipendente As String,
                                                    ByVal ChiaveAnagrafica As Integer) As Integer

        Dim Sql As String = ""

        Dim xCommand As OdbcCommand
        Dim Chiave As Integer

        Try
            Dim AnagraficaCorso As FunzioniHR.AnagraficaCorso = RecuperaAnagraficaCorso(DBdata, DBdataTran, ChiaveAnagrafica)
            ' A non-positive Chiave means the course record was not found. It is turned into an
            ' error so the caller gets -1, which keeps it apart from the 0 that means no starting
            ' course.
            If AnagraficaCorso.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAnagraficaCorso_" & ChiaveAnagrafica)
            ElseIf AnagraficaCorso.CorsoIniziale = 0 Then
                Return 0
            End If

            ' COALESCE keeps a null CHIAVE from arriving as DBNull, which cannot be stored in an
            ' Integer. ExecuteScalar reads only the first row, and the ORDER BY makes that the row
            ' with the latest expiry.
            Sql = "SELECT COALESCE(CHIAVE, 0) FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CODDIPENDENTE = '" & Replace(Dipendente, "'", "''") & "'"
            Sql = Sql & " AND CHIAVEANAGRAFICA = " & AnagraficaCorso.CorsoIniziale
            Sql = Sql & " ORDER BY DATASCADENZA DESC"

            ' When a transaction is open on the connection, ADO.NET refuses to run a command that
            ' does not carry it, so the command is built with the transaction whenever one is
            ' given.
            If Not DBdataTran Is Nothing Then
                xCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Else
                xCommand = New OdbcCommand(Sql, DBdata)
            End If

            Try
                ' With no matching row, ExecuteScalar returns Nothing, which VB converts to 0. As
                ' a result, "no row" and "no starting course" both come back as 0.
                Chiave = xCommand.ExecuteScalar()
            Finally
                ' Disposed in Finally so that the command is released even when the execution or
                ' the conversion throws.
                xCommand.Dispose()
            End Try

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 marks an error, as in the overload that opens its own connection.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the employee's completed course with the latest DATASCADENZA within the course
    ''' family of ChiaveAnagrafica. When no completed row exists, it returns a newly created, empty
    ''' CorsoDipendente, not Nothing; Nothing means an error.
    ''' </summary>
    Public Function RecuperaUltimoCorsoCompletato(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal Dipendente As String,
                                                  ByVal ChiaveAnagrafica As Integer) As CorsoDipendente

        Dim Sql As String = ""

        Dim xReader As IEnumerator(Of DataRow)

        Try
            Dim ListaCorsiPrincipali As New List(Of Integer)
            ' Called for any ChiaveAnagrafica, including zero, because the CHIAVEANAGRAFICA filter
            ' below is always applied here.
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBdata, DBdataTran, ListaCorsiPrincipali, ChiaveAnagrafica)

            Sql = "SELECT * FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CODDIPENDENTE = '" & Replace(Dipendente, "'", "''") & "'"
            Sql = Sql & " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ListaCorsiPrincipali, ChiaveAnagrafica) & ")"
            Sql = Sql & " AND COMPLETATO = " & CompletamentoCorso.Completato
            Sql = Sql & " ORDER BY DATASCADENZA DESC"

            xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Corso As New CorsoDipendente
            ' Only the first row is read; because of ORDER BY DATASCADENZA DESC, it has the latest
            ' expiry. Rows with equal expiry are returned in whatever order the database yields.
            While xReader.MoveNext()
                Corso = RiempiStrutturaCorsoDipendente(xReader)
                Exit While
            End While

            Return Corso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks the employee's in-progress course within the family of ChiaveAnagrafica. If none is in
    ''' progress, it picks the completed one with the latest DATASCADENZA. It returns an empty
    ''' CorsoDipendente when neither exists or no row has a DataScadenza above 0, and Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaUltimoCorsoInProgramma(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal Dipendente As String,
                                                   ByVal ChiaveAnagrafica As Integer) As CorsoDipendente

        Dim Sql As String = ""

        Dim xReader As IEnumerator(Of DataRow)

        Try
            Dim ListaCorsiPrincipali As New List(Of Integer)
            RecuperaListaChiaviCorsiDaCorsoIniziale(DBdata, DBdataTran, ListaCorsiPrincipali, ChiaveAnagrafica)

            Sql = "SELECT * FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CODDIPENDENTE = '" & Replace(Dipendente, "'", "''") & "'"
            Sql = Sql & " AND CHIAVEANAGRAFICA IN (" & SQL_ChiaviCorsiIniziali(ListaCorsiPrincipali, ChiaveAnagrafica) & ")"
            Sql = Sql & " AND COMPLETATO IN (" & CompletamentoCorso.Completato & "," & CompletamentoCorso.InCorso & ")"
            ' CHIAVE DESC fixes the order fully, so among rows with equal expiry the loop below
            ' meets the highest key first.
            Sql = Sql & " ORDER BY DATASCADENZA DESC, CHIAVE DESC"

            xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of CorsoDipendente)
            While xReader.MoveNext()
                Lista.Add(RiempiStrutturaCorsoDipendente(xReader))
            End While

            Dim DataMaxCompletato As Integer = 0
            Dim CorsoMaxCompleato As New CorsoDipendente
            ' Rows come in newest-first order. Example: (DataScadenza 20, Completato) then (15,
            ' InCorso). The first row becomes the best completed candidate; the second is InCorso
            ' and is returned at once. So an in-progress row beats completed ones whatever their
            ' dates. With no InCorso row, the strict > keeps the first row that has the highest
            ' positive date.
            For Each Corso As CorsoDipendente In Lista
                If Corso.DataScadenza > DataMaxCompletato Then
                    CorsoMaxCompleato = Corso
                    DataMaxCompletato = Corso.DataScadenza
                End If

                If Corso.Completato = CompletamentoCorso.InCorso Then
                    Return Corso
                End If
            Next

            Return CorsoMaxCompleato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection. It returns Nothing only for errors raised here, such as a failed
    ''' Open; query errors come back from the inner overload as an empty string.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaCorso(ByVal ChiaveAnagrafica As Integer,
                                                   ByVal IgnoraCompletati As Boolean,
                                                   Optional ByVal Completamento As CompletamentoCorso = CompletamentoCorso.NonSpecificato) As String

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As String = RecuperaListaDipendentiDaCorso(DBdata, Nothing, ChiaveAnagrafica, IgnoraCompletati, Completamento)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Collects the distinct employee codes that have rows for the course (any course when
    ''' ChiaveAnagrafica &lt;= 0) and joins them with commas. For example, rows A01 and B02 give
    ''' "A01,B02", the shape RecuperaListaCorsiDipendente accepts as Dipendente. No rows and errors
    ''' both give an empty string.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaCorso(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal ChiaveAnagrafica As Integer,
                                                   ByVal IgnoraCompletati As Boolean,
                                                   Optional ByVal Completamento As CompletamentoCorso = CompletamentoCorso.NonSpecificato) As String

        Dim Sql As String = ""

        Try
            Sql = "SELECT DISTINCT CODDIPENDENTE FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            If ChiaveAnagrafica > 0 Then
                Sql = Sql & " AND CHIAVEANAGRAFICA = " & ChiaveAnagrafica
            End If
            ' IgnoraCompletati takes priority: when it is True, Completamento is not looked at.
            If IgnoraCompletati Then
                Sql = Sql & " AND COMPLETATO <> " & CompletamentoCorso.Completato
            Else
                ' Riservato adds no state filter, and Aperti matches both NonCompletato and
                ' InCorso. Every other value, including the default NonSpecificato, is compared
                ' for equality with COMPLETATO.
                Select Case Completamento
                    Case CompletamentoCorso.Riservato
                        '--- Ignora
                    Case CompletamentoCorso.Aperti
                        Sql = Sql & " AND COMPLETATO IN (" & CompletamentoCorso.NonCompletato & "," & CompletamentoCorso.InCorso & ")"
                    Case Else
                        Sql = Sql & " AND COMPLETATO = " & Completamento
                End Select
            End If

            Dim xReader As IEnumerator(Of DataRow)
            ' Without a transaction, the two-argument GetIEnumerator overload is used.
            If DBdataTran Is Nothing Then
                xReader = Utility.GetIEnumerator(DBdata, Sql)
            Else
                xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            End If
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As String = ""
            While xReader.MoveNext()
                ' Every code gets a trailing comma, and TrimEnd strips the trailing commas at the
                ' end; with no rows the string stays empty.
                Lista = Lista & xReader.Current.Item("CODDIPENDENTE") & ","
            End While

            Return Lista.TrimEnd(",")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and returns Nothing if that fails; the inner overload reports its
    ''' own errors the same way.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaAnagraficaEDipendente(ByVal ChiaveAnagrafica As Integer,
                                                                   ByVal Dipendente As String) As CorsoDipendente

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As CorsoDipendente = RecuperaCorsoDipendenteDaAnagraficaEDipendente(DBdata, Nothing, ChiaveAnagrafica, Dipendente)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Overload for a connection the caller owns, with no transaction.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaAnagraficaEDipendente(ByRef DBdata As OdbcConnection,
                                                                   ByVal ChiaveAnagrafica As Integer,
                                                                   ByVal Dipendente As String) As CorsoDipendente

        Try
            Return RecuperaCorsoDipendenteDaAnagraficaEDipendente(DBdata, Nothing, ChiaveAnagrafica, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the employee's row for this exact course record that is not Completato. There is no
    ''' ORDER BY, so with several open rows the one returned is whichever the database yields first.
    ''' A newly created CorsoDipendente means no open row; Nothing means an error.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaAnagraficaEDipendente(ByRef DBdata As OdbcConnection,
                                                                   ByRef DBdataTran As OdbcTransaction,
                                                                   ByVal ChiaveAnagrafica As Integer,
                                                                   ByVal Dipendente As String) As CorsoDipendente

        Dim Sql As String = ""

        Try
            Sql = "SELECT * FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVEANAGRAFICA = " & ChiaveAnagrafica
            Sql = Sql & " AND CODDIPENDENTE = '" & Replace(Dipendente, "'", "''") & "'"
            Sql = Sql & " AND COMPLETATO <> " & CompletamentoCorso.Completato

            Dim xReader As IEnumerator(Of DataRow)
            If DBdataTran Is Nothing Then
                xReader = Utility.GetIEnumerator(DBdata, Sql)
            Else
                xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            End If
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Corso As New CorsoDipendente
            While xReader.MoveNext()
                Corso = RiempiStrutturaCorsoDipendente(xReader)
                Exit While
            End While

            Return Corso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection; Nothing means an error either here or inside the query.
    ''' </summary>
    Public Function RecuperaListaDipendentiSenzaSchedulazione(ByVal ChiaveAnagrafica As Integer) As List(Of String)

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As List(Of String) = RecuperaListaDipendentiSenzaSchedulazione(DBdata, Nothing, ChiaveAnagrafica)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Lists employees with an open row for the course that has no entry at all in
    ''' dt_hr_dip_corsi_sched and a non-zero ENTEEROGATORE. The subquery has no company filter, so a
    ''' schedule row of any company excludes the course row. There is no DISTINCT, so an employee
    ''' with two such rows appears twice.
    ''' </summary>
    Public Function RecuperaListaDipendentiSenzaSchedulazione(ByRef DBdata As OdbcConnection,
                                                              ByRef DBdataTran As OdbcTransaction,
                                                              ByVal ChiaveAnagrafica As Integer) As List(Of String)

        Dim Sql As String = ""

        Try
            Sql = "SELECT CODDIPENDENTE FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVEANAGRAFICA = " & ChiaveAnagrafica
            Sql = Sql & " AND CHIAVE NOT IN (SELECT DISTINCT CHIAVECORSO FROM dt_hr_dip_corsi_sched)"
            Sql = Sql & " AND COMPLETATO <> " & CompletamentoCorso.Completato
            Sql = Sql & " AND ENTEEROGATORE <> 0"

            Dim xReader As IEnumerator(Of DataRow)
            If DBdataTran Is Nothing Then
                xReader = Utility.GetIEnumerator(DBdata, Sql)
            Else
                xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            End If
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of String)
            While xReader.MoveNext()
                Lista.Add(xReader.Current.Item("CODDIPENDENTE"))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection; Nothing means an error either here or inside the query.
    ''' </summary>
    Public Function RecuperaListaDipendentiSessioneCorso(ByVal Sessione As Integer,
                                                         ByVal IgnoraCompletati As Boolean,
                                                         ByVal SessioneDiversa As Boolean) As List(Of String)

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As List(Of String) = RecuperaListaDipendentiSessioneCorso(DBdata, Nothing, Sessione, IgnoraCompletati, SessioneDiversa)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Lists employees whose course rows are scheduled in session Sessione or, with
    ''' SessioneDiversa, in any other session. A course row scheduled in several sessions can match
    ''' in both modes. IgnoraCompletati drops Completato rows. There is no DISTINCT, so an employee
    ''' appears once per matching row.
    ''' </summary>
    Public Function RecuperaListaDipendentiSessioneCorso(ByRef DBdata As OdbcConnection,
                                                         ByRef DBdataTran As OdbcTransaction,
                                                         ByVal Sessione As Integer,
                                                         ByVal IgnoraCompletati As Boolean,
                                                         ByVal SessioneDiversa As Boolean) As List(Of String)

        Dim Sql As String = ""

        Try
            Sql = "SELECT CODDIPENDENTE FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVE IN (SELECT DISTINCT CHIAVECORSO FROM dt_hr_dip_corsi_sched WHERE"
            Sql = Sql & " (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            ' SessioneDiversa switches the operator: False gives CHIAVESESSIONE = Sessione, True
            ' gives <>. The final parenthesis closes the IN subquery opened above.
            Sql = Sql & "AND CHIAVESESSIONE " & If(SessioneDiversa, "<>", "=") & " " & Sessione & ")"
            If IgnoraCompletati Then
                Sql = Sql & " AND COMPLETATO <> " & CompletamentoCorso.Completato
            End If

            Dim xReader As IEnumerator(Of DataRow)
            If DBdataTran Is Nothing Then
                xReader = Utility.GetIEnumerator(DBdata, Sql)
            Else
                xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            End If
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of String)
            While xReader.MoveNext()
                Lista.Add(xReader.Current.Item("CODDIPENDENTE"))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection; FiltraRischedulati defaults to False, so every schedule entry
    ''' counts unless the caller asks otherwise.
    ''' </summary>
    Public Function RecuperaListaDipendentiSchedulazione(ByVal Schedulazione As Integer,
                                                         ByVal Presenza As PresenzaCorso,
                                                         Optional ByVal FiltraRischedulati As Boolean = False) As List(Of String)

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As List(Of String) = RecuperaListaDipendentiSchedulazione(DBdata, Nothing, Schedulazione, Presenza, FiltraRischedulati)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Lists employees who have a schedule entry for Schedulazione whose PRESENTE equals the
    ''' numeric value of Presenza. With FiltraRischedulati, only entries with CHIAVERISCHEDULAZIONE
    ''' = 0 count.
    ''' </summary>
    Public Function RecuperaListaDipendentiSchedulazione(ByRef DBdata As OdbcConnection,
                                                         ByRef DBdataTran As OdbcTransaction,
                                                         ByVal Schedulazione As Integer,
                                                         ByVal Presenza As PresenzaCorso,
                                                         Optional ByVal FiltraRischedulati As Boolean = False) As List(Of String)

        Dim Sql As String = ""

        Try
            Sql = "SELECT CODDIPENDENTE FROM dt_hr_dip_corsi"
            Sql = Sql & " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVE IN (SELECT DISTINCT CHIAVECORSO FROM dt_hr_dip_corsi_sched WHERE"
            Sql = Sql & " (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            Sql = Sql & " AND CHIAVESCHED = " & Schedulazione
            Sql = Sql & "   AND PRESENTE = " & Presenza
            If FiltraRischedulati Then
                Sql = Sql & " AND CHIAVERISCHEDULAZIONE = 0"
            End If
            ' Closes the subquery. It must come after the optional filter so that the filter stays
            ' inside the subquery.
            Sql = Sql & ")"

            Dim xReader As IEnumerator(Of DataRow)
            If DBdataTran Is Nothing Then
                xReader = Utility.GetIEnumerator(DBdata, Sql)
            Else
                xReader = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            End If
            If xReader Is Nothing Then
                Utility.LogRecord("er_GetIEnumerator_" & Sql, Login.Utente)
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            Dim Lista As New List(Of String)
            While xReader.MoveNext()
                Lista.Add(xReader.Current.Item("CODDIPENDENTE"))
            End While

            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection and a
    ''' transaction, passing Nothing for the transaction; it returns Nothing on any error raised
    ''' here.
    ''' </summary>
    Public Function RecuperaListaCorsiDaDipendente(ByVal Dipendente As String) As List(Of Integer)

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As List(Of Integer) = RecuperaListaCorsiDaDipendente(DBdata, Nothing, Dipendente)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

End Class
