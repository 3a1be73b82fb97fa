' Builds a day's summary of times from computed presence results, and loads stored per-day time
' records for an employee. AnalizzaListaOrari walks the presence entries in key order and picks
' the day's entry, exit, pause start and pause end. When recalculating, it also flags each one
' whose original punch differs from the stored time. It totals effective minutes and the alert
' flag, either from a recap record or from the per-interval effective records.
' RecuperaHashOrariGiorno and ControllaPresenzaOrariGiorno overloads either open their own ODBC
' connection or reuse the caller's, then delegate to the overload taking a transaction. Errors are
' logged through Utility.LogRecord and reported as False, Nothing or stResult.errore rather than
' thrown to the caller.
Imports System.Data.Odbc
Imports System.IO
Imports Ionic.Zip
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports TelnoVan.StringaConnessione

Partial Public Class FunzioniHR

#Region "Giustificativo"

    ''' <summary>
    ''' Non-transactional entry point: passes Nothing as the transaction and forwards every ByRef
    ''' output, so the caller sees whatever the inner call wrote even on failure. A False result is
    ''' turned into an exception only so it gets logged with the day and employee, then reported as
    ''' False.
    ''' </summary>
    Public Function AnalizzaListaOrari(ByRef DBData As OdbcConnection, ByVal DataGiorno As Integer, ByVal Dipendente As String, ByVal dictEff As SortedDictionary(Of String, CalcoloRisPresenza), ByVal isStorico As Boolean, ByRef DtInizio As DateTimeAvviso, ByRef DtFine As DateTimeAvviso, ByRef DtInizioPausa As DateTimeAvviso, ByRef DtFinePausa As DateTimeAvviso, ByRef Alert As Boolean, ByRef Osservazioni As String, ByRef TotMinEff As Decimal, ByVal UsaCalcOrePerAnomalia As ControlloAlert, Optional ByVal DaRicalcolo As Boolean = False, Optional ByRef InizioORIDiff As Boolean = False, Optional ByRef FineORIDiff As Boolean = False, Optional ByRef InizioPausaORIDiff As Boolean = False, Optional ByRef FinePausaORIDiff As Boolean = False) As Boolean
        Try
            If AnalizzaListaOrari(DBData, Nothing, DataGiorno,
                                  Dipendente, dictEff,
                                  isStorico, DtInizio, DtFine,
                                  DtInizioPausa, DtFinePausa,
                                  Alert, Osservazioni, TotMinEff, UsaCalcOrePerAnomalia, DaRicalcolo, InizioORIDiff, FineORIDiff, InizioPausaORIDiff, FinePausaORIDiff) = False Then
                Throw New Exception("er_AnalizzaListaOrari_" & DataGiorno & "_" & Dipendente)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The ByRef times act as both input and output. DtInizio is only filled while its DataOra is
    ''' still Nothing, and the pause-end search at the top of the loop only runs while DtFinePausa
    ''' is below Date.MaxValue. The initial values the caller passes therefore decide which slots
    ''' can be filled.
    ''' </summary>
    Public Function AnalizzaListaOrari(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataGiorno As Integer, ByVal Dipendente As String, ByVal dictEff As SortedDictionary(Of String, CalcoloRisPresenza), ByVal isStorico As Boolean, ByRef DtInizio As DateTimeAvviso, ByRef DtFine As DateTimeAvviso, ByRef DtInizioPausa As DateTimeAvviso, ByRef DtFinePausa As DateTimeAvviso, ByRef Alert As Boolean, ByRef Osservazioni As String, ByRef TotMinEff As Decimal, ByVal UsaCalcOrePerAnomalia As ControlloAlert, Optional ByVal DaRicalcolo As Boolean = False, Optional ByRef InizioORIDiff As Boolean = False, Optional ByRef FineORIDiff As Boolean = False, Optional ByRef InizioPausaORIDiff As Boolean = False, Optional ByRef FinePausaORIDiff As Boolean = False) As Boolean
        Try
            Dim TrovatoOutBefPause As Boolean = False

            Dim TimbrEff As New TimbrEff
            Dim Giustificativo As New Giustificativo
            Dim TotMinEffQtaParte As Boolean

            ' TotMinEffQtaParte True means minutes are summed here from the effective records. A
            ' recap record with a non-blank Dipendente instead supplies Alert and TotMinEff and
            ' switches the summing off. For example, OreSaldo 7.5 hours gives 450 minutes. Without
            ' a recap, the sum is added onto the TotMinEff value passed in.
            TotMinEffQtaParte = True
            If UsaCalcOrePerAnomalia <> ControlloAlert.SoloAlert Then
                Dim TimbrRecap = RecuperaTimbrRecap(DBData, DBDataTran, Dipendente, DataGiorno, isStorico)
                If (TimbrRecap.Dipendente & "").Trim <> "" Then
                    Alert = (TimbrRecap.OreXAnomalia <> 0)
                    TotMinEff = TimbrRecap.OreSaldo * 60
                    TotMinEffQtaParte = False
                End If
            End If
            Dim Timbr As New Timbratura
            ' Entries are visited in the dictionary's key order. DtInizio keeps the first matching
            ' entry, while DtFine and the pause times are overwritten, so the last matching entry
            ' wins.
            For Each Eff In dictEff.Values
                Timbr = New Timbratura

                'AVVISO
                'calcolo DataOraInizio e DataOraFine + tolleranze (+ tollerenza di tipo Avviso a fine turno )
                If DtInizio.DataOra = Nothing Then
                    If Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoTimbrI = TipoTimbratura.Entrata Then
                        ' The trimmed time is used when set, but the original-punch comparison
                        ' below is made against the untrimmed Inizio.
                        DtInizio = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            ' Only in recalculation: the original punch is loaded by its key, and
                            ' Chiave > 0 means it was found. The flag becomes True when its time
                            ' differs from the stored one.
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                            If Timbr.Chiave > 0 Then
                                InizioORIDiff = (Timbr.DataOra <> Eff.Inizio)
                            End If
                        End If
                    ElseIf Eff.Risultato = RisultatoPresenza.Sforo AndAlso Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoTimbrF = TipoTimbratura.Entrata Then
                        DtInizio = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                            If Timbr.Chiave > 0 Then
                                InizioORIDiff = (Timbr.DataOra <> Eff.Fine)
                            End If
                        End If
                    End If
                End If
                ' For schedule-list entries, the exit comes from an effective exit punch at the
                ' end, or from an overrun whose start is an exit punch. Arrangement and
                ' overtime-request entries count only with the OutAft tolerance type.
                If Eff.Origine = OriRisPres.ListaOrari Then
                    If Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoTimbrF = TipoTimbratura.Uscita Then
                        DtFine = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                            If Timbr.Chiave > 0 Then
                                FineORIDiff = (Timbr.DataOra <> Eff.Fine)
                            End If
                        End If
                    ElseIf Eff.Risultato = RisultatoPresenza.Sforo AndAlso Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoTimbrI = TipoTimbratura.Uscita Then
                        DtFine = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                            If Timbr.Chiave > 0 Then
                                FineORIDiff = (Timbr.DataOra <> Eff.Inizio)
                            End If
                        End If
                    End If
                ElseIf Eff.Origine = OriRisPres.RegolaArr OrElse Eff.Origine = OriRisPres.RicStraord Then
                    If Eff.TipoToll = TipoTolleranza.OutAft AndAlso Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoTimbrF = TipoTimbratura.Uscita Then
                        DtFine = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                            If Timbr.Chiave > 0 Then
                                FineORIDiff = (Timbr.DataOra <> Eff.Fine)
                            End If
                        End If
                    End If
                End If

                ' Until a pause is found, the first effective ordinary-shift entry punch is taken
                ' as the return from pause. TrovatoOutBefPause then stops later entries from
                ' replacing it. If it is really the day's first entry, the check after the loop
                ' clears it.
                If TrovatoOutBefPause = False AndAlso DtFinePausa.DataOra < Date.MaxValue Then
                    If Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoTurnoI = TipoTurno.Ordinario AndAlso Eff.TipoCalcI = TipoCalcPres.Entrata Then
                        'ho trovato una entrata a fine pausa
                        DtFinePausa = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                            If Timbr.Chiave > 0 Then
                                FinePausaORIDiff = (Timbr.DataOra <> Eff.Inizio)
                            End If
                        End If
                        TrovatoOutBefPause = True
                    End If
                End If

                ' A presence-with-pause entry gives the pause start from an exit punch at its
                ' start and the pause end from an entry punch at its end. Both apply only to
                ' schedule-list entries.
                If Eff.Risultato = RisultatoPresenza.PresenzaPausa Then
                    If Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoCalcI = TipoCalcPres.Uscita AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                        DtInizioPausa = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                            If Timbr.Chiave > 0 Then
                                InizioPausaORIDiff = (Timbr.DataOra <> Eff.Inizio)
                            End If
                        End If
                    End If
                    If Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoCalcF = TipoCalcPres.Entrata AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                        DtFinePausa = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                        If DaRicalcolo = True Then
                            Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                            If Timbr.Chiave > 0 Then
                                FinePausaORIDiff = (Timbr.DataOra <> Eff.Fine)
                            End If
                        End If
                    End If
                    ' Once a real pause end is set (neither Nothing nor the Date.MaxValue
                    ' sentinel), the generic pause-end search above is disabled.
                    If DtFinePausa.DataOra <> Nothing AndAlso DtFinePausa.DataOra <> Date.MaxValue Then TrovatoOutBefPause = True
                ElseIf Eff.Risultato = RisultatoPresenza.Presenza OrElse Eff.Risultato = RisultatoPresenza.Sforo Then
                    'ho trovato una presenza o uno sforo a seguito di una outbefpause
                    If Eff.TipoToll = TipoTolleranza.OutBefPause Then
                        If Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoCalcI = TipoCalcPres.Uscita AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                            DtInizioPausa = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                            If DaRicalcolo = True Then
                                Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                                If Timbr.Chiave > 0 Then
                                    InizioPausaORIDiff = (Timbr.DataOra <> Eff.Inizio)
                                End If
                            End If
                        End If
                        If Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoCalcF = TipoCalcPres.Uscita AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                            DtInizioPausa = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                            If DaRicalcolo = True Then
                                Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                                If Timbr.Chiave > 0 Then
                                    InizioPausaORIDiff = (Timbr.DataOra <> Eff.Fine)
                                End If
                            End If
                        End If
                        If DtInizioPausa.DataOra <> Nothing AndAlso DtFinePausa.DataOra <> Date.MaxValue Then TrovatoOutBefPause = True
                    ElseIf Eff.TipoToll = TipoTolleranza.InAftPause Then
                        If Eff.TipoInizio = TipoOrario.Effettivo AndAlso Eff.TipoCalcI = TipoCalcPres.Entrata AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                            DtFinePausa = New DateTimeAvviso(If(Eff.InizioTrim <> Nothing, Eff.InizioTrim, Eff.Inizio), Eff.AvvisoTollernza)
                            If DaRicalcolo = True Then
                                Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrInizio)
                                If Timbr.Chiave > 0 Then
                                    FinePausaORIDiff = (Timbr.DataOra <> Eff.Inizio)
                                End If
                            End If
                        End If
                        If Eff.TipoFine = TipoOrario.Effettivo AndAlso Eff.TipoCalcF = TipoCalcPres.Entrata AndAlso Eff.Origine = OriRisPres.ListaOrari Then
                            DtFinePausa = New DateTimeAvviso(If(Eff.FineTrim <> Nothing, Eff.FineTrim, Eff.Fine), Eff.AvvisoTollernza)
                            If DaRicalcolo = True Then
                                Timbr = RecuperaTimbraturaORI(DBData, DBDataTran, Eff.KTimbrFine)
                                If Timbr.Chiave > 0 Then
                                    FinePausaORIDiff = (Timbr.DataOra <> Eff.Fine)
                                End If
                            End If
                        End If
                        If DtInizioPausa.DataOra <> Nothing AndAlso DtFinePausa.DataOra <> Date.MaxValue Then TrovatoOutBefPause = True
                    End If
                End If

                'TOTMINEFF
                TimbrEff = RecuperaTimbrEffDaDate(DBData, DBDataTran, Dipendente, Eff.Inizio, Eff.Fine, isStorico)
                ' The effective record for this entry's Inizio–Fine interval is looked up, and
                ' Chiave > 0 means it exists. Plain presence without a justification adds its full
                ' span, e.g. 08:00–12:30 adds 270 minutes. Overtime overruns add their span only
                ' when their justification has Abbuono set. A justification that cannot be loaded
                ' throws, so the whole call returns False.
                If TimbrEff.Chiave > 0 Then
                    If TotMinEffQtaParte = True Then
                        If TimbrEff.Risultato = RisultatoPresenza.Presenza AndAlso
                                TimbrEff.KGiustif = 0 Then
                            TotMinEff += TimbrEff.DataFine.Subtract(TimbrEff.DataInizio).TotalMinutes
                        ElseIf TimbrEff.Risultato = RisultatoPresenza.Sforo AndAlso
                                TimbrEff.TipoSforo = TipoSforo.Straordinario AndAlso
                                TimbrEff.KGiustif > 0 Then
                            Giustificativo = RecuperaGiustificativo(DBData, DBDataTran, TimbrEff.KGiustif, isStorico)
                            If Giustificativo.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaGiustificativo_" & TimbrEff.KGiustif)
                            Else
                                If Giustificativo.Abbuono = True Then
                                    TotMinEff += TimbrEff.DataFine.Subtract(TimbrEff.DataInizio).TotalMinutes
                                End If
                            End If
                        End If
                    End If
                    ' Per-record alerts count unless the mode is SoloOre. Once Alert is True, from
                    ' the recap or an earlier record, it stays True.
                    If UsaCalcOrePerAnomalia <> ControlloAlert.SoloOre AndAlso Alert = False Then
                        If TimbrEff.Alert = True Then
                            Alert = True
                        End If
                    End If
                    ' Each found record overwrites Osservazioni, so the last one in key order is
                    ' kept.
                    Osservazioni = (TimbrEff.Osservazioni & "").Trim
                End If

            Next

            ' A pause end equal to the day's entry means the same punch was taken twice. The pause
            ' end is reset to the Date.MaxValue "none" sentinel.
            If DtInizio.DataOra = DtFinePausa.DataOra Then
                DtFinePausa = New DateTimeAvviso(Date.MaxValue, False)
            End If
            ' Likewise, a pause start equal to the day's exit is dropped back to the Date.MinValue
            ' sentinel.
            If DtFine.DataOra = DtInizioPausa.DataOra Then
                DtInizioPausa = New DateTimeAvviso(Date.MinValue, False)
            End If
            ' A pause start later than the exit means that punch was really the day's last exit.
            ' It moves into DtFine together with its original-punch flag, and the pause start is
            ' cleared.
            If DtInizioPausa.DataOra > DtFine.DataOra Then
                DtFine = DtInizioPausa
                DtInizioPausa = New DateTimeAvviso(Date.MinValue, False)
                If DaRicalcolo = True Then
                    FineORIDiff = InizioPausaORIDiff
                    InizioPausaORIDiff = False
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current row, after the caller's MoveNext, into an OrariGiorno. Null
    ''' time columns become Date.MinValue, while the other columns are assigned directly. A DBNull
    ''' or conversion failure in those is caught, logged and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaOrariGiorno(ByVal RigheDati As System.Collections.IEnumerator) As OrariGiorno
        Try
            Dim StrutturaDaIncrementare As New OrariGiorno
            With StrutturaDaIncrementare
                .Dipendente = RigheDati.Current("DIPENDENTE")
                .Anno = RigheDati.Current("ANNO")
                .Mese = RigheDati.Current("MESE")
                .Sett = RigheDati.Current("SETT")
                .Data = RigheDati.Current("DATA")
                .Entrata = If(RigheDati.Current("ENTRATA") IsNot DBNull.Value, RigheDati.Current("ENTRATA"), Date.MinValue)
                .AvvisoEntrata = RigheDati.Current("AVVISOENTRATA")
                .InizioPausa = If(RigheDati.Current("INIZIOPAUSA") IsNot DBNull.Value, RigheDati.Current("INIZIOPAUSA"), Date.MinValue)
                .AvvisoInizioPausa = RigheDati.Current("AVVISOINIZIOPAUSA")
                .FinePausa = If(RigheDati.Current("FINEPAUSA") IsNot DBNull.Value, RigheDati.Current("FINEPAUSA"), Date.MinValue)
                .AvvisoFinePausa = RigheDati.Current("AVVISOFINEPAUSA")
                .Uscita = If(RigheDati.Current("USCITA") IsNot DBNull.Value, RigheDati.Current("USCITA"), Date.MinValue)
                .AvvisoUscita = RigheDati.Current("AVVISOUSCITA")
                .ErrTimbr = RigheDati.Current("ERRTIMBR")
                .Alert = RigheDati.Current("ALERT")
                .Osservazioni = RigheDati.Current("OSSERVAZIONI")
                .OreAlert = RigheDati.Current("OREALERT")
            End With

            Return StrutturaDaIncrementare
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString. The Finally block closes it on every
    ''' path, including when the inner call fails and the explicit Close is skipped.
    ''' </summary>
    Public Function RecuperaHashOrariGiorno(ByVal Dipendente As String, ByVal GiornoDa As Integer, ByVal GiornoA As Integer, ByVal isStorico As Boolean) As Hashtable
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret = RecuperaHashOrariGiorno(DBData, Nothing, Dipendente, GiornoDa, GiornoA, isStorico)
            If Ret Is Nothing Then
                Throw New Exception("er_RecuperaHashOrariGiorno_" & Dipendente & "_" & GiornoDa & "_" & GiornoA)
            End If
            DBData.Close()

            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction, and leaves it open.
    ''' </summary>
    Public Function RecuperaHashOrariGiorno(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal GiornoDa As Integer, ByVal GiornoA As Integer, ByVal isStorico As Boolean) As Hashtable

        Try

            Dim Ret = RecuperaHashOrariGiorno(DBData, Nothing, Dipendente, GiornoDa, GiornoA, isStorico)
            If Ret Is Nothing Then
                Throw New Exception("er_RecuperaHashOrariGiorno_" & Dipendente & "_" & GiornoDa & "_" & GiornoA)
            End If
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Selects this employee's rows for the current company or a blank company, with blank status,
    ''' and DATA between GiornoDa and GiornoA inclusive. The _sto table is used for the archive. The
    ''' employee code is passed through ValidateString with NoWildcards before being placed in the
    ''' SQL.
    ''' </summary>
    Public Function RecuperaHashOrariGiorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal GiornoDa As Integer, ByVal GiornoA As Integer, ByVal isStorico As Boolean) As Hashtable

        Try

            Dim Select_Str As String

            'costruisce la Select
            Select_Str = "SELECT * FROM dt_timbr_listaore" & If(isStorico, "_sto", "") & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            Select_Str += " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NoWildcards) & "'"
            Select_Str += " AND DATA >=  " & GiornoDa & " AND DATA <= " & GiornoA

            ' A Nothing enumerator is treated as a query failure, and the error message carries
            ' the full SQL text.
            Dim DipEnum As System.Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Select_Str, Nothing)
            If DipEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Select_Str)
            End If

            ' Keyed by the DATA value of each row. When two rows share a DATA value only the first
            ' enumerated is kept, and with no ORDER BY that order is up to the database.
            Dim ListaOrariGiorno As New Hashtable

            While DipEnum.MoveNext
                If Not ListaOrariGiorno.ContainsKey(DipEnum.Current("DATA")) Then
                    ListaOrariGiorno.Add(DipEnum.Current("DATA"), RiempiStrutturaOrariGiorno(DipEnum))
                End If
            End While


            Return ListaOrariGiorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "NodoTimbr OrariGiorno"

    ''' <summary>
    ''' Opens its own connection, turns an errore result into a logged exception, and closes the
    ''' connection in Finally whatever happens.
    ''' </summary>
    Public Function ControllaPresenzaOrariGiorno(ByVal Dipendente As String, ByVal Giorno As Integer) As TelnoVan.TelnoVan.stResult
        Dim Result As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Result = ControllaPresenzaOrariGiorno(DBData, Nothing, Dipendente, Giorno)
            If Result = TelnoVan.TelnoVan.stResult.errore Then
                Throw New Exception("er_ControllaPresenzaOrariGiorno_" & Dipendente & "_" & Giorno)
            End If
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection with no transaction. Any exception from the delegated call is
    ''' logged and mapped to errore.
    ''' </summary>
    Public Function ControllaPresenzaOrariGiorno(ByRef DBData As OdbcConnection, ByVal Dipendente As String, ByVal Giorno As Integer) As TelnoVan.TelnoVan.stResult
        Dim Result As TelnoVan.TelnoVan.stResult

        Try

            Result = ControllaPresenzaOrariGiorno(DBData, Nothing, Dipendente, Giorno)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.errore
        End Try

    End Function

#End Region

End Class
