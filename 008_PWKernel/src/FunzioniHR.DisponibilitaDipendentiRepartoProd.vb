' Builds, for a set of employees and a date range, a map from employee code to day to StatoGiorno,
' and loads employee lists and report-hour configuration for a production department, all over
' ODBC. The availability method first creates an empty day map per employee and loads each one's
' team. It then creates entries from shift-calendar rows, with team rows first and personal rows
' after them. Holidays, approved leave and justified hours are then added only onto days that
' already exist. The other lookups come as overload sets: one opens a connection from
' Login.DBAziendaString, one reuses the caller's connection, and a third also takes a transaction.
' Every method logs exceptions with Utility.LogRecord and Login.Utente and returns Nothing.
Imports System.Data.Odbc

Partial Public Class FunzioniHR


#Region "Gestione Turni Programmati Dipendenti"

    ''' <summary>
    ''' Recupero tutte le informazioni sulla disponibilità dei dipendenti nel range di date dato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Dipendenti">Elenco codici dipendenti</param>
    ''' <param name="DataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <returns>Matrice di disponibilità per dipendente ed intervallo di date, che contiene, per ogni giorno lavorativo, l'eventuale turno assegnato al dipendente, l'eventuale festività, l'eventuale giustificativo</returns>
    ''' <remarks>Questa funzione non effettua controlli sole le percentuali sul turno per singolo dipendente</remarks>
    Public Function RecuperaDisponibilitaDipendentiTraDate(
        DBData As Odbc.OdbcConnection,
        Dipendenti As IEnumerable(Of String),
        DataInizio As Date,
        DataFine As Date
    ) As Dictionary(Of String, Dictionary(Of String, StatoGiorno))

        ' Any exception from the queries, the date parsing or a dictionary index below is logged
        ' and makes the whole result Nothing, so callers must test for Nothing rather than expect
        ' a partial map.
        Try

            ' The range bounds become 8-digit strings, e.g. 5 March 2024 gives "20240305". They
            ' are placed unquoted into the queries, and the holiday and leave steps build day keys
            ' in this same format.
            Dim StrDataInizio As String = DataInizio.ToString("yyyyMMdd")
            Dim StrDataFine As String = DataFine.ToString("yyyyMMdd")

            ' The outer key is the employee code and the inner key is a day string. A day exists
            ' only after a calendar row gives it a shift, and later steps only annotate existing
            ' days.
            Dim Disponibilita As New Dictionary(Of String, Dictionary(Of String, StatoGiorno))
            ' Maps an employee code to its SQUADRA value. Employees with no an_hr_dip_coac row are
            ' absent, so no team rows reach them.
            Dim SquadraPerDipendente As New Dictionary(Of String, String)
            Dim TurniPerSquadra As IEnumerable(Of String)

            '*** Inizializzo il dictionary per ogni dipendente
            For Each CodDipendente In Dipendenti
                ' Later steps index this map directly by employee code, so they rely on every
                ' requested code being created here. A duplicate code just replaces its own empty
                ' map.
                Disponibilita(CodDipendente) = New Dictionary(Of String, StatoGiorno)
            Next

            '*** Recupero le squadre dei dipendenti richiesti
            Dim StrSql As String =
                "SELECT CODDIPENDENTE,SQUADRA " &
                "FROM an_hr_dip_coac " &
                "WHERE " & Utility.SQL_DittaStato(True, True)

            StrSql &= " AND CODDIPENDENTE IN ('" & String.Join("','", (From D In Dipendenti Select Utility.ValidateString(D, Utility.MatchType.DefaultString))) & "')"

            For Each DataRow As DataRow In Utility.GetIEnumerable(DBData, StrSql)
                SquadraPerDipendente(CStr(DataRow("CODDIPENDENTE"))) = CStr(DataRow("SQUADRA"))
            Next

            '*** Salvo tutti i codici delle turnazioni impiegate
            TurniPerSquadra = (From S In SquadraPerDipendente.Values Distinct)
            ' Groups employee codes by team, e.g. {A1→S1, A2→S1, A3→S2} gives Turni("S1") = A1,
            ' A2. Indexing an ILookup with an unknown key yields an empty sequence, so teams with
            ' no requested employee add nothing.
            Dim Turni As ILookup(Of String, String) = (From P In SquadraPerDipendente Select P.Value, P.Key).ToLookup(Function(P) P.Value, Function(P) P.Key)


            '*** Preparo le disponibilità richiamando gli specifici turni dei dipendenti
            Dim Turno As Turno
            ' Caches each Turno by shift code, so RecuperaTurno runs once per distinct code in a
            ' call.
            Dim Turnazioni As New Dictionary(Of String, Turno)

            StrSql =
                "SELECT * " &
                "FROM an_turni_calend " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO = '' ) " &
                " AND GIORNO BETWEEN " & StrDataInizio & " AND " & StrDataFine

            ' Rows qualify either by naming a requested employee or by a SQUADRA list that
            ' contains a requested team.
            StrSql &= " AND (DIPENDENTE IN ('" & String.Join("','", (From D In Dipendenti Select Utility.ValidateString(D, Utility.MatchType.DefaultString))) & "')"
            ' Wrapping SQUADRA in commas makes LIKE match whole entries. For example, 'S1,S12'
            ' becomes ',S1,S12,', which matches '%,S1,%' and '%,S12,%' but not '%,S2,%'.
            If TurniPerSquadra.Any Then StrSql &= " OR (" & "SQUADRA <> ''" & " AND (" & String.Join(" OR ", (From S In TurniPerSquadra Select "CONCAT(',',SQUADRA,',') LIKE '%," & Utility.ValidateString((If(S, "")).Trim, Utility.MatchType.DefaultString) & ",%'")) & ")" & ")"
            StrSql &= " )"

            ' Rows are applied in this order. A personal row read after a team row for the same
            ' day therefore replaces or removes the entry the team row created.
            StrSql &= " ORDER BY " &
                "SQUADRA DESC" &
                ",DIPENDENTE DESC" '**** Così identifico per primi i giorni lavorativi da squadra e poi lavorativi da dipendente

            Dim IEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, StrSql)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)
            While IEnum.MoveNext
                Dim CalendarioTurni As CalendarioTurni = RiempiStrutturaCalendarioTurni(IEnum)

                ' Reset on every row, so a row without a shift code never keeps the previous row's
                ' Turno.
                Turno = Nothing
                ' On a cache hit, TryGetValue fills Turno. On a miss, the shift is loaded and
                ' stored for later rows.
                If Not String.IsNullOrWhiteSpace(CalendarioTurni.CodiceTurno) AndAlso Not Turnazioni.TryGetValue(CalendarioTurni.CodiceTurno, Turno) Then
                    Turno = RecuperaTurno(DBData, CalendarioTurni.CodiceTurno, True)
                    Turnazioni(CalendarioTurni.CodiceTurno) = Turno
                End If

                ' A row with no employee is a team row. A team row without a shift code changes
                ' nothing.
                If String.IsNullOrWhiteSpace(CalendarioTurni.Dipendente) Then
                    If Not String.IsNullOrWhiteSpace(CalendarioTurni.CodiceTurno) Then
                        '**** S'è una disponibilità calcolata su base Squadra propago il turno su tutti i dipendenti di quella squadra
                        Dim SquadreDelGiorno As String() = CalendarioTurni.Squadra.Split(",")
                        For Each STurni In SquadreDelGiorno
                            For Each CodDipendente In Turni(STurni)
                                ' Each team member gets a new StatoGiorno holding only the shift's
                                ' theoretical hours. It replaces any entry already present for
                                ' that day.
                                Disponibilita(CodDipendente)(CalendarioTurni.Giorno) = New StatoGiorno With {.OreTeoricheTurno = Turno.OreTeoriche}
                            Next
                        Next
                    End If
                Else
                    If String.IsNullOrWhiteSpace(CalendarioTurni.CodiceTurno) Then
                        ' A personal row with no shift makes the day non-working for that
                        ' employee, even if a team row added it. Dictionary.Remove on a missing
                        ' key simply returns False.
                        Disponibilita(CalendarioTurni.Dipendente).Remove(CalendarioTurni.Giorno)
                    Else
                        ' A personal shift replaces the day entry. Any holiday, leave or hours
                        ' data for that day is added in later steps.
                        Disponibilita(CalendarioTurni.Dipendente)(CalendarioTurni.Giorno) = New StatoGiorno With {.OreTeoricheTurno = Turno.OreTeoriche}
                    End If
                End If
            End While

            '*** Recupero tutte le festività
            StrSql =
                "SELECT * " &
                "FROM dt_turni_calend_fest " &
                "WHERE " & Utility.SQL_DittaStato(True, True) & " " &
                "AND ("

            '*** Cerca tutte le festività variabili comprese tra le date
            StrSql &=
                " (TIPO = 3 AND DATA >= " & StrDataInizio & " AND DATA <= " & StrDataFine & ")"

            '*** Cerca tutte le annuali comprese negli anni consultati
            StrSql &=
                " OR (TIPO = 2 "
            ' The year span decides how annual holidays are narrowed by MESE. For example,
            ' March–June 2024 gives MESE BETWEEN 3 AND 6. Spans of two or more years add no month
            ' filter, and the year loop below does the exact date check.
            Select Case (DataFine.Year - DataInizio.Year)
                Case 0
                    '*** Se ho richiesto una disponibilità in un anno solo uso un semplice between per il mese
                    StrSql &= " AND MESE BETWEEN " & DataInizio.Month & " AND " & DataFine.Month
                Case 1
                    ' Example: 15 Nov 2023 to 10 Jan 2024 gives (11−1)=10 > 1, hence MESE >= 11 OR
                    ' MESE <= 1. For 1 Mar 2023 to 15 Feb 2024, 2 > 2 is false, so all months are
                    ' read.
                    If (DataInizio.Month - 1) > DataFine.Month Then '(Posso avere al massimo una festività  senza massimo un mese di differenza)
                        StrSql &= " AND (MESE >= " & DataInizio.Month & " OR MESE <= " & DataFine.Month & ")"
                    End If
                Case Else
                    '*** Potrei avere al minimo 3 anni di differenze e non lo vedo proprio come caso cablare tutte le possibilità
            End Select

            ' Closes both the TIPO = 2 group and the group opened after the WHERE condition.
            StrSql &= "))"

            IEnum = Utility.GetIEnumerator(DBData, StrSql)
            While IEnum.MoveNext
                Dim Festivita As FestivitaTurni = RiempiStrutturaFestivitaTurni(IEnum)

                ' Tipo values other than Variabile and Annuale are ignored. A holiday is attached
                ' only to days already in the map, so non-working days never carry one.
                Select Case Festivita.Tipo
                    Case TipoFestivita.Variabile
                        For Each CodDipendente In Disponibilita
                            ' For a variable holiday, Festivita.Giorno is used directly as the day
                            ' key, so it only matches when it has the same string form as the
                            ' calendar days.
                            If CodDipendente.Value.ContainsKey(Festivita.Giorno) Then CodDipendente.Value(Festivita.Giorno).Festivita = Festivita
                        Next
                    Case TipoFestivita.Annuale
                        ' The holiday is rebuilt in each year of the range. For example, Mese 12
                        ' and Giorno 25 over 1 Dec 2023 to 31 Jan 2024 gives 25 Dec 2023 (inside)
                        ' and 25 Dec 2024 (outside). A month and day that do not exist in a given
                        ' year, such as 29 February 2023, make the Date constructor throw, and the
                        ' method returns Nothing.
                        For Y As Integer = DataInizio.Year To DataFine.Year
                            Dim DataFest As Date = New Date(Y, Festivita.Mese, Festivita.Giorno)
                            Dim GiorFest As String = DataFest.ToString("yyyyMMdd")
                            If DataFest >= DataInizio AndAlso DataFest <= DataFine Then
                                For Each CodDipendente In Disponibilita
                                    If CodDipendente.Value.ContainsKey(GiorFest) Then CodDipendente.Value(GiorFest).Festivita = Festivita
                                Next
                            End If
                        Next
                End Select

            End While

            '*** Recupero tutte le richieste di ferie
            StrSql =
                "SELECT * " &
                "FROM dt_ferie " &
                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" &
                " AND (STATO IS NULL OR STATO = '')"

            StrSql &= " AND ("
            ' These three tests select any request that overlaps the range. It either spans the
            ' whole range, starts inside it, or ends inside it. For example, leave
            ' 20240301–20240312 matches range 20240310–20240320 through DATAFINE.
            StrSql &= " (DATAINIZIO <= " & StrDataInizio & " AND DATAFINE >= " & StrDataFine & ")"
            StrSql &= " OR DATAINIZIO BETWEEN " & StrDataInizio & " AND " & StrDataFine
            StrSql &= " OR DATAFINE BETWEEN " & StrDataInizio & " AND " & StrDataFine
            StrSql &= ")"

            StrSql &= " AND ("
            ' APPLICAZIONE 0 rows pass with no team or employee test. APPLICAZIONE 1 rows are kept
            ' by team, and APPLICAZIONE 2 rows by employee.
            StrSql &= " (APPLICAZIONE = 0)"
            StrSql &= " OR (APPLICAZIONE = 1 AND SQUADRA IN ('" & String.Join("','", (From S In TurniPerSquadra Select Utility.ValidateString(S, Utility.MatchType.DefaultString))) & "'))"
            StrSql &= " OR (APPLICAZIONE = 2 AND DIPENDENTE IN ('" & String.Join("','", (From D In Dipendenti Select Utility.ValidateString(D, Utility.MatchType.DefaultString))) & "'))"
            StrSql &= ")"

            ' Only requests with APPROVAZIONE = 4 are applied.
            StrSql &= " AND APPROVAZIONE = 4"

            IEnum = Utility.GetIEnumerator(DBData, StrSql)
            While IEnum.MoveNext
                Dim RichiestaFerie As RichiestaFerie = RiempiStrutturaRichiestaFerie(IEnum)
                ' A value that is not exactly eight digits in yyyyMMdd form throws, and the whole
                ' method returns Nothing.
                Dim DataInizioFeria As Date = Date.ParseExact(RichiestaFerie.DataInizio, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                Dim DataFineFeria As Date = Date.ParseExact(RichiestaFerie.DataFine, "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                ' The leave is clipped to the requested range. For example, leave from 1–12 March
                ' with a 10–20 March range walks only the 10th, 11th and 12th.
                DataInizioFeria = If(DataInizioFeria < DataInizio, DataInizio, DataInizioFeria)
                DataFineFeria = If(DataFineFeria > DataFine, DataFine, DataFineFeria)
                Dim DataFeria As Date = DataInizioFeria
                Do While DataFeria <= DataFineFeria
                    Dim GiorFerie As String = DataFeria.ToString("yyyyMMdd")
                    ' A request with no employee is spread through the Turni lookup by its
                    ' Squadra. A team with no requested member gives an empty group.
                    If String.IsNullOrWhiteSpace(RichiestaFerie.Dipendente) Then
                        '*** Se è una ferie assegnata alla squadra la fornisco a tutti i dipendenti che hanno quella squadra
                        For Each CodDipendente In Turni(RichiestaFerie.Squadra)
                            If Not Disponibilita(CodDipendente).ContainsKey(GiorFerie) Then
                                '*** Perchè queste anomalie?
                                Continue For
                            End If
                            ' The flag is set only on existing working days. Days without an entry
                            ' were skipped just above.
                            Disponibilita(CodDipendente)(GiorFerie).Feria = True
                        Next
                    Else
                        '*** La ferie è assegnata al dipendente direttamente
                        If Disponibilita(RichiestaFerie.Dipendente).ContainsKey(GiorFerie) Then
                            Disponibilita(RichiestaFerie.Dipendente)(GiorFerie).Feria = True
                        Else
                            'Errore ora commentata perchè potrei aver richiesto una disponibilità che coinvolge ad es gente in ferie
                        End If
                    End If
                    DataFeria = DataFeria.AddDays(1)
                Loop
            End While

            '*** Fornisco solo ore GIUSTIFICATE cioè validate come competenze/trasferte o assenze con codice riconosciuto
            StrSql = "SELECT DIPENDENTE,GIORNOLAV,COALESCE(SUM(VALIDITAMM)/60, 0.0) AS ORE" & " " &
                "FROM vl_giustif" & " " &
                "WHERE " & Utility.SQL_DittaStato(True, True)

            StrSql &= " AND DIPENDENTE IN ('" & String.Join("','", (From D In Dipendenti Select Utility.ValidateString(D, Utility.MatchType.DefaultString))) & "')"
            StrSql &= " AND GIORNOLAV BETWEEN " & StrDataInizio & " AND " & StrDataFine
            ' Only justification rows with TIPOGIUST = 2 are counted.
            StrSql &= " AND TIPOGIUST = 2"
            StrSql &= " GROUP BY DIPENDENTE,GIORNOLAV"

            IEnum = Utility.GetIEnumerator(DBData, StrSql)
            While IEnum.MoveNext
                Dim Dipendente As String = IEnum.Current("DIPENDENTE")
                Dim Giorno As String = IEnum.Current("GIORNOLAV")
                ' Hours on days with no entry are dropped, so justified hours appear only on
                ' working days.
                If Not Disponibilita(Dipendente).ContainsKey(Giorno) Then
                    Continue While
                End If
                ' GROUP BY returns one row per employee and day, so normally exactly one amount is
                ' added to each entry.
                Disponibilita(Dipendente)(Giorno).OreGiustificativi += IEnum.Current("ORE")
            End While

            Return Disponibilita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Dati Dipendente per REPARTO PRODUTTIVO"

    ''' <summary>
    ''' Owns its connection: it opens one from Login.DBAziendaString and delegates to the
    ''' transaction overload with no transaction. The Finally closes the connection on every path,
    ''' including errors.
    ''' </summary>
    Public Function RecuperaListaCodDipendentiDaRepartoProd(Reparto As String) As List(Of String)

        Dim MyDBData As New Odbc.OdbcConnection

        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim Res As List(Of String) = RecuperaListaCodDipendentiDaRepartoProd(MyDBData, Nothing, Reparto)

            MyDBData.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not MyDBData.State = ConnectionState.Closed Then MyDBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction and leaves opening and closing to the
    ''' caller.
    ''' </summary>
    Public Function RecuperaListaCodDipendentiDaRepartoProd(ByRef DBdata As Odbc.OdbcConnection, Reparto As String) As List(Of String)
        Try
            Return RecuperaListaCodDipendentiDaRepartoProd(DBdata, Nothing, Reparto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCodDipendentiDaRepartoProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Reparto As String) As List(Of String)

        Try

            '*** Leggo la lista di tutti i codici dipendenti dei dipendenti del REPARTO PRODUTTIVO voluto
            Dim MyQuery As String = "SELECT CODICE FROM an_hr_dipendenti" & " " &
                                    "WHERE" & Utility.SQL_DittaStato(True, True) & " AND REPARTOPROD IN " & " " &
                                            "('" & Utility.ValidateString((Reparto & "").Trim, Utility.MatchType.DefaultString).Replace(",", "','") & "')"

            Dim MyIEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, MyQuery)

            ' A missing reader becomes an exception, so the result is Nothing. An empty list means
            ' the query ran but no employee matched.
            If MyIEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & MyQuery)
            End If

            Dim MyRes As New List(Of String)

            Do While MyIEnum.MoveNext

                ' Codes are added in the order the query returns them, since no ORDER BY is
                ' requested.
                MyRes.Add(MyIEnum.Current.Item("CODICE"))

            Loop

            Return MyRes

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same owned-connection pattern as the code-list version: open, delegate without a
    ''' transaction, and close in Finally.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaRepartoProd(Reparto As String) As List(Of DatiHrDipendente)

        Dim MyDBData As New Odbc.OdbcConnection

        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim Res As List(Of DatiHrDipendente) = RecuperaListaDipendentiDaRepartoProd(MyDBData, Nothing, Reparto)

            MyDBData.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not MyDBData.State = ConnectionState.Closed Then MyDBData.Close()
        End Try


    End Function

    ''' <summary>
    ''' Reuses the caller's connection. Opening and closing stay with the caller.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaRepartoProd(ByRef DBdata As Odbc.OdbcConnection, Reparto As String) As List(Of DatiHrDipendente)
        Try
            Return RecuperaListaDipendentiDaRepartoProd(DBdata, Nothing, Reparto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaDipendentiDaRepartoProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Reparto As String) As List(Of DatiHrDipendente)

        Try

            ' Codes are read with the same connection and transaction that the per-employee loads
            ' below use.
            Dim CodDipendente As List(Of String) = RecuperaListaCodDipendentiDaRepartoProd(DBdata, DBdataTran, Reparto)

            If CodDipendente Is Nothing Then
                Throw New Exception("er_RecuperaListaCodDipendentiDaRepartoProd " & Reparto)
            End If

            Dim MyRes As New List(Of DatiHrDipendente)

            For Each CodDip In CodDipendente.AsEnumerable

                Dim DipendenteHR As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, CodDip)

                ' A record with a blank Codice counts as a failed load. One failure aborts the
                ' whole list and the method returns Nothing.
                If (DipendenteHR.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodDip)
                End If

                MyRes.Add(DipendenteHR)

            Next

            Return MyRes

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Report Ore Produzione"

    ''' <summary>
    ''' Reads the reader's current row, so the caller must already have called MoveNext. A failed
    ''' cast, for instance a DBNull in a numeric column, is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaConfigurazioneReportOreLav(RigheDati As IEnumerator(Of DataRow)) As ConfigurazioneReportOreLav
        Try

            Return New ConfigurazioneReportOreLav With {
                .Chiave = CType(RigheDati.Current.Item("CHIAVE"), Integer),
                .Tipo = CType(CType(RigheDati.Current.Item("TIPO"), Integer), TipoConfigurazioneReportOreLav),
                .Operatore = CType(RigheDati.Current.Item("OPERATORE"), String),
                .ValoreDa = CType(RigheDati.Current.Item("VALOREDA"), Decimal),
                .ValoreA = CType(RigheDati.Current.Item("VALOREA"), Decimal),
                .Colore = CType(RigheDati.Current.Item("COLORE"), String)
            }

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A result whose Chiave is not positive, including a key with no row, is turned into an
    ''' exception. The method then ends with Nothing after the connection is closed.
    ''' </summary>
    Public Function RecuperaConfigurazioneReportOreLav(Chiave As Integer) As ConfigurazioneReportOreLav

        Dim MyDBData As New Odbc.OdbcConnection

        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim Row As ConfigurazioneReportOreLav = RecuperaConfigurazioneReportOreLav(MyDBData, Nothing, Chiave)

            If Not Row.Chiave > 0 Then
                Throw New Exception("er_RecuperaConfigurazioneReportOreLav_" & Chiave)
            End If

            MyDBData.Close()

            Return Row

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not MyDBData.State = ConnectionState.Closed Then MyDBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates with no transaction, and the caller keeps ownership of the connection.
    ''' </summary>
    Public Function RecuperaConfigurazioneReportOreLav(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer) As ConfigurazioneReportOreLav
        Try
            Return RecuperaConfigurazioneReportOreLav(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaConfigurazioneReportOreLav(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer) As ConfigurazioneReportOreLav

        Try

            ' Chiave is an Integer, so it is appended as a plain number. The filter comes from the
            ' four-argument form of Utility.SQL_DittaStato.
            Dim MyQuery As String = "SELECT * FROM pw_hr_orelav" &
                                    " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                                    " AND CHIAVE = " & Chiave

            Dim MyIEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, MyQuery)

            If MyIEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & MyQuery)
            End If

            Dim MyRow As ConfigurazioneReportOreLav = Nothing

            ' Only the first matching row is mapped. If no row matches, the result stays Nothing,
            ' the same value returned on an error.
            If MyIEnum.MoveNext Then

                MyRow = RiempiStrutturaConfigurazioneReportOreLav(MyIEnum)

            End If

            Return MyRow

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Owns its connection. A Nothing list from the inner call is rethrown so it is logged here as
    ''' well, and the result is still Nothing.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniReportOreLav(Tipo As TipoConfigurazioneReportOreLav) As List(Of ConfigurazioneReportOreLav)

        Dim MyDBData As New Odbc.OdbcConnection

        Try
            MyDBData.ConnectionString = Login.DBAziendaString
            MyDBData.Open()

            Dim Res As List(Of ConfigurazioneReportOreLav) = RecuperaListaConfigurazioniReportOreLav(MyDBData, Nothing, Tipo)

            If Res Is Nothing Then
                Throw New Exception("er_RecuperaListaConfigurazioniReportOreLav")
            End If

            MyDBData.Close()

            Return Res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not MyDBData.State = ConnectionState.Closed Then MyDBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates with no transaction on the caller's connection, which the caller still opens and
    ''' closes.
    ''' </summary>
    Public Function RecuperaListaConfigurazioniReportOreLav(ByRef DBData As Odbc.OdbcConnection, Tipo As TipoConfigurazioneReportOreLav) As List(Of ConfigurazioneReportOreLav)
        Try
            Return RecuperaListaConfigurazioniReportOreLav(DBData, Nothing, Tipo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region
#Region "Utility"

#End Region

End Class
