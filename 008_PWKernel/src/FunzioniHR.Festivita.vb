' Rewrites an employee's per-day shift overrides over a date range, and reads holiday records
' (dt_turni_calend_fest) and leave records (dt_ferie) for the current company.
' ModificaSettimanaTurni_DIPENENTE walks each editable day and compares the shift code requested
' for that weekday with the team's calendar shift. It then deletes, updates or inserts the
' employee's own row, writing through the caller's connection and transaction. Each holiday reader
' has three overloads: one opens and closes its own connection, one takes a connection, and the
' last takes a connection plus an optional transaction and runs the query.
' RecuperaHashFestFerieTraDate merges holidays and leaves into a date-keyed table, which
' PresenzaFestFerieInData then looks up.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR


#Region "TurniDipendente"

    ''' <summary>
    ''' DataInizio and DataFine are yyyyMMdd integers. DictAlt maps a weekday to the shift code the
    ''' employee should work. Reads go through DBDataRead outside the transaction, and writes go
    ''' through DBData with DBDataTran. This method never commits or rolls back, so the caller
    ''' decides what to do with the transaction when False comes back.
    ''' </summary>
    Public Function ModificaSettimanaTurni_DIPENENTE(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal CodDipend As String, ByVal DictAlt As Generic.Dictionary(Of DayOfWeek, String)) As Boolean


        Try


            ' The integer is converted to text and parsed as yyyyMMdd. Any value that is not a
            ' valid eight-digit date throws, and the Catch turns that into False.
            Dim DateInizio As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            Dim DateFine As Date = Date.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim DataElaborazione As New Date(DateInizio.Year, DateInizio.Month, DateInizio.Day)

            'recupero i dati anagrafici del dipendente e dati controllo di accesso
            Dim DatiControlloAccesso As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, CodDipend)

            ' An empty employee code means the lookup found nothing. Throwing here gives a coded
            ' log message that includes the requested code and makes the method return False.
            If If(DatiControlloAccesso.CodDipendente, "").Trim = "" Then
                Throw New Exception("er_RecuperaDatiControlloAccesso_" & CodDipend)
            End If

            Dim CalendarioTurnoDipenSqu As New CalendarioTurni
            Dim CalendarioTurnoDip As New CalendarioTurni

            Dim DataInizioModificabile As Date = Date.MinValue
            Dim DataFineModificabile As Date = Date.MinValue
            ' This fills the two ByRef dates with the part of the requested range that may still
            ' be edited. If either date stays MinValue, the loop below is skipped entirely and the
            ' method still returns True.
            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, DateInizio, DateFine, DataInizioModificabile, DataFineModificabile) Then
                Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & DateInizio & "_" & DateFine)
            End If

            'se non ci sono date modificabili esco
            If DataInizioModificabile <> Date.MinValue AndAlso DataFineModificabile <> Date.MinValue Then

                ' Starting from the editable start rather than DateInizio ensures that days
                ' outside the editable window are never touched.
                DataElaborazione = New Date(DataInizioModificabile.Year, DataInizioModificabile.Month, DataInizioModificabile.Day)

                Dim RecuperaHashFestFerieSettimana As New Hashtable

                'turno in uso
                Dim ObjCalendTurno As New CalendarioTurni
                Dim HashTurniTemp As Hashtable = Nothing

                Dim CodiceTurnoUtilizzare As String = ""
                Dim CodiceTurnoUtilizzabile As String = ""

                ' The end date is inclusive: a window of three days runs three iterations.
                Do Until DataElaborazione > DataFineModificabile

                    ' This is reset every day so a previous day's team calendar cannot carry over.
                    ' It matters most when the employee has no team, because the checks below
                    ' treat Anno = 0 as "no team shift that day".
                    CalendarioTurnoDipenSqu = New CalendarioTurni

                    If If(DatiControlloAccesso.Squadra, "").Trim <> "" Then
                        'recupero il turno della squadra che comanda
                        CalendarioTurnoDipenSqu = RecuperaCalendarioTurno(DBDataRead, DataElaborazione.Year, DataElaborazione.ToString("yyyyMMdd"), If(DatiControlloAccesso.Squadra, "").Trim, "")
                    End If


                    CodiceTurnoUtilizzare = ""
                    ' A weekday that is missing from DictAlt, or mapped to a blank value, leaves
                    ' the requested code empty. That empty code is then handled like any other
                    ' code in the branches below.
                    If DictAlt.ContainsKey(DataElaborazione.DayOfWeek) Then
                        If If(DictAlt(DataElaborazione.DayOfWeek), "").Trim <> "" Then
                            CodiceTurnoUtilizzare = If(DictAlt(DataElaborazione.DayOfWeek), "").Trim
                        End If
                    End If

                    ' Looks up the employee's own override for the day, searching by employee code
                    ' only with no team.
                    CalendarioTurnoDip = RecuperaCalendarioTurno(DBDataRead, DataElaborazione.Year, DataElaborazione.ToString("yyyyMMdd"), "", DatiControlloAccesso.CodDipendente)

                    ' A returned row belonging to this employee means an override already exists,
                    ' so it is deleted or updated instead of inserted.
                    If If(CalendarioTurnoDip.Dipendente, "").Trim <> "" AndAlso If(CalendarioTurnoDip.Dipendente, "").Trim = If(DatiControlloAccesso.CodDipendente, "").Trim Then

                        ' If the team has a shift that day equal to the requested code, the
                        ' override is redundant and is deleted, so the team calendar applies. For
                        ' example, team shift "A" and requested "A" leads to a delete, while
                        ' requested "B" leads to an update to "B".
                        If CalendarioTurnoDipenSqu.Anno > 0 AndAlso If(CalendarioTurnoDipenSqu.CodiceTurno, "").Trim = If(CodiceTurnoUtilizzare, "").Trim Then
                            If Not EliminaDipendenteTurno(DBData, DBDataTran, DataElaborazione.ToString("yyyyMMdd"), DatiControlloAccesso.CodDipendente) Then
                                Throw New Exception("er_EliminaDipendenteTurno_" & DataElaborazione.ToString("yyyyMMdd") & "_" & DatiControlloAccesso.CodDipendente)
                            End If
                        Else
                            ' This branch is also reached when the team has no row that day (Anno
                            ' = 0), so the override is kept with the requested code even when that
                            ' code is empty.
                            If Not ModificaDipendenteTurno(DBData, DBDataTran, DataElaborazione.ToString("yyyyMMdd"), DatiControlloAccesso.CodDipendente, CodiceTurnoUtilizzare) Then
                                Throw New Exception("er_ModificaDipendenteTurno_" & DataElaborazione.ToString("yyyyMMdd") & "_" & DatiControlloAccesso.CodDipendente & "_" & CodiceTurnoUtilizzare)
                            End If
                        End If
                    Else
                        'inserisco
                        If CalendarioTurnoDipenSqu.Anno = 0 OrElse (CalendarioTurnoDipenSqu.Anno > 0 AndAlso If(CalendarioTurnoDipenSqu.CodiceTurno, "").Trim <> If(CodiceTurnoUtilizzare, "").Trim) Then
                            ' An insert happens only when there is no team shift or the team shift
                            ' differs from the requested code. When the two are equal, nothing is
                            ' written because the team calendar already yields that shift.
                            If Not InserisciDipendenteTurno(DBData, DBDataTran, DataElaborazione.ToString("yyyyMMdd"), DatiControlloAccesso.CodDipendente, CodiceTurnoUtilizzare) Then
                                Throw New Exception("er_InserisciDipendenteTurno_" & DataElaborazione.ToString("yyyyMMdd") & "_" & DatiControlloAccesso.CodDipendente & "_" & CodiceTurnoUtilizzare)
                            End If
                        End If
                    End If

                    DataElaborazione = DataElaborazione.AddDays(1)
                Loop

            End If

            ' True is also returned when the editable window was empty and nothing was written.
            Return True

        Catch Err As Exception
            ' Any failure inside the loop, including an error thrown from a helper, ends
            ' processing at that day. Earlier writes stay inside the caller's transaction.
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function

