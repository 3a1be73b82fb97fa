' Confirms a production schedule edited on the client. ConfermaSched reads the "infosched" request
' field as JSON into a StatoSched and applies it to the company database in phases: it deletes
' scheduled programs; splits, modifies or inserts programs; trims or deletes programs proposed for
' removal; rewrites plant efficiencies; and finally writes order status and dates to the database
' reached through Login.DBAzienda2String. Each phase, and each item in the program loops, runs in
' its own transaction. A failure rolls back only that unit and adds a localized message to the
' returned list, while earlier commits stay. The order keys gathered in ListaOrdiniAggiornati
' drive the final update, and the ByRef ListaProgrammi returns the keys of programs kept or
' written.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Newtonsoft.Json

Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniCommenti

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl




#Region "Conferma schedulazione"
    ''' <summary>
    ''' An empty returned list means every phase succeeded. "at_nientedaconfermare" means no
    ''' schedule was posted. A list holding only "er_ConfermaSched" means an error escaped the
    ''' per-phase handlers, and the messages gathered up to that point are dropped.
    ''' </summary>
    Private Function ConfermaSched(Optional ByRef ListaProgrammi As List(Of Integer) = Nothing) As List(Of String)
        Dim mstRet As New List(Of String)
        Dim LocalError As String = ""
        ' QConnection owns every QTrans below. QConnection2 is opened on the same string and
        ' passed to the FunzioniOrdiniProduzione calls alongside it, with no transaction of its
        ' own here.
        Dim QConnection As New OdbcConnection
        ' Opened only when an order is written to the second database, and closed again after each
        ' use.
        Dim QAS400_MSC As New OdbcConnection
        Dim QConnection2 As New OdbcConnection
        Dim QTrans As OdbcTransaction = Nothing
        Dim QTrans_AS400 As OdbcTransaction = Nothing

        Try
            ' Creating the list here lets the Add calls below run without checks, and a caller who
            ' passed a Nothing variable gets this list back through ByRef.
            If ListaProgrammi Is Nothing Then ListaProgrammi = New List(Of Integer)

            QConnection.ConnectionString = Me.Login.DBAziendaString
            QConnection2.ConnectionString = Me.Login.DBAziendaString
            QConnection.Open()
            QConnection2.Open()

            ' Filled by the program phases and read only by the final update. The same order can
            ' appear several times, and each occurrence is written again.
            Dim ListaOrdiniAggiornati As New List(Of Integer)

            Dim InfoSched As New StatoSched
            If Request("infosched").IsNotEmpty Then
                InfoSched = JsonConvert.DeserializeObject(Of StatoSched)(Request("infosched"))

                'Eliminazione delle cancellazioni
                Try
                    ' All deletions share one transaction, so one failing key undoes every
                    ' deletion of this phase. Programs not in the Schedulato state are skipped
                    ' without a message.
                    If InfoSched.ProgrammiEliminati IsNot Nothing Then
                        QTrans = QConnection.BeginTransaction
                        For Each chiaveprg In InfoSched.ProgrammiEliminati
                            Dim ProgToDelete = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(QConnection, QTrans, chiaveprg)
                            If ProgToDelete.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & chiaveprg)
                            If ProgToDelete.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Schedulato Then
                                Continue For
                            End If
                            If Not Me.FunzioniOrdiniProduzione.EliminaProgrammaProduzione(QConnection2, QConnection, QTrans, ProgToDelete.Chiave, True, True) Then
                                Throw New Exception("er_EliminaProgrammaProduzione_" & chiaveprg)
                            End If

                            'Aggiornamento stato su ordine
                            If Me.ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(Me.ListaParametri("MODALITAELCO")) Then
                                ' Reached only when MODALITAELCO parses as True. Boolean.Parse
                                ' throws on any other text, which aborts the whole deletion phase.
                                Dim Ordine = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(QConnection, QTrans, ProgToDelete.ChiaveOrdine, False, ModalitaRestituzioneNota.Nessuna)
                                If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                                ' String.Contains is a substring test of the order's trimmed
                                ' warehouse code against the parameter text; a Nothing warehouse
                                ' is tested as an empty string.
                                If Me.ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso Not Me.ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains(If(Ordine.Magazzino, "").Trim) Then
                                    QAS400_MSC.ConnectionString = Login.DBAzienda2String
                                    QAS400_MSC.Open()
                                    ' The second database's transaction commits per order, apart
                                    ' from QTrans. If a later deletion fails, the local deletions
                                    ' roll back but these order updates stay committed.
                                    QTrans_AS400 = QAS400_MSC.BeginTransaction
                                    Me.FunzioniOrdiniProduzione.AggiornaOrdineAS400(QConnection, QTrans, QAS400_MSC, QTrans_AS400, ProgToDelete.ChiaveOrdine)
                                    QTrans_AS400.Commit()
                                    QTrans_AS400 = Nothing
                                    QAS400_MSC.Close()
                                End If
                            End If
                        Next
                        QTrans.Commit()
                    End If
                    QTrans = Nothing

                Catch ex As Exception
                    ' Messages are looked up in the Language dictionary, and the key itself is
                    ' used when no translation exists. The same pattern is used in every handler
                    ' below.
                    mstRet.Add((If(Language.ContainsKey("er_EliminaProgrammaProduzione"), Language.Item("er_EliminaProgrammaProduzione"), "er_EliminaProgrammaProduzione")))
                    If QTrans IsNot Nothing Then QTrans.Rollback()
                    QTrans = Nothing
                    If QTrans_AS400 IsNot Nothing Then QTrans_AS400.Rollback()
                    Utility.LogRecord(ex, Login.Utente)
                Finally
                    ' Runs after a success or a failure, so the connection is never left open
                    ' between orders or phases.
                    If QAS400_MSC.State <> Data.ConnectionState.Closed Then QAS400_MSC.Close()
                End Try

                'Inserimento/Modifica dei programmati
                For Each schedinfo In InfoSched.Programmati
                    ' Programs already deleted above and entries the client marked as not
                    ' modifiable are left untouched.
                    If (InfoSched.ProgrammiEliminati IsNot Nothing AndAlso InfoSched.ProgrammiEliminati.Contains(schedinfo.ChiaveProgramma)) OrElse Not schedinfo.Modificabile Then Continue For

                    Try
                        ' A negative KUnicaQta with an origin program marks a split. Part of the
                        ' origin's quantity moves into a new program, and the origin is reduced or
                        ' removed in the same transaction.
                        If schedinfo.KUnicaQta < Decimal.Zero AndAlso schedinfo.ChiaveProgrammaOrigine > 0 Then 'caso spezzamento
                            QTrans = QConnection.BeginTransaction()

                            Dim Fase = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(QConnection, QTrans, schedinfo.ChiaveFase)
                            If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & schedinfo.ChiaveFase)

                            'Calcolo i giorni in corrispondenza di inizio e fine schedinfo
                            Dim fasedadata As Date = InfoSched.Giorni(Math.Floor(schedinfo.Inizio / MinutiPerGG)).objData
                            ' Inizio and Durata are minutes counted from the first day of the
                            ' grid. The day index picks the date from InfoSched.Giorni, and the
                            ' remainder gives the time of day. With 1440 minutes per day, Inizio
                            ' 2000 gives day index 1 at 09:20.
                            Dim fasedatainizio As DateTime = fasedadata.Add(TimeSpan.FromMinutes((schedinfo.Inizio Mod MinutiPerGG)))
                            ' The end uses a fixed 1440 minutes per day. With Inizio 2000 and
                            ' Durata 600, the end minute 2600 falls on day index 1 at 19:20. An
                            ' index beyond Giorni throws and fails only this item.
                            Dim fasedadata_fine As Date = InfoSched.Giorni(Math.Floor((schedinfo.Inizio + schedinfo.Durata) / 1440)).objData
                            Dim fasedatafine As DateTime = fasedadata_fine.Add(TimeSpan.FromMinutes(((schedinfo.Inizio + schedinfo.Durata) Mod 1440)))

                            Dim Prog = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(QConnection, QTrans, schedinfo.ChiaveProgrammaOrigine)
                            If Prog.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & schedinfo.ChiaveProgrammaOrigine)
                            ' AndAlso binds tighter than OrElse, so this reads as (neither
                            ' Pianificato nor Riprogrammato) OrElse Chiuso. Only a planned or
                            ' rescheduled, non-closed origin can be split.
                            If Prog.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pianificato AndAlso _
                                Prog.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Riprogrammato OrElse Prog.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                                Throw New Exception("er_programmaInCorso")
                            End If

                            ' The reduced origin must not also be trimmed or deleted by the
                            ' proposed-removal loop further down.
                            InfoSched.ProgrammiRiprogPropostiEliminati.Remove(Prog.Chiave)

                            ' For example, an origin of 100 with a new program of 30 gives 70,
                            ' which is passed as the origin's quantity. A new program of 100 gives
                            ' 0, and the origin is deleted instead.
                            Dim DeltaQta As Decimal = Prog.Quantita - schedinfo.Quantita 'in qtaunica la quantita del programma origine va diminuita (il valore è intrinsecamente negativo)

                            Dim StatoProg As PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione
                            ' The state is decided from the origin's quantities before this
                            ' change: if it has already produced its whole quantity, it is closed.
                            If Prog.Quantita <= Prog.QuantitaProdotta Then
                                StatoProg = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso
                            Else
                                StatoProg = Prog.StatoProgramma
                            End If

                            If DeltaQta = Decimal.Zero Then
                                If Not Me.FunzioniOrdiniProduzione.EliminaProgrammaProduzione(QConnection2, QConnection, QTrans, Prog.Chiave, True, True) Then
                                    Throw New Exception("er_EliminaProgrammaProduzione_" & Prog.Chiave)
                                End If
                            Else
                                If Not Me.FunzioniOrdiniProduzione.ModificaProgrammaProduzione(QConnection2, QConnection, QTrans, Prog.Chiave, DeltaQta, Prog.DataInizio, Prog.DataFine, Prog.NumeroOperai, StatoProg, False, False, False, Prog.Impianto, Prog.Efficienza) Then
                                    Throw New Exception("er_ModificaProgrammaProduzione_" & Prog.Chiave)
                                End If
                            End If

                            ' The new program takes its product, unit, line and department from
                            ' the phase, and its dates from the grid. It is placed on the selected
                            ' plant in the Schedulato state.
                            Dim chiaveaggiunta As Integer = Me.FunzioniOrdiniProduzione.InserisciProgrammaProduzione(QConnection2, QConnection, QTrans, schedinfo.ChiaveOrdine,
                                                                Fase.Chiave, Fase.CodiceProdotto, Fase.UnitaMisura, schedinfo.Quantita, ImpiantoSel.Codice, Fase.LineaProduzione, Fase.Reparto, _
                                                                fasedatainizio, fasedatafine, "GI", schedinfo.NumeroOperai, Fase.NumeroMacchine, "", False, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Schedulato, True, True, True, schedinfo.Efficienza)

                            If chiaveaggiunta <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione_" & schedinfo.ChiaveProgramma)

                            ListaProgrammi.Add(chiaveaggiunta)

                            ' One commit covers both the origin's reduction and the insertion, so
                            ' a split never lands half done.
                            QTrans.Commit()
                            QTrans = Nothing
                        Else
                            If schedinfo.ChiaveProgramma > 0 Then 'caso modifica
                                'Leggere il programma
                                Dim Prog = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(QConnection, schedinfo.ChiaveProgramma)
                                If Prog.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & schedinfo.ChiaveProgramma)

                                If Prog.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Pianificato AndAlso _
                                    Prog.StatoProgramma <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Riprogrammato OrElse Prog.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso Then
                                    ' Programs already started or closed are skipped without a
                                    ' message, and their order is not added to
                                    ' ListaOrdiniAggiornati.
                                    Continue For
                                End If

                                'Calcolo i giorni in corrispondenza di inizio e fine schedinfo
                                Dim fasedadata As Date = InfoSched.Giorni(Math.Floor(schedinfo.Inizio / MinutiPerGG)).objData
                                Dim fasedatainizio As DateTime = fasedadata.Add(TimeSpan.FromMinutes((schedinfo.Inizio Mod MinutiPerGG)))
                                Dim fasedadata_fine As Date = InfoSched.Giorni(Math.Floor((schedinfo.Inizio + schedinfo.Durata) / 1440)).objData
                                Dim fasedatafine As DateTime = fasedadata_fine.Add(TimeSpan.FromMinutes(((schedinfo.Inizio + schedinfo.Durata) Mod 1440)))

                                ' Opens a transaction only when the dates, workers, quantity or
                                ' efficiency differ from the stored program; an unchanged program
                                ' costs no write.
                                If Prog.DataInizio <> fasedatainizio OrElse _
                                    Prog.DataFine <> fasedatafine OrElse _
                                    Prog.NumeroOperai <> schedinfo.NumeroOperai OrElse _
                                    Prog.Quantita <> schedinfo.Quantita OrElse _
                                    Prog.Efficienza <> schedinfo.Efficienza Then

                                    QTrans = QConnection.BeginTransaction()
                                    ' The stored state is kept, while the plant is set to the
                                    ' currently selected one.
                                    If Not Me.FunzioniOrdiniProduzione.ModificaProgrammaProduzione(QConnection2, QConnection, QTrans, Prog.Chiave, schedinfo.Quantita, fasedatainizio, fasedatafine, schedinfo.NumeroOperai, Prog.StatoProgramma, True, True, True, ImpiantoSel.Codice, schedinfo.Efficienza) Then
                                        Throw New Exception("er_ModificaProgrammaProduzione_" & Prog.Chiave)
                                    End If

                                    QTrans.Commit()
                                    QTrans = Nothing
                                End If
                                ' Added even when nothing was written, so the caller receives
                                ' every program that remains on the schedule.
                                ListaProgrammi.Add(Prog.Chiave)
                            Else ' caso nuovo programma
                                ' A program key of zero or less means the client created this
                                ' block from a production phase.
                                QTrans = QConnection.BeginTransaction
                                Dim Fase = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(QConnection, QTrans, schedinfo.ChiaveFase)
                                If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & schedinfo.ChiaveFase)

                                'Calcolo i giorni in corrispondenza di inizio e fine schedinfo
                                Dim fasedadata As Date = InfoSched.Giorni(Math.Floor(schedinfo.Inizio / MinutiPerGG)).objData
                                Dim fasedatainizio As DateTime = fasedadata.Add(TimeSpan.FromMinutes((schedinfo.Inizio Mod MinutiPerGG)))
                                Dim fasedadata_fine As Date = InfoSched.Giorni(Math.Floor((schedinfo.Inizio + schedinfo.Durata) / 1440)).objData
                                Dim fasedatafine As DateTime = fasedadata_fine.Add(TimeSpan.FromMinutes(((schedinfo.Inizio + schedinfo.Durata) Mod 1440)))

                                Dim chiaveaggiunta As Integer = Me.FunzioniOrdiniProduzione.InserisciProgrammaProduzione(QConnection2, QConnection, QTrans, schedinfo.ChiaveOrdine,
                                                                    Fase.Chiave, Fase.CodiceProdotto, Fase.UnitaMisura, schedinfo.Quantita, ImpiantoSel.Codice, Fase.LineaProduzione, Fase.Reparto, _
                                                                    fasedatainizio, fasedatafine, "GI", schedinfo.NumeroOperai, Fase.NumeroMacchine, "", False, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Schedulato, True, True, True, schedinfo.Efficienza)

                                If chiaveaggiunta <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione_" & schedinfo.ChiaveProgramma)
                                QTrans.Commit()
                                QTrans = Nothing

                                ListaProgrammi.Add(chiaveaggiunta)
                            End If ' nuovo caso nuovo programma
                        End If

                        ' Reached only when the item was written or left unchanged without error.
                        ' Skipped items and failed items do not add their order.
                        ListaOrdiniAggiornati.Add(schedinfo.ChiaveOrdine)

                    Catch ex As Exception
                        ' {NUMORD} in the message is replaced by the order number. The rollback
                        ' has its own Try, because a rollback on a broken connection can itself
                        ' throw and would otherwise escape the loop.
                        mstRet.Add((If(Language.ContainsKey("er_InserisciProgrammaProduzione"), Language.Item("er_InserisciProgrammaProduzione"), "er_InserisciProgrammaProduzione")).Replace("{NUMORD}", schedinfo.NumeroOrdine))
                        Utility.LogRecord(ex, Login.Utente)
                        Try
                            If QTrans IsNot Nothing Then QTrans.Rollback()
                        Catch ex2 As Exception
                            Utility.LogRecord(ex2, Login.Utente)
                        End Try
                        QTrans = Nothing
                    End Try
                Next

                'Eliminazione delle cancellazioni proposte
                For Each programma As Integer In InfoSched.ProgrammiRiprogPropostiEliminati
                    Try
                        ' Each proposed removal runs in its own transaction, so one failure leaves
                        ' the others applied.
                        QTrans = QConnection.BeginTransaction

                        Dim ProgToDelete = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(QConnection, QTrans, programma)
                        If ProgToDelete.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione_" & programma)

                        ' A program that has produced nothing is deleted. One that has produced 40
                        ' of 100 has its quantity cut to 40, is balanced, and then the progress of
                        ' its phase and its order is recalculated from that.
                        Dim NewQta As Decimal = ProgToDelete.QuantitaProdotta
                        If NewQta = Decimal.Zero Then
                            If Not Me.FunzioniOrdiniProduzione.EliminaProgrammaProduzione(QConnection2, QConnection, QTrans, ProgToDelete.Chiave, True, True) Then
                                Throw New Exception("er_EliminaProgrammaProduzione_" & ProgToDelete.Chiave)
                            End If
                        Else
                            If Not Me.FunzioniOrdiniProduzione.ModificaProgrammaProduzione(QConnection2, QConnection, QTrans, ProgToDelete.Chiave, NewQta, ProgToDelete.DataInizio, ProgToDelete.DataFine, ProgToDelete.NumeroOperai,
                                                                                                ProgToDelete.StatoProgramma, False, False, False, ProgToDelete.Impianto, ProgToDelete.Efficienza) Then
                                Throw New Exception("er_ModificaProgrammaProduzione_" & ProgToDelete.Chiave)
                            End If
                            If Not Me.FunzioniOrdiniProduzione.SaldaProgrammaProduzione(QConnection, QTrans, ProgToDelete.Chiave) Then Throw New Exception("er_SaldaProgrammaProduzione_" & ProgToDelete.Chiave)
                            If Not Me.FunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(QConnection, QTrans, ProgToDelete.ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & ProgToDelete.Chiave)
                            If Not Me.FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(QConnection2, QConnection, QTrans, ProgToDelete.ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & ProgToDelete.Chiave)
                        End If
                        ' Both branches change the order's progress, so the order is queued for
                        ' the final update.
                        ListaOrdiniAggiornati.Add(ProgToDelete.ChiaveOrdine)


                        QTrans.Commit()
                        QTrans = Nothing
                    Catch ex As Exception
                        mstRet.Add((If(Language.ContainsKey("er_Sprogramma"), Language("er_Sprogramma"), "er_Sprogramma")))
                        Utility.LogRecord(ex, Login.Utente)
                        Try
                            If QTrans IsNot Nothing Then QTrans.Rollback()
                        Catch ex2 As Exception
                            Utility.LogRecord(ex2, Login.Utente)
                        End Try
                        QTrans = Nothing
                    End Try


                Next


                ' Read before the transaction and outside this phase's Try, so a failure here goes
                ' to the outer handler and returns only "er_ConfermaSched".
                Dim Eff = Me.FunzioniOrdiniProduzione.RecuperaEffImpiantoTraDate(QConnection, ImpiantoSel.Codice, VisSchedDataDa, VisSchedDataA)
                Try
                    QTrans = QConnection.BeginTransaction
                    'Eliminazione
                    For Each effimp In Eff
                        ' Dates are compared in integer form. Efficiency rows starting before the
                        ' schedule's first day are kept, and every later row in the range is
                        ' replaced.
                        If InfoSched.DataInizio.ToInt <= effimp.DataDa Then
                            'Elimino tutto
                            If Not Me.FunzioniOrdiniProduzione.EliminaEffImpianto(QConnection, QTrans, effimp.Chiave) Then Throw New Exception("er_EliminaEffImpianto_" & effimp.Chiave)
                        End If
                    Next

                    'Inserimento
                    For Each neweff In InfoSched.Effi
                        ' New rows from the client are inserted only from the schedule's first day
                        ' onward, matching the rows deleted just above.
                        If InfoSched.DataInizio.ToInt <= neweff.DataDa Then
                            'Inserisco eff
                            If Not Me.FunzioniOrdiniProduzione.InserisciEffImpianto(QConnection, QTrans, ImpiantoSel.Codice, neweff.DataDa, neweff.Eff) > 0 Then Throw New Exception("er_InserisciEffImpianto_" & ImpiantoSel.Codice & "_" & neweff.DataDa)
                        End If
                    Next

                    'Ultima efficienza da salvare
                    Dim effimpianto As Decimal = If(Eff.Count > 0, Eff.Last.Efficienza, 100)

                    ' Counts programs on this plant that start after the day following the last
                    ' grid day.
                    Dim SQLQta As String = "SELECT COALESCE(COUNT(*),0) FROM dt_ordprz_prog WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                    SQLQta += " AND IMPIANTO = '" & Utility.ValidateString(ImpiantoSel.Codice, TelnoVan.TelnoVan.MatchType.Generico) & "'"
                    SQLQta += " AND DATAINIZIO > '" & InfoSched.Giorni.Last.objData.AddDays(1).ToSQLDateTime & "'"
                    Dim Qta = New OdbcCommand(SQLQta, QConnection, QTrans).ExecuteScalar
                    ' When such later programs exist, the saved efficiency is written again from
                    ' the day after the grid. Those programs then keep the value that applied at
                    ' the end of the range rather than the newly edited one.
                    If Qta > 0 Then
                        'Inserisco eff
                        If Not Me.FunzioniOrdiniProduzione.InserisciEffImpianto(QConnection, QTrans, ImpiantoSel.Codice, InfoSched.Giorni.Last.objData.AddDays(1).ToInt, effimpianto) > 0 Then Throw New Exception("er_InserisciEffImpianto_" & ImpiantoSel.Codice & "_" & InfoSched.Giorni.Last.objData.AddDays(1).ToInt)
                    End If

                    ' Deletions and insertions commit together, so the efficiency table is never
                    ' left with the old rows removed but the new ones missing.
                    QTrans.Commit()
                    QTrans = Nothing
                Catch ex As Exception
                    mstRet.Add((If(Language.ContainsKey("er_ModificaEffi"), Language("er_ModificaEffi"), "er_ModificaEffi")))
                    Utility.LogRecord(ex, Login.Utente)
                    If QTrans IsNot Nothing Then QTrans.Rollback()
                    QTrans = Nothing
                End Try

                'Aggiornamento gestionale
                If Me.ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(Me.ListaParametri("MODALITAELCO")) AndAlso Me.ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") Then
                    For Each chiaveOrd In ListaOrdiniAggiornati
                        Dim NumeroOrdine As String = ""
                        ' Reset on every pass, so the handler never rolls back a transaction left
                        ' from the previous order.
                        QTrans_AS400 = Nothing
                        Try
                            QAS400_MSC.ConnectionString = Login.DBAzienda2String
                            QAS400_MSC.Open()
                            'destinazione date AS400
                            Dim Ordine = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(QConnection, QTrans, chiaveOrd, False, ModalitaRestituzioneNota.Nessuna)
                            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                            NumeroOrdine = Ordine.NumeroOrdine
                            ' Continue For inside the Try still runs the Finally, which closes the
                            ' connection opened for this order.
                            If Me.ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains(If(Ordine.Magazzino, "").Trim) Then Continue For
                            QTrans_AS400 = QAS400_MSC.BeginTransaction
                            ' Zero marks a date that is not yet found. The dates are kept as
                            ' yyyyMMdd integers, whose numeric order matches calendar order.
                            Dim DataIni As Integer = 0
                            Dim DataFine As Integer = 0
                            Dim QtaProdotta As Decimal = 0
                            For Each chiaveProgr As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(QConnection, QTrans, Ordine.Chiave)
                                ' The yyyyMMdd text is converted to Integer on assignment and on
                                ' comparison. This loop keeps the earliest start and the latest
                                ' end over all of the order's programs.
                                If DataIni = 0 Then DataIni = chiaveProgr.DataInizio.ToString("yyyyMMdd")
                                If chiaveProgr.DataInizio.ToString("yyyyMMdd") < DataIni Then DataIni = chiaveProgr.DataInizio.ToString("yyyyMMdd")
                                If chiaveProgr.DataFine.ToString("yyyyMMdd") > DataFine Then DataFine = chiaveProgr.DataFine.ToString("yyyyMMdd")
                                ' This sums the quantities of all scheduled programs of the order,
                                ' not the amounts produced.
                                QtaProdotta += chiaveProgr.Quantita
                            Next
                            ' An order with no programs falls back to its planned production
                            ' dates.
                            If DataIni = 0 Then DataIni = Ordine.DataInizioProdPrevista
                            If DataFine = 0 Then DataFine = Ordine.DataFineProdPrevista


                            ' Only internal ("I") and external ("E") orders are written. For any
                            ' other type, the transaction commits with no statements.
                            If Ordine.TipoOrdine = "I" Then ' se produzione interna
                                'aggiorno orpr200f
                                Dim SQLStringIntest As String = "UPDATE orpr200f"
                                ' STAPP becomes 'C' when no quantity is scheduled and 'R'
                                ' otherwise.
                                If QtaProdotta = 0 Then
                                    SQLStringIntest += " SET STAPP='C',"
                                Else
                                    SQLStringIntest += " SET STAPP='R',"
                                End If
                                SQLStringIntest += " DAIEF=" & DataIni & ","
                                ' The week and the year are derived from the same start date. The
                                ' year is the first four digits of the yyyyMMdd value.
                                SQLStringIntest += " SETPI=" & Utility.WeekOfYear(DataIni) & ","
                                SQLStringIntest += " ANNPI=" & DataIni.ToString.Substring(0, 4) & ","
                                ' End date fields are written only when the schedule covers the
                                ' order or is empty. For example, with an order of 100, totals of
                                ' 100 or 0 write them, while 60 leaves them unchanged.
                                If QtaProdotta >= Ordine.Quantita Then
                                    SQLStringIntest += " DAFEF=" & DataFine & ","
                                    SQLStringIntest += " SETPF=" & Utility.WeekOfYear(DataFine) & ","
                                    SQLStringIntest += " ANNPF=" & DataFine.ToString.Substring(0, 4) & ","
                                Else
                                    If QtaProdotta = 0 Then
                                        SQLStringIntest += " DAFEF=" & DataFine & ","
                                        SQLStringIntest += " SETPF=" & Utility.WeekOfYear(DataFine) & ","
                                        SQLStringIntest += " ANNPF=" & DataFine.ToString.Substring(0, 4) & ","
                                    End If

                                End If
                                ' Every SET item is appended with a trailing comma, so the last
                                ' one is cut before the WHERE clause.
                                If SQLStringIntest.EndsWith(",") Then SQLStringIntest = SQLStringIntest.Remove(SQLStringIntest.Length - 1, 1)
                                ' ODBC placeholders are positional, so the parameters must be
                                ' added in the same order as the question marks.
                                SQLStringIntest += " WHERE CDDIT=?"
                                SQLStringIntest += " AND CDORD=?"
                                Dim CmdToExec As New OdbcCommand(SQLStringIntest, QAS400_MSC, QTrans_AS400)
                                CmdToExec.Parameters.Add("CDDIT", OdbcType.VarChar).Value = If(Login.AliasAzienda, "")
                                CmdToExec.Parameters.Add("CDORD", OdbcType.VarChar).Value = If(Ordine.NumeroOrdine, "")
                                CmdToExec.ExecuteNonQuery()

                                ' The second table receives only the start date, for the same
                                ' company and order.
                                SQLStringIntest = "UPDATE impr2a1l"
                                SQLStringIntest += " SET DASCI=" & DataIni
                                SQLStringIntest += " WHERE IMDIT=?"
                                SQLStringIntest += " AND CDORD=?"
                                CmdToExec = New OdbcCommand(SQLStringIntest, QAS400_MSC, QTrans_AS400)
                                CmdToExec.Parameters.Add("IMDIT", OdbcType.VarChar).Value = If(Login.AliasAzienda, "")
                                CmdToExec.Parameters.Add("CDORD", OdbcType.VarChar).Value = If(Ordine.NumeroOrdine, "")
                                CmdToExec.ExecuteNonQuery()

                            ElseIf Ordine.TipoOrdine = "E" Then

                                ' External orders follow the same rules on their own tables. The
                                ' start goes to DIPRT, and the end goes to DACEF and DACON under
                                ' the same coverage condition.
                                Dim SQLString As String = "UPDATE orte200f"
                                If QtaProdotta = 0 Then
                                    SQLString += " SET STAPP='C',"
                                Else
                                    SQLString += " SET STAPP='R',"
                                End If
                                SQLString += " DIPRT=" & DataIni & ","

                                If QtaProdotta >= Ordine.Quantita Then
                                    SQLString += " DACEF=" & DataFine & ","
                                    SQLString += " DACON=" & DataFine & ","
                                Else
                                    If QtaProdotta = 0 Then
                                        SQLString += " DACEF=" & DataFine & ","
                                        SQLString += " DACON=" & DataFine & ","
                                    End If

                                End If
                                If SQLString.EndsWith(",") Then SQLString = SQLString.Remove(SQLString.Length - 1, 1)
                                SQLString += " WHERE CDDIT=?"
                                SQLString += " AND CDORT=?"
                                Dim CmdToExec As New OdbcCommand(SQLString, QAS400_MSC, QTrans_AS400)
                                CmdToExec.Parameters.Add("CDDIT", OdbcType.VarChar).Value = If(Login.AliasAzienda, "")
                                CmdToExec.Parameters.Add("CDORT", OdbcType.VarChar).Value = If(Ordine.NumeroOrdine, "")
                                CmdToExec.ExecuteNonQuery()

                                ' The companion table receives only the start date.
                                SQLString = "UPDATE ortr2a5l"
                                SQLString += " SET DUTTE=" & DataIni
                                SQLString += " WHERE ORDIT=?"
                                SQLString += " AND CDORT=?"
                                CmdToExec = New OdbcCommand(SQLString, QAS400_MSC, QTrans_AS400)
                                CmdToExec.Parameters.Add("ORDIT", OdbcType.VarChar).Value = If(Login.AliasAzienda, "")
                                CmdToExec.Parameters.Add("CDORT", OdbcType.VarChar).Value = If(Ordine.NumeroOrdine, "")
                                CmdToExec.ExecuteNonQuery()
                            End If
                            ' Both statements for the order commit together. A failure rolls back
                            ' only this order and reports its number.
                            QTrans_AS400.Commit()
                            QAS400_MSC.Close()
                        Catch ex As Exception
                            ' NumeroOrdine is still empty when the failure happens before the
                            ' order is read.
                            mstRet.Add((If(Language.ContainsKey("er_AggiornaAS"), Language("er_AggiornaAS"), "er_AggiornaAS")).Replace("{NUMORD}", NumeroOrdine))
                            Utility.LogRecord(ex, Login.Utente)
                            If QTrans_AS400 IsNot Nothing Then QTrans_AS400.Rollback()
                        Finally
                            If QAS400_MSC.State <> Data.ConnectionState.Closed Then QAS400_MSC.Close()
                        End Try
                    Next
                End If
            Else
                ' Nothing was posted, so no database is written and only this key is returned.
                mstRet.Add("at_nientedaconfermare")
            End If

            Return mstRet

        Catch ex As Exception
            ' Rolls back only a transaction still open on QConnection. Units committed earlier
            ' stay in place, and a failed rollback is ignored so that the original error is
            ' logged.
            Try
                If QTrans IsNot Nothing Then QTrans.Rollback()
            Catch ex2 As Exception

            End Try
            Utility.LogRecord(ex, Login.Utente)
            Return New List(Of String) From {"er_ConfermaSched"}
        Finally
            ' Closes both company connections on every path, including the early returns above.
            If QConnection.State <> Data.ConnectionState.Closed Then QConnection.Close()
            If QConnection2.State <> Data.ConnectionState.Closed Then QConnection2.Close()
        End Try
    End Function

#End Region




End Class
