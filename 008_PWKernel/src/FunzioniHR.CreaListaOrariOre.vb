' Turns one day's ordered clock events (dictEff, a sorted map of string keys to events) into
' consecutive labelled intervals for a shift that crosses midnight. The intervals are returned in
' a sorted map keyed "leftKey-rightKey". A single pass pairs each event with the one before it. It
' labels the span from a running sum of event Tipo values and the shift roles of both ends, counts
' attended hours against the crew's daily maximum and splits off the excess. Two later passes
' rework the result: one keeps only the unscheduled gap that best matches the planned break, and
' the other caps a trailing run of overrun at the crew's overtime limit.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Math

Partial Public Class FunzioniHR

#Region "CreaListaOrario per Ore ( Scavalco Notte )"
    ''' <summary>
    ''' Uses ObjSquadra.OreMaxGG, LimiteHHStr and GiustLimiteStr, ObjTurno.Codice, Osservazioni and
    ''' the planned break times. An entry of dictEff can have its Orario rewritten when a span is
    ''' cut at the daily maximum. An empty dictEff gives an empty result.
    ''' </summary>
    Private Function CreaListaOrari_ORE(ByRef DBData As OdbcConnection,
                                        ByRef DBDataTran As OdbcTransaction,
                                        ByVal Dipendente As String, ByVal Data As Date, ByVal IsStorico As Boolean,
                                        ByVal ObjSquadra As Squadra, ByVal ObjTurno As Turno,
                                        ByVal ListaTimbrature As List(Of Timbratura), ByVal Osservazioni As String,
                                        ByVal dtInizioTurno As Date, ByVal dtInizioPausa As Date, ByVal dtFinePausa As Date, ByVal dtFineTurno As Date,
                                        ByVal dictEff As SortedDictionary(Of String, CalcoloPresenza),
                                        ByVal ListaParametriHR As Dictionary(Of String, String)) _
    As SortedDictionary(Of String, CalcoloRisPresenza)
        Try
            ' Intervals found so far. Every Add here throws if the key already exists, which ends
            ' in the Catch and a Nothing result. The later passes walk this map by index and rely
            ' on its sorted key order.
            Dim dictPresenza As New SortedDictionary(Of String, CalcoloRisPresenza)
            ' timbrAttuale is the left end of the span being built and timbrSucc is its right end.
            ' timbrApp keeps the right end so that it becomes the next left end once the interval
            ' has been added.
            Dim timbrApp As New KeyValuePair(Of String, CalcoloPresenza)
            Dim timbrAttuale As New KeyValuePair(Of String, CalcoloPresenza)
            Dim timbrSucc As New KeyValuePair(Of String, CalcoloPresenza)

            Dim ris As RisultatoPresenza = RisultatoPresenza.Nessuno
            Dim risApp As RisultatoPresenza = RisultatoPresenza.Nessuno
            Dim TipoOrarioIniziale As TipoOrario = TipoOrario.Teorico
            Dim TipoOrarioFinale As TipoOrario = TipoOrario.Teorico

            ' Running sum of the Tipo of every event already used as a left end, plus the current
            ' one. Only the sums 0 and 1 are classified below; any other sum makes the span Sforo.
            Dim num As Integer = 0
            Dim UsaXCalcolo As Boolean = True
            Dim regolaArr As New RegolaArrotondamento
            Dim dataIniziale As Date = Nothing
            Dim dataFine As Date = Nothing

            ' DictTimbrDefault holds the length in hours of each gap between an unscheduled exit
            ' and an unscheduled entry, under the same key the gap gets in dictPresenza.
            ' DictTimbrDefaultTS holds each gap's start time, which breaks ties when the break is
            ' chosen.
            Dim DictTimbrDefault As New SortedDictionary(Of String, Decimal)
            Dim DictTimbrDefaultTS As New SortedDictionary(Of String, Date)
            ' Keys of spans counted wholly or partly beyond the daily maximum.
            Dim ListaTimbr_SforoEccedenza_Antic As New SortedSet(Of String)

            ' The loop walks this copy, so dictEff entries can be rewritten during the split at
            ' the daily maximum without altering the collection being enumerated.
            Dim newListaOrari As New SortedDictionary(Of String, CalcoloPresenza)
            For Each piep In dictEff
                newListaOrari.Add(piep.Key, piep.Value)
            Next

            '*** Scavalco : calcolo TOT giorno : esterno per stabilire se fare gestione straord (max gg ecc.)
            Dim HHOverflow As Decimal = 0
            ' HHOverflow adds up the hours of unscheduled entry-to-exit spans while under
            ' OreMaxGG. HHStraordOverflow adds up the hours beyond it and gates the overtime-limit
            ' pass at the end. Straord_Ecced_Antic marks that the current span has just been added
            ' to HHOverflow and may need splitting.
            Dim HHStraordOverflow As Decimal = 0
            Dim Straord_Ecced_Antic As Boolean = False
            '*** 
            For Each kvp In newListaOrari
                ' Per-span reset. ris stays Nessuno when no branch below assigns it, for example
                ' the empty num = 1 cases with a scheduled left end.
                regolaArr = Nothing
                dataIniziale = Nothing
                dataFine = Nothing
                UsaXCalcolo = True
                ris = RisultatoPresenza.Nessuno

                ' The value is taken from dictEff rather than from the copy, so an Orario
                ' rewritten earlier is seen.
                timbrSucc = New KeyValuePair(Of String, CalcoloPresenza)(kvp.Key, dictEff.Item(kvp.Key))
                Straord_Ecced_Antic = False

                ' The first event has no predecessor, so it only becomes the left end and seeds
                ' num.
                If timbrSucc.Key = dictEff.Keys.First Then
                    timbrAttuale = timbrSucc
                    num += timbrSucc.Value.Tipo
                    Continue For
                Else
                    ' With num = 0 and scheduled ends, Ingresso followed by Uscita or InizioPausa
                    ' is Turno, InizioPausa followed by FinePausa is TurnoPausa, and FinePausa
                    ' followed by Uscita is Turno. Every other listed pairing is Sforo. A
                    ' scheduled left end followed by an unscheduled event leaves ris as Nessuno.
                    Select Case num
                        Case 0
                            Select Case timbrAttuale.Value.TipoTurno 'timb appena processata
                                Case TipoTurno.Ingresso
                                    Select Case timbrSucc.Value.TipoTurno 'nuova timbratura
                                        Case TipoTurno.Ingresso
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.Uscita
                                            ris = RisultatoPresenza.Turno
                                        Case TipoTurno.InizioPausa
                                            ris = RisultatoPresenza.Turno
                                        Case TipoTurno.FinePausa
                                            ris = RisultatoPresenza.Sforo
                                    End Select
                                Case TipoTurno.Uscita
                                    Select Case timbrSucc.Value.TipoTurno 'nuova timbratura
                                        Case TipoTurno.Ingresso
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.Uscita
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.InizioPausa
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.FinePausa
                                            ris = RisultatoPresenza.Sforo
                                    End Select
                                Case TipoTurno.InizioPausa
                                    Select Case timbrSucc.Value.TipoTurno 'nuova timbratura
                                        Case TipoTurno.Ingresso
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.Uscita
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.InizioPausa
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.FinePausa
                                            ris = RisultatoPresenza.TurnoPausa
                                    End Select
                                Case TipoTurno.FinePausa
                                    Select Case timbrSucc.Value.TipoTurno 'nuova timbratura
                                        Case TipoTurno.Ingresso
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.Uscita
                                            ris = RisultatoPresenza.Turno
                                        Case TipoTurno.InizioPausa
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTurno.FinePausa
                                            ris = RisultatoPresenza.Sforo
                                    End Select
                                ' Unscheduled left end: an entry gives Sforo. An exit followed by
                                ' an unscheduled entry is an absence gap (PresenzaPausa) and
                                ' becomes a break candidate. An exit followed by another exit is
                                ' Sforo, and an exit followed by a scheduled event leaves ris as
                                ' Nessuno.
                                Case TipoTurno.Nessuno
                                    Select Case timbrAttuale.Value.TipoTimbr
                                        Case TipoTimbratura.Entrata
                                            ris = RisultatoPresenza.Sforo
                                        Case TipoTimbratura.Uscita
                                            Select Case timbrSucc.Value.TipoTurno
                                                Case TipoTurno.Ingresso
                                                Case TipoTurno.InizioPausa
                                                Case TipoTurno.FinePausa
                                                Case TipoTurno.Uscita
                                                Case TipoTurno.Nessuno
                                                    Select Case timbrSucc.Value.TipoTimbr
                                                        Case TipoTimbratura.Entrata
                                                            ris = RisultatoPresenza.PresenzaPausa
                                                            ' Built exactly like kkey below, so the gap can
                                                            ' later be found in dictPresenza under this key. A
                                                            ' second gap with the same key would throw here.
                                                            Dim chiaveTimbr As String = timbrAttuale.Key.Replace("[_]", "").Replace("[E]", "") & "-" & timbrSucc.Key.Replace("[_]", "").Replace("[E]", "")
                                                            DictTimbrDefault.Add(chiaveTimbr, (timbrSucc.Value.Orario.Subtract(timbrAttuale.Value.Orario)).TotalHours)
                                                            DictTimbrDefaultTS.Add(chiaveTimbr, timbrAttuale.Value.Orario)
                                                        Case TipoTimbratura.Uscita
                                                            ris = RisultatoPresenza.Sforo
                                                    End Select
                                            End Select
                                    End Select
                            End Select
                        ' With num = 1, only an unscheduled entry followed by an unscheduled exit
                        ' is classified. Every scheduled left end leaves ris as Nessuno.
                        Case 1
                            Select Case timbrAttuale.Value.TipoTurno 'timb appena processata
                                Case TipoTurno.Ingresso
                                    Select Case timbrSucc.Value.TipoTurno
                                    End Select
                                Case TipoTurno.Uscita
                                    Select Case timbrSucc.Value.TipoTurno
                                    End Select
                                Case TipoTurno.InizioPausa
                                    Select Case timbrSucc.Value.TipoTurno
                                    End Select
                                Case TipoTurno.FinePausa
                                    Select Case timbrSucc.Value.TipoTurno
                                    End Select
                                Case TipoTurno.Nessuno
                                    Select Case timbrAttuale.Value.TipoTimbr
                                        Case TipoTimbratura.Entrata
                                            Select Case timbrSucc.Value.TipoTurno 'nuova timbratura
                                                Case TipoTurno.Ingresso
                                                Case TipoTurno.InizioPausa
                                                Case TipoTurno.FinePausa
                                                Case TipoTurno.Uscita
                                                Case TipoTurno.Nessuno
                                                    Select Case timbrSucc.Value.TipoTimbr
                                                        Case TipoTimbratura.Uscita

                                                            '*** Scavalco : calcolo TOT giorno : esterno per stabilire se fare gestione straord (max gg ecc.)
                                                            If HHOverflow >= ObjSquadra.OreMaxGG Then 'sforo
                                                                ' The tally has already reached OreMaxGG, so the
                                                                ' whole span is overrun and all of its hours go to
                                                                ' the overtime total. For example, with OreMaxGG 8
                                                                ' and HHOverflow 9, a 20:00–22:00 span adds 2 to
                                                                ' HHStraordOverflow.
                                                                HHStraordOverflow += (timbrSucc.Value.Orario.Subtract(timbrAttuale.Value.Orario)).TotalHours
                                                                Dim chiaveTimbr_Sforo As String = timbrAttuale.Key.Replace("[_]", "").Replace("[E]", "") & "-" & timbrSucc.Key.Replace("[_]", "").Replace("[E]", "")
                                                                ListaTimbr_SforoEccedenza_Antic.Add(chiaveTimbr_Sforo)
                                                                ris = RisultatoPresenza.Sforo
                                                            Else
                                                                ' Below the maximum, the whole span is added and
                                                                ' labelled Presenza even if it crosses the maximum.
                                                                ' The part past the maximum is cut off after
                                                                ' classification. From then on HHOverflow stays at
                                                                ' or above the maximum, so every later such span
                                                                ' takes the branch above.
                                                                HHOverflow += (timbrSucc.Value.Orario.Subtract(timbrAttuale.Value.Orario)).TotalHours
                                                                Straord_Ecced_Antic = True
                                                                ris = RisultatoPresenza.Presenza
                                                            End If
                                                            '***

                                                        Case TipoTimbratura.Entrata
                                                            ris = RisultatoPresenza.Sforo
                                                    End Select
                                            End Select
                                        Case TipoTimbratura.Uscita
                                            ris = RisultatoPresenza.Sforo
                                    End Select
                            End Select
                        Case Else
                            ris = RisultatoPresenza.Sforo
                    End Select

                    ' A zero-length span is always Presenza, which overrides any label chosen
                    ' above, Sforo included.
                    If timbrAttuale.Value.Orario = timbrSucc.Value.Orario Then
                        ris = RisultatoPresenza.Presenza
                    End If

                    ' "[_]" in an event key marks a theoretical time; without it the time is
                    ' effective. "[E]" is removed from keys but does not affect the type.
                    If timbrAttuale.Key.Contains("[_]") Then
                        TipoOrarioIniziale = TipoOrario.Teorico
                    Else
                        TipoOrarioIniziale = TipoOrario.Effettivo
                    End If

                    If timbrSucc.Key.Contains("[_]") Then
                        TipoOrarioFinale = TipoOrario.Teorico
                    Else
                        TipoOrarioFinale = TipoOrario.Effettivo
                    End If


                    Dim kkey As String = timbrAttuale.Key.Replace("[_]", "").Replace("[E]", "") & "-" & timbrSucc.Key.Replace("[_]", "").Replace("[E]", "")
                    Dim dtIni As Date = timbrAttuale.Value.Orario
                    Dim dtFin As Date = timbrSucc.Value.Orario
                    Dim CodGiust As String = ""
                    timbrApp = timbrSucc
                    ' Splits a span that pushed the tally past the maximum. With OreMaxGG 8 and
                    ' HHOverflow 6 before a 10:00–13:00 span, the tally becomes 9 and newDate is
                    ' 13:00 − 1 h = 12:00. The event's Orario in dictEff becomes 12:00, and the
                    ' main interval ends at 12:00 as Presenza. A separate 12:00–13:00 Sforo is
                    ' added, and 1 h goes to HHStraordOverflow.
                    If Straord_Ecced_Antic AndAlso HHOverflow > ObjSquadra.OreMaxGG Then 'Nello scavalco cerco lo sforo max gg prima della straord
                        'uscita teorica
                        Dim newDate = DirectCast(timbrSucc.Value.Orario, DateTime).AddHours((-(HHOverflow - ObjSquadra.OreMaxGG)))
                        Dim OggettoTimrProc As CalcoloPresenza = New CalcoloPresenza
                        OggettoTimrProc = dictEff.Item(timbrSucc.Key)
                        OggettoTimrProc.Orario = newDate
                        dictEff.Item(timbrSucc.Key) = OggettoTimrProc
                        dtFin = newDate
                        HHStraordOverflow += HHOverflow - ObjSquadra.OreMaxGG
                        Dim chiave As String = newDate.ToString("yyyyMMddHHmmss") & "-" & timbrSucc.Key.Replace("[_]", "").Replace("[E]", "")
                        ListaTimbr_SforoEccedenza_Antic.Add(chiave)

                        ' The overrun piece takes both of its ends' attributes (KTimbr, roles,
                        ' Tipo) from the right event. Its key starts with the cut time, so it
                        ' sorts apart from the main interval.
                        dictPresenza.Add(chiave, New CalcoloRisPresenza() With {
                                         .Inizio = newDate, .TipoInizio = TipoOrarioFinale,
                                         .Fine = timbrSucc.Value.Orario, .TipoFine = TipoOrarioFinale,
                                         .Risultato = RisultatoPresenza.Sforo, .CodTurno = If(ObjTurno.Codice, "").Trim,
                                         .UsaXCalcolo = UsaXCalcolo, .Osservazioni = Osservazioni, .CodGiustif = "",
                                         .KTimbrInizio = timbrSucc.Value.KTimbr, .KTimbrFine = timbrSucc.Value.KTimbr,
                                         .TipoTurnoI = timbrSucc.Value.TipoTurno, .TipoCalcI = timbrSucc.Value.Tipo,
                                         .TipoTurnoF = timbrSucc.Value.TipoTurno, .TipoCalcF = timbrSucc.Value.Tipo,
                                         .TipoTimbrI = timbrSucc.Value.TipoTimbr, .TipoTimbrF = timbrSucc.Value.TipoTimbr,
                                         .Origine = OriRisPres.RicStraord, .TipoToll = TipoTolleranza.OutAft})
                    End If

                    ' Main interval for the span. When a split happened, its end is the cut time
                    ' instead of the event's original time.
                    dictPresenza.Add(kkey, New CalcoloRisPresenza() With {
                                     .Inizio = dtIni, .TipoInizio = TipoOrarioIniziale,
                                     .Fine = dtFin, .TipoFine = TipoOrarioFinale,
                                     .Risultato = ris, .CodTurno = If(ObjTurno.Codice, "").Trim, .UsaXCalcolo = UsaXCalcolo,
                                     .Osservazioni = Osservazioni, .CodGiustif = CodGiust,
                                     .KTimbrInizio = timbrAttuale.Value.KTimbr, .KTimbrFine = timbrSucc.Value.KTimbr,
                                     .TipoTurnoI = timbrAttuale.Value.TipoTurno, .TipoCalcI = timbrAttuale.Value.Tipo,
                                     .TipoTurnoF = timbrSucc.Value.TipoTurno, .TipoCalcF = timbrSucc.Value.Tipo,
                                     .TipoTimbrI = timbrAttuale.Value.TipoTimbr, .TipoTimbrF = timbrSucc.Value.TipoTimbr,
                                     .Origine = OriRisPres.ListaOrari})
                    ' Advance: the right end becomes the next left end, and its Tipo joins the
                    ' running sum.
                    timbrAttuale = timbrApp
                    num += timbrSucc.Value.Tipo
                End If

            Next
            '*** Scavalco : calcolo TOT giorno : esterno per stabilire se fare gestione straord (max gg ecc.)
            '*** Lo sforo deve terminare con la timbratura di fine max gg
            If DictTimbrDefault.Count > 0 Then
                ' Break-matching pass, entered only when at least one unscheduled exit-to-entry
                ' gap was found.
                Dim CalcoloPresenza_Antic As CalcoloRisPresenza = New CalcoloRisPresenza
                Dim ChiaveCalcolo_ImpostaSforo As String = ""
                Dim Diff_ImpostaSforo As Decimal = Decimal.MaxValue
                Dim ChiaveCalcolo_TerminaSforo As String = ""
                Dim Diff_TerminaSforo As Decimal = Decimal.MaxValue
                'determino la tempistica dell'antic che concorda meglio 
                If dtInizioPausa.TimeOfDay <> dtFinePausa.TimeOfDay Then
                    ' Picks the gap whose length is closest to the planned break and keeps the
                    ' signed difference. On equal distance, the gap starting nearer dtInizioPausa
                    ' wins. For example, with a 12:30–13:30 break (1 h), gaps 12:20–13:05 (0.75 h)
                    ' and 13:00–14:15 (1.25 h) both differ by 0.25. The first starts 10 minutes
                    ' away instead of 30, so it is chosen with a difference of −0.25. When the
                    ' planned break has zero length, no gap is chosen.
                    Dim DurataPausaCalcolata As Decimal = (dtFinePausa.Subtract(dtInizioPausa)).TotalHours
                    If DictTimbrDefault.Count > 1 Then
                        For Each voce In DictTimbrDefault
                            Dim diff As Decimal = Math.Abs(voce.Value - DurataPausaCalcolata)
                            If diff < Math.Abs(Diff_ImpostaSforo) Then
                                Diff_ImpostaSforo = voce.Value - DurataPausaCalcolata
                                ChiaveCalcolo_ImpostaSforo = voce.Key
                            Else
                                If diff = Math.Abs(Diff_ImpostaSforo) Then
                                    If Math.Abs(DictTimbrDefaultTS(voce.Key).Subtract(dtInizioPausa).TotalMinutes) < Math.Abs(DictTimbrDefaultTS(ChiaveCalcolo_ImpostaSforo).Subtract(dtInizioPausa).TotalMinutes) Then
                                        Diff_ImpostaSforo = voce.Value - DurataPausaCalcolata
                                        ChiaveCalcolo_ImpostaSforo = voce.Key
                                    End If
                                End If
                            End If
                        Next
                    ElseIf DictTimbrDefault.Count = 1 Then
                        ChiaveCalcolo_ImpostaSforo = DictTimbrDefault.Keys(0)
                        Diff_ImpostaSforo = DictTimbrDefault.Item(ChiaveCalcolo_ImpostaSforo) - DurataPausaCalcolata
                    End If
                End If

                'Imposto SFORO
                For Each indiceTimbr_Antic In DictTimbrDefault.Keys
                    ' Every gap except the chosen one is relabelled Sforo. When no gap was chosen,
                    ' all of them are.
                    If Trim(ChiaveCalcolo_ImpostaSforo) <> "" AndAlso Trim(ChiaveCalcolo_ImpostaSforo) = Trim(indiceTimbr_Antic) Then 'SKIP

                    Else
                        CalcoloPresenza_Antic = dictPresenza.Item(indiceTimbr_Antic)
                        CalcoloPresenza_Antic.Risultato = RisultatoPresenza.Sforo
                        dictPresenza.Item(indiceTimbr_Antic) = CalcoloPresenza_Antic
                    End If
                Next

                'Termino SFORO
                If Trim(ChiaveCalcolo_ImpostaSforo) <> "" Then 'OK TROVATO SFORO
                    ' A positive difference means the chosen gap is longer than the planned break,
                    ' so only the excess is cut off; a shorter or equal gap stays whole. For
                    ' example, a 12:00–13:30 gap against a 1 h break has a difference of 0.5. Its
                    ' end moves to 13:00, and a 13:00–13:30 Sforo is added with the gap's other
                    ' attributes, keyed by both times.
                    If Diff_ImpostaSforo > 0 AndAlso Diff_ImpostaSforo <> Decimal.MaxValue Then
                        Dim TimbrOrig As Date = Nothing
                        CalcoloPresenza_Antic = dictPresenza(Trim(ChiaveCalcolo_ImpostaSforo))
                        TimbrOrig = CalcoloPresenza_Antic.Fine
                        'Ho una sforo
                        CalcoloPresenza_Antic.Fine = CalcoloPresenza_Antic.Fine.AddHours((-Diff_ImpostaSforo))
                        dictPresenza.Item(Trim(ChiaveCalcolo_ImpostaSforo)) = CalcoloPresenza_Antic
                        Dim chiave As String = CalcoloPresenza_Antic.Fine.ToString("yyyyMMddHHmmss") & "-" & TimbrOrig.ToString("yyyyMMddHHmmss")
                        dictPresenza.Add(chiave, New CalcoloRisPresenza() With {
                                     .Inizio = CalcoloPresenza_Antic.Fine, .TipoInizio = CalcoloPresenza_Antic.TipoInizio,
                                     .Fine = TimbrOrig, .TipoFine = CalcoloPresenza_Antic.TipoFine,
                                     .Risultato = RisultatoPresenza.Sforo, .CodTurno = CalcoloPresenza_Antic.CodTurno, .UsaXCalcolo = CalcoloPresenza_Antic.UsaXCalcolo,
                                     .Osservazioni = CalcoloPresenza_Antic.Osservazioni, .CodGiustif = CalcoloPresenza_Antic.CodGiustif,
                                     .KTimbrInizio = CalcoloPresenza_Antic.KTimbrInizio, .KTimbrFine = CalcoloPresenza_Antic.KTimbrFine,
                                     .TipoTurnoI = CalcoloPresenza_Antic.TipoTurnoI, .TipoCalcI = CalcoloPresenza_Antic.TipoCalcI,
                                     .TipoTurnoF = CalcoloPresenza_Antic.TipoTurnoF, .TipoCalcF = CalcoloPresenza_Antic.TipoCalcF,
                                     .TipoTimbrI = CalcoloPresenza_Antic.TipoTimbrI, .TipoTimbrF = CalcoloPresenza_Antic.TipoTimbrF,
                                     .Origine = OriRisPres.RicStraord})
                    End If
                End If
            End If

            '*** Scavalco : calcolo TOT giorno : esterno per stabilire se fare gestione straord (max gg ecc.)
            'la valorizzazione del limite chiude la giornata e non fa straordinario
            If HHStraordOverflow > 0 AndAlso ObjSquadra.LimiteHHStr > 0 Then
                ' Overtime-limit pass. It runs only when some hours went past the daily maximum
                ' and the crew has a positive limit, and it acts only when the last interval in
                ' key order is Sforo.
                Dim CalcoloPresenza_Antic As CalcoloRisPresenza = New CalcoloRisPresenza
                Dim TimbrorigI = New KeyValuePair(Of String, CalcoloRisPresenza)
                Dim TimbrorigF = New KeyValuePair(Of String, CalcoloRisPresenza)

                ' Captured before any removal, so its end and attributes stay usable after the
                ' trailing run has been removed.
                Dim KvpTimbrSucc As KeyValuePair(Of String, CalcoloRisPresenza) = dictPresenza.Last
                If KvpTimbrSucc.Value.Risultato = RisultatoPresenza.Sforo Then
                    'CICLO ALL'INDIETRO PER SFONDARE E STRAORD TUTTI GLI SFORI
                    Dim Inizio As Integer = -1
                    If (dictPresenza.Keys.Count - 1) >= 0 Then
                        ' Walks back from the last interval while intervals are Sforo. Inizio ends
                        ' at the first interval of that trailing run, and TimbrorigI holds that
                        ' interval. Inizio is at least the last index here, because the last
                        ' interval is Sforo.
                        For i As Integer = dictPresenza.Keys.Count - 1 To 0 Step -1
                            CalcoloPresenza_Antic = dictPresenza.Item(dictPresenza.Keys(i))
                            If CalcoloPresenza_Antic.Risultato = RisultatoPresenza.Sforo Then 'KVP corrente è in SFORO : continuo il ciclo per vedere se si estende allo sforo precedente
                                Inizio = i
                                TimbrorigI = New KeyValuePair(Of String, CalcoloRisPresenza)(dictPresenza.Keys(i), CalcoloPresenza_Antic)
                            Else 'Exit for
                                Exit For
                            End If
                        Next
                    End If

                    Dim Izio As Date = TimbrorigI.Value.Inizio
                    Dim Fino As Date = Nothing
                    Dim indextoTerminaSforo As Integer = -1
                    If Inizio > -1 Then
                        For i As Integer = Inizio To (dictPresenza.Keys.Count - 1)
                            CalcoloPresenza_Antic = dictPresenza.Item(dictPresenza.Keys(i))
                            ' Finds the first interval in the run whose end lies at least
                            ' LimiteHHStr hours after the run's start, and sets the cut at start +
                            ' limit. For example, with a limit of 2 h and a run of 18:00–19:00 and
                            ' 19:00–21:00, the second interval ends 3 h after 18:00, so Fino is
                            ' 20:00.
                            If Math.Abs(CalcoloPresenza_Antic.Fine.Subtract(Izio).TotalHours) >= ObjSquadra.LimiteHHStr Then 'calcolo lo sforo progressivo 
                                TimbrorigF = New KeyValuePair(Of String, CalcoloRisPresenza)(dictPresenza.Keys(i), CalcoloPresenza_Antic)
                                Fino = Izio.AddHours(ObjSquadra.LimiteHHStr)
                                indextoTerminaSforo = i
                                Exit For
                            End If
                        Next
                    End If

                    ' Fino keeps the default Date when the run never reaches the limit, which
                    ' leads to the single-record branch.
                    If Fino <> Nothing Then
                        Dim chiave As String
                        'ho una eccedenza di ore rispetto al limite : fino è la data dello sforo finale. tutta la parte prima di questo limite non è sforo ma impostato normale
                        '*** se non sforo -> impostazione giustificativo
                        '*** se sforova -> ho già dei record di sforo
                        'Devo ora eliminare gli sforo intermedi
                        If Inizio > -1 Then
                            '*** TOLGO LE ECCEDENZE (ossia lo sforo interno)
                            For i As Integer = Inizio To (dictPresenza.Keys.Count - 1)
                                ' The loop bound is fixed at entry and each step removes the entry
                                ' now at Inizio. This removes every interval from Inizio to the
                                ' end of the map.
                                dictPresenza.Remove(dictPresenza.Keys(Inizio))
                            Next
                        End If

                        ' The part up to the limit gets GiustLimiteStr as its justification. In
                        ' the 18:00/20:00 example this record is 18:00–20:00, with its end
                        ' attributes taken from the interval that crossed the limit.
                        chiave = Izio.ToString("yyyyMMddHHmmss") & "-" & Fino.ToString("yyyyMMddHHmmss")
                        dictPresenza.Add(chiave, New CalcoloRisPresenza() With {
                                         .Inizio = Izio, .TipoInizio = TimbrorigI.Value.TipoInizio,
                                         .Fine = Fino, .TipoFine = TimbrorigF.Value.TipoFine,
                                         .Risultato = RisultatoPresenza.Sforo, .CodTurno = If(ObjTurno.Codice, "").Trim,
                                         .UsaXCalcolo = UsaXCalcolo, .Osservazioni = Osservazioni, .CodGiustif = ObjSquadra.GiustLimiteStr,
                                         .KTimbrInizio = TimbrorigI.Value.KTimbrInizio, .KTimbrFine = TimbrorigF.Value.KTimbrFine,
                                         .TipoTurnoI = TimbrorigI.Value.TipoTurnoI, .TipoCalcI = TimbrorigI.Value.TipoCalcI,
                                         .TipoTurnoF = TimbrorigF.Value.TipoTurnoF, .TipoCalcF = TimbrorigF.Value.TipoCalcF,
                                         .TipoTimbrI = TimbrorigI.Value.TipoTimbrI, .TipoTimbrF = TimbrorigF.Value.TipoTimbrF,
                                         .Origine = OriRisPres.RicStraord, .TipoToll = TipoTolleranza.OutAft})

                        ' The part after the limit is a plain Sforo with no justification, running
                        ' to the original end of the last interval (20:00–21:00 in the example).
                        chiave = Fino.ToString("yyyyMMddHHmmss") & "-" & KvpTimbrSucc.Value.Fine.ToString("yyyyMMddHHmmss")
                        dictPresenza.Add(chiave, New CalcoloRisPresenza() With {
                                         .Inizio = Fino, .TipoInizio = TimbrorigF.Value.TipoInizio,
                                         .Fine = KvpTimbrSucc.Value.Fine, .TipoFine = KvpTimbrSucc.Value.TipoFine,
                                         .Risultato = RisultatoPresenza.Sforo,
                                         .CodTurno = If(ObjTurno.Codice, "").Trim, .UsaXCalcolo = UsaXCalcolo,
                                         .Osservazioni = Osservazioni, .CodGiustif = "",
                                         .KTimbrInizio = TimbrorigF.Value.KTimbrInizio, .KTimbrFine = KvpTimbrSucc.Value.KTimbrFine,
                                         .TipoTurnoI = TimbrorigF.Value.TipoTurnoI, .TipoCalcI = TimbrorigF.Value.TipoCalcI,
                                         .TipoTurnoF = KvpTimbrSucc.Value.TipoTurnoF, .TipoCalcF = KvpTimbrSucc.Value.TipoCalcF,
                                         .TipoTimbrI = TimbrorigF.Value.TipoTimbrI, .TipoTimbrF = KvpTimbrSucc.Value.TipoTimbrF,
                                         .Origine = OriRisPres.RicStraord, .TipoToll = TipoTolleranza.OutAft})
                    Else 'non c'è sforo normale : ho già lo sforo intermedio che lo gestisce. Ho solo lo straord finale da conteggiare
                        '*** se non sforo -> impostazione giustificativo
                        '*** se sforova -> ho già dei record di sforo
                        'Devo ora eliminare gli sforo intermedi
                        If Inizio > -1 Then
                            '*** TOLGO LE ECCEDENZE (ossia lo sforo interno)
                            For i As Integer = Inizio To (dictPresenza.Keys.Count - 1)
                                ' Same removal as above: every interval from the start of the
                                ' trailing run to the end is dropped.
                                dictPresenza.Remove(dictPresenza.Keys(Inizio))
                            Next
                        End If

                        ' The run is shorter than the limit, so it becomes one Sforo from its
                        ' start to the last end, carrying GiustLimiteStr.
                        Dim ChiaveCompos As String = Izio.ToString("yyyyMMddHHmmss") & "-" & KvpTimbrSucc.Value.Fine.ToString("yyyyMMddHHmmss")
                        dictPresenza.Add(ChiaveCompos, New CalcoloRisPresenza() With {
                                         .Inizio = Izio, .TipoInizio = TimbrorigI.Value.TipoInizio,
                                         .Fine = KvpTimbrSucc.Value.Fine, .TipoFine = KvpTimbrSucc.Value.TipoFine,
                                         .Risultato = RisultatoPresenza.Sforo, .CodTurno = If(ObjTurno.Codice, "").Trim,
                                         .UsaXCalcolo = UsaXCalcolo, .Osservazioni = Osservazioni, .CodGiustif = ObjSquadra.GiustLimiteStr,
                                         .KTimbrInizio = TimbrorigI.Value.KTimbrInizio, .KTimbrFine = KvpTimbrSucc.Value.KTimbrFine,
                                         .TipoTurnoI = TimbrorigI.Value.TipoTurnoI, .TipoCalcI = TimbrorigI.Value.TipoCalcI,
                                         .TipoTurnoF = KvpTimbrSucc.Value.TipoTurnoF, .TipoCalcF = KvpTimbrSucc.Value.TipoCalcF,
                                         .TipoTimbrI = TimbrorigI.Value.TipoTimbrI, .TipoTimbrF = KvpTimbrSucc.Value.TipoTimbrF,
                                         .Origine = OriRisPres.RicStraord, .TipoToll = TipoTolleranza.OutAft})
                    End If

                End If
            End If

            ' The caller receives intervals in key order, including the split pieces and
            ' replacement records added by the later passes.
            Return dictPresenza
        Catch ex As Exception
            ' Any failure, duplicate keys included, is logged for the current user and returns
            ' Nothing, which callers have to handle.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
