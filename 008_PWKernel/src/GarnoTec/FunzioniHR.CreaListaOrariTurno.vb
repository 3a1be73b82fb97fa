' Builds the worked-interval list for one employee and one day by walking a time-sorted mix of
' shift boundary times and clock stamps and classifying each consecutive pair. A running sum of
' entry types tells whether a pair lies inside or outside a presence. Per-case shift tolerances
' decide whether a gap is absorbed; otherwise an optional rounding rule from a table produces
' extra intervals split into bands. Results go into a dictionary keyed "start-end", while the
' input dictionary of times is edited in place as stamps are trimmed or band boundaries are added.
' Any exception is logged and yields Nothing.
Option Strict Off
Option Explicit On

Imports PWKernel
Imports Siberix.ReportWriter
Imports OfficeOpenXml

Namespace Global.PWKernel
Partial Public Class FunzioniHR

    ''' <summary>
    ''' Takes dictEff, whose keys are timestamps carrying a "[_]" or "[E]" marker (keys inserted
    ''' here use "yyyyMMddHHmmss" plus "[E]"), and returns interval results keyed by the marker-free
    ''' "start-end" pair. dictEff is a reference type, so the trimmed times and inserted band keys
    ''' written to it stay visible to the caller. ObjTurno must not be Nothing, because its code is
    ''' read even on the single-entry path. ObjSquadra is only read when a rounding rule is looked
    ''' up. An empty dictEff gives an empty result, and any failure gives Nothing.
    ''' </summary>
    Private Function CreaListaOrari_TURNO(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String,
                                  ByVal Data As Date,
                                  ByVal IsStorico As Boolean,
                                  ByVal ApplicaRegoleArr As Boolean, ByVal TrimTolleranze As Boolean,
                                  ByVal ObjSquadra As Squadra, ByVal ObjTurno As Turno,
                                  ByVal ListaTimbrature As List(Of Timbratura), ByVal Osservazioni As String,
                                  ByVal dtInizioTurno As Date, ByVal dtInizioPausa As Date,
                                  ByVal dtFinePausa As Date, ByVal dtFineTurno As Date,
                                  ByVal dictEff As SortedDictionary(Of String, CalcoloPresenza),
                                  ByVal ListaParametriHR As Dictionary(Of String, String),
                                  ByVal DBRegArr As DataTable) As SortedDictionary(Of String, CalcoloRisPresenza)
        ' Every step, including the deliberate throws in the rounding block, runs inside this Try.
        ' A failure anywhere discards the partial result rather than returning it, so callers must
        ' treat Nothing as a failed calculation.
        Try
            'Inizializzazione risultati
            Dim dictRis As New SortedDictionary(Of String, CalcoloRisPresenza)

            ' KeyPrec is the left end of the pair being classified and KeyCorr is the right end.
            ' KeySucc is what becomes KeyPrec for the next pair; it normally equals KeyCorr but
            ' can jump to an inserted band boundary.
            Dim KeyPrec, KeyCorr, KeySucc As KeyValuePair(Of String, CalcoloPresenza)
            KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)()
            KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)()
            KeySucc = New KeyValuePair(Of String, CalcoloPresenza)()

            ' RisCorr holds the classification of the current pair and is reset on each pass.
            ' RisPrec is not reset inside the loop. It is the outcome meant to apply when a
            ' rounding rule fires, and it is copied into RisCorr at the end of the rule block.
            Dim RisPrec, RisCorr As RisultatoPresenza
            RisPrec = RisultatoPresenza.Nessuno
            RisCorr = RisultatoPresenza.Nessuno
            ' These are recomputed on every pair from the key marker: "[_]" means Teorico and
            ' anything else means Effettivo. They end up as TipoInizio and TipoFine of the stored
            ' result, and the rule branches may force them back to Teorico.
            Dim TipoOraInPrec, TipoOraInCorr As TipoOrario
            TipoOraInPrec = TipoOrario.Teorico
            TipoOraInCorr = TipoOrario.Teorico

            ' CodOff is the running sum of the Tipo values of the entries processed so far, and
            ' the main Select treats 0 and 1 as its two valid states. ApplicaRegoleArr2 becomes
            ' the UsaXCalcolo flag of every record built in the pass. Only the offset shift-exit
            ' rounding branch clears it.
            Dim CodOff As Integer = 0
            Dim ApplicaRegoleArr2 As Boolean = True

            'variabili per l'applicazione della regola arrotondamento
            Dim RegolaArr As New RegolaArrotondamento
            ' Scratch copy of a dictEff value. It is edited and written back whenever a stamp is
            ' trimmed onto a shift time.
            Dim Eff As New CalcoloPresenza
            ' In the tolerance branches, the Prec variable takes the shift boundary time and the
            ' Succ variable takes the stamp time, whichever of the two comes first in the pair.
            ' The rule block later tests which pair end equals the Succ value to choose the first
            ' or the last band.
            Dim dtNewOraArrotondataPrec As Date = Nothing
            Dim dtNewOraArrotondataSucc As Date = Nothing
            ' Tolerance in minutes of the matched case. It is set only when a rounding rule exists
            ' and is handed to CalcolaNuovoOrarioConRegola.
            Dim MinTolleranzaPrec As Integer = 0
            ' Records which tolerance case matched: in or out, before or after, and whether it
            ' relates to the break. The rule block keys its decisions on whether this is one of
            ' the "Aft" or one of the "Bef" kinds.
            Dim Tolleranza As TipoTolleranza = TipoTolleranza.Nessuno
            ' Kind of overrun attached to a Sforo result. It is MancaTimbr for inconsistent
            ' sequences, Assenza for time missing inside the shift, and Straordinario for time
            ' worked outside it.
            Dim Sforo As TipoSforo = TipoSforo.Nessuno
            ' Reset to Nothing on every pass. It is passed to CalcolaNuovoOrarioConRegola,
            ' formatted as strOraTurno, and compared against the pair times in the rule block.
            Dim dtOraTurnoTrimmedPrec As Date = Nothing

            ' Set when a tolerance trim moved a time in dictEff. It tells the code after the
            ' Select to reload both pair ends from dictEff.
            Dim VaETrimmatoTolleranza As Boolean = False

            ' Original time of the previous entry before it was trimmed. It is stored as
            ' InizioTrim or FineTrim so the untrimmed stamp stays available.
            Dim dtOraTurnoTrimmedPrecOrg As Date = Nothing

            ' Original time of the current entry before trimming. At the start of the next pass it
            ' becomes the previous original, because the current entry becomes the previous one.
            Dim dtOraTurnoTrimmedSuccOrg As Date = Nothing

            ' The holiday looked up for the day. Its Chiave > 0 serves as the holiday flag for the
            ' band split and for the justification code a rounding rule returns.
            Dim FestaLav As FestivitaTurni = RecuperaFestivitaDaData(DBData, DBDataTran, Data)

            'Creo una copia del dictionary dictEff da scorrere
            Dim dictEffCorr As New SortedDictionary(Of String, CalcoloPresenza)
            ' The loop walks this copy because dictEff is changed during the walk. Keys added to a
            ' SortedDictionary while it is being enumerated would break the enumerator. Keys
            ' inserted into dictEff by the rule block are therefore never visited as pair ends.
            For Each KeyCopy In dictEff
                dictEffCorr.Add(KeyCopy.Key, KeyCopy.Value)
            Next

            'Se il dictionary è composto da una sola riga inserisco la riga
            'come risultato dovuto a straordinario
            If dictEffCorr.Count = 1 Then
                ' With a single entry there is no pair to classify. The lone time becomes a
                ' zero-length interval recorded as overtime overrun.
                KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(dictEffCorr.Keys(0), dictEffCorr(dictEffCorr.Keys(0)))
                ' Markers are stripped so the result key is plain timestamps. A key "T[E]" gives
                ' "T-T".
                Dim ChiaveRis As String = KeyCorr.Key.Replace("[_]", "").Replace("[E]", "") & "-" & KeyCorr.Key.Replace("[_]", "").Replace("[E]", "")

                ' KTimbr = 0 marks an entry with no stamp behind it, so the end types become
                ' Teorico. Any other value marks a real stamp, so they become Effettivo.
                dictRis.Add(ChiaveRis, New CalcoloRisPresenza() With {.Inizio = KeyCorr.Value.Orario,
                                            .InizioTrim = KeyCorr.Value.Orario,
                                            .TipoInizio = If(KeyCorr.Value.KTimbr = 0, TipoOrario.Teorico, TipoOrario.Effettivo),
                                            .Fine = KeyCorr.Value.Orario,
                                            .FineTrim = KeyCorr.Value.Orario,
                                            .TipoFine = If(KeyCorr.Value.KTimbr = 0, TipoOrario.Teorico, TipoOrario.Effettivo),
                                            .Risultato = RisultatoPresenza.Sforo,
                                            .CodTurno = If(ObjTurno.Codice, "").Trim,
                                            .UsaXCalcolo = True,
                                            .Osservazioni = Osservazioni,
                                            .CodGiustif = "",
                                            .AbbuonoRegArr = False,
                                            .KTimbrInizio = KeyCorr.Value.KTimbr,
                                            .KTimbrFine = KeyCorr.Value.KTimbr,
                                            .TipoTurnoI = KeyCorr.Value.TipoTurno,
                                            .TipoCalcI = KeyCorr.Value.Tipo,
                                            .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                            .TipoCalcF = KeyCorr.Value.Tipo,
                                            .TipoTimbrI = KeyCorr.Value.TipoTimbr,
                                            .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                            .Origine = OriRisPres.ListaOrari,
                                            .TipoToll = TipoTolleranza.Nessuno,
                                            .TipoSf = TipoSforo.Straordinario,
                                            .SpanCollegati = False})
            Else
                ' Each pass pairs the current entry with KeyPrec. All per-pair rounding and
                ' tolerance state is cleared first, so nothing from the previous pair leaks into
                ' this one's rule computation.
                For Each Key In dictEffCorr
                    'Resetto le variabili per l'applicazione della regola arrotondamento
                    RegolaArr = New RegolaArrotondamento
                    dtNewOraArrotondataPrec = Nothing
                    dtNewOraArrotondataSucc = Nothing
                    MinTolleranzaPrec = 0
                    Tolleranza = TipoTolleranza.Nessuno
                    Sforo = TipoSforo.Nessuno
                    dtOraTurnoTrimmedPrec = Nothing
                    VaETrimmatoTolleranza = False
                    ' Shifts the current-side original into the previous-side slot, matching
                    ' KeyPrec taking over the old KeyCorr at the end of the last pass.
                    dtOraTurnoTrimmedPrecOrg = dtOraTurnoTrimmedSuccOrg
                    dtOraTurnoTrimmedSuccOrg = Nothing
                    ' Restored on every pass, so clearing it in one branch affects only the
                    ' records built for that pair.
                    ApplicaRegoleArr2 = True
                    'resetto RisCorr
                    RisCorr = RisultatoPresenza.Nessuno

                    ' The value is read from dictEff and not from the copy, so a trim written by
                    ' an earlier pass is seen here.
                    KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, dictEff(Key.Key))
                    ' The first key in dictEff's sort order only seeds KeyPrec and CodOff. No
                    ' interval ends at it.
                    If KeyCorr.Key = dictEff.Keys.First Then
                        'Il primo elemento non lo elaboro
                        KeyPrec = KeyCorr
                        ' Seeding the sum with the first entry's Tipo makes CodOff, at each later
                        ' pair, reflect all entries up to and including KeyPrec.
                        CodOff = CodOff + KeyCorr.Value.Tipo
                    Else
                        ' 0 is processed as outside a presence and 1 as inside one. Any other
                        ' running sum is an inconsistent stamp sequence and is marked MancaTimbr.
                        Select Case CodOff
                            Case 0
                                'elaborazione in offSet
                                Select Case KeyPrec.Value.TipoTurno
                                    ' Outside a presence with a plain stamp as the left end. The
                                    ' stamp type and the next entry decide the case.
                                    Case TipoTurno.Nessuno
                                        'Il prec è una presenza
                                        Select Case KeyPrec.Value.Tipo
                                            Case TipoCalcPres.Entrata
                                                'errore due entrate
                                                RisCorr = RisultatoPresenza.Sforo
                                                Sforo = TipoSforo.MancaTimbr
                                            ' An exit stamp as left end. What follows decides
                                            ' whether this is a break, a tolerance case or a
                                            ' missing stamp.
                                            Case TipoCalcPres.Uscita
                                                Select Case KeyCorr.Value.TipoTurno
                                                    Case TipoTurno.Nessuno
                                                        'presenza
                                                        If KeyCorr.Value.Tipo = TipoCalcPres.Entrata Then
                                                            ' Both the exit and the re-entry must fall inside
                                                            ' the break window, bounds included. For a break
                                                            ' from 12:30 to 13:30, an exit at 12:35 with a
                                                            ' return at 13:20 is a paid break; a return at 13:40
                                                            ' is not.
                                                            If KeyPrec.Value.Orario >= dtInizioPausa AndAlso KeyPrec.Value.Orario <= dtFinePausa AndAlso
                                                           KeyCorr.Value.Orario >= dtInizioPausa AndAlso KeyCorr.Value.Orario <= dtFinePausa Then
                                                                'Presenza in pausa
                                                                RisCorr = RisultatoPresenza.PresenzaPausa

                                                            Else      '08/01/2019
                                                                'entrata in orario diversa dalla uscita in pausa
                                                                'Sforo per assenza
                                                                RisCorr = RisultatoPresenza.Sforo
                                                                ' The exit and re-entry are not both inside the
                                                                ' break window, so the gap counts as absence.
                                                                Sforo = TipoSforo.Assenza

                                                            End If
                                                        Else
                                                            ' An exit followed by a non-entry stamp means a
                                                            ' stamp is missing.
                                                            RisCorr = RisultatoPresenza.Sforo
                                                            Sforo = TipoSforo.MancaTimbr
                                                        End If
                                                    Case TipoTurno.Ingresso
                                                        'il corrente è un ingresso
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        ' A shift start right after an exit, while outside a
                                                        ' presence, cannot be paired.
                                                        Sforo = TipoSforo.MancaTimbr
                                                    Case TipoTurno.InizioPausa
                                                        'inizio pausa
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            Tolleranza = TipoTolleranza.OutBefPause
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            ' Shift time goes into the Prec slot and stamp time
                                                            ' into the Succ slot, as everywhere in the tolerance
                                                            ' branches.
                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' Minutes between the early exit and the break start
                                                            ' are compared with the tolerance, bound included.
                                                            ' An exit at 12:27 before a 12:30 break with
                                                            ' TolleranzaOutBefPausa 5 gives 3 ≤ 5, so the gap is
                                                            ' absorbed.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutBefPausa Then
                                                                RisCorr = RisultatoPresenza.PresenzaPausa
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' Trimming moves the earlier stamp forward onto the
                                                                    ' shift time in dictEff. Both ends then coincide,
                                                                    ' and the zero-length rule after the Select applies.
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    ' The untrimmed stamp time is kept so the result can
                                                                    ' still carry it as InizioTrim.
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    ' KeyPrec is rebuilt because a KeyValuePair cannot
                                                                    ' be changed in place.
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If

                                                            Else
                                                                'applica regola arrotondamento se esiste
                                                                'potrebbero avere degli arrotondamenti negativi in quanto qui sono in uscita
                                                                If ApplicaRegoleArr Then
                                                                    ' The gap in minutes is looked up in the rule table
                                                                    ' for this weekday, employee and team. The numeric
                                                                    ' arguments identify this case among the others and
                                                                    ' must stay paired with it. A Chiave above zero
                                                                    ' means a rule matched.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 1, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    ' When a rule matched, the times and tolerance the
                                                                    ' rule block needs are recorded. Without a match the
                                                                    ' pair is still marked Sforo, but the rule block is
                                                                    ' skipped.
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutBefPausa
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    ' This becomes the pair's outcome only through the
                                                                    ' rule block, which copies RisPrec into RisCorr.
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoTurno.FinePausa
                                                        'fine pausa
                                                        RisCorr = RisultatoPresenza.PresenzaPausa

                                                    Case TipoTurno.Uscita
                                                        'uscita turno
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' An exit stamp before the shift end is an early
                                                            ' leave. The absence is counted unless it is within
                                                            ' TolleranzaOutBef.
                                                            Tolleranza = TipoTolleranza.OutBef
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' An exit at 16:55 against a 17:00 shift end with
                                                            ' TolleranzaOutBef 10 gives 5 ≤ 10, so the pair is a
                                                            ' full presence.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutBef Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                ' Moves the exit stamp forward onto the shift end so
                                                                ' the early minutes are not lost.
                                                                If TrimTolleranze Then
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If

                                                            Else
                                                                'applica regola arrotondamento se esiste
                                                                'potrebbero avere degli arrotondamenti negativi in quanto qui sono in uscita
                                                                If ApplicaRegoleArr Then
                                                                    ' Same lookup as the break case, but with the
                                                                    ' shift-exit arguments.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 1, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutBef
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                    ' Only this branch clears the flag, so the records
                                                                    ' built for this pair carry UsaXCalcolo = False.
                                                                    ApplicaRegoleArr2 = False
                                                                End If
                                                            End If
                                                        End If
                                                End Select

                                            Case TipoCalcPres.Turno
                                                Select Case KeyPrec.Value.TipoTurno
                                                    Case TipoTurno.Ingresso
                                                        'ingresso
                                                        'applica le tolleranze
                                                        If KeyCorr.Value.Tipo = TipoCalcPres.Entrata Then
                                                            If If(ObjTurno.Codice, "").Trim <> "" Then
                                                                Tolleranza = TipoTolleranza.InAft
                                                                Sforo = TipoSforo.Assenza
                                                                RisCorr = RisultatoPresenza.Sforo

                                                                dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                                ' The lateness in minutes is compared with
                                                                ' TolleranzaInAft, and the stamp is pulled back onto
                                                                ' the shift time when it is within the tolerance.
                                                                If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAft Then
                                                                    RisCorr = RisultatoPresenza.Presenza
                                                                    Sforo = TipoSforo.Nessuno

                                                                    If TrimTolleranze Then
                                                                        Eff = dictEff(Key.Key)
                                                                        Eff.Orario = KeyPrec.Value.Orario
                                                                        dictEff(Key.Key) = Eff
                                                                        dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                        KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                        VaETrimmatoTolleranza = True
                                                                    End If
                                                                Else
                                                                    'applica regola arrotondamento se esiste
                                                                    'se ritarda devono avere un arrotondamento positivo
                                                                    If ApplicaRegoleArr Then
                                                                        RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                        If RegolaArr.Chiave > 0 Then
                                                                            'devo applicare la tolleranza
                                                                            MinTolleranzaPrec = ObjTurno.TolleranzaInAft
                                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                                        End If
                                                                        RisCorr = RisultatoPresenza.Sforo
                                                                        RisPrec = RisultatoPresenza.Presenza
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoTurno.FinePausa
                                                        'fine pausa
                                                        'applica le tolleranze
                                                        If KeyCorr.Value.Tipo = TipoCalcPres.Entrata Then
                                                            If If(ObjTurno.Codice, "").Trim <> "" Then
                                                                Tolleranza = TipoTolleranza.InAftPause
                                                                Sforo = TipoSforo.Assenza
                                                                RisCorr = RisultatoPresenza.Sforo

                                                                dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                                If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAftPausa Then
                                                                    RisCorr = RisultatoPresenza.Presenza
                                                                    Sforo = TipoSforo.Nessuno

                                                                    If TrimTolleranze Then
                                                                        Eff = dictEff(Key.Key)
                                                                        Eff.Orario = KeyPrec.Value.Orario
                                                                        dictEff(Key.Key) = Eff
                                                                        dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                        KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                        VaETrimmatoTolleranza = True

                                                                    End If
                                                                Else
                                                                    'applica regola arrotondamento se esiste
                                                                    'se ritarda devono avere un arrotondamento positivo
                                                                    If ApplicaRegoleArr Then
                                                                        RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                        If RegolaArr.Chiave > 0 Then
                                                                            'devo applicare la tolleranza
                                                                            MinTolleranzaPrec = ObjTurno.TolleranzaInAftPausa
                                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                                        End If
                                                                        RisCorr = RisultatoPresenza.Sforo
                                                                        RisPrec = RisultatoPresenza.Presenza
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                End Select
                                        End Select

                                    ' Outside a presence with the shift start as left end. An
                                    ' entry stamp after it is a late arrival, and another shift
                                    ' boundary leaves the presence incomplete.
                                    Case TipoTurno.Ingresso
                                        'ingresso
                                        Select Case KeyCorr.Value.Tipo
                                            Case TipoCalcPres.Turno
                                                Select Case KeyCorr.Value.TipoTurno
                                                    Case TipoTurno.Uscita, TipoTurno.InizioPausa, TipoTurno.Ingresso
                                                        'presenza incompleta
                                                        RisCorr = RisultatoPresenza.Turno
                                                    Case TipoTurno.FinePausa
                                                        ' A break end straight after the shift start skips
                                                        ' the break start, so a stamp is treated as missing.
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.MancaTimbr
                                                End Select
                                            Case TipoCalcPres.Entrata
                                                'applica le tolleranze
                                                If If(ObjTurno.Codice, "").Trim <> "" Then
                                                    ' An entry stamp after the shift start is lateness,
                                                    ' counted as absence unless within TolleranzaInAft.
                                                    Tolleranza = TipoTolleranza.InAft
                                                    Sforo = TipoSforo.Assenza
                                                    RisCorr = RisultatoPresenza.Sforo

                                                    dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                    dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                    ' A shift start at 08:00 with a stamp at 08:04 and
                                                    ' TolleranzaInAft 5 gives 4 ≤ 5, so the stamp is
                                                    ' forgiven. At 08:10, 10 > 5 leads to the rule
                                                    ' lookup.
                                                    If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAft Then
                                                        RisCorr = RisultatoPresenza.Presenza
                                                        Sforo = TipoSforo.Nessuno

                                                        If TrimTolleranze Then
                                                            ' Here the later entry is the stamp, so the current
                                                            ' entry is moved back onto the shift time and its
                                                            ' original goes to the Succ original slot.
                                                            Eff = dictEff(Key.Key)
                                                            Eff.Orario = KeyPrec.Value.Orario
                                                            dictEff(Key.Key) = Eff
                                                            dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                            KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                            VaETrimmatoTolleranza = True
                                                        End If
                                                    Else
                                                        'applica regola arrotondamento se esiste
                                                        'se ritarda devono avere un arrotondamento positivo
                                                        If ApplicaRegoleArr Then
                                                            ' Lookup with the lateness in minutes, using the
                                                            ' arguments for shift-start lateness.
                                                            RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                            If RegolaArr.Chiave > 0 Then
                                                                'devo applicare la tolleranza
                                                                MinTolleranzaPrec = ObjTurno.TolleranzaInAft
                                                                dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                            End If
                                                            RisCorr = RisultatoPresenza.Sforo
                                                            RisPrec = RisultatoPresenza.Presenza
                                                        End If

                                                    End If

                                                End If
                                            Case Else
                                                ' An exit stamp right after the shift start, while
                                                ' outside a presence, is inconsistent.
                                                RisCorr = RisultatoPresenza.Sforo
                                                Sforo = TipoSforo.MancaTimbr

                                        End Select

                                    Case TipoTurno.Uscita
                                        'errore ci sono due uscite
                                        RisCorr = RisultatoPresenza.Sforo
                                        Sforo = TipoSforo.MancaTimbr

                                    Case TipoTurno.InizioPausa
                                        'inizio pausa
                                        'controlla ultima timbratura
                                        Select Case KeyCorr.Value.Tipo
                                            Case TipoCalcPres.Turno
                                                If KeyCorr.Value.TipoTurno = TipoTurno.FinePausa Then
                                                    'timbrature che si incrociano
                                                    If ListaTimbrature.Count = 0 Then
                                                        'la persona è ancora in pausa
                                                        RisCorr = RisultatoPresenza.TurnoPausa
                                                    Else
                                                        RisCorr = RisultatoPresenza.PresenzaPausa
                                                    End If
                                                Else
                                                    ' After a break start, any shift boundary other than
                                                    ' break end means a stamp is missing.
                                                    RisCorr = RisultatoPresenza.Sforo
                                                    Sforo = TipoSforo.MancaTimbr
                                                End If
                                            Case TipoCalcPres.Entrata
                                                ' Entry stamp after the break start: the interval is
                                                ' counted as break presence.
                                                RisCorr = RisultatoPresenza.PresenzaPausa
                                            Case TipoCalcPres.Uscita
                                                ' An exit stamp after the break start while outside
                                                ' a presence is inconsistent.
                                                RisCorr = RisultatoPresenza.Sforo
                                                Sforo = TipoSforo.MancaTimbr
                                        End Select

                                    ' After a break end, reaching the shift end gives a Turno
                                    ' result. Anything else is checked as a late return from the
                                    ' break.
                                    Case TipoTurno.FinePausa
                                        'fine pausa
                                        If KeyCorr.Value.TipoTurno = TipoTurno.Uscita Then
                                            'uscita
                                            RisCorr = RisultatoPresenza.Turno
                                        Else
                                            'controlla la tolleranza
                                            If If(ObjTurno.Codice, "").Trim <> "" Then
                                                Tolleranza = TipoTolleranza.InAftPause
                                                Sforo = TipoSforo.Assenza
                                                RisCorr = RisultatoPresenza.Sforo

                                                dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                ' The tolerance applies only to an entry stamp. Any
                                                ' other following entry keeps the Sforo Assenza set
                                                ' above and goes to the rule lookup.
                                                If KeyCorr.Value.Tipo = TipoCalcPres.Entrata AndAlso KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAftPausa Then
                                                    RisCorr = RisultatoPresenza.Presenza
                                                    Sforo = TipoSforo.Nessuno

                                                    If TrimTolleranze Then
                                                        ' The return stamp is moved back onto the break end,
                                                        ' and the untrimmed time is saved before the
                                                        ' dictionary is updated.
                                                        Eff = dictEff(Key.Key)
                                                        Eff.Orario = KeyPrec.Value.Orario
                                                        dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                        dictEff(Key.Key) = Eff
                                                        KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                        VaETrimmatoTolleranza = True
                                                    End If
                                                Else
                                                    'applica regola arrotondamento se esiste
                                                    'se ritarda devono avere un arrotondamento positivo
                                                    If ApplicaRegoleArr Then
                                                        ' Lookup for a late return from the break, with the
                                                        ' lateness in minutes.
                                                        RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                        If RegolaArr.Chiave > 0 Then
                                                            'devo applicare la tolleranza
                                                            MinTolleranzaPrec = ObjTurno.TolleranzaInAftPausa
                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                        End If
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        RisPrec = RisultatoPresenza.Presenza
                                                    End If
                                                End If

                                            End If
                                        End If
                                End Select

                            ' Inside a presence: the last stamp opened it, and the right end
                            ' decides whether time is regular, early or overtime.
                            Case 1
                                'elaborazione inOrario

                                Select Case KeyPrec.Value.Tipo
                                    Case TipoCalcPres.Entrata
                                        'cosa viene dopo
                                        Select Case KeyCorr.Value.Tipo
                                            ' A second entry stamp while already inside a presence
                                            ' means an exit stamp is missing.
                                            Case TipoCalcPres.Entrata
                                                'errore
                                                RisCorr = RisultatoPresenza.Sforo
                                                Sforo = TipoSforo.MancaTimbr
                                            Case TipoCalcPres.Uscita
                                                'presenza
                                                If If(ObjTurno.Codice, "").Trim <> "" Then
                                                    RisCorr = RisultatoPresenza.Presenza
                                                Else
                                                    '15/10/2020 lo gestisco sempre come straordinario
                                                    'orario mancante calcola lo straordinario
                                                    RisCorr = RisultatoPresenza.Sforo
                                                    Sforo = TipoSforo.Straordinario

                                                    ' With no shift, both slots hold stamp times: the
                                                    ' exit in Prec and the entry in Succ. The rule block
                                                    ' therefore takes the Bef path and uses the first
                                                    ' band.
                                                    dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                    dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                    If ApplicaRegoleArr Then
                                                        ' No tolerance applies without a shift, so
                                                        ' MinTolleranzaPrec stays 0 when a rule matches.
                                                        RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 0, 0, 3, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                        If RegolaArr.Chiave > 0 Then
                                                            MinTolleranzaPrec = 0
                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                        End If
                                                    End If
                                                End If

                                            Case TipoCalcPres.Turno
                                                Select Case KeyCorr.Value.TipoTurno
                                                    Case TipoTurno.Ingresso
                                                        'esiste il turno di ingresso
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' An entry stamp before the shift start is early
                                                            ' arrival, counted as overtime unless within
                                                            ' TolleranzaInBef.
                                                            Tolleranza = TipoTolleranza.InBef
                                                            Sforo = TipoSforo.Straordinario
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' A stamp at 07:52 against an 08:00 start with
                                                            ' TolleranzaInBef 10 gives 8 ≤ 10, so the early
                                                            ' minutes are dropped.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInBef Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' The early stamp is moved forward to the shift
                                                                    ' start, so no overtime remains for this pair.
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If
                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for early arrival, with the early minutes.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 1, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaInBef
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoTurno.FinePausa
                                                        'controllo la tolleranza
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' Return from the break before its scheduled end is
                                                            ' overtime unless within TolleranzaInBefPausa.
                                                            Tolleranza = TipoTolleranza.InBefPause
                                                            Sforo = TipoSforo.Straordinario
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' The early minutes of the return are compared with
                                                            ' the break tolerance, bound included.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInBefPausa Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If

                                                            Else
                                                                'applica regola arrotondamento se esiste
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for an early return from the break.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 1, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaInBefPausa
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoTurno.Uscita
                                                        ' An entry stamp followed by a shift end or a break
                                                        ' start is ordinary presence up to that boundary.
                                                        RisCorr = RisultatoPresenza.Presenza
                                                    Case TipoTurno.InizioPausa
                                                        RisCorr = RisultatoPresenza.Presenza
                                                End Select
                                        End Select

                                    ' The left end is an exit stamp, yet the sum still says
                                    ' "inside". Only a shift boundary can follow consistently.
                                    Case TipoCalcPres.Uscita
                                        'cosa viene dopo
                                        Select Case KeyCorr.Value.Tipo
                                            Case TipoCalcPres.Uscita, TipoCalcPres.Entrata
                                                'non va bene
                                                RisCorr = RisultatoPresenza.Sforo
                                                Sforo = TipoSforo.MancaTimbr
                                            Case TipoCalcPres.Turno
                                                Select Case KeyCorr.Value.TipoTurno
                                                    Case TipoTurno.Ingresso
                                                        'non va bene
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.MancaTimbr
                                                    Case TipoTurno.InizioPausa
                                                        'verifico il delta se è minore di tolleranza lo abbuono
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            Tolleranza = TipoTolleranza.OutBefPause
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' An exit at 12:25 against a 12:30 break start with
                                                            ' tolerance 5 gives 5 ≤ 5, so it is still within the
                                                            ' tolerance.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutBefPausa Then
                                                                RisCorr = RisultatoPresenza.PresenzaPausa
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' The exit is moved forward to the break start, so
                                                                    ' the pair collapses to zero length.
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If
                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for an early exit before the break.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 1, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutBefPausa
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    ' In this branch the rule outcome keeps the break
                                                                    ' nature of the span and not plain presence.
                                                                    RisPrec = RisultatoPresenza.PresenzaPausa
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoTurno.FinePausa
                                                        ' A break end after an exit stamp is break time.
                                                        RisCorr = RisultatoPresenza.PresenzaPausa
                                                    Case TipoTurno.Uscita
                                                        'ultima possibilità
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            Tolleranza = TipoTolleranza.OutBef
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                            ' An exit at 16:50 against a 17:00 end with
                                                            ' tolerance 15 gives 10 ≤ 15, so it counts as full
                                                            ' presence.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutBef Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    Eff = dictEff(KeyPrec.Key)
                                                                    Eff.Orario = KeyCorr.Value.Orario
                                                                    dictEff(KeyPrec.Key) = Eff
                                                                    dtOraTurnoTrimmedPrecOrg = KeyPrec.Value.Orario
                                                                    KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If

                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for an early exit before the shift end.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 1, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutBef
                                                                        dtNewOraArrotondataPrec = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataSucc = KeyPrec.Value.Orario

                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                End Select
                                        End Select

                                    Case TipoCalcPres.Turno

                                        Select Case KeyPrec.Value.TipoTurno
                                            ' The shift start as left end inside a presence. An
                                            ' entry stamp after it is lateness; an exit or a shift
                                            ' boundary closes regular presence.
                                            Case TipoTurno.Ingresso
                                                'ingresso
                                                'viene dopo
                                                Select Case KeyCorr.Value.Tipo
                                                    Case TipoCalcPres.Entrata
                                                        'Potrebbe esserci il turno di ingresso a cui allacciarsi...
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            Tolleranza = TipoTolleranza.InAft
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            ' Stamp time goes into Succ and shift time into
                                                            ' Prec, because the shift time comes first in this
                                                            ' pair.
                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                            ' Lateness minutes against TolleranzaInAft. Within
                                                            ' the tolerance the stamp is trimmed back to the
                                                            ' shift start.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAft Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    Eff = dictEff(Key.Key)
                                                                    Eff.Orario = KeyPrec.Value.Orario
                                                                    dictEff(Key.Key) = Eff
                                                                    dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                    KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If
                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for lateness after the shift start.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaInAft
                                                                        dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoCalcPres.Uscita
                                                        'presenza
                                                        RisCorr = RisultatoPresenza.Presenza
                                                    Case TipoCalcPres.Turno
                                                        'presenza
                                                        RisCorr = RisultatoPresenza.Presenza
                                                End Select

                                            Case TipoTurno.InizioPausa
                                                'inizio pausa
                                                'viene dopo
                                                Select Case KeyCorr.Value.Tipo
                                                    Case TipoCalcPres.Entrata
                                                        'errore
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.MancaTimbr
                                                    Case TipoCalcPres.Uscita
                                                        'verifica la tolleranza
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' An exit stamp after the break start is work done
                                                            ' into the break, counted as overtime unless within
                                                            ' TolleranzaOutAftPause.
                                                            Tolleranza = TipoTolleranza.OutAftPause
                                                            Sforo = TipoSforo.Straordinario
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                            ' A break at 12:30 with an exit at 12:33 and
                                                            ' tolerance 5 gives 3 ≤ 5, so the exit is pulled
                                                            ' back to 12:30.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutAftPausa Then
                                                                RisCorr = RisultatoPresenza.PresenzaPausa
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' The late exit stamp is moved back onto the break
                                                                    ' start.
                                                                    Eff = dictEff(Key.Key)
                                                                    Eff.Orario = KeyPrec.Value.Orario
                                                                    dictEff(Key.Key) = Eff
                                                                    dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                    KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                    VaETrimmatoTolleranza = True

                                                                End If
                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for a late exit into the break.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 2, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutAftPausa
                                                                        dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.PresenzaPausa
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoCalcPres.Turno
                                                        ' Another shift boundary right after the break
                                                        ' start, with no stamp between them, is marked as
                                                        ' overtime overrun.
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.Straordinario
                                                End Select

                                            Case TipoTurno.FinePausa
                                                'viene dopo
                                                Select Case KeyCorr.Value.Tipo
                                                    Case TipoCalcPres.Entrata
                                                        'controllo la tolleranza
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' A return stamp after the break end is a late
                                                            ' return, counted as absence unless within
                                                            ' TolleranzaInAftPause.
                                                            Tolleranza = TipoTolleranza.InAftPause
                                                            Sforo = TipoSforo.Assenza
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                            ' A return 4 minutes after the break end with
                                                            ' tolerance 5 is forgiven.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaInAftPausa Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' The late return stamp is moved back onto the break
                                                                    ' end.
                                                                    Eff = dictEff(Key.Key)
                                                                    Eff.Orario = KeyPrec.Value.Orario
                                                                    dictEff(Key.Key) = Eff
                                                                    dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                    KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If
                                                            Else
                                                                'applica regola arrotondamento se esiste
                                                                'se ritarda devono avere un arrotondamento positivo
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for a late return after the break end.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, 1, 2, 2, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaInAftPausa
                                                                        dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza

                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoCalcPres.Uscita
                                                        'presenza
                                                        RisCorr = RisultatoPresenza.Presenza
                                                    Case TipoCalcPres.Turno
                                                        'presenza
                                                        RisCorr = RisultatoPresenza.Presenza
                                                End Select

                                            Case TipoTurno.Uscita
                                                'uscita del turno
                                                'viene dopo
                                                Select Case KeyCorr.Value.Tipo
                                                    Case TipoCalcPres.Entrata
                                                        'errore... presenza interrotta
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.MancaTimbr
                                                    Case TipoCalcPres.Uscita
                                                        'verifica la tolleranza
                                                        If If(ObjTurno.Codice, "").Trim <> "" Then
                                                            ' An exit stamp after the shift end is overtime
                                                            ' unless within TolleranzaOutAft.
                                                            Tolleranza = TipoTolleranza.OutAft
                                                            Sforo = TipoSforo.Straordinario
                                                            RisCorr = RisultatoPresenza.Sforo

                                                            dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                            dtNewOraArrotondataPrec = KeyPrec.Value.Orario

                                                            ' A shift end at 17:00 with an exit at 17:06 and
                                                            ' TolleranzaOutAft 10 gives 6 ≤ 10, so the exit is
                                                            ' pulled back to 17:00 and no overtime remains.
                                                            If KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes <= ObjTurno.TolleranzaOutAft Then
                                                                RisCorr = RisultatoPresenza.Presenza
                                                                Sforo = TipoSforo.Nessuno

                                                                If TrimTolleranze Then
                                                                    ' The late exit stamp is moved back onto the shift
                                                                    ' end in dictEff.
                                                                    Eff = dictEff(Key.Key)
                                                                    Eff.Orario = KeyPrec.Value.Orario
                                                                    dictEff(Key.Key) = Eff
                                                                    dtOraTurnoTrimmedSuccOrg = KeyCorr.Value.Orario
                                                                    KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(Key.Key, Eff)

                                                                    VaETrimmatoTolleranza = True
                                                                End If
                                                            Else
                                                                'arrotondamento
                                                                If ApplicaRegoleArr Then
                                                                    ' Lookup for a late exit with the overtime minutes.
                                                                    RegolaArr = CalcolaRegolaArrotondamento_DBTABLE(DBRegArr, Data.DayOfWeek, Dipendente, ObjSquadra.Codice, -1, 2, 1, KeyCorr.Value.Orario.Subtract(KeyPrec.Value.Orario).TotalMinutes)
                                                                    If RegolaArr.Chiave > 0 Then
                                                                        'devo applicare la tolleranza
                                                                        MinTolleranzaPrec = ObjTurno.TolleranzaOutAft
                                                                        dtNewOraArrotondataSucc = KeyCorr.Value.Orario
                                                                        dtNewOraArrotondataPrec = KeyPrec.Value.Orario
                                                                    End If
                                                                    RisCorr = RisultatoPresenza.Sforo
                                                                    RisPrec = RisultatoPresenza.Presenza
                                                                End If
                                                            End If
                                                        End If
                                                    Case TipoCalcPres.Turno
                                                        ' Two shift boundaries in a row after the shift end,
                                                        ' inside a presence, cannot be paired.
                                                        RisCorr = RisultatoPresenza.Sforo
                                                        Sforo = TipoSforo.MancaTimbr

                                                End Select
                                        End Select

                                End Select

                            Case Else
                                'Errore in orario
                                RisCorr = RisultatoPresenza.Sforo
                                Sforo = TipoSforo.MancaTimbr
                        End Select

                        'uniformo gli orari se sono stati trimmati
                        If VaETrimmatoTolleranza Then
                            ' Both ends are reloaded from dictEff so that Inizio and Fine and the
                            ' key types reflect any trim made above.
                            KeyPrec = New KeyValuePair(Of String, CalcoloPresenza)(KeyPrec.Key, dictEff(KeyPrec.Key))
                            KeyCorr = New KeyValuePair(Of String, CalcoloPresenza)(KeyCorr.Key, dictEff(KeyCorr.Key))
                        End If

                        'tratto la presenza
                        Dim Pausa As Boolean = False
                        ' A pair collapsed to the same instant, usually by a tolerance trim, is
                        ' forced to Presenza. Whether it had been break presence is kept in Pausa,
                        ' which is stored as SommaOreTrim.
                        If KeyPrec.Value.Orario = KeyCorr.Value.Orario Then
                            Pausa = (RisCorr = RisultatoPresenza.PresenzaPausa)
                            RisCorr = RisultatoPresenza.Presenza
                        End If

                        ' A "[_]" marker means the time is a shift time (Teorico). Any other key,
                        ' including inserted "[E]" keys, counts as effective.
                        If KeyPrec.Key.Contains("[_]") Then
                            TipoOraInPrec = TipoOrario.Teorico
                        Else
                            TipoOraInPrec = TipoOrario.Effettivo
                        End If

                        If KeyCorr.Key.Contains("[_]") Then
                            TipoOraInCorr = TipoOrario.Teorico
                        Else
                            TipoOraInCorr = TipoOrario.Effettivo
                        End If

                        'variabili da inserire nel risultato
                        Dim ChiaveRis As String = KeyPrec.Key.Replace("[_]", "").Replace("[E]", "") & "-" & KeyCorr.Key.Replace("[_]", "").Replace("[E]", "")
                        ' Default interval bounds. The rule block may replace them with the
                        ' rounded time or a shift time.
                        Dim Inizio As Date = KeyPrec.Value.Orario
                        Dim Fine As Date = KeyCorr.Value.Orario
                        Dim CodGiust As String = ""
                        Dim Abbuono As Boolean = False
                        Dim Appr As Approvazione = Approvazione.Nessuno

                        ' By default the next pair starts at the current entry. The Aft overrun
                        ' case in the rule block moves it to the inserted band end.
                        KeySucc = KeyCorr

                        ' Starts as the shift-side time and is replaced by the rounded time when a
                        ' rule applies. Only the tolerance warning uses it.
                        Dim NewDtOraSucc As Date = dtNewOraArrotondataPrec
                        Dim AvvisoToll As Boolean = False
                        ' An empty list sends the result to the single-record path below. The rule
                        ' block fills it with one band per time slot of the rounded span.
                        Dim ListaFasceApplicate As New List(Of Tuple(Of Date, Date, String))

                        '(30/09/2021) la regola deve applicarsi solo allo sforo
                        If ApplicaRegoleArr AndAlso RegolaArr.Chiave > 0 Then
                            'calcolo il nuovo orario in base alla regola di arrotondamento
                            Dim dtOraArrotondata As Date = CalcolaNuovoOrarioConRegola(RegolaArr, dtNewOraArrotondataSucc, dtNewOraArrotondataPrec, Tolleranza, MinTolleranzaPrec, dtOraTurnoTrimmedPrec)
                            ' Holder for a copied dictEff value used when a band boundary key has
                            ' to be inserted.
                            Dim New_KeyCorr As New CalcoloPresenza

                            ' The rounded time must format as a timestamp; an empty string aborts
                            ' the whole calculation through the Catch, which returns Nothing.
                            Dim strOraArrotondata As String = Utility.FormatDateTime(dtOraArrotondata, "yyyyMMddHHmmss")
                            If If(strOraArrotondata, "").Trim = "" Then
                                Throw New Exception("er_FormatDateTime_ORARIO")
                            End If

                            ' The same check for the shift-side time. strOraTurno is later used as
                            ' the end part of a result key.
                            Dim strOraTurno As String = Utility.FormatDateTime(dtOraTurnoTrimmedPrec, "yyyyMMddHHmmss")
                            If If(strOraTurno, "").Trim = "" Then
                                Throw New Exception("er_FormatDateTime_TURNO")
                            End If

                            NewDtOraSucc = dtOraArrotondata

                            ' Compares the stamp time with the rounded time for this tolerance
                            ' case to decide whether the record carries a tolerance warning.
                            AvvisoToll = RegolaArr.CalcolaAvviso(ObjTurno.Codice, dtNewOraArrotondataSucc, NewDtOraSucc, Tolleranza)

                            ' The band span runs from the shift time to the rounded time. When the
                            ' stamp is the right end, the span starts at the left end and stops at
                            ' the rounded time; when the stamp is the left end, it starts at the
                            ' rounded time and ends at the right end. For a shift start at 08:00
                            ' with a late stamp that rounds to 08:15, the span is 08:00–08:15.
                            Dim DtInizioTurnoPerFasce As Date = If(dtNewOraArrotondataSucc = KeyCorr.Value.Orario, KeyPrec.Value.Orario, dtOraArrotondata)
                            Dim DtFineTurnoPerFasce As Date = If(dtNewOraArrotondataSucc = KeyPrec.Value.Orario, KeyCorr.Value.Orario, dtOraArrotondata)

                            ' Splits the span into bands, each with its start, end and a
                            ' justification code. The holiday flag is passed so holiday bands can
                            ' get their own code.
                            ListaFasceApplicate = CalcolaFasceApplicazioneRegArr(DBData, DBDataTran, FestaLav.Chiave > 0, RegolaArr, DtInizioTurnoPerFasce, DtFineTurnoPerFasce)

                            ' Nothing from the band split aborts the calculation. The Catch then
                            ' logs it and returns Nothing.
                            If ListaFasceApplicate Is Nothing Then Throw New Exception("er_CalcolaFasceApplicazioneRegArr")

                            Dim FasciaDaConteggiare As Tuple(Of Date, Date, String) = Nothing

                            'devo trovare la giusta fascia da conteggiare
                            If dtNewOraArrotondataSucc = KeyCorr.Value.Orario Then
                                ' The stamp is the right end, so the band touching it is the last
                                ' one. An empty list makes Last throw, which the Catch turns into
                                ' Nothing.
                                FasciaDaConteggiare = ListaFasceApplicate.Last
                                Dim InizioDaInserire As String = FasciaDaConteggiare.Item1.ToString("yyyyMMddHHmmss")
                                Dim FineDaInserire As String = FasciaDaConteggiare.Item2.ToString("yyyyMMddHHmmss")
                                ' Inserts the band end as a new "[E]" entry cloned from the
                                ' current entry. It is not walked by this loop, but it can become
                                ' the next KeyPrec and it stays in the caller's dictionary.
                                If Not dictEff.ContainsKey(FineDaInserire & "[E]") Then
                                    'la devo inserire
                                    New_KeyCorr = dictEff(KeyCorr.Key)
                                    New_KeyCorr.Orario = FasciaDaConteggiare.Item2
                                    dictEff.Add(FineDaInserire & "[E]", New_KeyCorr)

                                End If

                                ' The main interval ends at the real stamp unless the checks below
                                ' pull it back to a shift time.
                                Fine = KeyCorr.Value.Orario

                                ' The rounded time lies past the stamp, so the last band becomes
                                ' its own overrun record from the rule. Its justification code is
                                ' used only for the "Aft" tolerance kinds.
                                If dtOraArrotondata > KeyCorr.Value.Orario Then
                                    'presenza interrotta in orario
                                    'Straordinario
                                    Dim ChiaveRisRegola As String = InizioDaInserire & "-" & FineDaInserire
                                    ' A record already created by a rule for this key is kept as
                                    ' is. Only a record from another origin is overwritten.
                                    If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                        dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = FasciaDaConteggiare.Item1,
                                                         .InizioTrim = FasciaDaConteggiare.Item1,
                                                         .TipoInizio = TipoOraInCorr,
                                                         .SommaOreTrim = Pausa,
                                                         .Fine = FasciaDaConteggiare.Item2,
                                                         .TipoFine = TipoOrario.Teorico,
                                                         .Risultato = RisultatoPresenza.Sforo,
                                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                                         .Osservazioni = Osservazioni,
                                                         .CodGiustif = If(Tolleranza = TipoTolleranza.InAft OrElse
                                                                        Tolleranza = TipoTolleranza.OutAft OrElse
                                                                        Tolleranza = TipoTolleranza.InAftPause OrElse
                                                                        Tolleranza = TipoTolleranza.OutAftPause,
                                                                        FasciaDaConteggiare.Item3, ""),
                                                         .KTimbrInizio = 0,
                                                         .KTimbrFine = KeyCorr.Value.KTimbr,
                                                         .TipoTurnoI = TipoTurno.Nessuno,
                                                         .TipoCalcI = TipoCalcPres.Turno,
                                                         .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                                         .TipoCalcF = KeyCorr.Value.Tipo,
                                                         .TipoTimbrI = TipoTimbratura.Nessuno,
                                                         .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                                         .Origine = OriRisPres.RegolaArr,
                                                         .TipoToll = Tolleranza,
                                                         .TipoSf = Sforo,
                                                         .SpanCollegati = True,
                                                         .AvvisoTollernza = AvvisoToll,
                                                         .Approvato = RegolaArr.CalcolaStatoApprovazione})
                                    Else
                                        ' Overwrites only the end-side fields of the existing
                                        ' record, keeping its start, so it extends to the band
                                        ' end.
                                        If dictRis(ChiaveRisRegola).Origine <> OriRisPres.RegolaArr Then
                                            Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                            x.Fine = FasciaDaConteggiare.Item2
                                            x.TipoFine = TipoOrario.Teorico
                                            x.Risultato = RisultatoPresenza.Sforo
                                            x.CodTurno = If(ObjTurno.Codice, "").Trim
                                            x.UsaXCalcolo = ApplicaRegoleArr2
                                            x.Osservazioni = Osservazioni
                                            x.CodGiustif = If(Tolleranza = TipoTolleranza.InAft OrElse
                                                            Tolleranza = TipoTolleranza.OutAft OrElse
                                                            Tolleranza = TipoTolleranza.InAftPause OrElse
                                                            Tolleranza = TipoTolleranza.OutAftPause,
                                                            FasciaDaConteggiare.Item3, "")
                                            x.KTimbrInizio = 0
                                            x.TipoTurnoF = TipoTurno.Nessuno
                                            x.TipoCalcF = TipoCalcPres.Turno
                                            x.TipoTimbrF = TipoTimbratura.Nessuno
                                            x.Origine = OriRisPres.RegolaArr
                                            x.TipoToll = Tolleranza
                                            x.TipoSf = Sforo
                                            x.SpanCollegati = True
                                            x.AvvisoTollernza = AvvisoToll
                                            x.Approvato = RegolaArr.CalcolaStatoApprovazione
                                            dictRis(ChiaveRisRegola) = x
                                        End If
                                    End If

                                    ' For the "Aft" kinds the overrun is charged as Sforo, and the
                                    ' next pair starts from the inserted band end and not from the
                                    ' stamp.
                                    If Tolleranza = TipoTolleranza.InAft OrElse
                                        Tolleranza = TipoTolleranza.OutAft OrElse
                                        Tolleranza = TipoTolleranza.InAftPause OrElse
                                        Tolleranza = TipoTolleranza.OutAftPause Then
                                        ' ho uno straordinario
                                        RisPrec = RisultatoPresenza.Sforo
                                        ' Reads the inserted or already existing band-end entry.
                                        ' This relies on the insertion just above having placed
                                        ' that key.
                                        KeySucc = New KeyValuePair(Of String, CalcoloPresenza)(FineDaInserire & "[E]", dictEff(FineDaInserire & "[E]"))
                                    End If

                                    ' If the stamp lies past the shift-side time, a second rule
                                    ' record is added from the left end to that shift time, and
                                    ' the main interval is cut back to end there.
                                    If KeyCorr.Value.Orario > dtOraTurnoTrimmedPrec Then
                                        'turno che schizza...
                                        ChiaveRisRegola = KeyPrec.Key.Replace("[_]", "").Replace("[E]", "") & "-" & strOraTurno
                                        If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = dtOraTurnoTrimmedPrec,
                                                         .TipoInizio = TipoOrario.Teorico,
                                                         .Fine = KeyCorr.Value.Orario,
                                                         .FineTrim = dtOraTurnoTrimmedSuccOrg,
                                                         .SommaOreTrim = Pausa,
                                                         .TipoFine = TipoOraInCorr,
                                                         .Risultato = RisultatoPresenza.Sforo,
                                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                                         .Osservazioni = Osservazioni,
                                                         .CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0),
                                                         .AbbuonoRegArr = RegolaArr.Abbuono,
                                                         .KTimbrInizio = KeyPrec.Value.KTimbr,
                                                         .KTimbrFine = KeyCorr.Value.KTimbr,
                                                         .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                                         .TipoCalcI = KeyPrec.Value.Tipo,
                                                         .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                                         .TipoCalcF = KeyCorr.Value.Tipo,
                                                         .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                                         .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                                         .Origine = OriRisPres.RegolaArr,
                                                         .TipoToll = Tolleranza,
                                                         .TipoSf = Sforo,
                                                         .SpanCollegati = True,
                                                         .AvvisoTollernza = AvvisoToll,
                                                         .Approvato = RegolaArr.CalcolaStatoApprovazione})
                                        Else
                                            If dictRis(ChiaveRisRegola).Origine <> OriRisPres.RegolaArr Then
                                                Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                                x.Inizio = dtOraTurnoTrimmedPrec
                                                x.TipoInizio = TipoOrario.Teorico
                                                x.Risultato = RisultatoPresenza.Sforo
                                                x.CodTurno = If(ObjTurno.Codice, "").Trim
                                                x.UsaXCalcolo = ApplicaRegoleArr2
                                                x.Osservazioni = Osservazioni
                                                x.CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0)
                                                x.AbbuonoRegArr = RegolaArr.Abbuono
                                                x.KTimbrInizio = KeyPrec.Value.KTimbr
                                                x.TipoTurnoI = KeyPrec.Value.TipoTurno
                                                x.TipoCalcI = KeyPrec.Value.Tipo
                                                x.TipoTimbrI = KeyPrec.Value.TipoTimbr
                                                x.Origine = OriRisPres.RegolaArr
                                                x.TipoToll = Tolleranza
                                                x.TipoSf = Sforo
                                                x.SpanCollegati = True
                                                x.AvvisoTollernza = AvvisoToll
                                                x.Approvato = RegolaArr.CalcolaStatoApprovazione
                                                dictRis(ChiaveRisRegola) = x
                                            End If
                                        End If
                                        ' The main interval now ends at the shift time, so its end
                                        ' type becomes Teorico.
                                        Fine = dtOraTurnoTrimmedPrec
                                        TipoOraInCorr = TipoOrario.Teorico
                                    End If

                                    ' The rule's write-off and approval state are carried into the
                                    ' main record built below.
                                    Abbuono = RegolaArr.Abbuono
                                    Appr = RegolaArr.CalcolaStatoApprovazione

                                ElseIf dtOraArrotondata < KeyCorr.Value.Orario Then
                                    ' The rounded time falls before the stamp, so the main
                                    ' interval stops at the rounded time and the rest becomes a
                                    ' separate record keyed from the band end to the stamp.
                                    Fine = dtOraArrotondata

                                    ' Unlike the sibling branches, an existing record under this
                                    ' key is overwritten below whatever its Origine.
                                    Dim ChiaveRisRegola As String = FineDaInserire & "-" & KeyCorr.Key.Replace("[_]", "").Replace("[E]", "")
                                    If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                        ' With trimming on and an "Aft" kind, the remainder is
                                        ' stored as a zero-length Presenza at the stamp that keeps
                                        ' the untrimmed time. Otherwise it is an overrun from the
                                        ' band end to the stamp.
                                        If TrimTolleranze AndAlso (Tolleranza = TipoTolleranza.InAft OrElse
                                                        Tolleranza = TipoTolleranza.OutAft OrElse
                                                        Tolleranza = TipoTolleranza.InAftPause OrElse
                                                        Tolleranza = TipoTolleranza.OutAftPause) Then

                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = KeyCorr.Value.Orario,
                                                     .InizioTrim = dtOraTurnoTrimmedSuccOrg,
                                                     .TipoInizio = TipoOrario.Teorico,
                                                     .Fine = KeyCorr.Value.Orario,
                                                     .FineTrim = dtOraTurnoTrimmedSuccOrg,
                                                     .TipoFine = TipoOraInCorr,
                                                     .SommaOreTrim = Pausa,
                                                     .Risultato = RisultatoPresenza.Presenza,
                                                     .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                     .UsaXCalcolo = ApplicaRegoleArr2,
                                                     .Osservazioni = Osservazioni,
                                                     .CodGiustif = "",
                                                     .KTimbrInizio = KeyCorr.Value.KTimbr,
                                                     .KTimbrFine = KeyCorr.Value.KTimbr,
                                                     .TipoTurnoI = KeyCorr.Value.TipoTurno,
                                                     .TipoCalcI = KeyCorr.Value.Tipo,
                                                     .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                                     .TipoCalcF = KeyCorr.Value.Tipo,
                                                     .TipoTimbrI = KeyCorr.Value.TipoTimbr,
                                                     .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                                     .Origine = OriRisPres.RegolaArr,
                                                     .TipoToll = Tolleranza,
                                                     .TipoSf = TipoSforo.Nessuno,
                                                     .SpanCollegati = True,
                                                     .AvvisoTollernza = AvvisoToll})

                                        Else
                                            ' The overrun remainder runs from the band end to the
                                            ' stamp, with no shift-side stamp information at its
                                            ' start.
                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = FasciaDaConteggiare.Item2,
                                                 .TipoInizio = TipoOrario.Teorico,
                                                 .Fine = KeyCorr.Value.Orario,
                                                 .FineTrim = dtOraTurnoTrimmedSuccOrg,
                                                 .TipoFine = TipoOraInCorr,
                                                 .SommaOreTrim = Pausa,
                                                 .Risultato = RisultatoPresenza.Sforo,
                                                 .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                 .UsaXCalcolo = ApplicaRegoleArr2,
                                                 .Osservazioni = Osservazioni,
                                                 .CodGiustif = "",
                                                 .KTimbrInizio = 0,
                                                 .KTimbrFine = KeyCorr.Value.KTimbr,
                                                 .TipoTurnoI = TipoTurno.Nessuno,
                                                 .TipoCalcI = TipoCalcPres.Turno,
                                                 .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                                 .TipoCalcF = KeyCorr.Value.Tipo,
                                                 .TipoTimbrI = TipoTimbratura.Nessuno,
                                                 .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                                 .Origine = OriRisPres.RegolaArr,
                                                 .TipoToll = Tolleranza,
                                                 .TipoSf = Sforo,
                                                 .SpanCollegati = True,
                                                 .AvvisoTollernza = AvvisoToll})

                                        End If
                                    Else
                                        ' Updates the existing remainder record with the same two
                                        ' alternatives used when it is created. For the overrun
                                        ' case the start becomes the rounded time and not the band
                                        ' end.
                                        Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                        If TrimTolleranze AndAlso (Tolleranza = TipoTolleranza.InAft OrElse
                                                        Tolleranza = TipoTolleranza.OutAft OrElse
                                                        Tolleranza = TipoTolleranza.InAftPause OrElse
                                                        Tolleranza = TipoTolleranza.OutAftPause) Then

                                            x.Inizio = KeyCorr.Value.Orario
                                            x.InizioTrim = dtOraTurnoTrimmedSuccOrg
                                            x.TipoInizio = TipoOrario.Teorico
                                            x.Risultato = RisultatoPresenza.Presenza
                                            x.CodTurno = If(ObjTurno.Codice, "").Trim
                                            x.UsaXCalcolo = ApplicaRegoleArr2
                                            x.Osservazioni = Osservazioni
                                            x.CodGiustif = ""
                                            x.KTimbrInizio = KeyCorr.Value.KTimbr
                                            x.TipoTurnoI = KeyCorr.Value.TipoTurno
                                            x.TipoCalcI = KeyCorr.Value.Tipo
                                            x.TipoTimbrI = KeyCorr.Value.TipoTimbr
                                            x.Origine = OriRisPres.RegolaArr
                                            x.TipoToll = Tolleranza
                                            x.TipoSf = TipoSforo.Nessuno
                                            x.SpanCollegati = True
                                            x.AvvisoTollernza = AvvisoToll
                                        Else
                                            x.Inizio = dtOraArrotondata
                                            x.TipoInizio = TipoOrario.Teorico
                                            x.Risultato = RisultatoPresenza.Sforo
                                            x.CodTurno = If(ObjTurno.Codice, "").Trim
                                            x.UsaXCalcolo = ApplicaRegoleArr2
                                            x.Osservazioni = Osservazioni
                                            x.CodGiustif = ""
                                            x.KTimbrInizio = 0
                                            x.TipoTurnoI = TipoTurno.Nessuno
                                            x.TipoCalcI = TipoCalcPres.Turno
                                            x.TipoTimbrI = TipoTimbratura.Nessuno
                                            x.Origine = OriRisPres.RegolaArr
                                            x.TipoToll = Tolleranza
                                            x.TipoSf = Sforo
                                            x.SpanCollegati = True
                                            x.AvvisoTollernza = AvvisoToll
                                        End If
                                        dictRis(ChiaveRisRegola) = x
                                    End If

                                    Abbuono = RegolaArr.Abbuono
                                    Appr = RegolaArr.CalcolaStatoApprovazione

                                Else
                                    ' The rounded time equals the stamp: no extra record is needed
                                    ' and the pair itself becomes Sforo with the rule's write-off
                                    ' and approval.
                                    Abbuono = RegolaArr.Abbuono
                                    RisPrec = RisultatoPresenza.Sforo
                                    Appr = RegolaArr.CalcolaStatoApprovazione
                                End If

                            ElseIf dtNewOraArrotondataSucc = KeyPrec.Value.Orario Then
                                'se prec è fuori turno lo scorro nel corridoio successivo...
                                FasciaDaConteggiare = ListaFasceApplicate(0)

                                ' The stamp is the left end, so the first band, touching it, is
                                ' used. An empty list makes the index lookup throw, which the
                                ' Catch handles.
                                Dim InizioDaInserire As String = FasciaDaConteggiare.Item1.ToString("yyyyMMddHHmmss")
                                Dim FineDaInserire As String = FasciaDaConteggiare.Item2.ToString("yyyyMMddHHmmss")

                                ' Inserts the band start as a new "[E]" entry cloned from the
                                ' previous entry, timed at the rounded value.
                                If Not dictEff.ContainsKey(InizioDaInserire & "[E]") Then
                                    'la devo inserire
                                    New_KeyCorr = dictEff(KeyPrec.Key)
                                    New_KeyCorr.Orario = dtOraArrotondata
                                    dictEff.Add(InizioDaInserire & "[E]", New_KeyCorr)

                                End If

                                ' The main interval starts at the rounded time, not at the early
                                ' stamp.
                                Inizio = dtOraArrotondata

                                ' The stamp lies before the rounded time, so the part from the
                                ' stamp to the first band becomes a separate record.
                                If KeyPrec.Value.Orario < dtOraArrotondata Then

                                    'presenza interrotta inizio lavoro
                                    Inizio = dtOraArrotondata

                                    Dim ChiaveRisRegola As String = KeyPrec.Key.Replace("[_]", "").Replace("[E]", "") & "-" & InizioDaInserire
                                    If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                        ' With trimming on and a "Bef" kind, the leading part is
                                        ' stored as zero-length Presenza at the stamp, keeping its
                                        ' untrimmed time. Otherwise it is an overrun ending at the
                                        ' band start.
                                        If TrimTolleranze AndAlso (Tolleranza = TipoTolleranza.InBef OrElse
                                                Tolleranza = TipoTolleranza.OutBef OrElse
                                                Tolleranza = TipoTolleranza.InBefPause OrElse
                                                Tolleranza = TipoTolleranza.OutBefPause) Then
                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = KeyPrec.Value.Orario,
                                                         .InizioTrim = dtOraTurnoTrimmedPrecOrg,
                                                         .TipoInizio = TipoOraInPrec,
                                                         .Fine = KeyPrec.Value.Orario,
                                                         .FineTrim = dtOraTurnoTrimmedPrecOrg,
                                                         .SommaOreTrim = Pausa,
                                                         .TipoFine = TipoOrario.Teorico,
                                                         .Risultato = RisultatoPresenza.Presenza,
                                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                                         .Osservazioni = Osservazioni,
                                                         .CodGiustif = "",
                                                         .KTimbrInizio = KeyPrec.Value.KTimbr,
                                                         .KTimbrFine = KeyPrec.Value.KTimbr,
                                                         .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                                         .TipoCalcI = KeyPrec.Value.Tipo,
                                                         .TipoTurnoF = KeyPrec.Value.TipoTurno,
                                                         .TipoCalcF = KeyPrec.Value.Tipo,
                                                         .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                                         .TipoTimbrF = KeyPrec.Value.TipoTimbr,
                                                         .Origine = OriRisPres.RegolaArr,
                                                         .TipoToll = Tolleranza,
                                                         .TipoSf = TipoSforo.Nessuno,
                                                         .SpanCollegati = True,
                                                         .AvvisoTollernza = AvvisoToll})

                                        Else
                                            ' Leading overrun from the stamp to the first band
                                            ' start; its end has no stamp behind it, so KTimbrFine
                                            ' is 0.
                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = KeyPrec.Value.Orario,
                                                                   .InizioTrim = dtOraTurnoTrimmedPrecOrg,
                                                                   .TipoInizio = TipoOraInPrec,
                                                                   .Fine = FasciaDaConteggiare.Item1,
                                                                   .TipoFine = TipoOrario.Teorico,
                                                                   .Risultato = RisultatoPresenza.Sforo,
                                                                   .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                                   .UsaXCalcolo = ApplicaRegoleArr2,
                                                                   .Osservazioni = Osservazioni,
                                                                   .CodGiustif = "",
                                                                   .KTimbrInizio = KeyPrec.Value.KTimbr,
                                                                   .KTimbrFine = 0,
                                                                   .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                                                   .TipoCalcI = KeyPrec.Value.Tipo,
                                                                   .TipoTurnoF = TipoTurno.Nessuno,
                                                                   .TipoCalcF = TipoCalcPres.Turno,
                                                                   .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                                                   .TipoTimbrF = TipoTimbratura.Nessuno,
                                                                   .Origine = OriRisPres.RegolaArr,
                                                                   .TipoToll = Tolleranza,
                                                                   .TipoSf = Sforo,
                                                                   .SpanCollegati = True,
                                                                   .AvvisoTollernza = AvvisoToll})

                                        End If
                                    Else
                                        ' Only a record from another origin is rewritten; a record
                                        ' a rule already produced for this key is left as is.
                                        If dictRis(ChiaveRisRegola).Origine <> OriRisPres.RegolaArr Then
                                            Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                            If TrimTolleranze AndAlso (Tolleranza = TipoTolleranza.InBef OrElse
                                                    Tolleranza = TipoTolleranza.OutBef OrElse
                                                    Tolleranza = TipoTolleranza.InBefPause OrElse
                                                    Tolleranza = TipoTolleranza.OutBefPause) Then
                                                x.Fine = KeyPrec.Value.Orario
                                                x.FineTrim = dtOraTurnoTrimmedPrecOrg
                                                x.TipoFine = TipoOrario.Teorico
                                                x.Risultato = RisultatoPresenza.Presenza
                                                x.CodTurno = If(ObjTurno.Codice, "").Trim
                                                x.UsaXCalcolo = ApplicaRegoleArr2
                                                x.Osservazioni = Osservazioni
                                                x.CodGiustif = ""
                                                x.KTimbrFine = KeyPrec.Value.KTimbr
                                                x.TipoTurnoF = KeyPrec.Value.TipoTurno
                                                x.TipoCalcF = KeyPrec.Value.Tipo
                                                x.TipoTimbrF = KeyPrec.Value.TipoTimbr
                                                x.Origine = OriRisPres.RegolaArr
                                                x.TipoToll = Tolleranza
                                                x.TipoSf = TipoSforo.Nessuno
                                                x.SpanCollegati = True
                                                x.AvvisoTollernza = AvvisoToll
                                            Else
                                                x.Fine = FasciaDaConteggiare.Item1
                                                x.TipoFine = TipoOrario.Teorico
                                                x.Risultato = RisultatoPresenza.Sforo
                                                x.CodTurno = If(ObjTurno.Codice, "").Trim
                                                x.UsaXCalcolo = ApplicaRegoleArr2
                                                x.Osservazioni = Osservazioni
                                                x.CodGiustif = ""
                                                x.KTimbrFine = 0
                                                x.TipoTurnoF = TipoTurno.Nessuno
                                                x.TipoCalcF = TipoCalcPres.Turno
                                                x.TipoTimbrF = TipoTimbratura.Nessuno
                                                x.Origine = OriRisPres.RegolaArr
                                                x.TipoToll = Tolleranza
                                                x.TipoSf = Sforo
                                                x.SpanCollegati = True
                                                x.AvvisoTollernza = AvvisoToll
                                            End If
                                            dictRis(ChiaveRisRegola) = x
                                        End If
                                    End If

                                    ' The rule's write-off and approval go to the main record.
                                    Abbuono = RegolaArr.Abbuono
                                    Appr = RegolaArr.CalcolaStatoApprovazione

                                ElseIf dtOraArrotondata < KeyPrec.Value.Orario Then
                                    ' The rounded time falls before the stamp, so the main
                                    ' interval starts at the real stamp and a rule record covers
                                    ' the gap from the band start up to it.
                                    Inizio = KeyPrec.Value.Orario

                                    ' Key from the band start to the previous entry, with markers
                                    ' stripped as for every result key.
                                    Dim ChiaveRisRegola As String = InizioDaInserire & "-" & KeyPrec.Key.Replace("[_]", "").Replace("[E]", "")
                                    If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                        dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = FasciaDaConteggiare.Item1,
                                                     .TipoInizio = TipoOrario.Teorico,
                                                     .Fine = KeyPrec.Value.Orario,
                                                     .FineTrim = dtOraTurnoTrimmedPrecOrg,
                                                     .TipoFine = TipoOraInPrec,
                                                     .SommaOreTrim = Pausa,
                                                     .Risultato = RisultatoPresenza.Sforo,
                                                     .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                     .UsaXCalcolo = ApplicaRegoleArr2,
                                                     .Osservazioni = Osservazioni,
                                                     .CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0),
                                                     .AbbuonoRegArr = RegolaArr.Abbuono,
                                                     .KTimbrInizio = 0,
                                                     .KTimbrFine = KeyPrec.Value.KTimbr,
                                                     .TipoTurnoI = TipoTurno.Nessuno,
                                                     .TipoCalcI = TipoCalcPres.Turno,
                                                     .TipoTurnoF = KeyPrec.Value.TipoTurno,
                                                     .TipoCalcF = KeyPrec.Value.Tipo,
                                                     .TipoTimbrI = TipoTimbratura.Nessuno,
                                                     .TipoTimbrF = KeyPrec.Value.TipoTimbr,
                                                     .Origine = OriRisPres.RegolaArr,
                                                     .TipoToll = Tolleranza,
                                                     .TipoSf = Sforo,
                                                     .SpanCollegati = True,
                                                     .AvvisoTollernza = AvvisoToll,
                                                     .Approvato = RegolaArr.CalcolaStatoApprovazione})
                                    Else
                                        ' Rewrites only the start-side fields of a record from
                                        ' another origin so that it begins at the band start.
                                        If dictRis(ChiaveRisRegola).Origine <> OriRisPres.RegolaArr Then
                                            Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                            x.Inizio = FasciaDaConteggiare.Item1
                                            x.TipoInizio = TipoOrario.Teorico
                                            x.Risultato = RisultatoPresenza.Sforo
                                            x.CodTurno = If(ObjTurno.Codice, "").Trim
                                            x.UsaXCalcolo = ApplicaRegoleArr2
                                            x.Osservazioni = Osservazioni
                                            x.CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0)
                                            x.AbbuonoRegArr = RegolaArr.Abbuono
                                            x.KTimbrInizio = 0
                                            x.TipoTurnoI = TipoTurno.Nessuno
                                            x.TipoCalcI = TipoCalcPres.Turno
                                            x.TipoTimbrI = TipoTimbratura.Nessuno
                                            x.Origine = OriRisPres.RegolaArr
                                            x.TipoToll = Tolleranza
                                            x.TipoSf = Sforo
                                            x.SpanCollegati = True
                                            x.AvvisoTollernza = AvvisoToll
                                            x.Approvato = RegolaArr.CalcolaStatoApprovazione
                                            dictRis(ChiaveRisRegola) = x
                                        End If
                                    End If

                                    ' The rule data now sits in the separate record, so the main
                                    ' record starts clear and gets it back only if the shift-time
                                    ' split below happens.
                                    CodGiust = ""
                                    Abbuono = False
                                    Appr = Approvazione.Nessuno

                                    ' If the stamp lies before the shift-side time, the part from
                                    ' the stamp to that time is split into its own rule record,
                                    ' and the main interval moves its start to the shift time.
                                    If KeyPrec.Value.Orario < dtOraTurnoTrimmedPrec Then
                                        ChiaveRisRegola = KeyPrec.Key.Replace("[_]", "").Replace("[E]", "") & "-" & strOraTurno
                                        If Not dictRis.ContainsKey(ChiaveRisRegola) Then
                                            dictRis.Add(ChiaveRisRegola, New CalcoloRisPresenza() With {.Inizio = KeyPrec.Value.Orario,
                                                         .InizioTrim = dtOraTurnoTrimmedPrecOrg,
                                                         .TipoInizio = TipoOraInPrec,
                                                         .Fine = dtOraTurnoTrimmedPrec,
                                                         .TipoFine = TipoOrario.Teorico,
                                                         .Risultato = RisultatoPresenza.Sforo,
                                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                                         .Osservazioni = Osservazioni,
                                                         .CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0),
                                                         .AbbuonoRegArr = RegolaArr.Abbuono,
                                                         .KTimbrInizio = KeyPrec.Value.KTimbr,
                                                         .KTimbrFine = KeyCorr.Value.KTimbr,
                                                         .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                                         .TipoCalcI = KeyPrec.Value.Tipo,
                                                         .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                                         .TipoCalcF = KeyCorr.Value.Tipo,
                                                         .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                                         .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                                         .Origine = OriRisPres.RegolaArr,
                                                         .TipoToll = Tolleranza,
                                                         .TipoSf = Sforo,
                                                         .SpanCollegati = True,
                                                         .AvvisoTollernza = AvvisoToll,
                                                         .Approvato = RegolaArr.CalcolaStatoApprovazione})
                                        Else
                                            If dictRis(ChiaveRisRegola).Origine <> OriRisPres.RegolaArr Then
                                                Dim x As CalcoloRisPresenza = dictRis(ChiaveRisRegola)
                                                x.Fine = dtOraTurnoTrimmedPrec
                                                x.TipoFine = TipoOrario.Teorico
                                                x.Risultato = RisultatoPresenza.Sforo
                                                x.CodTurno = If(ObjTurno.Codice, "").Trim
                                                x.UsaXCalcolo = ApplicaRegoleArr2
                                                x.Osservazioni = Osservazioni
                                                x.CodGiustif = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0)
                                                x.AbbuonoRegArr = RegolaArr.Abbuono
                                                x.KTimbrFine = KeyCorr.Value.KTimbr
                                                x.TipoTurnoF = KeyCorr.Value.TipoTurno
                                                x.TipoCalcF = KeyCorr.Value.Tipo
                                                x.TipoTimbrF = KeyCorr.Value.TipoTimbr
                                                x.Origine = OriRisPres.RegolaArr
                                                x.TipoToll = Tolleranza
                                                x.TipoSf = Sforo
                                                x.SpanCollegati = True
                                                x.AvvisoTollernza = AvvisoToll
                                                x.Approvato = RegolaArr.CalcolaStatoApprovazione
                                                dictRis(ChiaveRisRegola) = x
                                            End If
                                        End If
                                        ' The main interval now starts at a shift time, so its
                                        ' start type becomes Teorico and it carries the rule's
                                        ' justification.
                                        Inizio = dtOraTurnoTrimmedPrec
                                        TipoOraInPrec = TipoOrario.Teorico
                                        CodGiust = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0)
                                        Abbuono = RegolaArr.Abbuono
                                        Appr = RegolaArr.CalcolaStatoApprovazione
                                    End If
                                Else
                                    ' The rounded time equals the stamp: the pair itself takes the
                                    ' rule's justification, write-off and approval and becomes
                                    ' Sforo.
                                    CodGiust = RegolaArr.CalcolaGiustificativo(FestaLav.Chiave > 0)
                                    Abbuono = RegolaArr.Abbuono
                                    RisPrec = RisultatoPresenza.Sforo
                                    Appr = RegolaArr.CalcolaStatoApprovazione
                                End If
                            End If

                            ' The rule outcome replaces the tolerance classification. This is the
                            ' only place RisPrec reaches the stored result.
                            RisCorr = RisPrec
                        End If

                        'inserisco il risultato nella tabella
                        If ListaFasceApplicate.Count > 0 Then
                            ' With bands, one record per band replaces the single pair record,
                            ' each with its own justification code. Keys already present are
                            ' skipped, so an earlier record for the same band wins.
                            For Each Value In ListaFasceApplicate
                                ' ChiaveRis is reused here, so the plain pair key computed earlier
                                ' is not stored on this path.
                                ChiaveRis = Value.Item1.ToString("yyyyMMddHHmmss") & "-" & Value.Item2.ToString("yyyyMMddHHmmss")
                                If Not dictRis.ContainsKey(ChiaveRis) Then
                                    ' SpanCollegati marks records tied to a rule, except rules
                                    ' whose use is NoTurno.
                                    dictRis.Add(ChiaveRis, New CalcoloRisPresenza() With {.Inizio = Value.Item1,
                                         .InizioTrim = Value.Item1,
                                         .TipoInizio = TipoOraInPrec,
                                         .Fine = Value.Item2,
                                         .FineTrim = Value.Item2,
                                         .SommaOreTrim = Pausa,
                                         .TipoFine = TipoOraInCorr,
                                         .Risultato = RisCorr,
                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                         .Osservazioni = Osservazioni,
                                         .CodGiustif = Value.Item3,
                                         .AbbuonoRegArr = Abbuono,
                                         .KTimbrInizio = KeyPrec.Value.KTimbr,
                                         .KTimbrFine = KeyCorr.Value.KTimbr,
                                         .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                         .TipoCalcI = KeyPrec.Value.Tipo,
                                         .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                         .TipoCalcF = KeyCorr.Value.Tipo,
                                         .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                         .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                         .Origine = OriRisPres.ListaOrari,
                                         .TipoToll = Tolleranza,
                                         .TipoSf = Sforo,
                                         .SpanCollegati = ApplicaRegoleArr AndAlso RegolaArr.Chiave > 0 AndAlso (RegolaArr.Utilizzo <> TipoUsoRegola.NoTurno), .AvvisoTollernza = AvvisoToll, .Approvato = Appr})

                                End If
                            Next
                        Else
                            ' No bands: a single record for the pair, using the possibly adjusted
                            ' bounds and the original stamp times from trimming. An existing key
                            ' is not replaced.
                            If Not dictRis.ContainsKey(ChiaveRis) Then
                                dictRis.Add(ChiaveRis, New CalcoloRisPresenza() With {.Inizio = Inizio,
                                         .InizioTrim = dtOraTurnoTrimmedPrecOrg,
                                         .TipoInizio = TipoOraInPrec,
                                         .Fine = Fine,
                                         .FineTrim = dtOraTurnoTrimmedSuccOrg,
                                         .TipoFine = TipoOraInCorr,
                                         .SommaOreTrim = Pausa,
                                         .Risultato = RisCorr,
                                         .CodTurno = If(ObjTurno.Codice, "").Trim,
                                         .UsaXCalcolo = ApplicaRegoleArr2,
                                         .Osservazioni = Osservazioni,
                                         .CodGiustif = CodGiust,
                                         .AbbuonoRegArr = Abbuono,
                                         .KTimbrInizio = KeyPrec.Value.KTimbr,
                                         .KTimbrFine = KeyCorr.Value.KTimbr,
                                         .TipoTurnoI = KeyPrec.Value.TipoTurno,
                                         .TipoCalcI = KeyPrec.Value.Tipo,
                                         .TipoTurnoF = KeyCorr.Value.TipoTurno,
                                         .TipoCalcF = KeyCorr.Value.Tipo,
                                         .TipoTimbrI = KeyPrec.Value.TipoTimbr,
                                         .TipoTimbrF = KeyCorr.Value.TipoTimbr,
                                         .Origine = OriRisPres.ListaOrari,
                                         .TipoToll = Tolleranza,
                                         .TipoSf = Sforo,
                                         .SpanCollegati = ApplicaRegoleArr AndAlso RegolaArr.Chiave > 0 AndAlso (RegolaArr.Utilizzo <> TipoUsoRegola.NoTurno), .AvvisoTollernza = AvvisoToll, .Approvato = Appr})

                            End If
                        End If

                        'Aggiorno il KeyPrec con quello successivo
                        If Not (KeySucc.Value.Orario = KeyPrec.Value.Orario AndAlso KeySucc.Value.TipoTurno = 0 AndAlso KeySucc.Value.TipoTimbr = TipoTimbratura.Entrata) OrElse Not KeyPrec.Value.TipoTurno = TipoTurno.Uscita Then
                            ' KeyPrec moves on, except when the previous entry is a shift exit and
                            ' the next entry is an entry stamp at the same instant with a
                            ' TipoTurno of zero. In that case the shift exit stays as the left end
                            ' for the next pair.
                            KeyPrec = KeySucc
                        End If

                        ' The sum uses KeyCorr's Tipo; trimming changes only Orario, so the sum is
                        ' not affected.
                        CodOff = CodOff + KeyCorr.Value.Tipo
                    End If
                Next

                ' A non-zero final sum means a presence left open or unbalanced. The last result
                ' in key order is then marked as missing a stamp. The If guards a default KeyPrec
                ' whose key is Nothing.
                If CodOff <> 0 AndAlso If(KeyPrec.Key, "").Trim <> "" AndAlso dictRis.Keys.Count > 0 Then
                    'imposto l'ultima riga a risultato sforo per mancanza di timbrature
                    Dim UltimaChiave As String = dictRis.Keys.Last
                    ' The record is written back after editing, so the change is stored whether
                    ' CalcoloRisPresenza is a structure or a class.
                    Dim CalcoloRis As CalcoloRisPresenza = dictRis(UltimaChiave)
                    CalcoloRis.Risultato = RisultatoPresenza.Sforo
                    CalcoloRis.TipoSf = TipoSforo.MancaTimbr
                    dictRis(UltimaChiave) = CalcoloRis
                End If
            End If

            ' The empty input case arrives here with an empty dictionary, since the loop never
            ' ran.
            Return dictRis

        Catch ex As Exception
            ' Logs the error against the current user. Callers receive Nothing rather than a
            ' partial list.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
End Namespace
