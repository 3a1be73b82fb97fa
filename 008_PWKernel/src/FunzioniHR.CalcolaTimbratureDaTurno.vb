Imports System.Math
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR


    ''' <summary>
    ''' Calcolo una coppia di timbrature di entrata/uscita dati giornata e turno.
    ''' </summary>
    ''' <param name="DataGiorno">Data giorno</param>
    ''' <param name="ObjTurno">Oggetto Turno</param>
    ''' <param name="ListaGiustAss">ArrayList contenente oggetti Giustificativo, per valutare se sono troncanti assenze</param>
    ''' <param name="ListaGiustStr">ArrayList contenente oggetti Giustificativo, per valutare se sono troncanti straordinari</param>
    ''' <returns>ArrayList contenente oggetti Timbratura corrispondenti alle timbrature di entrata e uscita calcolate.</returns>
    ''' <remarks></remarks>
    Private Function CalcolaTimbratureDaTurno(DataGiorno As Date, ObjTurno As Turno,
                                              ListaGiustAss As ArrayList, ListaGiustStr As ArrayList) As ArrayList
        Try

            Dim ResArray As New ArrayList
            Dim D1, D2 As Date

            D1 = New Date(DataGiorno.Year, DataGiorno.Month, DataGiorno.Day, ObjTurno.OraInizioTurno.Hours, ObjTurno.OraInizioTurno.Minutes, ObjTurno.OraInizioTurno.Seconds)
            Dim dataTurno As Date = DataGiorno
            ' A shift whose end time is earlier than its start crosses midnight, so the end falls
            ' on the next day. For 22:00–06:00, D1 is DataGiorno at 22:00 and D2 is the following
            ' day at 06:00. Equal times stay on the same day, giving a zero-length shift.
            If ObjTurno.OraFineTurno < ObjTurno.OraInizioTurno Then dataTurno = dataTurno.AddDays(1)
            D2 = New Date(dataTurno.Year, dataTurno.Month, dataTurno.Day, ObjTurno.OraFineTurno.Hours, ObjTurno.OraFineTurno.Minutes, ObjTurno.OraFineTurno.Seconds)

            'Se oraInizioPausa < OraInizioTurno parto dal giorno dopo, 
            'altrimenti vuol dire che l'inizio della pausa è nel giorno dopo la fine turno
            Dim dataPausa As Date = DataGiorno
            ' A pause start earlier than the shift start belongs to the next day. With a 22:00
            ' shift and a 02:00 pause, D3 is the following day at 02:00.
            If ObjTurno.OraInizioPausa < ObjTurno.OraInizioTurno Then dataPausa = dataPausa.AddDays(1)
            Dim D3 As Date = New Date(dataPausa.Year, dataPausa.Month, dataPausa.Day, ObjTurno.OraInizioPausa.Hours, ObjTurno.OraInizioPausa.Minutes, ObjTurno.OraInizioPausa.Seconds)

            'Se oraInizioPausa è (<1) minore dell'inizio turno oppure (<2) minore dell'inizio pausa 
            'la pausa finisce il giorno dopo l'inizio del turno e l'inizio della pausa.
            'Uso il "giorno dopo la data dell'inizio turno" calcolato precedentemente.
            Dim dataFinePausa = DataGiorno
            ' Either test moves the pause end to the next day. A 23:30–00:30 pause in a 22:00
            ' shift rolls over because 00:30 is before 23:30.
            If ObjTurno.OraFinePausa < ObjTurno.OraInizioPausa OrElse ObjTurno.OraFinePausa < ObjTurno.OraInizioTurno Then
                dataFinePausa = dataFinePausa.AddDays(1)
            End If
            Dim D4 As Date = New Date(dataFinePausa.Year, dataFinePausa.Month, dataFinePausa.Day, ObjTurno.OraFinePausa.Hours, ObjTurno.OraFinePausa.Minutes, ObjTurno.OraFinePausa.Seconds)

            If (ListaGiustAss Is Nothing OrElse ListaGiustAss.Count = 0) AndAlso
               (ListaGiustStr Is Nothing OrElse ListaGiustStr.Count = 0) Then

                'Timbrature standard (inizio e fine turno, inizio e fine pausa)
                'Se non ci sono giustificativi Ass e Str.
                ResArray.Add(New Timbratura With {.DataOra = D1, .DataOraTimbr = D1, .TipoTimbr = TipoTimbratura.Entrata})
                ResArray.Add(New Timbratura With {.DataOra = D2, .DataOraTimbr = D2, .TipoTimbr = TipoTimbratura.Uscita})
                ' A pause is added only when its end is strictly after its start, so equal pause
                ' times mean no pause. In this branch the result order is shift entry, shift exit,
                ' pause exit, pause entry, which is not chronological.
                If D4 > D3 Then
                    ResArray.Add(New Timbratura With {.DataOra = D3, .DataOraTimbr = D3, .TipoTimbr = TipoTimbratura.Uscita})
                    ResArray.Add(New Timbratura With {.DataOra = D4, .DataOraTimbr = D4, .TipoTimbr = TipoTimbratura.Entrata})
                End If

            Else
                'Timbrature modificate in base a inizio e/o fine giustificativi:
                'Qui per ogni timbratura teorica andrò a verificare se questa è contenuta o meno nello/negli span lavorativi
                'TUTTO IN UN ARRAY LIST...
                'Se c'è tutto, - inizio turno, - fine turno, - inizio pausa, - fine pausa (es. malattia 100%)
                'allora il turno è coperto totalmente da assenze e non si può valutare uno span lavorativo.

                'Ordino le timbrature teoriche e tutte le timbrature Assenze/Straordinario delle eventuali richieste
                'in funzione della data e ora, sfruttando l'ordinamento automatico di una chiave al volo.
                'Rimane ordinato rispetto al campo inserito come chiave e previene l'inserimento di record
                'privi di un valore per il campo chiave (per evitare di avere timbrature incomplete nell'array).
                Dim TBS As New SortedDictionary(Of String, Timbratura)
                ' Each key is a fixed-width 14-digit timestamp plus a tag, so dictionary order is
                ' chronological. At the same instant the tags sort A before S before T, so a
                ' request boundary is visited before a theoretical mark at that time. Add throws
                ' on a duplicate key, so a pause starting exactly at the shift start makes the
                ' whole call return Nothing.
                TBS.Add(D1.ToString("yyyyMMddHHmmss[T]"), New Timbratura With {.DataOra = D1, .DataOraTimbr = D1, .TipoTimbr = TipoTimbratura.Entrata})
                TBS.Add(D2.ToString("yyyyMMddHHmmss[T]"), New Timbratura With {.DataOra = D2, .DataOraTimbr = D2, .TipoTimbr = TipoTimbratura.Uscita})
                'Se c'è la pausa la aggiungo (è già in ordine di inizio e fine pausa).
                If D4 > D3 Then
                    TBS.Add(D3.ToString("yyyyMMddHHmmss[T]"), New Timbratura With {.DataOra = D3, .DataOraTimbr = D3, .TipoTimbr = TipoTimbratura.Uscita})
                    TBS.Add(D4.ToString("yyyyMMddHHmmss[T]"), New Timbratura With {.DataOra = D4, .DataOraTimbr = D4, .TipoTimbr = TipoTimbratura.Entrata})
                End If
                'Dichiaro le stringhe
                Dim RigaNA As String = ""
                Dim Suffisso As String = ""
                'Una lista non passata equivale a una lista vuota
                If ListaGiustAss Is Nothing Then ListaGiustAss = New ArrayList
                If ListaGiustStr Is Nothing Then ListaGiustStr = New ArrayList
                'Aggiungo le richieste Assenze
                For Each tempGiust As Giustificativo In ListaGiustAss

                    'Prendo la data partenza del giustificativo Ass
                    RigaNA = tempGiust.DataInizio.ToString("yyyyMMddHHmmss")

                    Suffisso = ""
                    'Controllo se c'è una uscita o entrata alla data del giustificativo Ass, uscita o entrata...
                    If TBS.ContainsKey(RigaNA & "[T]") Then
                        Select Case TBS(RigaNA & "[T]").TipoTimbr
                            Case TipoTimbratura.Uscita : Suffisso = "[TU]"
                            Case TipoTimbratura.Entrata : Suffisso = "[TE]"
                        End Select
                        'Rimuovo lo span teorico alla data del giustificativo perchè c'è un'assenza
                        TBS.Remove(RigaNA & "[T]")
                    End If
                    'Qualsiasi giustificativo inizia con un'uscita...
                    Dim ChiaveInizioAss As String = tempGiust.DataInizio.ToString(RigaNA & "[A]" & Suffisso)
                    If TBS.ContainsKey(ChiaveInizioAss) AndAlso TBS(ChiaveInizioAss).TipoTimbr = TipoTimbratura.Entrata Then
                        'Un'altra assenza finisce esattamente qui: le due assenze sono contigue.
                        TBS.Remove(ChiaveInizioAss)
                    Else
                        TBS.Add(ChiaveInizioAss,
                                New Timbratura With {.DataOra = tempGiust.DataInizio, .DataOraTimbr = tempGiust.DataInizio, .TipoTimbr = TipoTimbratura.Uscita})
                    End If

                    'Prendo la data fine del giustificativo Ass
                    RigaNA = tempGiust.DataFine.ToString("yyyyMMddHHmmss")

                    Suffisso = ""
                    'Controllo se c'è una uscita o entrata alla data del giustificativo Ass, uscita o entrata...
                    If TBS.ContainsKey(RigaNA & "[T]") Then
                        Select Case TBS(RigaNA & "[T]").TipoTimbr
                            Case TipoTimbratura.Uscita : Suffisso = "[TU]"
                            Case TipoTimbratura.Entrata : Suffisso = "[TE]"
                        End Select
                        'Rimuovo lo span teorico alla data del giustificativo perchè c'è un'assenza
                        TBS.Remove(RigaNA & "[T]")
                    End If
                    'Qualsiasi giustificativo finisce con un'entrata...
                    Dim ChiaveFineAss As String = tempGiust.DataFine.ToString(RigaNA & "[A]" & Suffisso)
                    If TBS.ContainsKey(ChiaveFineAss) AndAlso TBS(ChiaveFineAss).TipoTimbr = TipoTimbratura.Uscita Then
                        'Un'altra assenza inizia esattamente qui: le due assenze sono contigue.
                        TBS.Remove(ChiaveFineAss)
                    Else
                        TBS.Add(ChiaveFineAss,
                                New Timbratura With {.DataOra = tempGiust.DataFine, .DataOraTimbr = tempGiust.DataFine, .TipoTimbr = TipoTimbratura.Entrata})
                    End If

                Next

                'Aggiungo le richieste Straordinari
                For Each tempGiust As Giustificativo In ListaGiustStr

                    'Prendo la data partenza del giustificativo Str
                    RigaNA = tempGiust.DataInizio.ToString("yyyyMMddHHmmss")

                    Suffisso = ""
                    'Controllo se c'è una uscita o entrata alla data del giustificativo Str, uscita o entrata...
                    If TBS.ContainsKey(RigaNA & "[T]") Then
                        Select Case TBS(RigaNA & "[T]").TipoTimbr
                            Case TipoTimbratura.Uscita : Suffisso = "[TU]"
                            Case TipoTimbratura.Entrata : Suffisso = "[TE]"
                        End Select
                        'Rimuovo lo span teorico alla data del giustificativo perchè c'è un  straordinario
                        TBS.Remove(RigaNA & "[T]")
                    End If
                    'Qualsiasi giustificativo straordinario inizia con un'entrata...
                    TBS.Add(tempGiust.DataInizio.ToString(RigaNA & "[S]" & Suffisso),
                            New Timbratura With {.DataOra = tempGiust.DataInizio, .DataOraTimbr = tempGiust.DataInizio, .TipoTimbr = TipoTimbratura.Entrata})

                    'Prendo la data fine del giustificativo Str
                    RigaNA = tempGiust.DataFine.ToString("yyyyMMddHHmmss")

                    Suffisso = ""
                    'Controllo se c'è una uscita o entrata alla data del giustificativo Str, uscita o entrata...
                    If TBS.ContainsKey(RigaNA & "[T]") Then
                        Select Case TBS(RigaNA & "[T]").TipoTimbr
                            Case TipoTimbratura.Uscita : Suffisso = "[TU]"
                            Case TipoTimbratura.Entrata : Suffisso = "[TE]"
                        End Select
                        TBS.Remove(RigaNA & "[T]")
                    End If
                    'Qualsiasi giustificativo straordinario finisce con un'uscita...
                    TBS.Add(tempGiust.DataFine.ToString(RigaNA & "[S]" & Suffisso),
                            New Timbratura With {.DataOra = tempGiust.DataFine, .DataOraTimbr = tempGiust.DataFine, .TipoTimbr = TipoTimbratura.Uscita})

                Next

                'Preparo le variabili per il ciclo dell'array List.
                'Il contatore va azzerato all'inizio e ad ogni fine turno o pausa perchè
                'altrimenti non sto considerando uno span aperto (fine pausa > inizio turno e viceversa).
                Dim ContatoreTimbraturecoperte As Integer = 0
                Dim RigaChiusa As Boolean = False

                'Ciclo finale determina gli span aperti.
                For Each TB As KeyValuePair(Of String, Timbratura) In TBS 'Per ogni membro della collection TBS
                    ' The counter rises at each absence start and overtime entry and falls at each
                    ' absence end and overtime exit, so it counts the requests open at the current
                    ' key. RigaChiusa is True while a theoretical work span is open. Request
                    ' boundaries emit marks only when the counter is 1 or 0 after the update.
                    Select Case True
                        Case TB.Key.IndexOf("[A]") <> -1
                            'Controllo tra le uscite e le entrate composto dalle assenze e quelle teoriche.
                            '
                            'Controllo se ho un primo tempo (uscita)...
                            Select Case TB.Value.TipoTimbr
                                Case TipoTimbratura.Uscita
                                    ContatoreTimbraturecoperte = ContatoreTimbraturecoperte + 1 'Se lo è lo INCREMENTO.
                                Case TipoTimbratura.Entrata
                                    ContatoreTimbraturecoperte = ContatoreTimbraturecoperte - 1 'Altrimenti lo DECREMENTO.
                            End Select

                            'Se esiste un primo tempo (uscita) ed un secondo tempo (entrata)...
                            If RigaChiusa AndAlso ContatoreTimbraturecoperte = 1 Then
                                '...e se la riga corrente è l'inizio, ed è un secondo tempo ed è aperto uno span da chiudere, 
                                '...genero l'uscita della pausa/turno fine Span
                                '...azzero l'ora di primo e secondo tempo...

                                'aggiungo la timbratura uscita...
                                ResArray.Add(New Timbratura With {.DataOra = TB.Value.DataOra, .DataOraTimbr = TB.Value.DataOraTimbr, .TipoTimbr = TipoTimbratura.Uscita})

                            ElseIf ContatoreTimbraturecoperte = 0 AndAlso Not TB.Key = TBS.Keys.Last AndAlso TB.Key.IndexOf("[TU]") = -1 Then
                                'altrimenti...
                                'Se il contatore è 0 e non è l'ultima timbratura, sullo span non c'è copertura quindi si genera l'entrata 
                                'della pausa/turno con inizio Span.
                                'aggiungo la timbratura entrata...
                                ResArray.Add(New Timbratura With {.DataOra = TB.Value.DataOra, .DataOraTimbr = TB.Value.DataOraTimbr, .TipoTimbr = TipoTimbratura.Entrata})

                            End If

                            'La variabile lo span è chiuso: non esiste più uno span aperto.
                            'Valuto il tipo timbratura teorica (E/U).
                            If TB.Key.IndexOf("[TE]") <> -1 Then RigaChiusa = True
                            If TB.Key.IndexOf("[TU]") <> -1 Then RigaChiusa = False

                        Case TB.Key.IndexOf("[T]") <> -1
                            'Se è una riga teorica senza assenze sovrapposte. 
                            'Si controlla il tipo teorica (E/U).
                            'Se la timbratura teorica è un'entrata...   
                            RigaChiusa = True 'Dichiaro che esiste uno span aperto...

                            'Controllo se la timbratura è un uscita o entrata...
                            '..ed i giustificativi non la coprono totalmente...
                            If ContatoreTimbraturecoperte = 0 Then
                                ResArray.Add(TB.Value)
                            End If

                            'Controllo se sono in uscita teorica...
                            If TB.Value.TipoTimbr = TipoTimbratura.Uscita Then
                                RigaChiusa = False 'Dichiaro che non esiste uno span lavorativo aperto.
                            End If

                        Case TB.Key.IndexOf("[S]") <> -1
                            '...controllo tra i tempi (inizio entrata/uscita, fine uscita/entrata) relativi agli straordinari 
                            'se durante la giornata gli straordinari coprono tutto oppure no.
                            '
                            'Controllo se ho un primo tempo (uscita)...
                            Select Case TB.Value.TipoTimbr
                                Case TipoTimbratura.Uscita
                                    ContatoreTimbraturecoperte = ContatoreTimbraturecoperte - 1 'Se lo è lo DECREMENTO.
                                Case TipoTimbratura.Entrata
                                    ContatoreTimbraturecoperte = ContatoreTimbraturecoperte + 1 'Altrimenti lo INCREMENTO.
                            End Select

                            'Controllo se esiste un primo tempo (entrata) ed un secondo tempo (uscita)...
                            If Not RigaChiusa AndAlso ContatoreTimbraturecoperte = 1 AndAlso Not TB.Key.IndexOf("[TU]") <> -1 Then
                                '...ed è aperta una pausa, ...e se la timbratura corrente è l'uscita si genera l'entrata della pausa con fine Span
                                ResArray.Add(New Timbratura With {.DataOra = TB.Value.DataOra, .DataOraTimbr = TB.Value.DataOraTimbr, .TipoTimbr = TipoTimbratura.Entrata})

                            ElseIf ContatoreTimbraturecoperte = 0 AndAlso (TB.Key = TBS.Keys.Last OrElse Not TB.Key.IndexOf("[TU]") = -1) Then
                                'Se le timbrature Straordinarie non coprono tutto ed è l'ultima ("altrimenti") 
                                'oppure le timbrature Straordinarie sono tutte coperte, potrebbe essere
                                'il turno ed il tipo giustificativo la chiude siamo con il giustificativo
                                'ancora aperto e con time superiore alla data inizio pausa.
                                'Si genera in uscita (sempre e comunque) la fine turno.
                                '
                                'aggiungo la timbratura uscita...
                                ResArray.Add(New Timbratura With {.DataOra = TB.Value.DataOra, .DataOraTimbr = TB.Value.DataOraTimbr, .TipoTimbr = TipoTimbratura.Uscita})
                            End If

                    End Select
                Next TB

            End If


            'Ritorno l'arraylist con coppie di timbrature di entrata/uscita.
            Return ResArray

        Catch ex As Exception
            ' Nothing is returned only after an exception. An empty list is a normal result: an
            ' absence covering the whole shift, for example 08:00–17:00 over an 08:00–17:00 shift,
            ' emits no marks.
            Utility.LogRecord(ex, Login.Utente)
            'Annoto non coerente e ritorno valore
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funziona: controlla che la data partenza span ed il tipo data: ...ed i vari tipi data:
    ''' INIZIO TURNO:  R = I:IG.00/00:00/00 dn<INIZ:TURNO, FINE:SPAN>dn<INIZ:TOLL, FINE:SPAN>INIZ:TURNO.            solo 1 tipo data = ( or )
    ''' FINE TURNO:    R = F:FG.00/00:00/00 dn<INIZ:SPAN, FINE:TURNO-TOLL>dn<INIZ: SPAN, FINE: TURNO>FINE:TURNO.    solo 2 tipo data = ( or )
    ''' INIZIO:        R = I:FG.00/00:00/00 dn<INIZ:SPAN, FINE:TURNO>dn<INIZ:TOLL,FINE:SPAN>INIZ:TURNO.            solo 1 tipo data = ( or )
    ''' </summary>
    ''' <param name="GiornoLav">Giorno di lavorazione su cui verificare le maggiorazioni.</param>
    ''' <param name="ObjMagg">Oggetto maggiorazione.</param>
    ''' <param name="InizioSpan">Inizio della ricerca delle maggiorazioni.</param>
    ''' <param name="FineSpan">Fine della ricerca delle maggiorazioni.</param>
    ''' <param name="ObjTurno">Oggetto Turno.</param>
    ''' <returns>Ritorna un valore vuoto se non sono avvenute né applicazioni né rimaneggiamenti
    ''' altrimenti torna inizio e fine corretta dell'intervallo applicativo.</returns>
    ''' <remarks></remarks>
    Private Function ControllaApplicazioneMaggiorazione(GiornoLav As Date, ObjMagg As MaggiorazioneSquadra, InizioSpan As Date, FineSpan As Date, ObjTurno As Turno) As ApplicazioneMagg
        Try

            'Ridefinisco le date di inzio e fine maggiorazioni e span in formato Dataora (date+time).
            'Se start magg h > end magg h considero la fine senza lo span.
            'es. start 20:00:00 e end 07:00:00 l'span deve seguire la stessa regola
            '  o start 07:00:00 e end 14:00:00, start 22:00:00 e end 05:00:00 che rispetta già le condizioni
            Dim DataOraStartMagg As Date = GiornoLav.Date.Add(ObjMagg.OraInizio)
            Dim DataOraEndMagg As Date = GiornoLav.Date.Add(ObjMagg.OraFine)
            ' The full times are compared. 22:00–06:00 ends the next day at 06:00, and
            ' 20:30–20:10 also ends the next day at 20:10. The shift times below
            ' follow the same rule.
            If ObjMagg.OraInizio > ObjMagg.OraFine Then DataOraEndMagg = DataOraEndMagg.AddDays(1)

            Dim DataOraInizioTurno As Date = GiornoLav.Date.Add(ObjTurno.OraInizioTurno)
            Dim DataOraFineTurno As Date = GiornoLav.Date.Add(ObjTurno.OraFineTurno)
            If ObjTurno.OraInizioTurno > ObjTurno.OraFineTurno Then DataOraFineTurno = DataOraFineTurno.AddDays(1)

            ' Risultato is reset to Nothing at once, so Nothing is returned whenever the span does
            ' not qualify. A non-Nothing value means the surcharge applies.
            Dim Risultato As New ApplicazioneMagg
            'Instanzio non coerente.
            Risultato = Nothing

            'La maggiorazione si applica se l'inizio o la fine dello span rientrano nell'intervallo di applicazione,
            'oppure se lo span contiene per intero l'intervallo di applicazione
            'e l'inizio o la fine dello span rientrano nella finestra del turno.
            If Not ((InizioSpan < DataOraStartMagg OrElse InizioSpan > DataOraEndMagg) AndAlso (FineSpan < DataOraStartMagg OrElse FineSpan > DataOraEndMagg)) OrElse
               (DataOraStartMagg >= InizioSpan AndAlso DataOraStartMagg <= FineSpan AndAlso
                DataOraEndMagg >= InizioSpan AndAlso DataOraEndMagg <= FineSpan AndAlso
                ((InizioSpan >= DataOraInizioTurno AndAlso InizioSpan <= DataOraFineTurno) OrElse
                 (FineSpan >= DataOraInizioTurno AndAlso FineSpan <= DataOraFineTurno))) Then

                ' The applied interval is the overlap of span, shift and surcharge window: the
                ' latest of the three starts and the earliest of the three ends. For example, span
                ' 20:00–02:00, shift 21:00–05:00 and surcharge 22:00–06:00 give 22:00–02:00.
                Risultato = New ApplicazioneMagg
                'Propagazione del nuovo intervallo applicativo.
                Risultato.InizioAppl = InizioSpan
                If (DataOraInizioTurno > Risultato.InizioAppl) Then Risultato.InizioAppl = DataOraInizioTurno
                If (DataOraStartMagg > Risultato.InizioAppl) Then Risultato.InizioAppl = DataOraStartMagg

                Risultato.FineAppl = FineSpan
                If (DataOraFineTurno < Risultato.FineAppl) Then Risultato.FineAppl = DataOraFineTurno
                If (DataOraEndMagg < Risultato.FineAppl) Then Risultato.FineAppl = DataOraEndMagg

                'Propagazione del riferimento alla magg. interessata.
                Risultato.KMagg = ObjMagg.Chiave
                Risultato.Giustif = ObjMagg.Giustificativo

            End If

            'Ritorna dataOraInizio new DataOraFine new con le Maggiorazioni
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'Annoto non coerente e ritorno valore
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Riempie una struttura TimbrEff a partire da una singola riga di un IEnumerator che rappresenta la tabella dt_timbr_eff
    ''' </summary>
    ''' <param name="RigheDati">Singola riga dell'IEnumerator</param>
    Private Function RiempiStrutturaTimbrEff(ByVal RigheDati As System.Collections.IEnumerator) As TimbrEff
        Try
            Dim ObjTimbr As New TimbrEff

            ' Current is read late-bound by column name, so the enumerator must already be
            ' positioned on a row by MoveNext; this method never advances it. A column missing
            ' from the query result fails the whole row.
            ObjTimbr.Chiave = RigheDati.Current("CHIAVE") ' (0)
            ObjTimbr.Dipendente = RigheDati.Current("DIPENDENTE") ' (1)
            ObjTimbr.Data = RigheDati.Current("DATA") ' (2)
            ObjTimbr.DataInizio = RigheDati.Current("DATAINIZIO") ' (3)
            ObjTimbr.TipoDataInizio = RigheDati.Current("TIPODATAINIZIO") ' (4)
            ObjTimbr.DataFine = RigheDati.Current("DATAFINE") ' (5)
            ObjTimbr.TipoDataFine = RigheDati.Current("TIPODATAFINE") ' (6)
            ObjTimbr.Ore = RigheDati.Current("ORE") ' (7)
            ObjTimbr.Risultato = RigheDati.Current("RISULTATO") ' (8)
            ObjTimbr.CodTurno = RigheDati.Current("CODTURNO") ' (9)
            ObjTimbr.KGiustif = RigheDati.Current("KGIUSTIF") ' (10)
            ObjTimbr.Alert = RigheDati.Current("ALERT") ' (11)
            ObjTimbr.UsaXCalcolo = RigheDati.Current("USAXCALCOLO") ' (12)
            ObjTimbr.Osservazioni = RigheDati.Current("OSSERVAZIONI") ' (13)
            ObjTimbr.TipoToll = RigheDati.Current("TIPOTOLL") ' (14)
            ObjTimbr.TipoSforo = RigheDati.Current("TIPOSFORO") ' (15)

            Return ObjTimbr
        Catch ex As Exception
            ' With no Return after the catch, the function yields the default value of TimbrEff
            ' after logging.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function


    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave
    ''' </summary>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEff(ByVal Chiave As Integer) As TimbrEff
        Dim OdbcConn As New OdbcConnection

        Try
            OdbcConn.ConnectionString = Login.DBAziendaString
            OdbcConn.Open()
            Dim OdbcT As OdbcTransaction = Nothing
            ' This overload opens its own connection and runs without a transaction. The overloads
            ' that take a connection leave opening and closing to the caller.
            Dim Ritorno As TimbrEff = Me.RecuperaTimbrEff(OdbcConn, OdbcT, Chiave)
            OdbcConn.Close()
            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Finally closes the connection also when Open or the query throws before the explicit
            ' Close.
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave
    ''' </summary>
    ''' <param name="DBData">oggetto Odbcconnection</param>
    ''' <param name="Chiave">chiave della timbratura effettiva</param>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEff(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As TimbrEff
        Try
            Return Me.RecuperaTimbrEff(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave
    ''' </summary>
    ''' <param name="DBData">oggetto Odbcconnection</param>
    ''' <param name="DBDataTran">oggetto OdbcTransaction</param>
    ''' <param name="Chiave">chiave della timbratura effettiva</param>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEff(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As TimbrEff
        Try
            ' Rows with a null or empty DITTA are read for every company, and only rows with a
            ' null or empty STATO are read. Chiave is an Integer, so it is concatenated as plain
            ' digits.
            Dim SQL As String = "SELECT * FROM dt_timbr_eff " & _
                                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " & _
                                "AND (STATO IS NULL OR STATO = '') " & _
                                "AND CHIAVE = " & Chiave
            Dim IEnum As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            ' A failed query is turned into an exception carrying the SQL text, which the catch
            ' below logs.
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)
            Dim ObjTimbrEff As New TimbrEff

            ' If several rows match, the last one read wins. If none match, the empty TimbrEff
            ' created above is returned, not Nothing, so Nothing signals an error only.
            While IEnum.MoveNext
                ObjTimbrEff = RiempiStrutturaTimbrEff(IEnum)
            End While

            Return ObjTimbrEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave del giustificativo
    ''' </summary>
    ''' <param name="KGiustif">chiave giustificativo</param>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEffDaKGiustif(ByVal KGiustif As Integer) As TimbrEff
        Dim OdbcConn As New OdbcConnection

        Try
            OdbcConn.ConnectionString = Login.DBAziendaString
            OdbcConn.Open()
            Dim OdbcT As OdbcTransaction = Nothing
            Dim Ritorno As TimbrEff = Me.RecuperaTimbrEffDaKGiustif(OdbcConn, OdbcT, KGiustif)
            OdbcConn.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave del giustificativo
    ''' </summary>
    ''' <param name="DBData">oggetto OdbcConnection</param>
    ''' <param name="KGiustif">chiave giustificativo</param>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEffDaKGiustif(ByRef DBData As OdbcConnection, ByVal KGiustif As Integer) As TimbrEff
        Try
            Return Me.RecuperaTimbrEffDaKGiustif(DBData, Nothing, KGiustif)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione per tornare una struttura timbrature effettive partendo dalla chiave del giustificativo
    ''' </summary>
    ''' <param name="DBData">oggetto OdbcConnection</param>
    ''' <param name="DBDataTran">oggetto OdbcTransaction</param>
    ''' <param name="KGiustif">chiave giustificativo</param>
    ''' <returns> struttura TimbrEff </returns>
    Public Function RecuperaTimbrEffDaKGiustif(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KGiustif As Integer) As TimbrEff
        Try
            Dim SQL As String = "SELECT * FROM dt_timbr_eff " & _
                                "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') " & _
                                "AND (STATO IS NULL OR STATO = '') " & _
                                "AND KGIUSTIF = " & KGiustif
            Dim IEnum As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
            If IEnum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)
            Dim ObjTimbrEff As New TimbrEff

            ' KGIUSTIF can match more than one row and the query has no ORDER BY, so which row is
            ' kept depends on the order the database returns.
            While IEnum.MoveNext
                ObjTimbrEff = RiempiStrutturaTimbrEff(IEnum)
            End While

            Return ObjTimbrEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione per tornare un elenco di Strutture TimbrEff
    ''' </summary>
    ''' <param name="DataInizio">Data inizio ricerca</param>
    ''' <param name="DataFine">Data fine ricerca</param>
    ''' <param name="Dipendente">Dipendente</param>
    ''' <param name="Risultato">Risultato presenza</param>
    ''' <returns>Arraylist di struttura TimbrEff</returns>
    Public Function RecuperaListaTimbrEff(DataInizio As Integer, DataFine As Integer, Optional Dipendente As String = "", Optional Risultato As RisultatoPresenza = RisultatoPresenza.Nessuno) As ArrayList
        Dim OdbcConn As New OdbcConnection

        Try
            OdbcConn.ConnectionString = Login.DBAziendaString
            OdbcConn.Open()
            Dim OdbcT As OdbcTransaction = Nothing
            ' Same pattern as the single-record lookup: own connection, no transaction, and the
            ' connection is closed in Finally on every path.
            Dim Ritorno As ArrayList = Me.RecuperaListaTimbrEff(OdbcConn, OdbcT, DataInizio, DataFine, Dipendente, Risultato)
            OdbcConn.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If OdbcConn.State <> ConnectionState.Closed Then OdbcConn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Funzione per tornare un elenco di Strutture TimbrEff
    ''' </summary>
    ''' <param name="DBData">Oggetto OdbcConnection</param>
    ''' <param name="DataInizio">Data inizio ricerca</param>
    ''' <param name="DataFine">Data fine ricerca</param>
    ''' <param name="Dipendente">Dipendente</param>
    ''' <param name="Risultato">Risultato presenza</param>
    ''' <returns>Arraylist di struttura TimbrEff</returns>
    Public Function RecuperaListaTimbrEff(ByRef DBData As OdbcConnection, DataInizio As Integer, DataFine As Integer, Optional Dipendente As String = "", Optional Risultato As RisultatoPresenza = RisultatoPresenza.Nessuno) As ArrayList
        Try
            Return RecuperaListaTimbrEff(DBData, Nothing, DataInizio, DataFine, Dipendente, Risultato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
