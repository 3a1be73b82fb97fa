' Splits a span of attendance time, from a start to an end instant, across the time bands of a
' rounding rule, tagging each piece with a justification code, and maintains the rounding
' configuration rows in dt_timbr_regarr_conf. The band calculation loads the rule's bands and
' clips them against the span on the start date, and also on the end date when the span crosses
' midnight. It then fills the uncovered stretches with the rule's default code and merges
' neighbouring pieces that share a code. The configuration methods come in overload families: the
' overload without a connection parameter opens its own connection from Login.DBAziendaString (for
' writes, also its own transaction, committed or rolled back), then delegates to the overload
' taking a caller-owned connection and transaction. Apart from the overlap test, each method
' catches exceptions, logs them through Utility.LogRecord and reports failure as Nothing or False
' instead of throwing.
Imports TelnoVan

Partial Public Class FunzioniHR

#Region "Regole Arrotondamento"
    ''' <summary>
    ''' Returns (from, to, code) tuples covering Inizio to Fine. Nothing signals an error, either a
    ''' failed band load or any exception. A rule without bands yields one tuple spanning the whole
    ''' interval with the rule's own code.
    ''' </summary>
    Public Function CalcolaFasceApplicazioneRegArr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                                   isFestivo As Boolean, ObjRegola As RegolaArrotondamento,
                                                   Inizio As DateTime, Fine As DateTime) As List(Of Tuple(Of DateTime, DateTime, String))

        Try
            ' The True argument is passed through unchanged. A Nothing result is turned into an
            ' exception so that it reaches the Catch and the method returns Nothing.
            Dim ListaFasceOrarieRegArr As List(Of FasciaOrariaRegArr) = RecuperaListaFasceOrariaRegArr(DBData, DBDataTran, ObjRegola.Chiave, True)
            If ListaFasceOrarieRegArr Is Nothing Then Throw New Exception("er_RecuperaListaFasceOrariaRegArr_" & ObjRegola.Chiave)

            ' With no bands there is nothing to clip, sort or merge, so the whole interval takes
            ' the rule's default code for isFestivo.
            If ListaFasceOrarieRegArr.Count = 0 Then Return New List(Of Tuple(Of DateTime, DateTime, String))({New Tuple(Of DateTime, DateTime, String)(Inizio, Fine, ObjRegola.CalcolaGiustificativo(isFestivo))})


            Dim FasciaApertura As DateTime = DateTime.MinValue
            Dim FasciaChiusura As DateTime = DateTime.MinValue
            ' The cursor marks how far the interval has already been assigned to bands. It starts
            ' at Inizio and advances to the end of each clipped piece.
            Dim TimbratureComputate As New DateTime(Inizio.Ticks)
            Dim RisultatoCalcoloFasceApplicazione As New List(Of Tuple(Of DateTime, DateTime, String))
            'Elimina i fuori fascia del giorno di inizio e calcola i fuori fascia del giorno di fine
            For Each Beloborodka In ListaFasceOrarieRegArr
                ' Bands hold times of day and are first placed on Inizio's date. A band whose
                ' start is later than its end wraps past midnight, so 22:00–06:00 anchored on day
                ' D becomes D 22:00 to D+1 06:00.
                FasciaApertura = Inizio.Date.Add(Beloborodka.OraInizio)
                FasciaChiusura = Inizio.Date.Add(Beloborodka.OraFine)
                If Beloborodka.OraInizio > Beloborodka.OraFine Then
                    FasciaChiusura = FasciaChiusura.AddDays(1)
                End If
                'Le dinamiche "giorno di inizio" e "giorno di fine" non sono coincidenti
                'Questo controllo serve ad evitare un eventuale errore, poichè il giorno di inizio potrebbe arrivare poche ore dopo il giorno "teorico" (dipendentemente dalla ggMaxSforoRegArr)
                If TimbratureComputate <> Inizio AndAlso FasciaApertura < TimbratureComputate Then TimbratureComputate = New DateTime(Inizio.Ticks)

                ' The kept piece is the overlap of cursor..Fine with the band: it starts at the
                ' later of cursor and opening and ends at the earlier of Fine and closing. For
                ' example, cursor 07:00, Fine 15:00 and band 08:00–12:00 give 08:00–12:00, and the
                ' cursor moves to 12:00.
                If ControllaDateSovrapposte(TimbratureComputate, Fine, FasciaApertura, FasciaChiusura) Then
                    RisultatoCalcoloFasceApplicazione.Add(
                            New Tuple(Of DateTime, DateTime, String)(
                                If(TimbratureComputate > FasciaApertura, TimbratureComputate, FasciaApertura), If(Fine < FasciaChiusura, Fine, FasciaChiusura), Beloborodka.CalcolaGiustificativo(isFestivo, ObjRegola)
                            )
                        )
                    TimbratureComputate = New DateTime(If(Fine < FasciaChiusura, Fine, FasciaChiusura).Ticks)
                End If
                ' When the interval spans two dates, the same band is also placed on Fine's date
                ' to match the part after midnight. For example, Inizio D 20:00, Fine D+1 04:00
                ' and band 00:00–06:00 miss on day D but give D+1 00:00–04:00 here.
                If Inizio.Date <> Fine.Date Then
                    FasciaApertura = Fine.Date.Add(Beloborodka.OraInizio)
                    FasciaChiusura = Fine.Date.Add(Beloborodka.OraFine)
                    If Beloborodka.OraInizio > Beloborodka.OraFine Then FasciaChiusura = FasciaChiusura.AddDays(1)

                    If TimbratureComputate <> Inizio AndAlso FasciaApertura < TimbratureComputate Then TimbratureComputate = New DateTime(Inizio.Ticks)
                    ' On this second placement the overlap is tested against the full Inizio..Fine
                    ' interval rather than the cursor. After a match, the cursor jumps to the
                    ' band's closing time instead of the clipped end.
                    If ControllaDateSovrapposte(Inizio, Fine, FasciaApertura, FasciaChiusura) Then
                        RisultatoCalcoloFasceApplicazione.Add(
                            New Tuple(Of DateTime, DateTime, String)(
                                If(TimbratureComputate > FasciaApertura, Inizio, FasciaApertura), If(Fine < FasciaChiusura, Fine, FasciaChiusura), Beloborodka.CalcolaGiustificativo(isFestivo, ObjRegola)
                            )
                        )
                        TimbratureComputate = New DateTime(FasciaChiusura.Ticks)
                    End If
                End If
            Next
            'Aggiunge il giustificativo di normale scorrimento
            If RisultatoCalcoloFasceApplicazione.Count > 0 Then
                ' Sorting by start lets the gap scan compare each piece only with its successor.
                RisultatoCalcoloFasceApplicazione.Sort(Function(x, y) x.Item1.CompareTo(y.Item1))

                ' Stretches no band covers get the rule's default code: before the first piece,
                ' between pieces, and after the last. For example, Inizio 07:00, Fine 18:00 and
                ' pieces 08:00–12:00 and 13:00–17:00 add 07:00–08:00, 12:00–13:00 and 17:00–18:00.
                Dim FasceAggiuntive As New List(Of Tuple(Of DateTime, DateTime, String))
                If Inizio < RisultatoCalcoloFasceApplicazione(0).Item1 Then
                    FasceAggiuntive.Add(New Tuple(Of DateTime, DateTime, String)(Inizio, RisultatoCalcoloFasceApplicazione(0).Item1, ObjRegola.CalcolaGiustificativo(isFestivo)))
                End If
                For i = 0 To RisultatoCalcoloFasceApplicazione.Count - 2
                    ' Pieces that touch or overlap produce no gap entry, and overlaps between
                    ' pieces are left as they are.
                    If RisultatoCalcoloFasceApplicazione(i).Item2 < RisultatoCalcoloFasceApplicazione(i + 1).Item1 Then
                        FasceAggiuntive.Add(New Tuple(Of DateTime, DateTime, String)(RisultatoCalcoloFasceApplicazione(i).Item2, RisultatoCalcoloFasceApplicazione(i + 1).Item1, ObjRegola.CalcolaGiustificativo(isFestivo)))
                    End If
                Next
                If Fine > RisultatoCalcoloFasceApplicazione(RisultatoCalcoloFasceApplicazione.Count - 1).Item2 Then
                    FasceAggiuntive.Add(New Tuple(Of DateTime, DateTime, String)(RisultatoCalcoloFasceApplicazione(RisultatoCalcoloFasceApplicazione.Count - 1).Item2, Fine, ObjRegola.CalcolaGiustificativo(isFestivo)))
                End If

                ' Gap entries are collected apart and appended only after the scan, so the indexed
                ' list does not change during the loop.
                RisultatoCalcoloFasceApplicazione.AddRange(FasceAggiuntive)
            Else
                ' Bands exist but none overlaps the interval, so the whole interval takes the
                ' default code.
                RisultatoCalcoloFasceApplicazione.Add(New Tuple(Of DateTime, DateTime, String)(Inizio, Fine, ObjRegola.CalcolaGiustificativo(isFestivo)))
            End If
            'Raggruppo per giustificativo, fusionando le voci uguali successive
            If RisultatoCalcoloFasceApplicazione.Count > 1 Then
                ' The gap entries were appended at the end, so the list is sorted again before
                ' merging by order.
                RisultatoCalcoloFasceApplicazione.Sort(Function(x, y) x.Item1.CompareTo(y.Item1))

                Dim RisultatoCalcoloFasceApplicazioneRaggruppate As New List(Of Tuple(Of DateTime, DateTime, String))
                ' The running merged entry, Nothing while no run of equal codes is open.
                Dim VocePerlaBluDellaIntegrale As Tuple(Of DateTime, DateTime, String) = Nothing
                Dim PalminiSurgelatiLiebig As Tuple(Of DateTime, DateTime, String)
                ' Each adjacent pair is compared. With the same code, a run starts at the first
                ' entry or is extended to the second entry's end. With different codes, the open
                ' run, or the lone first entry, is emitted. Merging looks at codes only and does
                ' not check that times touch. For example, 08–10 X, 10–12 X, 12–14 Y become 08–12
                ' X and 12–14 Y.
                For iii = 0 To RisultatoCalcoloFasceApplicazione.Count - 2
                    Dim PizzaRomanaSurgelataBuitoni As Tuple(Of DateTime, DateTime, String) = RisultatoCalcoloFasceApplicazione(iii)
                    Dim PastaFrescaRistoranteDaMichele As Tuple(Of DateTime, DateTime, String) = RisultatoCalcoloFasceApplicazione(iii + 1)
                    If PizzaRomanaSurgelataBuitoni.Item3 = PastaFrescaRistoranteDaMichele.Item3 Then
                        If VocePerlaBluDellaIntegrale Is Nothing OrElse
                                (VocePerlaBluDellaIntegrale IsNot Nothing AndAlso VocePerlaBluDellaIntegrale.Item3 <> PizzaRomanaSurgelataBuitoni.Item3) Then
                            If VocePerlaBluDellaIntegrale IsNot Nothing AndAlso VocePerlaBluDellaIntegrale.Item3 <> PizzaRomanaSurgelataBuitoni.Item3 Then
                                RisultatoCalcoloFasceApplicazioneRaggruppate.Add(VocePerlaBluDellaIntegrale)
                            End If
                            VocePerlaBluDellaIntegrale = New Tuple(Of DateTime, DateTime, String)(PizzaRomanaSurgelataBuitoni.Item1, PastaFrescaRistoranteDaMichele.Item2, PizzaRomanaSurgelataBuitoni.Item3)
                        Else
                            VocePerlaBluDellaIntegrale = New Tuple(Of DateTime, DateTime, String)(VocePerlaBluDellaIntegrale.Item1, PastaFrescaRistoranteDaMichele.Item2, VocePerlaBluDellaIntegrale.Item3)
                        End If
                    Else
                        ' The second entry of the pair is not emitted here. It is handled as the
                        ' first entry of the next pair, or after the loop when it is the last one.
                        RisultatoCalcoloFasceApplicazioneRaggruppate.Add(If(VocePerlaBluDellaIntegrale, PizzaRomanaSurgelataBuitoni))
                        VocePerlaBluDellaIntegrale = Nothing
                    End If
                Next
                ' The last entry is never the first of a pair, so it is handled here. It either
                ' extends an open run with its code or stands alone. The final running entry is
                ' always emitted, so the merged list is never empty.
                PalminiSurgelatiLiebig = RisultatoCalcoloFasceApplicazione(RisultatoCalcoloFasceApplicazione.Count - 1)
                If VocePerlaBluDellaIntegrale Is Nothing OrElse (VocePerlaBluDellaIntegrale IsNot Nothing AndAlso VocePerlaBluDellaIntegrale.Item3 <> PalminiSurgelatiLiebig.Item3) Then
                    If VocePerlaBluDellaIntegrale IsNot Nothing AndAlso VocePerlaBluDellaIntegrale.Item3 <> PalminiSurgelatiLiebig.Item3 Then
                        RisultatoCalcoloFasceApplicazioneRaggruppate.Add(VocePerlaBluDellaIntegrale)
                    End If
                    VocePerlaBluDellaIntegrale = PalminiSurgelatiLiebig
                Else
                    VocePerlaBluDellaIntegrale = New Tuple(Of DateTime, DateTime, String)(VocePerlaBluDellaIntegrale.Item1, PalminiSurgelatiLiebig.Item2, VocePerlaBluDellaIntegrale.Item3)
                End If
                RisultatoCalcoloFasceApplicazioneRaggruppate.Add(VocePerlaBluDellaIntegrale)

                ' The merged list replaces the result that is returned.
                RisultatoCalcoloFasceApplicazione = New List(Of Tuple(Of DateTime, DateTime, String))(RisultatoCalcoloFasceApplicazioneRaggruppate)
            End If

            Return RisultatoCalcoloFasceApplicazione

        Catch ex As Exception
            ' Any exception yields Nothing, which callers must distinguish from an empty or filled
            ' list.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Treats each range as start-inclusive and end-exclusive, and is true when either range has a
    ''' start or end inside the other. Ranges that only touch do not count: 10:00–12:00 against
    ''' 08:00–10:00 is false, against 08:00–10:01 true.
    ''' </summary>
    Private Function ControllaDateSovrapposte(InTimbr As DateTime, FnTimbr As DateTime,
                                               InFascia As DateTime, FnFascia As DateTime) As Boolean
        If (InTimbr >= InFascia AndAlso InTimbr < FnFascia) OrElse (FnTimbr > InFascia AndAlso FnTimbr <= FnFascia) Then
            Return True
        ElseIf (InFascia >= InTimbr AndAlso InFascia < FnTimbr) OrElse (FnFascia > InTimbr AndAlso FnFascia <= FnTimbr) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the row the enumerator currently points at, so MoveNext must already have returned
    ''' True. A column value that fails to convert into the ConfigRegArr properties makes it log and
    ''' return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaConfigRegArr(ByVal RigheDati As IEnumerator) As ConfigRegArr
        Try
            Return New ConfigRegArr With {
                .CodGiustif = RigheDati.Current("CODGIUSTIF"),
                .ValoreMax = RigheDati.Current("VALOREMAX"),
                .CodGiustifSforo = RigheDati.Current("CODGIUSTIFSFORO")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection: it opens it, runs the lookup with no transaction and closes it. The
    ''' Finally closes it too when the lookup throws.
    ''' </summary>
    Public Function RecuperaConfigRegArr(CodGiustif As String, FiltraStato As Boolean) As ConfigRegArr
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RisultatoOperazione As ConfigRegArr = RecuperaConfigRegArr(DBData, Nothing, CodGiustif, FiltraStato)

            DBData.Close()

            Return RisultatoOperazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection and have no transaction.
    ''' </summary>
    Public Function RecuperaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, CodGiustif As String, FiltraStato As Boolean) As ConfigRegArr
        Try
            Return RecuperaConfigRegArr(DBData, Nothing, CodGiustif, FiltraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, CodGiustif As String, FiltraStato As Boolean) As ConfigRegArr
        Try
            ' Rows with a null or empty DITTA apply to any company and are read together with rows
            ' for Login.Azienda.
            Dim Query As String = "SELECT * FROM dt_timbr_regarr_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            ' With FiltraStato, rows carrying any STATO value are excluded.
            If FiltraStato Then
                Query &= " AND (STATO IS NULL OR STATO = '')"
            End If
            ' CodGiustif is trimmed and a Nothing value becomes an empty string through the
            ' concatenation. It then goes through Utility.ValidateString with the Sql match type.
            Query &= " AND CODGIUSTIF = '" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Dim riga As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If riga Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If

            ' With no matching row, the fresh empty ConfigRegArr is returned, so Nothing means an
            ' error rather than a missing configuration. When several rows match, such as a
            ' generic one and a company one, the last row read wins, and the query sets no order.
            Dim Risultato As New ConfigRegArr
            While riga.MoveNext
                Risultato = RiempiStrutturaConfigRegArr(riga)
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection ownership as the single-lookup wrapper: open, delegate without a
    ''' transaction, close, with Finally closing on failure.
    ''' </summary>
    Public Function RecuperaHashGiustifValMax() As Dictionary(Of String, Decimal)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Dictionary(Of String, Decimal) = RecuperaHashGiustifValMax(DBData, Nothing)

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaHashGiustifValMax(ByRef DBData As Odbc.OdbcConnection) As Dictionary(Of String, Decimal)
        Try
            Return RecuperaHashGiustifValMax(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashGiustifValMax(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Dictionary(Of String, Decimal)
        Try
            ' Always limited to rows with a null or empty STATO, with no flag to widen it.
            Dim Query As String = "SELECT * FROM dt_timbr_regarr_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Dim riga As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If riga Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If

            ' Keys are trimmed codes, and when a code appears in several rows only the first row
            ' read is kept. A VALOREMAX that cannot convert to Decimal throws, and the whole
            ' dictionary is lost as Nothing.
            Dim Risultato As New Dictionary(Of String, Decimal)
            While riga.MoveNext
                If Not Risultato.ContainsKey((riga.Current("CODGIUSTIF") & "").Trim) Then
                    Risultato.Add((riga.Current("CODGIUSTIF") & "").Trim, riga.Current("VALOREMAX"))
                End If
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashSostituzioniGiustif() As Dictionary(Of String, String)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Dictionary(Of String, String) = RecuperaHashSostituzioniGiustif(DBData, Nothing)

            DBData.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaHashSostituzioniGiustif(ByRef DBData As Odbc.OdbcConnection) As Dictionary(Of String, String)
        Try
            Return RecuperaHashSostituzioniGiustif(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaHashSostituzioniGiustif(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Dictionary(Of String, String)
        Try
            Dim Query As String = "SELECT * FROM dt_timbr_regarr_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Dim riga As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Query, Nothing)
            If riga Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If

            ' Maps each trimmed code to its trimmed CODGIUSTIFSFORO, where a null column becomes
            ' an empty string. The first row read per code wins.
            Dim Risultato As New Dictionary(Of String, String)
            While riga.MoveNext
                If Not Risultato.ContainsKey((riga.Current("CODGIUSTIF") & "").Trim) Then
                    Risultato.Add((riga.Current("CODGIUSTIF") & "").Trim, (riga.Current("CODGIUSTIFSFORO") & "").Trim)
                End If
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the insert in its own transaction. It commits only when the inner overload reports
    ''' success; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function InserisciConfigRegArr(CodGiustif As String, ValoreMax As Integer, CodGiustifSforo As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciConfigRegArr(DBData, DBDataTran, CodGiustif, ValoreMax, CodGiustifSforo) Then
                Throw New Exception("er_InserisciConfigRegArr")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is rolled back only if BeginTransaction was reached before the
            ' failure.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function InserisciConfigRegArr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                          CodGiustif As String, ValoreMax As Integer, CodGiustifSforo As String) As Boolean
        Try
            ' The new row gets INUSE 0, empty USERINUSE and PRGINUSE, the database
            ' CURRENT_TIMESTAMP in PWDATA, the current user, program and company, and an empty
            ' STATO, so the active-row filters here include it.
            Dim Query As String = "INSERT INTO dt_timbr_regarr_conf(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODGIUSTIF, VALOREMAX, CODGIUSTIFSFORO) VALUES"
            Query &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            Query &= "'" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            ' ValoreMax is an Integer and goes into the statement unquoted.
            Query &= ValoreMax & ","
            Query &= "'" & Utility.ValidateString((CodGiustifSforo & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Query &= ")"

            Dim cmd As New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            ' Zero affected rows counts as failure. Any rollback of a caller-supplied transaction
            ' is left to the caller.
            If cmd.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_InserisciConfigRegArr")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same transaction wrapper pattern as the insert, delegating to the overload taking connection
    ''' and transaction.
    ''' </summary>
    Public Function ModificaConfigRegArr(CodGiustif As String, ValoreMax As Integer, CodGiustifSforo As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaConfigRegArr(DBData, DBDataTran, CodGiustif, ValoreMax, CodGiustifSforo) Then
                Throw New Exception("er_ModificaConfigRegArr_" & CodGiustif)
            End If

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
    Public Function ModificaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                         CodGiustif As String, ValoreMax As Integer, CodGiustifSforo As String) As Boolean
        Try
            ' Refreshes the audit columns and overwrites VALOREMAX and CODGIUSTIFSFORO. The WHERE
            ' matches on the code only, with no DITTA or STATO condition.
            Dim Query As String = "UPDATE dt_timbr_regarr_conf SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            Query &= " VALOREMAX = " & ValoreMax & ","
            Query &= " CODGIUSTIFSFORO = '" & Utility.ValidateString((CodGiustifSforo & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Query &= " WHERE CODGIUSTIF = '" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"

            Dim cmd As New Odbc.OdbcCommand(Query, DBData, DBDataTran)
            ' Exactly one changed row counts as success. Zero or several rows return False, and in
            ' the self-contained overload the rollback then undoes a multi-row change.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaConfigRegArr_" & CodGiustif)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Own-transaction wrapper: commits only when the inner overload succeeds, otherwise rolls
    ''' back.
    ''' </summary>
    Public Function AnnullaConfigRegArr(CodGiustif As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaConfigRegArr(DBData, DBDataTran, CodGiustif) Then
                Throw New Exception("er_AnnullaConfigRegArr_" & CodGiustif)
            End If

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
    Public Function AnnullaConfigRegArr(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                        CodGiustif As String) As Boolean
        Try
            ' The single code condition is passed as a StringCollection to Utility.SetFlag,
            ' together with the table, the value "A" and the STATO column. Any result other than 1
            ' counts as failure.
            Dim WhereCondition As New System.Collections.Specialized.StringCollection
            WhereCondition.Add("CODGIUSTIF = '" & Utility.ValidateString((CodGiustif & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_regarr_conf", "A", "STATO", WhereCondition) <> 1 Then
                Throw New Exception("er_AnnullaConfigRegArr_" & CodGiustif)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Own-transaction wrapper delegating to the overload taking connection and transaction. It
    ''' commits only on that overload's success and otherwise rolls back and returns False.
    ''' </summary>
    Public Function RipristinaConfigRegArr(CodGiustif As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RipristinaConfigRegArr(DBData, DBDataTran, CodGiustif) Then
                Throw New Exception("er_RipristinaConfigRegArr_" & CodGiustif)
            End If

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
#End Region

End Class