#End Region



#Region "FestivitaTurni"
    ''' <summary>
    ''' Maps the row the enumerator currently points to, so the caller must already have called
    ''' MoveNext and received True. Column values are assigned as they come. A value that cannot be
    ''' converted makes this return Nothing, and callers pass that Nothing on or add it to their
    ''' lists.
    ''' </summary>
    Private Function RiempiStrutturaFestivitaTurni(ByVal RigheDati As Generic.IEnumerator(Of System.Data.DataRow)) As FestivitaTurni
        Try
            Return New FestivitaTurni _
                                    With {.Chiave = RigheDati.Current.Item("CHIAVE"), _
                                          .Tipo = RigheDati.Current.Item("TIPO"), _
                                          .Data = RigheDati.Current.Item("DATA"), _
                                          .Giorno = RigheDati.Current.Item("GIORNO"), _
                                          .Mese = RigheDati.Current.Item("MESE"), _
                                          .Descrizione = RigheDati.Current.Item("DESCRIZIONE"), _
                                          .CodGiustAlt = RigheDati.Current.Item("CODGIUSTALT")}

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This overload owns its connection, built from Login.DBAziendaString. The Finally block
    ''' closes it on the error path, and its State check avoids closing it twice after the normal
    ''' Close.
    ''' </summary>
    Public Function RecuperaFestivita(ByVal Chiave As Integer) As FestivitaTurni
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As FestivitaTurni = RecuperaFestivita(DBData, Nothing, Chiave)

            DBData.Close()

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs without a transaction by passing Nothing to the full overload.
    ''' </summary>
    Public Function RecuperaFestivita(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As FestivitaTurni

        Try

            Return RecuperaFestivita(DBData, Nothing, Chiave)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFestivita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As FestivitaTurni
        Try

            ' Rows with an empty or null DITTA are shared by every company, and rows for
            ' Login.Azienda are added to them. Only rows whose STATO is null or empty are
            ' considered.
            Dim Sql As String = "SELECT * FROM dt_turni_calend_fest WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND CHIAVE = " & Chiave

            Dim RigheDati = Utility.GetIEnumerator(DBData, DBDataTran, Sql)
            ' GetIEnumerator signals a query failure by returning Nothing, which is turned into a
            ' logged error here.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            ' With no matching row, the caller gets an empty FestivitaTurni rather than Nothing.
            ' Nothing is reserved for errors, so callers must tell the two apart.
            Dim RetVal As New FestivitaTurni

            ' If several rows match, each one overwrites RetVal and the last row wins.
            Do While RigheDati.MoveNext
                RetVal = RiempiStrutturaFestivitaTurni(RigheDati)
            Loop

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses its own connection and closes it in Finally whatever happens.
    ''' </summary>
    Public Function RecuperaFestivitaDaData(ByVal Data As DateTime) As FestivitaTurni
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As FestivitaTurni = RecuperaFestivitaDaData(DBData, Nothing, Data)

            DBData.Close()

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaFestivitaDaData(ByRef DBData As OdbcConnection, ByVal Data As DateTime) As FestivitaTurni

        Try

            Return RecuperaFestivitaDaData(DBData, Nothing, Data)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFestivitaDaData(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Data As Date) As FestivitaTurni
        Try

            Dim Sql As String = "SELECT * FROM dt_turni_calend_fest WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND ("
            ' Variable holidays store a full yyyyMMdd number in DATA and must match it exactly.
            ' Annual holidays store only GIORNO and MESE, so they match the same day and month in
            ' any year.
            Sql &= " (TIPO = " & TipoFestivita.Variabile & " AND DATA = " & Data.ToString("yyyyMMdd") & ")"
            Sql &= " OR (TIPO = " & TipoFestivita.Annuale & " AND GIORNO = " & Data.Day & " AND MESE = " & Data.Month & ")"
            Sql &= ")"

            Dim RigheDati = Utility.GetIEnumerator(DBData, DBDataTran, Sql)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim RetVal As New FestivitaTurni

            ' When both a variable and an annual holiday fall on the same date, the last row read
            ' is returned. The query has no ORDER BY, so which one comes last is not fixed.
            Do While RigheDati.MoveNext
                RetVal = RiempiStrutturaFestivitaTurni(RigheDati)
            Loop

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses its own connection and closes it in Finally whatever happens.
    ''' </summary>
    Public Function RecuperaFestivitaAnno(ByVal Anno As Integer) As ArrayList
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As ArrayList = RecuperaFestivitaAnno(DBData, Nothing, Anno)

            DBData.Close()

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaFestivitaAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As ArrayList

        Try

            Return RecuperaFestivitaAnno(DBData, Nothing, Anno)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaFestivitaAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer) As ArrayList
        Try

            Dim Sql As String = "SELECT * FROM dt_turni_calend_fest WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND ("
            ' Appending 0101 and 1231 to Anno gives the first and last yyyyMMdd numbers of that
            ' year. Annual holidays are returned with no year check and no computed date, so the
            ' caller must place them in the year itself.
            Sql &= " (TIPO = " & TipoFestivita.Variabile & " AND DATA >= " & Anno & "0101 AND DATA <= " & Anno & "1231)"
            Sql &= " OR TIPO = " & TipoFestivita.Annuale
            Sql &= ")"

            Dim RigheDati = Utility.GetIEnumerator(DBData, DBDataTran, Sql)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            ' A row that fails mapping is added to the list as Nothing rather than skipped.
            Dim RetVal As New ArrayList

            Do While RigheDati.MoveNext
                RetVal.Add(RiempiStrutturaFestivitaTurni(RigheDati))
            Loop

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every active holiday of both types for the company, using its own connection.
    ''' </summary>
    Public Function RecuperaListaFestivita() As ArrayList
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As ArrayList = RecuperaListaFestivita(DBData, Nothing)

            DBData.Close()

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaFestivita(ByRef DBData As OdbcConnection) As ArrayList

        Try

            Return RecuperaListaFestivita(DBData, Nothing)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaFestivita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try

            Dim Sql As String = "SELECT * FROM dt_turni_calend_fest WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' Sorting by TIPO keeps the two kinds grouped. Within the annual group, MESE then
            ' GIORNO gives calendar order, and DATA orders the variable group.
            Sql &= " AND TIPO IN (" & TipoFestivita.Annuale & "," & TipoFestivita.Variabile & ") ORDER BY TIPO, MESE, GIORNO, DATA"

            Dim RigheDati = Utility.GetIEnumerator(DBData, DBDataTran, Sql)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)

            Dim RetVal As New ArrayList

            Do While RigheDati.MoveNext
                RetVal.Add(RiempiStrutturaFestivitaTurni(RigheDati))
            Loop


            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a Hashtable keyed by yyyyMMdd strings. Each value is either a FestivitaTurni or a
    ''' RichiestaFerie, as PresenzaFestFerieInData expects.
    ''' </summary>
    Public Function RecuperaHashFestFerieTraDate(ByVal Squadra As String, ByVal Dipendente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal soloFerieApprovate As Boolean) As Hashtable
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RetVal As Hashtable = RecuperaHashFestFerieTraDate(DBData, Nothing, Squadra, Dipendente, DataInizio, DataFine, soloFerieApprovate)

            DBData.Close()

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaHashFestFerieTraDate(ByRef DBData As OdbcConnection, ByVal Squadra As String, ByVal Dipendente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal soloFerieApprovate As Boolean) As Hashtable

        Try

            Return RecuperaHashFestFerieTraDate(DBData, Nothing, Squadra, Dipendente, DataInizio, DataFine, soloFerieApprovate)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashFestFerieTraDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Squadra As String, ByVal Dipendente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal soloFerieApprovate As Boolean) As Hashtable
        Try

            Dim RetVal As New Hashtable

            ' These yyyyMMdd strings are inserted into the SQL as unquoted numbers and compared
            ' with the numeric DATA, DATAINIZIO and DATAFINE columns.
            Dim DataVar As String = DataInizio.ToString("yyyyMMdd")
            Dim DataFineVar As String = DataFine.ToString("yyyyMMdd")

            'festività
            Dim Sql As String = "SELECT * FROM dt_turni_calend_fest "
            Sql &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND ("
            Sql &= " (TIPO = " & TipoFestivita.Variabile & " AND DATA >= " & DataVar & " AND DATA <= " & DataFineVar & ")"
            Sql &= " OR (TIPO = " & TipoFestivita.Annuale & " "
            ' The year difference decides how annual holidays are pre-filtered by month. With 0,
            ' months 3 to 5 give MESE BETWEEN 3 AND 5. With 1, start month 11 and end month 2 give
            ' 10 > 2, so the filter is MESE >= 11 OR MESE <= 2. Start month 3 and end month 5 give
            ' no filter, because the range already covers every month. Two or more years, or a
            ' negative difference, fetch every annual row.
            Select Case DataFine.Year - DataInizio.Year
                Case 0
                    Sql &= " AND MESE BETWEEN " & DataInizio.Month & " AND " & DataFine.Month
                Case 1
                    If DataInizio.Month - 1 > DataFine.Month Then
                        Sql &= " AND (MESE >= " & DataInizio.Month & " OR MESE <= " & DataFine.Month & ")"
                    End If
                Case Else
                    'estrae tutte le date
            End Select
            ' Closes both the annual-holiday group and the outer OR group.
            Sql &= "))"

            ' The command gets the transaction only when one is given. ADO.NET requires a command
            ' to carry the connection's pending transaction before it can execute on that
            ' connection.
            Dim myCMD As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                myCMD = New OdbcCommand(Sql, DBData)
            Else
                myCMD = New OdbcCommand(Sql, DBData, DBDataTran)
            End If

            Dim myDA1 As New OdbcDataAdapter(myCMD)
            Dim DTB1 As New DataTable
            myDA1.Fill(DTB1)

            Dim RigheDati = DTB1.Rows.GetEnumerator
            Dim ObjFest As New FestivitaTurni
            Dim DataFest As Date = Date.MinValue
            Do While RigheDati.MoveNext
                ObjFest = RiempiStrutturaFestivitaTurni(RigheDati)

                Select Case ObjFest.Tipo
                    Case TipoFestivita.Variabile
                        ' Variable holidays are keyed by the string form of Data, which holds
                        ' yyyyMMdd digits and so matches the keys built below. When two holidays
                        ' share a date, the first one read is kept.
                        If Not RetVal.ContainsKey(ObjFest.Data.ToString) Then
                            RetVal.Add(ObjFest.Data.ToString, ObjFest)
                        End If
                    Case TipoFestivita.Annuale
                        ' Each annual holiday is projected onto every year of the range, and only
                        ' the dates inside the range are kept. For a range running from November
                        ' of one year to February of the next, a holiday in month 1 is built for
                        ' both years, and only the second-year date survives.
                        For Everyy As Integer = DataInizio.Year To DataFine.Year
                            DataFest = New Date(Everyy, ObjFest.Mese, ObjFest.Giorno)
                            If DataFest >= DataInizio AndAlso DataFest <= DataFine Then
                                If Not RetVal.ContainsKey(DataFest.ToString("yyyyMMdd")) Then
                                    RetVal.Add(DataFest.ToString("yyyyMMdd"), ObjFest)
                                End If
                            End If
                        Next
                End Select
            Loop

            'FERIE
            Sql = "SELECT * FROM dt_ferie WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Sql &= " AND ("
            ' The three conditions together select any leave that overlaps the range: one covering
            ' the whole range, one starting inside it, or one ending inside it.
            Sql &= " (DATAINIZIO <= " & DataVar & " AND DATAFINE >= " & DataFineVar & ")"
            Sql &= " OR DATAINIZIO BETWEEN " & DataVar & " AND " & DataFineVar
            Sql &= " OR DATAFINE BETWEEN " & DataVar & " AND " & DataFineVar
            Sql &= ")"
            Sql &= " AND ("
            ' A leave applies when it is company-wide, assigned to the given team, or assigned to
            ' the given employee. Team and employee codes are trimmed and passed through
            ' Utility.ValidateString before being quoted.
            Sql &= " (APPLICAZIONE = " & ApplicazioneFerie.Aziendale & ")"
            Sql &= " OR (APPLICAZIONE = " & ApplicazioneFerie.Squadra & " AND SQUADRA = '" & Utility.ValidateString(If(Squadra, "").Trim, CType(4, MatchType)) & "')"
            Sql &= " OR (APPLICAZIONE = " & ApplicazioneFerie.Dipendente & " AND DIPENDENTE = '" & Utility.ValidateString(If(Dipendente, "").Trim, CType(4, MatchType)) & "')"
            Sql &= ")"
            ' When soloFerieApprovate is False, leaves in every approval state are included.
            If soloFerieApprovate Then
                Sql &= " AND APPROVAZIONE = " & Approvazione.Approvata
            End If

            If DBDataTran Is Nothing Then
                myCMD = New OdbcCommand(Sql, DBData)
            Else
                myCMD = New OdbcCommand(Sql, DBData, DBDataTran)
            End If

            myDA1 = New OdbcDataAdapter(myCMD)
            DTB1 = New DataTable
            myDA1.Fill(DTB1)

            RigheDati = DTB1.Rows.GetEnumerator
            Dim ObjFerie As New RichiestaFerie
            Dim dataRif As Date = Date.MinValue
            Dim DataFineRif As Date = Date.MinValue
            Do While RigheDati.MoveNext
                ObjFerie = RiempiStrutturaRichiestaFerie(RigheDati)
                dataRif = Date.ParseExact(ObjFerie.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                DataFineRif = Date.ParseExact(ObjFerie.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

                ' The leave is clipped to the requested range and then expanded into one entry per
                ' day. A leave from day 5 to day 20 against a range from day 10 to day 15 gives
                ' entries for days 10 to 15.
                dataRif = If(dataRif < DataInizio, DataInizio, dataRif)
                DataFineRif = If(DataFineRif > DataFine, DataFine, DataFineRif)

                Do Until dataRif > DataFineRif
                    ' Holidays were added first, so a day that is both a holiday and a leave day
                    ' keeps its FestivitaTurni. When leaves overlap, the first row read claims the
                    ' day.
                    If Not RetVal.ContainsKey(dataRif.ToString("yyyyMMdd")) Then
                        RetVal.Add(dataRif.ToString("yyyyMMdd"), ObjFerie)
                    End If
                    dataRif = dataRif.AddDays(1)
                Loop
            Loop

            Return RetVal

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data is a yyyyMMdd integer, turned into a string to match the keys built by
    ''' RecuperaHashFestFerieTraDate. Both outputs are reset to empty instances every time, so a
    ''' caller checks which one is filled. True means only that no error occurred; a HashFestFerie
    ''' of Nothing throws and gives False.
    ''' </summary>
    Public Function PresenzaFestFerieInData(ByVal HashFestFerie As Hashtable, ByVal Data As Integer, ByRef ObjFest As FestivitaTurni, ByRef ObjFerie As RichiestaFerie) As Boolean
        Try

            ObjFest = New FestivitaTurni
            ObjFerie = New RichiestaFerie

            If HashFestFerie.ContainsKey(Data.ToString) Then

                ' The branch is chosen from the stored value's exact runtime type. A value of any
                ' other type leaves both outputs empty.
                Select Case HashFestFerie(Data.ToString).GetType
                    Case GetType(FestivitaTurni)
                        ObjFest = HashFestFerie(Data.ToString)
                    Case GetType(RichiestaFerie)
                        ObjFerie = HashFestFerie(Data.ToString)
                End Select

            End If

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
