' Builds, for one employee and one day, a time-ordered list that mixes the real clock stamps with
' the theoretical points of the assigned shift, then hands it to a calculation routine chosen by
' the team's calculation type. The two shorter overloads only supply a connection or a null
' transaction and forward to the full overload, so all the logic lives there. The full overload
' resolves the shift and the team when needed, anchors shift and pause times to real datetimes,
' loads the stamps and reports stamp anomalies through the ByRef ErrTimbrature. It returns the
' result of CreaListaOrari_TURNO or CreaListaOrari_ORE, and any failure is logged and turns into a
' Nothing result.
Imports System.Data.Odbc

Partial Public Class FunzioniHR

#Region "TURNI, GRUPPI, SQUADRE"

#Region "Lista orari"

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString and forwards with no transaction. The
    ''' Finally closes the connection even when the call fails, and on any exception the result is
    ''' Nothing after logging.
    ''' </summary>
    Public Function CreaListaOrari(ByRef DBRegArr As DataTable, ByVal Dipendente As String, ByVal Data As DateTime, ByVal IsStorico As Boolean, ByVal ApplicaRegoleArr As Boolean, ByVal TrimTolleranze As Boolean, ByRef ErrTimbrature As ErrTimbr, Optional ByVal Squadra As String = "", Optional ByVal ObjTurno As Turno = Nothing) As SortedDictionary(Of String, CalcoloRisPresenza)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RitornoFunzione As SortedDictionary(Of String, CalcoloRisPresenza) = CreaListaOrari(DBData, Nothing, DBRegArr, Dipendente, Data, IsStorico, ApplicaRegoleArr, TrimTolleranze, ErrTimbrature, Squadra, ObjTurno)

            DBData.Close()

            Return RitornoFunzione

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's already open connection without a transaction, and the caller keeps
    ''' ownership of that connection.
    ''' </summary>
    Public Function CreaListaOrari(ByRef DBData As OdbcConnection, ByRef DBRegArr As DataTable, ByVal Dipendente As String, ByVal Data As DateTime, ByVal IsStorico As Boolean, ByVal ApplicaRegoleArr As Boolean, ByVal TrimTolleranze As Boolean, ByRef ErrTimbrature As ErrTimbr, Optional ByVal Squadra As String = "", Optional ByVal ObjTurno As Turno = Nothing) As SortedDictionary(Of String, CalcoloRisPresenza)
        Try
            Return CreaListaOrari(DBData, Nothing, DBRegArr, Dipendente, Data, IsStorico, ApplicaRegoleArr, TrimTolleranze, ErrTimbrature, Squadra, ObjTurno)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function CreaListaOrari(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBRegArr As DataTable, ByVal Dipendente As String, ByVal Data As DateTime, ByVal IsStorico As Boolean, ByVal ApplicaRegoleArr As Boolean, ByVal TrimTolleranze As Boolean, ByRef ErrTimbrature As ErrTimbr, Optional ByVal Squadra As String = "", Optional ByVal ObjTurno As Turno = Nothing) As SortedDictionary(Of String, CalcoloRisPresenza)
        Try
            ' Loaded once here and passed unchanged to both calculation routines.
            Dim Parametri = Utility.GetParameters("HR_GestDipendenti", , True)

            Dim ObjSquadra As New Squadra

            ' A shift passed in with a blank code means it has to be looked up: the employee's
            ' access record gives the team, and the shift calendar for that date gives the shift
            ' code.
            If Trim(ObjTurno.Codice) = "" Then
                'Se non è stato passato il turno, prendo quello del Dipendente relativo alla data impostata

                Dim ObjScheda = RecuperaDatiControlloAccesso(DBData, DBDataTran, Dipendente)

                ' An explicit Squadra argument wins over the team stored on the employee record.
                If Trim(Squadra) = "" Then Squadra = Trim(ObjScheda.Squadra)

                ' The calendar is queried with the team from the employee record even when a
                ' different Squadra was passed, and with the date as an integer in yyyyMMdd form.
                Dim ObjCalendarioTurno = RecuperaCalendarioTurno(DBData, DBDataTran,
                                                                 Data.Year,
                                                                 CInt(Data.ToString("yyyyMMdd")),
                                                                 ObjScheda.Squadra, ObjScheda.CodDipendente)

                ' A blank calendar code leaves ObjTurno without a shift, so no theoretical times
                ' are added later. A code that fails to load aborts the whole call.
                If Trim(ObjCalendarioTurno.CodiceTurno) <> "" Then
                    ObjTurno = RecuperaTurno(DBData, DBDataTran, ObjCalendarioTurno.CodiceTurno, False)

                    If Trim(ObjTurno.Codice) = "" Then
                        Throw New Exception("er_RecuperaTurno_" & ObjCalendarioTurno.CodiceTurno)
                    End If
                End If
            End If

            ' With no team at all, ObjSquadra stays a freshly created Squadra, and its default
            ' TipoCalcolo decides which routine runs at the end.
            If Trim(Squadra) <> "" Then
                'Recupero la squadra per sapere quale tipo di calcolo utilizzare, in funzione dello storico o no
                ObjSquadra = RecuperaSquadra(DBData, DBDataTran, Trim(Squadra), False)

                If Trim(ObjSquadra.Codice) = "" Then
                    Throw New Exception("er_RecuperaSquadra_" & Trim(Squadra))
                End If
            End If

            ' These keep their default value when there is no shift, and they are still passed on
            ' to the calculation routines.
            Dim InizioTurno As DateTime = Nothing
            Dim FineTurno As DateTime = Nothing
            Dim InizioPausa As DateTime = Nothing
            Dim FinePausa As DateTime = Nothing
            Dim DataT As DateTime

            If Trim(ObjTurno.Codice) <> "" Then
                'Se c'è un turno assegnato, prendo gli orari relativi a questo

                DataT = Data
                ' Each time is built on the requested day and moved to the next day when it falls
                ' before the time it must follow, which is how night shifts are handled.
                InizioTurno = New DateTime(Data.Year, Data.Month, Data.Day, ObjTurno.OraInizioTurno.Hours, ObjTurno.OraInizioTurno.Minutes, ObjTurno.OraInizioTurno.Seconds)

                ' Example: a shift from 22:00 to 06:00 on day D gives InizioTurno at D 22:00 and
                ' FineTurno at D+1 06:00.
                If ObjTurno.OraFineTurno < ObjTurno.OraInizioTurno Then DataT = DataT.AddDays(1)

                FineTurno = New DateTime(DataT.Year, DataT.Month, DataT.Day, ObjTurno.OraFineTurno.Hours, ObjTurno.OraFineTurno.Minutes, ObjTurno.OraFineTurno.Seconds)

                DataT = Data
                ' A pause that starts earlier in the clock than the shift start belongs to the
                ' part of the shift after midnight.
                If ObjTurno.OraInizioPausa < ObjTurno.OraInizioTurno Then DataT = DataT.AddDays(1)
                InizioPausa = New DateTime(DataT.Year, DataT.Month, DataT.Day, ObjTurno.OraInizioPausa.Hours, ObjTurno.OraInizioPausa.Minutes, ObjTurno.OraInizioPausa.Seconds)

                DataT = Data
                ' The pause end moves to the next day if it precedes either the pause start or the
                ' shift start. With the 22:00 shift, a pause from 02:00 to 02:30 lands on D+1 for
                ' both ends.
                If ObjTurno.OraFinePausa < ObjTurno.OraInizioPausa OrElse ObjTurno.OraFinePausa < ObjTurno.OraInizioTurno Then DataT = DataT.AddDays(1)
                FinePausa = New DateTime(DataT.Year, DataT.Month, DataT.Day, ObjTurno.OraFinePausa.Hours, ObjTurno.OraFinePausa.Minutes, ObjTurno.OraFinePausa.Seconds)
            End If

            'Recupero le timbrature poste in relazione alla data
            Dim DBTimbr As List(Of Timbratura) = RecuperaListaTimbrature(DBData, DBDataTran, Dipendente, CInt(Data.ToString("yyyyMMdd")), IsStorico)

            ' Nothing means the load failed, as opposed to an empty list, which only means there
            ' are no stamps.
            If DBTimbr Is Nothing Then
                Throw New Exception("er_RecuperaListaTimbrature_" & Dipendente & "_" & Data.ToString("yyyyMMdd"))
            End If

            ' DateTime.Equals compares exact ticks, so this branch runs only when Data is today at
            ' midnight with no time part. It then asks RecuperaListaTimbrature_SetGiornoLav for
            ' the day's list instead.
            If DBTimbr.Count = 0 AndAlso DateTime.Equals(Data, Date.Today) Then
                'Se non ho timbrature,
                DBTimbr = RecuperaListaTimbrature_SetGiornoLav(DBData, DBDataTran, Dipendente, Date.Today, ObjTurno, IsStorico)

                If DBTimbr Is Nothing Then
                    Throw New Exception("er_RecuperaListaTimbrature_NoGiornoLavorativo_" & Dipendente & "_" & Data.ToString("yyyyMMdd"))
                End If
            End If

            Dim ListaOrariTurno As New SortedDictionary(Of String, CalcoloPresenza)
            Dim CommessaPrevista As String = ""
            ' Reset here so the caller never sees a leftover value. From this point it is the
            ' anomaly report returned alongside the result.
            ErrTimbrature = ErrTimbr.Nessuno
            Dim PrecTipoTimbr As TipoTimbratura = TipoTimbratura.Nessuno
            Dim IsFirstTimbr As Boolean = True

            Dim ListaKey As String = ""

            For Each R In DBTimbr

                ' Only the first anomaly from the sequence check is kept: once TipiUguali is set,
                ' later pairs are not examined. Two consecutive stamps of the same type, such as
                ' two entries in a row, set it.
                If ErrTimbrature = ErrTimbr.Nessuno Then
                    'Distinguo gli ingressi e le uscite
                    If IsFirstTimbr = True Then
                        ' il primo giro setto il PrecTipoTimbr col valore di prima timbratura
                        PrecTipoTimbr = R.TipoTimbr
                        IsFirstTimbr = False
                    Else
                        If R.TipoTimbr = PrecTipoTimbr Then
                            ErrTimbrature = ErrTimbr.TipiUguali
                        End If
                        PrecTipoTimbr = R.TipoTimbr
                    End If

                End If

                'Genero la chiave di smistamento
                ListaKey = Utility.FormatDateTime(R.DataOra, "yyyyMMddHHmmss")

                ' A blank key is treated as a formatting failure and aborts the call.
                If Trim(ListaKey) = "" Then
                    Throw New Exception("er_FormatDateTime")
                End If

                ' The first non-blank Osservazioni among the stamps becomes the expected job order
                ' for the whole day.
                If Trim(CommessaPrevista) = "" AndAlso Trim(R.Osservazioni) <> "" Then
                    CommessaPrevista = Trim(R.Osservazioni)
                End If

                ' The key is the stamp time to the second plus the suffix [E]. A second stamp
                ' within the same second is dropped, and the fixed-width date prefix keeps the
                ' sorted keys in time order.
                If Not ListaOrariTurno.ContainsKey(ListaKey & "[E]") Then
                    ListaOrariTurno.Add(ListaKey & "[E]",
                                        New CalcoloPresenza With
                                            {.Orario = R.DataOra,
                                             .Tipo = CType(R.TipoTimbr, TipoCalcPres),
                                             .TipoTurno = TipoTurno.Nessuno,
                                             .KTimbr = R.Chiave,
                                             .TipoTimbr = R.TipoTimbr})
                End If

            Next

            'E' presente un turno, in assenza di timbrature stampo il giorno teorico.
            If DBTimbr.Count > 0 Then
                'Controllo se il numero delle timbrature è pari o dispari, ma solo se ho timbrature.
                If DBTimbr.Count Mod 2 <> 0 Then
                    ' An odd count overwrites a TipiUguali set in the loop. Zero stamps with no
                    ' shift leave the value at Nessuno.
                    ErrTimbrature = ErrTimbr.Dispari
                End If
            ElseIf DBTimbr.Count = 0 AndAlso Trim(ObjTurno.Codice) <> "" Then
                'NON sbarrare le timbrature dispari in assenza di timbrature!!!!!
                ErrTimbrature = ErrTimbr.NoTimbr
            End If

            'Ricaricare qua gli orari anche in presenza di timbrature per lo smistamento delle ore.

            If Trim(ObjTurno.Codice) <> "" AndAlso
                (ObjSquadra.TipoCalcolo = TipoCalcOre.Turno OrElse
                 DBTimbr.Count = 0) Then

                'Verifico il tipo calcolo della squadra giornaliero/turno oppure giornaliero e senza timbrature.

                'Inserisco l'orario d'inizio turno posto in relazione col valore della data
                ListaKey = Utility.FormatDateTime(InizioTurno, "yyyyMMddHHmmss")

                If Trim(ListaKey) = "" Then
                    Throw New Exception("er_FormatDateTime")
                End If

                ' Theoretical points use the suffix [_] so they never collide with a stamp at the
                ' same second, and they carry KTimbr 0 and TipoTimbratura.Nessuno. Add throws if
                ' two theoretical points share a second, for example a pause starting exactly at
                ' shift start, which ends the call with Nothing.
                ListaOrariTurno.Add(ListaKey & "[_]", New CalcoloPresenza With {.Orario = InizioTurno,
                                                                                .Tipo = TipoCalcPres.Turno,
                                                                                .TipoTurno = TipoTurno.Ingresso,
                                                                                .KTimbr = 0,
                                                                                .TipoTimbr = TipoTimbratura.Nessuno})

                'Se il turno prevede la pausa, setto anche il turno associato,
                If InizioPausa.TimeOfDay <> FinePausa.TimeOfDay Then
                    'Inserisco l'orario d'inizio pausa posto in relazione col valore della data
                    ListaKey = Utility.FormatDateTime(InizioPausa, "yyyyMMddHHmmss")

                    If Trim(ListaKey) = "" Then
                        Throw New Exception("er_FormatDateTime")
                    End If

                    ' Pause points are added only when the pause start and end differ by time of
                    ' day, so a shift whose two pause times are equal gets no pause entries.
                    ListaOrariTurno.Add(ListaKey & "[_]", New CalcoloPresenza With {.Orario = InizioPausa,
                                                                                    .Tipo = TipoCalcPres.Turno,
                                                                                    .TipoTurno = TipoTurno.InizioPausa,
                                                                                    .KTimbr = 0,
                                                                                    .TipoTimbr = TipoTimbratura.Nessuno})

                    'Inserisco l'orario di fine pausa posto in relazione col valore della data
                    ListaKey = Utility.FormatDateTime(FinePausa, "yyyyMMddHHmmss")

                    If Trim(ListaKey) = "" Then
                        Throw New Exception("er_FormatDateTime")
                    End If

                    ListaOrariTurno.Add(ListaKey & "[_]",
                                    New CalcoloPresenza With
                                    {.Orario = FinePausa,
                                     .Tipo = TipoCalcPres.Turno,
                                     .TipoTurno = TipoTurno.FinePausa,
                                     .KTimbr = 0,
                                     .TipoTimbr = TipoTimbratura.Nessuno})
                End If

                'Inserisco l'orario di fine turno posto in relazione col valore della data
                ListaKey = Utility.FormatDateTime(FineTurno, "yyyyMMddHHmmss")

                If Trim(ListaKey) = "" Then
                    Throw New Exception("er_FormatDateTime")
                End If

                ListaOrariTurno.Add(ListaKey & "[_]",
                                    New CalcoloPresenza With
                                            {.Orario = FineTurno,
                                             .Tipo = TipoCalcPres.Turno,
                                             .TipoTurno = TipoTurno.Uscita,
                                             .KTimbr = 0,
                                             .TipoTimbr = TipoTimbratura.Nessuno})

            End If

            'Lascio delegare a quella funzione gli shift inerenti il calcolo delle timbrature, di tipo Ore e Timbrature rette separate
            Dim A As SortedDictionary(Of String, CalcoloRisPresenza) = Nothing

            ' The team's calculation type picks the routine. Turno uses CreaListaOrari_TURNO, the
            ' only one that receives ApplicaRegoleArr, TrimTolleranze and DBRegArr, and any other
            ' type goes to CreaListaOrari_ORE. In that case the list holds theoretical points only
            ' when there were no stamps.
            If ObjSquadra.TipoCalcolo = TipoCalcOre.Turno Then
                A = CreaListaOrari_TURNO(DBData, DBDataTran, Dipendente, Data, IsStorico, ApplicaRegoleArr, TrimTolleranze, ObjSquadra, ObjTurno, DBTimbr, CommessaPrevista, InizioTurno, InizioPausa, FinePausa, FineTurno, ListaOrariTurno, Parametri, DBRegArr)
            Else
                'Questo è invocato dai gruppi collegati con Palmare (PWBuildingOP) che non hanno preimpostate le squadre.
                A = CreaListaOrari_ORE(DBData, DBDataTran, Dipendente, Data, IsStorico, ObjSquadra, ObjTurno, DBTimbr, CommessaPrevista, InizioTurno, InizioPausa, FinePausa, FineTurno, ListaOrariTurno, Parametri)
            End If

            Return A

        Catch Ex As Exception
            ' Errors are logged with the current user and reported as Nothing, and the er_ codes
            ' in the thrown messages identify which lookup failed.
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

End Class
