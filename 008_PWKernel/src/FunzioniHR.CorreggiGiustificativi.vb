' Adjusts an employee's daily justification records (giustificativi) so that the minutes of each
' code stay within per-day maxima. Over-limit records are shortened, re-coded, split or deleted,
' and the excess moves to substitute codes; the file also reads daily timesheet summary rows into
' TimbrRecap. Both correction routines walk day by day from start to end date and load that day's
' records through RecuperaListaGiustificativiGiorno ordered by DATAINIZIO. They pass the caller's
' connection and transaction to every read and write. The recap readers build SQL against
' dt_timbr_recap or its _sto table, with overloads that either open their own connection or reuse
' the caller's.
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class FunzioniHR

    ''' <summary>
    ''' Funzione che provvede a sistemare i giustificativi manualmente modificati (IncrDecr di minuti rispetto ai parametri) nei giorni antecedenti quello di modifica del cartellino
    ''' </summary>
    ''' <param name="DataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <param name="Dipendente"></param>
    ''' <param name="HashMaxValGiustif"></param>
    ''' <param name="HashSostGiustif"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private Function SistemaGiustificativiConfigRegArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, _
    ByVal DataInizio As Date, ByVal DataFine As Date, ByVal HashMaxValGiustif As Hashtable, ByVal HashSostGiustif As Hashtable, ByVal IsRicorsivo As Boolean) As Boolean
        ' Any failure inside, including the explicit throws, is logged with the current user and
        ' turned into a False return; writes already made before the failure are not undone here.
        Try
            Dim ListaGiu As ArrayList = Nothing
            Dim HashRedGiustif As Hashtable = Nothing
            Dim TrovatoGiustif As Boolean = False
            ' The first pass works on records of origin RegoleArr; the recursive pass
            ' (IsRicorsivo) switches to ConfigRegoleArr, which is the origin this method gives to
            ' the substitute records it inserts.
            Dim IncrGiustif As FunzioniHR.OrigineGiustif = FunzioniHR.OrigineGiustif.RegoleArr

            If IsRicorsivo Then IncrGiustif = FunzioniHR.OrigineGiustif.ConfigRegoleArr

            ' Days are visited one at a time, DataFine included.
            Dim DataAppoggio As Date = DataInizio
            While DataAppoggio <= DataFine
                ' The day is passed as yyyyMMdd text; a Nothing result means the read failed and
                ' aborts the whole range.
                ListaGiu = RecuperaListaGiustificativiGiorno(DBData, DBDataTran, Dipendente, DataAppoggio.ToString("yyyyMMdd"), False, False, IncrGiustif, False, "", False, False, "DATAINIZIO")
                If ListaGiu Is Nothing Then
                    Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & DataAppoggio.ToString("yyyyMMdd"))
                Else
                    ' Budgets are cloned per day, so each day starts from the full maxima and the
                    ' caller's table is never decremented; values are used with late-bound
                    ' arithmetic, so they must be numeric.
                    HashRedGiustif = HashMaxValGiustif.Clone
                    For Each Giu As Giustificativo In ListaGiu
                        ' Codes are trimmed before lookup so padded codes match the budget keys;
                        ' codes without a budget are left untouched.
                        If HashRedGiustif.ContainsKey(Trim(Giu.fi)) Then
                            ' A record that fits in the remaining budget just consumes it, e.g.
                            ' budget 60 and a 40-minute record leave 20 for the next record of the
                            ' same code.
                            If HashRedGiustif.Item(Trim(Giu.fi)) >= Giu.ValiditaMM Then
                                HashRedGiustif.Item(Trim(Giu.fi)) -= Giu.ValiditaMM
                            Else
                                '---ci sono giustif. che vanno corretti-gestiti
                                If HashSostGiustif.ContainsKey(Trim(Giu.fi)) AndAlso HashSostGiustif.Item(Trim(Giu.fi)) <> "" Then
                                    Dim NewGiustif As String = HashSostGiustif.Item(CStr(Trim(Giu.fi)))  'nuovo giustificativo sostitutivo
                                    ' Zero budget left means the whole record is over the limit,
                                    ' so it keeps its key, minutes, note and abbuono and only its
                                    ' code changes to the substitute.
                                    If HashRedGiustif.Item(Trim(Giu.fi)) = 0 Then
                                        '--tutto il giustif. va sostituito--
                                        '----NELLA QUERY DI MODIFICA QUESTO PROBLEMA è RISOLTO
                                        'verifica se per caso il giustif sostitutivo è GIA' STATO inserito-------
                                        If Not Me.ModificaGiustificativo(DBData, DBDataTran, Giu.Chiave, _
                                        NewGiustif, Giu.Note, Giu.ValiditaMM, Giu.Abbuono) Then
                                            Throw New Exception("er_ModificaGiustificativo_" & Giu.Chiave)
                                        End If
                                    Else
                                        '--inserisco un nuovo giustificativo x compensazione--
                                        'sottraggo a Giu.ValiditaMM la differenza (Giu.ValiditaMM - QuotaVecchioGiu*ValiditaMM totali del vecchio giustif)
                                        'devo accorciare il giustif. vecchio di tot. minuti(la differenza)--
                                        'alla fine di questo giustif divido nuovo inserito divido se ha un top range nel cartellino

                                        Dim MMParzDaScalare As Integer = CInt(Giu.ValiditaMM - HashRedGiustif.Item(Trim(Giu.fi)))
                                        ' Partial overflow splits the record at its tail. With 20
                                        ' minutes of budget left and a 50-minute record
                                        ' 08:00-08:50, MMParzDaScalare is 30 and DFNew is 08:20.
                                        ' The original is cut to 08:00-08:20 with 20 minutes, and
                                        ' a substitute record 08:20-08:50 with 30 minutes is
                                        ' inserted.
                                        Dim DFNew As Date = Giu.DataFine.AddMinutes(-1 * MMParzDaScalare)
                                        If Not Me.ModificaGiustificativo_RicalcoloCartellino(DBData, DBDataTran, Giu.Chiave, _
                                        Giu.DataInizio, DFNew, Trim(Giu.fi), Giu.Note, CInt(HashRedGiustif.Item(Trim(Giu.fi))), CInt(Giu.Abbuono)) Then
                                            Throw New Exception("er_ModificaGiustificativo_" & Giu.Chiave)
                                        End If

                                        ' The inserted substitute copies note, abbuono and
                                        ' approval data from the original and is tagged
                                        ' ConfigRegoleArr; a non-positive return from
                                        ' InserisciGiustificativo is treated as failure.
                                        If Me.InserisciGiustificativo(DBData, DBDataTran, Dipendente, _
                                        DataAppoggio, DFNew, Giu.DataFine, _
                                        NewGiustif, Giu.Note, MMParzDaScalare, _
                                        FunzioniHR.OrigineGiustif.ConfigRegoleArr, Giu.Abbuono, Giu.Approvato, Giu.UtenteApprovazione, Giu.DataApprovazione) <= 0 Then
                                            Throw New Exception("er_InserisciGiustificativo")
                                        Else
                                            ' The budget is exhausted after the split, so any
                                            ' later record of this code on the same day goes
                                            ' through the whole-record substitution branch.
                                            HashRedGiustif.Item(Trim(Giu.fi)) = 0
                                        End If
                                    End If
                                    ' Set only when a substitute code exists; overflowing codes
                                    ' without a substitute stay as they are. The flag is not reset
                                    ' per day, so once true every later day in the range also gets
                                    ' the recursive pass.
                                    TrovatoGiustif = True
                                End If
                            End If
                        End If
                    Next
                    ' The recursive call re-reads the same single day with ConfigRegoleArr and a
                    ' fresh copy of the maxima, so substitute records that themselves exceed a
                    ' budget are corrected too; each level can recurse again while it finds
                    ' corrections.
                    If TrovatoGiustif Then
                        'ricorsivo: funzione chiamata su stesso giorno: per eventuali giust. da sistemare aggregati alle configur/colleg con giorno senza fascia
                        If Not SistemaGiustificativiConfigRegArr(DBData, DBDataTran, Dipendente, DataAppoggio, DataAppoggio, HashMaxValGiustif, HashSostGiustif, True) Then
                            Throw New Exception("er_SistemaGiustificativiConfigRegArr_RICORSIVO_" & Dipendente & "_" & CStr(DataAppoggio))
                        End If
                    End If
                End If
                DataAppoggio = DataAppoggio.AddDays(1)
            End While
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Funzione che provvede a sistemare i giustificativi manualmente modificati (IncrDecr di minuti rispetto ai parametri) nei giorni antecedenti quello di modifica del cartellino
    ''' </summary>
    ''' <param name="massimiGiustificativi">Parametri dei giustificativi con i massimi conteggiabili al giorno.</param>
    ''' <param name="sostituzioniGiustificativi">Parametri di sostituzione nel giorno dei giustificativi. La chiave corrisponde al codice originario, il valore al codice destinazione.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CorreggiGiustificativi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, _
    ByVal DataInizio As Date, ByVal DataFine As Date, massimiGiustificativi As Generic.Dictionary(Of String, Decimal), sostituzioniGiustificativi As Generic.Dictionary(Of String, String)) As Boolean
        ' Per-day running totals of minutes assigned to each code, keyed by the untrimmed code as
        ' read, and a per-day log of the changes made; both are cleared at the start of each day.
        Dim minutiRegistrati As New Generic.Dictionary(Of String, Decimal)
        Dim modificheGiustificativi As New Generic.List(Of InfoAggiornaGiustificativo)


        ' There is no Try/Catch here: every exception, including the explicit throws, propagates
        ' to the caller, and True is returned only after every day has been processed.
        Dim DataCorrente As Date = DataInizio
        While DataCorrente <= DataFine
            ' Records are ordered by DATAINIZIO so budgets are consumed in chronological order.
            Dim elencoGiustificativi As ArrayList = RecuperaListaGiustificativiGiorno(DBData, DBDataTran, Dipendente, DataCorrente.ToString("yyyyMMdd"), False, False, OrigineGiustif.Nessuno, False, "", False, False, "DATAINIZIO")

            If elencoGiustificativi Is Nothing Then
                Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & Dipendente & "_" & DataCorrente.ToString("yyyyMMdd"))
            Else
                minutiRegistrati.Clear()
                modificheGiustificativi.Clear()

                For Each giustificativo As Giustificativo In elencoGiustificativi
                    Dim codiceGiustificativo As String = giustificativo.fi
                    Dim durataGiustificativo As Decimal = giustificativo.ValiditaMM

                    If Not minutiRegistrati.ContainsKey(codiceGiustificativo) Then minutiRegistrati(codiceGiustificativo) = 0

                    ' totale is what the code would reach if the whole record counted. The loop
                    ' below runs while it exceeds the code's maximum; each pass fills the current
                    ' code up to its maximum and hands the remainder to the substitute code.
                    Dim totale As Decimal = minutiRegistrati(codiceGiustificativo) + durataGiustificativo
                    Dim inizioTimbr As Date = giustificativo.DataInizio
                    While massimiGiustificativi.ContainsKey(codiceGiustificativo) AndAlso totale > massimiGiustificativi(codiceGiustificativo)
                        ' These are the minutes still allowed for the current code; the value is
                        ' zero or negative when earlier records already reached the maximum.
                        Dim minutiNuovoGiustificativo As Double = massimiGiustificativi(codiceGiustificativo) - minutiRegistrati(codiceGiustificativo)
                        Dim fineTimbr As Date = inizioTimbr.AddMinutes(minutiNuovoGiustificativo)

                        ' On the first pass the existing record is reused; later passes create new
                        ' records for the follow-on pieces.
                        If inizioTimbr = giustificativo.DataInizio Then ' se è il primo giustificativo lo modifico (per tenere le relazioni con Teorici, Presenze ed Abbuoni)
                            ' Example with maximum 60 for code X, nothing registered yet and a
                            ' 90-minute record 08:00-09:30: minutiNuovoGiustificativo is 60, so
                            ' the record becomes X 08:00-09:00 with 60 minutes and the remaining
                            ' 30 minutes move on.
                            If minutiNuovoGiustificativo > 0 Then
                                If Not ModificaGiustificativo_RicalcoloCartellino(DBData, DBDataTran, giustificativo.Chiave, inizioTimbr, fineTimbr, Trim(codiceGiustificativo), giustificativo.Note, minutiNuovoGiustificativo, CInt(giustificativo.Abbuono)) Then
                                    Throw New Exception("er_ModificaGiustificativo_" & giustificativo.Chiave)
                                End If

                                ' When entries with this key are already logged and none of the
                                ' logged entries is a modification, those entries are removed
                                ' before the modification is logged; the RemoveAll check raises an
                                ' error only if nothing could be removed.
                                If modificheGiustificativi.Where(Function(i) i.Chiave = giustificativo.Chiave).Count > 0 AndAlso modificheGiustificativi.Where(Function(i) i.Modifica = True).Count = 0 AndAlso modificheGiustificativi.RemoveAll(Function(i) i.Chiave = giustificativo.Chiave) <= 0 Then
                                    Throw New Exception("er_RemoveAll_" & giustificativo.Chiave)
                                End If

                                modificheGiustificativi.Add(New InfoAggiornaGiustificativo() With {.Chiave = giustificativo.Chiave, .Modifica = True, .OldDataInizio = giustificativo.DataInizio, .OldDataFine = giustificativo.DataFine, .OldGiustificativo = giustificativo.fi, .OldValidita = giustificativo.ValiditaMM, .NewDataInizio = inizioTimbr, .NewDataFine = fineTimbr, .NewGiustificativo = codiceGiustificativo, .NewValidita = minutiNuovoGiustificativo})
                            Else ' elimino il giustificativo
                                ' Nothing is left for this code, so the original is only marked
                                ' for deletion (once per key) and its whole duration flows to the
                                ' substitute code. E.g. with X already at 60 of 60, a 20-minute X
                                ' record is deleted later and its 20 minutes are written under the
                                ' substitute.
                                If modificheGiustificativi.Where(Function(i) i.Chiave = giustificativo.Chiave AndAlso i.Elimina = True).Count = 0 Then modificheGiustificativi.Add(New InfoAggiornaGiustificativo() With {.Chiave = giustificativo.Chiave, .Elimina = True, .OldDataInizio = giustificativo.DataInizio, .OldDataFine = giustificativo.DataFine, .OldGiustificativo = giustificativo.fi, .OldValidita = giustificativo.ValiditaMM})
                            End If
                        Else
                            ' Later pieces are inserted with origin RegoleArr between inizioTimbr
                            ' and fineTimbr, copying note, abbuono and approval data from the
                            ' original; a non-positive result raises an error.
                            If Not InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataCorrente, inizioTimbr, fineTimbr, codiceGiustificativo, giustificativo.Note, minutiNuovoGiustificativo, OrigineGiustif.RegoleArr, giustificativo.Abbuono, giustificativo.Approvato, giustificativo.UtenteApprovazione, giustificativo.DataApprovazione) > 0 Then Throw New Exception("er_InserisciGiustificativo")

                            modificheGiustificativi.Add(New InfoAggiornaGiustificativo() With {.Chiave = giustificativo.Chiave, .Inserisci = True, .OldDataInizio = giustificativo.DataInizio, .OldDataFine = giustificativo.DataFine, .OldGiustificativo = giustificativo.fi, .OldValidita = giustificativo.ValiditaMM, .NewDataInizio = inizioTimbr, .NewDataFine = fineTimbr, .NewGiustificativo = codiceGiustificativo, .NewValidita = minutiNuovoGiustificativo})
                        End If

                        ' The piece start moves to the end of the piece just written, the
                        ' remaining duration drops by its minutes, and those minutes are added to
                        ' the current code's total.
                        inizioTimbr = fineTimbr
                        durataGiustificativo -= minutiNuovoGiustificativo
                        totale = minutiRegistrati(codiceGiustificativo) + durataGiustificativo
                        minutiRegistrati(codiceGiustificativo) += minutiNuovoGiustificativo

                        ' The remainder now belongs to the substitute code, or stays on the same
                        ' code when none is configured. The loop ends once the code has no maximum
                        ' or totale no longer exceeds it; a chain X to Y to Z is followed one step
                        ' per pass.
                        codiceGiustificativo = ApplicaSostituzioni(codiceGiustificativo, sostituzioniGiustificativi)
                        If Not minutiRegistrati.ContainsKey(codiceGiustificativo) Then minutiRegistrati(codiceGiustificativo) = 0
                    End While

                    ' Whatever duration is left after the loop is booked on the final code.
                    If durataGiustificativo > 0 Then
                        minutiRegistrati(codiceGiustificativo) += durataGiustificativo

                        ' Nothing is written when the record was neither cut nor re-coded, or when
                        ' the pieces already reach the original DataFine. In the 90-minute
                        ' example, the 30 leftover minutes become a substitute record from 09:00
                        ' to 09:30.
                        If inizioTimbr <> giustificativo.DataInizio OrElse codiceGiustificativo <> giustificativo.fi Then
                            If inizioTimbr <> giustificativo.DataFine Then
                                Dim inserisci As Boolean = False
                                Dim modifica As Boolean = False

                                ' If the log holds an entry matching GiustificativoInserito and
                                ' none matching GiustificativoModificatoOEliminato, the original
                                ' record is moved onto the leftover span, after removing log
                                ' entries that match StessoGiustificativo_NonProgrammato.
                                ' Otherwise a new ConfigRegoleArr record is inserted.
                                If modificheGiustificativi.Where(AddressOf GiustificativoInserito).Count > 0 AndAlso modificheGiustificativi.Where(AddressOf GiustificativoModificatoOEliminato).Count = 0 Then
                                    modifica = True

                                    If modificheGiustificativi.RemoveAll(AddressOf StessoGiustificativo_NonProgrammato) <= 0 Then Throw New Exception("er_RemoveAll_" & giustificativo.Chiave)

                                    If Not ModificaGiustificativo_RicalcoloCartellino(DBData, DBDataTran, giustificativo.Chiave, inizioTimbr, giustificativo.DataFine, codiceGiustificativo, giustificativo.Note, durataGiustificativo, CInt(giustificativo.Abbuono)) Then
                                        Throw New Exception("er_ModificaGiustificativo_" & giustificativo.Chiave)
                                    End If
                                Else
                                    inserisci = True

                                    If InserisciGiustificativo(DBData, DBDataTran, Dipendente, DataCorrente, inizioTimbr, giustificativo.DataFine, codiceGiustificativo, giustificativo.Note, durataGiustificativo, OrigineGiustif.ConfigRegoleArr, giustificativo.Abbuono, giustificativo.Approvato, giustificativo.UtenteApprovazione, giustificativo.DataApprovazione) <= 0 Then Throw New Exception("er_InserisciGiustificativo")
                                End If

                                ' Logs which path was taken, with the old and new span, code and
                                ' minutes.
                                modificheGiustificativi.Add(New InfoAggiornaGiustificativo() With {.Chiave = giustificativo.Chiave, .Inserisci = inserisci, .Modifica = modifica, .OldDataInizio = giustificativo.DataInizio, .OldDataFine = giustificativo.DataFine, .OldGiustificativo = giustificativo.fi, .OldValidita = giustificativo.ValiditaMM, .NewDataInizio = inizioTimbr, .NewDataFine = giustificativo.DataFine, .NewGiustificativo = codiceGiustificativo, .NewValidita = durataGiustificativo})
                            End If
                        End If
                    End If
                Next

                ' Deletions run only after every record of the day has been processed, so
                ' originals marked in the loop are still present while their replacement pieces
                ' are inserted.
                For Each infoGiustificativo In modificheGiustificativi.Where(Function(i) i.Elimina)
                    If Not EliminaGiustificativo(DBData, DBDataTran, infoGiustificativo.Chiave) Then Throw New Exception("er_EliminaGiustificativo_" & infoGiustificativo.Chiave)
                Next
            End If
            DataCorrente = DataCorrente.AddDays(1)
        End While

        Return True
    End Function

    ''' <summary>
    ''' Restituisce il codice da applicare sulla base del parametro di sostituzione fornito.
    ''' </summary>
    ''' <param name="codice">Codice di partenza (che verrà sostituito).</param>
    ''' <param name="sostituzioni">Parametri di sostituzione. La chiave corrisponde al codice originario, il valore al codice destinazione.</param>
    ''' <returns>Il codice che sostituisce i parametri.</returns>
    ''' <remarks>Se nel parametro non è indicato un substitute, il codice rimarrà uguale.</remarks>
    Public Function ApplicaSostituzioni(codice As String, sostituzioni As Generic.Dictionary(Of String, String)) As String
        ' A single lookup, not followed transitively: a code absent from the map is returned
        ' unchanged, and matching uses the dictionary's comparer without trimming.
        Return If(sostituzioni.ContainsKey(codice), sostituzioni(codice), codice)
    End Function

    ''' <summary>
    ''' Returns the minutes of the justification inside DataOraInizio..DataOraFine, rounded up to a
    ''' multiple of PARAMETRO_MIN when that is positive; Integer.MinValue signals an error. E.g.
    ''' record 08:10-09:30 and window 08:00-09:00 give 50 minutes, and with PARAMETRO_MIN 15,
    ''' Ceiling(50/15)=4 gives 60. Without overlap the difference is negative and still rounded,
    ''' e.g. -20 becomes -15.
    ''' </summary>
    Private Function CalcolaDurataGiustificativoRichiesta(ByVal ObjGiustif As Giustificativo, ByVal DataOraInizio As Date, ByVal DataOraFine As Date, ByVal PARAMETRO_MIN As Integer) As Integer

        Dim Durata As Integer
        Try
            Dim DataFineGiustif As Date
            ' The span is clipped to the later of the two starts and the earlier of the two ends.
            Dim DataInizioGiustif As Date = IIf(ObjGiustif.DataInizio >= DataOraInizio, ObjGiustif.DataInizio, DataOraInizio)
            If ObjGiustif.DataFine <= DataOraFine Then
                DataFineGiustif = ObjGiustif.DataFine
            Else
                DataFineGiustif = DataOraFine
            End If
            ' CInt rounds fractional minutes to the nearest whole number, with ties going to even.
            Durata = CInt(DataFineGiustif.Subtract(DataInizioGiustif).TotalMinutes)

            If PARAMETRO_MIN > 0 Then
                ' Integer / Integer with / yields a Double, so Ceiling sees the fractional
                ' quotient.
                Durata = CInt(Math.Ceiling(Durata / PARAMETRO_MIN) * PARAMETRO_MIN)
            End If

            CalcolaDurataGiustificativoRichiesta = Durata

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            CalcolaDurataGiustificativoRichiesta = Integer.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Maps the row at the enumerator's current position into a TimbrRecap, so MoveNext must have
    ''' returned True first; Current is late-bound and indexed by column name. Any failure while
    ''' reading or converting a column is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTimbrRecap(ByVal RigheDati As IEnumerator) As TimbrRecap
        Try
            Return New TimbrRecap With { _
                .Dipendente = RigheDati.Current("DIPENDENTE"), _
                .Anno = RigheDati.Current("ANNO"), _
                .Mese = RigheDati.Current("MESE"), _
                .Sett = RigheDati.Current("SETT"), _
                .Data = RigheDati.Current("DATA"), _
                .OreTeoriche = RigheDati.Current("ORETEORICHE"), _
                .OreEffettive = RigheDati.Current("OREEFFETTIVE"), _
                .OreSaldo = RigheDati.Current("ORESALDO"), _
                .ListaGiustif = RigheDati.Current("LISTAGIUSTIF"), _
                .Alert = RigheDati.Current("ALERT"), _
                .Osservazioni = RigheDati.Current("OSSERVAZIONI"), _
                .OreStraord = RigheDati.Current("ORESTRAORD"), _
                .OreAssenza = RigheDati.Current("OREASSENZA"), _
                .OreGiustStraord = RigheDati.Current("OREGIUSTSTRAORD"), _
                .OreGiustAssenza = RigheDati.Current("OREGIUSTASSENZA"), _
                .OreXAnomalia = RigheDati.Current("OREXANOMALIA"), _
                .NotaRicalcolo = RigheDati.Current("NOTARICALCOLO")}
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, queries without a transaction, and
    ''' closes the connection in Finally, even when an error returns Nothing.
    ''' </summary>
    Public Function RecuperaTimbrRecap(ByVal Dipendente As String, ByVal Data As Integer, ByVal isStorico As Boolean) As TimbrRecap
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaTimbrRecap = RecuperaTimbrRecap(DBData, Nothing, Dipendente, Data, isStorico)
            DBData.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction; the caller keeps ownership of the
    ''' connection.
    ''' </summary>
    Public Function RecuperaTimbrRecap(ByRef DBData As OdbcConnection, _
                                       ByVal Dipendente As String, _
                                       ByVal Data As Integer, Optional ByVal isStorico As Boolean = False) As TimbrRecap
        Try
            Return RecuperaTimbrRecap(DBData, Nothing, Dipendente, Data, isStorico)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaTimbrRecap(ByRef DBData As OdbcConnection, _
                                       ByRef DBDataTran As OdbcTransaction, _
                                       ByVal Dipendente As String, _
                                       ByVal Data As Integer, Optional ByVal isStorico As Boolean = False) As TimbrRecap
        Try
            ' Reads dt_timbr_recap, or dt_timbr_recap_sto when isStorico. It accepts rows with no
            ' company or the logged-in company, with single quotes in the company name doubled,
            ' and only rows with an empty STATO.
            Dim strSQL As String = "SELECT * FROM dt_timbr_recap" & If(isStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            ' The employee code is trimmed and passed through Utility.ValidateString before being
            ' concatenated; Data is an Integer and goes in unquoted.
            strSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(Trim(Dipendente), TelnoVan.TelnoVan.MatchType.ME) & "'"
            strSQL &= " AND DATA = " & Data
            ' A Nothing enumerator is treated as a query failure.
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL, Nothing)
            If RigheDati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            Else
                ' With no matching row an empty TimbrRecap is returned, not Nothing. With several
                ' rows the last one wins, and if mapping that row fails the result is Nothing.
                Dim Obj As New TimbrRecap
                While RigheDati.MoveNext()
                    Obj = RiempiStrutturaTimbrRecap(RigheDati)
                End While
                Return Obj
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates with no transaction, and closes the connection in
    ''' Finally; returns Nothing on error.
    ''' </summary>
    Public Function RecuperaListaTimbrRecapMese(ByVal Anno As Integer, ByVal Mese As Integer, _
                                                ByVal Dipendente As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaTimbrRecapMese = RecuperaListaTimbrRecapMese(DBData, Nothing, Anno, Mese, Dipendente)
            DBData.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaTimbrRecapMese(ByRef DBData As OdbcConnection, _
                                                ByVal Anno As Integer, ByVal Mese As Integer, ByVal Dipendente As String) As ArrayList
        Try
            Return RecuperaListaTimbrRecapMese(DBData, Nothing, Anno, Mese, Dipendente)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
