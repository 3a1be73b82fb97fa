' Releases a production order in bulk, driven by values posted in the request. It first rewrites
' the existing production runs of the chosen phase from the posted quantities, dates and
' operators, then inserts the new runs typed on the form. Next it copies that run list, position
' by position, onto every other phase of the same order, and then recomputes the order's progress.
' When the MODALITAELCO parameter is on, it also marks the order as released in a second company
' database. All main-database work shares one ODBC transaction, so any failure rolls everything
' back and redirects with an error key.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Reads chiaveordine, chiavefase, numeroimpianti and the per-run fields from Request, together
    ''' with the control's Login, ListaParametri and FormatoDecimali. It ends with a redirect to
    ''' either the search page or the order sheet.
    ''' </summary>
    Private Sub RilasciaOrdineMassivo()

        '--------------------------------------------------------
        ' Variabili per collegamneto al DB
        '--------------------------------------------------------
        Dim DBRstOrdini As New OdbcConnection
        ' Every read and write on the main company database goes through this transaction. It
        ' stays Nothing until it is opened, so the Catch block only rolls back a transaction that
        ' actually started.
        Dim TransazioneOrdini As OdbcTransaction = Nothing

        ' This second connection and its transaction reach the other company database. They are
        ' opened only in the MODALITAELCO branch, so they stay closed and Nothing on every other
        ' path.
        Dim DBRstOrdiniRilasciato As New OdbcConnection
        Dim TransazioneOrdiniRilasciato As OdbcTransaction = Nothing

        ' This connection never gets a transaction of its own. It is passed as the first argument
        ' to the modify, insert, delete and progress calls next to the transactional connection.
        Dim DBRstFasiOrdine As New OdbcConnection

        Try
            DBRstOrdini.ConnectionString = Login.DBAziendaString
            DBRstOrdini.Open()
            ' The transaction starts before the first read, so the order and phase lookups see the
            ' same transactional state as the later writes.
            TransazioneOrdini = DBRstOrdini.BeginTransaction

            DBRstFasiOrdine.ConnectionString = Login.DBAziendaString
            DBRstFasiOrdine.Open()

            ' Collects the final run list of the selected phase: first the rewritten existing
            ' runs, then the newly inserted ones. Its order sets which run of every other phase
            ' gets copied from which.
            Dim ListaProgrammi As New List(Of PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione)

            Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' A Chiave of zero or less means no order row was found. The exception text only
            ' reaches the log, because the Catch redirects with the generic er_rilasciaordine key.
            RigaOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBRstOrdini, TransazioneOrdini, Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If RigaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione")
            End If

            Dim RigaFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            RigaFase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBRstOrdini, TransazioneOrdini, Request("chiavefase"))
            If RigaFase.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If

            ' Each existing run is matched to its posted form fields by suffixing the field names
            ' with the run's Chiave, e.g. quantitaprog plus Chiave.
            Dim ListaProgrammiEsistenti As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBRstOrdini, TransazioneOrdini, RigaFase.Chiave)
            For Each ProgrammaEsistente As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammiEsistenti
                Dim DataInizioProgrammaEsistente As Date = Date.MinValue
                Dim DataFineProgrammaEsistente As Date = Date.MinValue
                ' With USAOREPERPROGRAMMAZIONE on, the time comes from posted hour and minute
                ' fields. Otherwise only a day is posted, and the time comes from the production
                ' calendar.
                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
                    ' Hour and minute are padded to two digits, so a posted hour 8 and minute 5
                    ' add "0805" to the yyyyMMdd day, which then parses with the yyyyMMddHHmm
                    ' pattern. A missing or malformed field throws here and rolls back the whole
                    ' release.
                    DataInizioProgrammaEsistente = Date.ParseExact((Request("datainizioprodprog" & ProgrammaEsistente.Chiave) & (Request("oreinizioprodprog" & ProgrammaEsistente.Chiave) & "").PadLeft(2, "0") & (Request("minutiinizioprodprog" & ProgrammaEsistente.Chiave) & "").PadLeft(2, "0")).Trim(), "yyyyMMddHHmm", New Globalization.DateTimeFormatInfo)
                    DataFineProgrammaEsistente = DataInizioProgrammaEsistente

                    ' When PROGRAMMAPRODSINGOLAGIORNATA is absent or false, a separate end date
                    ' and time is parsed. Otherwise the run ends at the same moment it starts.
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        DataFineProgrammaEsistente = Date.ParseExact((Request("datafineprodprog" & ProgrammaEsistente.Chiave) & (Request("orefineprodprog" & ProgrammaEsistente.Chiave) & "").PadLeft(2, "0") & (Request("minutifineprodprog" & ProgrammaEsistente.Chiave) & "").PadLeft(2, "0")).Trim(), "yyyyMMddHHmm", New Globalization.DateTimeFormatInfo)
                    End If
                Else
                    ' In day-only mode the start and end begin at midnight of the posted day,
                    ' before the calendar adds the working hours.
                    DataInizioProgrammaEsistente = Date.ParseExact((Request("datainizioprodprog" & ProgrammaEsistente.Chiave) & "").Trim(), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                    DataFineProgrammaEsistente = DataInizioProgrammaEsistente

                    Dim CalendarioEsistente As New PWKernel.FunzioniCalendario(Login)
                    ' Looks up that day in the production calendar inside the current transaction.
                    Dim GiornoCalendarioEsistente As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = CalendarioEsistente.RecuperaGiornoCalendarioProduzioneDaData(DBRstOrdini, TransazioneOrdini, DataInizioProgrammaEsistente.ToString("yyyyMMdd"), "")
                    ' A day with no working hours leaves both values at midnight. Otherwise the
                    ' start moves to the shift's start time and the end to its end time on the
                    ' same day.
                    If GiornoCalendarioEsistente.OreLavorative > 0 Then
                        DataInizioProgrammaEsistente = DataInizioProgrammaEsistente.Add(GiornoCalendarioEsistente.OraInizio)
                        DataFineProgrammaEsistente = DataFineProgrammaEsistente.Add(GiornoCalendarioEsistente.OraFine)
                    End If

                    ' For multi-day runs the end day is parsed separately, and the calendar end
                    ' time of that day is added to it.
                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        DataFineProgrammaEsistente = Date.ParseExact((Request("datafineprodprog" & ProgrammaEsistente.Chiave) & "").Trim(), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                        GiornoCalendarioEsistente = CalendarioEsistente.RecuperaGiornoCalendarioProduzioneDaData(DBRstOrdini, TransazioneOrdini, DataFineProgrammaEsistente.ToString("yyyyMMdd"), "")
                        If GiornoCalendarioEsistente.OreLavorative > 0 Then
                            DataFineProgrammaEsistente = DataFineProgrammaEsistente.Add(GiornoCalendarioEsistente.OraFine)
                        End If
                    End If
                End If

                ' A decimal comma is turned into a dot before parsing with FormatoDecimali, so
                ' "12,5" is parsed as "12.5". A missing field makes Replace throw on Nothing,
                ' which rolls everything back.
                Dim QuanitaProgrammata As Decimal = Decimal.Parse(Request("quantitaprog" & ProgrammaEsistente.Chiave).Replace(",", "."), FormatoDecimali)
                Dim NumeroOperai As Decimal = Decimal.Parse(Request("numpersoneprog" & ProgrammaEsistente.Chiave).Replace(",", "."), FormatoDecimali)
                Dim StatoInizialeProgramma As PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione = ProgrammaEsistente.StatoProgramma

                ' The state is recomputed only when the quantity changed. Example with
                ' QuantitaVersata 60: new quantity 60 gives COMPLETATO; 80 with QuantitaProdotta
                ' 30 gives INLAVORAZIONE; 80 with nothing produced gives PIANIFICATO; 50 keeps the
                ' current state.
                If ProgrammaEsistente.Quantita <> QuanitaProgrammata Then
                    If QuanitaProgrammata = ProgrammaEsistente.QuantitaVersata Then
                        ' IL PROGRAMMAMA è COMPLETATO
                        ProgrammaEsistente.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.COMPLETATO
                    ElseIf QuanitaProgrammata > ProgrammaEsistente.QuantitaVersata Then
                        ' IL PROGRAMMA è IN LAVOROA
                        If ProgrammaEsistente.QuantitaProdotta > 0 Then
                            ProgrammaEsistente.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INLAVORAZIONE
                        Else
                            ProgrammaEsistente.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.PIANIFICATO
                        End If
                    End If
                End If

                ' Writes the posted quantity, dates, operators and the possibly recomputed state,
                ' keeping the run's own Impianto and Efficienza.
                If Not FunzioniOrdiniProduzione.ModificaProgrammaProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, ProgrammaEsistente.Chiave, QuanitaProgrammata, DataInizioProgrammaEsistente, DataFineProgrammaEsistente, NumeroOperai, ProgrammaEsistente.StatoProgramma, True, False, True, ProgrammaEsistente.Impianto, ProgrammaEsistente.Efficienza) Then
                    Throw New Exception("er_ModificaProgrammaProduzione_" & ProgrammaEsistente.Chiave)
                End If

                ' The run is read back so that ListaProgrammi holds the values as stored, which
                ' are later copied to the other phases.
                ProgrammaEsistente = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBRstOrdini, TransazioneOrdini, ProgrammaEsistente.Chiave)
                If ProgrammaEsistente.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaProgrammaProduzione_" & ProgrammaEsistente.Chiave)
                End If

                ListaProgrammi.Add(ProgrammaEsistente)
            Next


            ' When numeroimpianti is blank, one new run is assumed. A value of 0 inserts none.
            Dim NumeroProgrammi As Integer = 1
            If (Request("numeroimpianti") & "").Trim <> "" Then
                NumeroProgrammi = Integer.Parse(Request("numeroimpianti") & "")
            End If

            ' New-run fields are suffixed with the 1-based run number, e.g. quantita1 and
            ' datainizioprod1, instead of a Chiave.
            For NumeroProgramma As Integer = 1 To NumeroProgrammi
                Dim QuantitaProgrammaProduzione As Decimal = 0
                ' A blank quantity inserts the run with quantity 0 instead of failing.
                If (Request("quantita" & NumeroProgramma) & "").Trim <> "" Then
                    QuantitaProgrammaProduzione = Decimal.Parse(Request("quantita" & NumeroProgramma).Replace(",", "."), FormatoDecimali)
                End If

                Dim DataInizioProgramma As Date = Date.MinValue
                Dim DataFineProgramma As Date = Date.MinValue
                If ListaParametri.ContainsKey("USAOREPERPROGRAMMAZIONE") AndAlso Boolean.Parse((ListaParametri("USAOREPERPROGRAMMAZIONE") & "").Trim) Then
                    ' Same two-digit padding and yyyyMMddHHmm parsing as for existing runs.
                    DataInizioProgramma = Date.ParseExact((Request("datainizioprod" & NumeroProgramma) & (Request("oreinizioprod" & NumeroProgramma) & "").PadLeft(2, "0") & (Request("minutiinizioprod" & NumeroProgramma) & "").PadLeft(2, "0")).Trim(), "yyyyMMddHHmm", New Globalization.DateTimeFormatInfo)
                    DataFineProgramma = DataInizioProgramma

                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        DataFineProgramma = Date.ParseExact((Request("datafineprod" & NumeroProgramma) & (Request("orefineprod" & NumeroProgramma) & "").PadLeft(2, "0") & (Request("minutifineprod" & NumeroProgramma) & "").PadLeft(2, "0")).Trim(), "yyyyMMddHHmm", New Globalization.DateTimeFormatInfo)
                    End If
                Else
                    ' Day-only mode again: the day is taken at midnight, and working hours are
                    ' added from the production calendar.
                    DataInizioProgramma = Date.ParseExact((Request("datainizioprod" & NumeroProgramma) & "").Trim(), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                    DataFineProgramma = DataInizioProgramma

                    Dim Calendario As New PWKernel.FunzioniCalendario(Login)
                    ' The calendar day is passed as an integer taken from the date.
                    Dim GiornoCalendarioProduzione As PWKernel.FunzioniCalendario.GiornoCalendarioProduzione = Calendario.RecuperaGiornoCalendarioProduzioneDaData(DBRstOrdini, DataInizioProgramma.ToInt(), "")
                    If GiornoCalendarioProduzione.OreLavorative > 0 Then
                        DataInizioProgramma = DataInizioProgramma.Add(GiornoCalendarioProduzione.OraInizio)
                        DataFineProgramma = DataFineProgramma.Add(GiornoCalendarioProduzione.OraFine)
                    End If

                    If Not ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") OrElse Not Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                        DataFineProgramma = Date.ParseExact((Request("datafineprod" & NumeroProgramma) & "").Trim(), "yyyyMMdd", New Globalization.DateTimeFormatInfo)
                        GiornoCalendarioProduzione = Calendario.RecuperaGiornoCalendarioProduzioneDaData(DBRstOrdini, DataFineProgramma.ToInt(), "")
                        If GiornoCalendarioProduzione.OreLavorative > 0 Then
                            DataFineProgramma = DataFineProgramma.Add(GiornoCalendarioProduzione.OraFine)
                        End If
                    End If
                End If

                ' Unlike the quantity, the number of people has no blank fallback, so an empty or
                ' missing numpersone field aborts the release.
                Dim NumeroPersone As Decimal = Decimal.Parse(Request("numpersone" & NumeroProgramma).Replace(",", "."), FormatoDecimali)
                ' Product, unit, line and department come from the order, and machines and
                ' external-operation flag come from the selected phase. Every new run starts as
                ' PIANIFICATO.
                Dim ChiaveProgramma As Integer = FunzioniOrdiniProduzione.InserisciProgrammaProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, Request("chiaveordine"),
                                                                                                        Request("chiavefase"), RigaOrdine.CodiceProdotto, RigaOrdine.UnitaMisura, QuantitaProgrammaProduzione, (Request("impianto" & NumeroProgramma) & "").Trim,
                                                                                                        RigaOrdine.LineaProduzione, RigaOrdine.Reparto, DataInizioProgramma, DataFineProgramma, Request("turno" & NumeroProgramma), NumeroPersone,
                                                                                                        RigaFase.NumeroMacchine, "", RigaFase.OperazioneEsterna, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.PIANIFICATO, True, False, True, 1)
                ' A key of zero or less means the insert failed.
                If ChiaveProgramma <= 0 Then
                    Throw New Exception("er_InserisciProgrammaProduzione")
                End If

                ' The stored run is read back so that ListaProgrammi carries the complete record
                ' to copy into the other phases.
                Dim Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(DBRstOrdini, TransazioneOrdini, ChiaveProgramma)
                If Programma.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaProgrammaProduzione_" & ChiaveProgramma)
                End If

                ListaProgrammi.Add(Programma)
            Next

            ' The order's phase list is loaded after all runs of the selected phase are final.
            Dim ListaFasi As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBRstOrdini, TransazioneOrdini, RigaOrdine.Chiave)
            If ListaFasi Is Nothing Then
                Throw New Exception("er_RecuperaFasidiProduzioneDaChiaveOrdine_" & RigaOrdine.Chiave)
            End If

            For Each Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In ListaFasi
                ' The selected phase is skipped, because its runs are the source of the copy.
                If Fase.Chiave = RigaFase.Chiave Then
                    Continue For
                End If

                ' IndicePrg pairs the n-th run of this phase with the n-th entry of
                ' ListaProgrammi. With 3 source runs, a phase holding 2 gets both updated and 1
                ' inserted, and a phase holding 5 gets 3 updated and 2 left for deletion.
                Dim IndicePrg As Integer = 0
                Dim ListaProgramm As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBRstOrdini, TransazioneOrdini, Fase.Chiave)
                For Each Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgramm
                    ' A paired run takes the source run's quantity, dates and operators but keeps
                    ' its own Impianto and Efficienza. Its state uses the same rule as above,
                    ' measured against its own versata and prodotta quantities.
                    If IndicePrg < ListaProgrammi.Count Then
                        Dim EsistentiProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = ListaProgrammi(IndicePrg)
                        Dim StatoIniziale As PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione = Programma.StatoProgramma

                        If Programma.Quantita <> EsistentiProgramma.Quantita Then
                            If EsistentiProgramma.Quantita = Programma.QuantitaVersata Then
                                ' IL PROGRAMMAMA è COMPLETATO
                                Programma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.COMPLETATO
                            ElseIf EsistentiProgramma.Quantita > Programma.QuantitaVersata Then
                                ' IL PROGRAMMA è IN LAVOROA
                                If Programma.QuantitaProdotta > 0 Then
                                    Programma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INLAVORAZIONE
                                Else
                                    Programma.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.PIANIFICATO
                                End If
                            End If
                        End If

                        If Not FunzioniOrdiniProduzione.ModificaProgrammaProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, Programma.Chiave, EsistentiProgramma.Quantita, EsistentiProgramma.DataInizio, EsistentiProgramma.DataFine, EsistentiProgramma.NumeroOperai, Programma.StatoProgramma, True, False, True, Programma.Impianto, Programma.Efficienza) Then
                            Throw New Exception("er_ModificaProgrammaProduzione_" & Programma.Chiave)
                        End If
                    Else
                        ' se non ho piu° programmi elimino quelli eventualmente esisteni nella fase che eventualmente ho gia spostato
                        Dim RilevazioniAssociate As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBRstOrdini, TransazioneOrdini, Programma.Chiave)
                        ' A surplus run is deleted only when no rilevazioni refer to it. A surplus
                        ' run that has rilevazioni is kept unchanged.
                        If RilevazioniAssociate.Count = 0 Then
                            ' se non ho alcuna rilevazione associata al programma di produzione, posso cancellarlo
                            If Not FunzioniOrdiniProduzione.EliminaProgrammaProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, Programma.Chiave, False, False) Then
                                Throw New Exception("er_EliminaProgrammaProduzione_" & Programma.Chiave)
                            End If
                        End If
                    End If

                    ' The index also advances past surplus runs, so the While loop below adds
                    ' nothing for a phase that already had enough runs.
                    IndicePrg += 1
                Next

                ' Each source run with no counterpart in this phase is inserted as PIANIFICATO,
                ' using the phase's CentroDiLavoroPrevisto as the plant instead of the source
                ' run's Impianto.
                While IndicePrg < ListaProgrammi.Count
                    Dim NuovoProgramma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = ListaProgrammi(IndicePrg)
                    If FunzioniOrdiniProduzione.InserisciProgrammaProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, RigaOrdine.Chiave,
                                                                             Fase.Chiave, RigaOrdine.CodiceProdotto, RigaOrdine.UnitaMisura, NuovoProgramma.Quantita,
                                                                             Fase.CentroDiLavoroPrevisto, NuovoProgramma.LineaProduzione, NuovoProgramma.Reparto, NuovoProgramma.DataInizio, NuovoProgramma.DataFine,
                                                                             NuovoProgramma.Turno, NuovoProgramma.NumeroOperai, NuovoProgramma.NumeroMacchine, "",
                                                                             NuovoProgramma.OperazioneEsterna, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.PIANIFICATO, True, False, True, 1) <= 0 Then
                        Throw New Exception("er_InserisciProgrammaProduzione_" & RigaOrdine.Chiave & "_" & Fase.Chiave)
                    End If

                    IndicePrg += 1
                End While

            Next


            ' Order progress is recomputed once, after every phase holds its final runs, inside
            ' the same transaction.
            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(DBRstFasiOrdine, DBRstOrdini, TransazioneOrdini, RigaOrdine.Chiave, False) Then
                Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
            End If

            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                'PROGETTO VELVORO--------------
                ' dato che per velvoro gli ordini non vengono fatti nel magazzino della propria azienda bensi su un magazzino di altra azienda
                ' questo magazzino sara presente nella stringa di connessione DBAzienda2

                If ListaParametri.ContainsKey("ESCLUDIMAGAMODALITAELCO") AndAlso Not ListaParametri("ESCLUDIMAGAMODALITAELCO").Contains((RigaOrdine.Magazzino & "").Trim) Then
                    ' devo andare a cercare la prima data di inizio e l'ultima data di fine dai programmi appena salvati

                    'APRIAMO STRINGA DI CONNESSIONE AZIENDA 2
                    DBRstOrdiniRilasciato.ConnectionString = Login.DBAzienda2String
                    ' This branch runs only when ESCLUDIMAGAMODALITAELCO exists and does not
                    ' contain the order's warehouse. The second database gets its own transaction,
                    ' which is separate from the main one.
                    DBRstOrdiniRilasciato.Open()
                    TransazioneOrdiniRilasciato = DBRstOrdiniRilasciato.BeginTransaction

                    ' The dates are yyyyMMdd integers, which compare in calendar order. Zero is
                    ' the not-set marker for the start, and it is also the starting point for the
                    ' running maximum of the end.
                    Dim DataInizioImpegno As Integer = 0
                    Dim DataFineImpegno As Integer = 0
                    Dim qtaImpegnata As Decimal = 0
                    ' All runs of the order across every phase, as just saved, feed the earliest
                    ' start and the latest end.
                    ListaProgrammiEsistenti = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(DBRstOrdini, TransazioneOrdini, RigaOrdine.Chiave)
                    For Each Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ListaProgrammiEsistenti
                        ' The first run seeds the minimum, so the zero marker never wins the
                        ' less-than test.
                        If DataInizioImpegno = 0 Then
                            DataInizioImpegno = CInt(Programma.DataInizio.ToString("yyyyMMdd"))
                        End If
                        If CDbl(Programma.DataInizio.ToString("yyyyMMdd")) < DataInizioImpegno Then
                            DataInizioImpegno = CInt(Programma.DataInizio.ToString("yyyyMMdd"))
                        End If
                        If CDbl(Programma.DataFine.ToString("yyyyMMdd")) > DataFineImpegno Then
                            DataFineImpegno = CInt(Programma.DataFine.ToString("yyyyMMdd"))
                        End If
                        ' The total adds up the run quantities of the selected phase only, and it
                        ' is compared with the order quantity below.
                        If ListaProgrammi.Exists(Function(p) p.Chiave = Programma.Chiave) Then qtaImpegnata += Programma.Quantita
                    Next

                    '' aggiorno stato e data inizio e fine
                    If RigaOrdine.TipoOrdine = "I" Then
                        ' When no quantity is committed, nothing is written, but the second
                        ' transaction is still committed below.
                        If qtaImpegnata > 0 Then

                            Dim strListaOrd As String = "UPDATE orpr200f"
                            strListaOrd = strListaOrd & " SET STAPP='R'," ' PASSARE ORD RILASCIATO
                            strListaOrd = strListaOrd & " DAIEF=" & DataInizioImpegno & ","
                            ' Utility.WeekOfYear receives the integer date.
                            strListaOrd = strListaOrd & " SETPI=" & Utility.WeekOfYear(DataInizioImpegno) & ","
                            ' The first four digits of the yyyyMMdd integer are the year.
                            strListaOrd = strListaOrd & " ANNPI=" & DataInizioImpegno.ToString.Substring(0, 4) & ","

                            ' Full coverage dates the end to the last run's end. Partial coverage
                            ' dates the end to the start instead.
                            If qtaImpegnata >= RigaOrdine.Quantita Then
                                'impegno appieno sulla data fine della programmazione
                                strListaOrd = strListaOrd & " DAFEF=" & DataFineImpegno & ","
                                strListaOrd = strListaOrd & " SETPF=" & Utility.WeekOfYear(DataFineImpegno) & ","
                                strListaOrd = strListaOrd & " ANNPF=" & DataFineImpegno.ToString.Substring(0, 4) & ","
                            Else
                                ' quanta non copertaq dalla prgrammazione lascia impegnata data inizio
                                strListaOrd = strListaOrd & " DAFEF=" & DataInizioImpegno & ","
                                strListaOrd = strListaOrd & " SETPF=" & Utility.WeekOfYear(DataInizioImpegno) & ","
                                strListaOrd = strListaOrd & " ANNPF=" & DataInizioImpegno.ToString.Substring(0, 4) & ","
                            End If

                            ' Every branch ends its SET list with a comma, so the last one is
                            ' stripped before the WHERE clause.
                            If strListaOrd.EndsWith(",") Then strListaOrd = strListaOrd.Remove(strListaOrd.Length - 1, 1)
                            ' The dates are Integer values concatenated directly into the SQL. The
                            ' key values go in as ODBC positional ? markers, so the parameter
                            ' names are ignored and only the order of the AddWithValue calls
                            ' matters.
                            strListaOrd = strListaOrd & " WHERE CDDIT=? AND CDORD=?"
                            Dim ComandoListaOrd As New OdbcCommand(strListaOrd, DBRstOrdiniRilasciato, TransazioneOrdiniRilasciato)
                            ComandoListaOrd.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                            ComandoListaOrd.Parameters.AddWithValue("@CDORD", RigaOrdine.NumeroOrdine & "")
                            ComandoListaOrd.ExecuteNonQuery()

                            '' aggiorno data inizio sulle impegnate
                            strListaOrd = "UPDATE impr2a1l"
                            strListaOrd = strListaOrd & " SET DASCI=" & DataInizioImpegno
                            strListaOrd = strListaOrd & " WHERE IMDIT=?"
                            strListaOrd = strListaOrd & " AND CDORD=?"

                            ComandoListaOrd = New OdbcCommand(strListaOrd, DBRstOrdiniRilasciato, TransazioneOrdiniRilasciato)
                            ComandoListaOrd.Parameters.AddWithValue("@IMDIT", Login.AliasAzienda & "")
                            ComandoListaOrd.Parameters.AddWithValue("@CDORD", RigaOrdine.NumeroOrdine & "")
                            ComandoListaOrd.ExecuteNonQuery()


                        End If

                    ElseIf RigaOrdine.TipoOrdine = "E" Then

                        ' Type E orders update a different pair of tables. Orders of any other
                        ' type are left untouched.
                        If qtaImpegnata > 0 Then

                            Dim strListaCommit As String = "UPDATE orte200f"
                            strListaCommit = strListaCommit & " SET STAPP='R'," ' PASSARE ORD RILASCIATO
                            strListaCommit = strListaCommit & " DIPRT=" & DataInizioImpegno & ","

                            ' DACON is written only when the runs cover the full order quantity.
                            If qtaImpegnata >= RigaOrdine.Quantita Then
                                'impegno appieno sulla data fine della programmazione
                                strListaCommit = strListaCommit & " DACEF=" & DataFineImpegno & ","
                                strListaCommit = strListaCommit & " DACON=" & DataFineImpegno & ","
                            Else
                                ' quanta non copertaq dalla prgrammazione lascia impegnata data inizio
                                strListaCommit = strListaCommit & " DACEF=" & DataInizioImpegno & ","
                            End If

                            If strListaCommit.EndsWith(",") Then strListaCommit = strListaCommit.Remove(strListaCommit.Length - 1, 1)
                            strListaCommit = strListaCommit & " WHERE CDDIT=?"
                            strListaCommit = strListaCommit & " AND CDORT=?"
                            Dim ComandoListaCommit As New OdbcCommand(strListaCommit, DBRstOrdiniRilasciato, TransazioneOrdiniRilasciato)
                            ComandoListaCommit.Parameters.AddWithValue("@CDDIT", Login.AliasAzienda & "")
                            ComandoListaCommit.Parameters.AddWithValue("@CDORT", RigaOrdine.NumeroOrdine & "")
                            ComandoListaCommit.ExecuteNonQuery()

                            '' aggiorno data inizio sulle impegnate
                            strListaCommit = "UPDATE ortr2a5l"
                            ' The matching lines of the type E order get the earliest start date.
                            strListaCommit = strListaCommit & " SET DUTTE=" & DataInizioImpegno
                            strListaCommit = strListaCommit & " WHERE ORDIT=?"
                            strListaCommit = strListaCommit & " AND CDORT=?"
                            ComandoListaCommit = New OdbcCommand(strListaCommit, DBRstOrdiniRilasciato, TransazioneOrdiniRilasciato)
                            ComandoListaCommit.Parameters.AddWithValue("@ORDIT", Login.AliasAzienda & "")
                            ComandoListaCommit.Parameters.AddWithValue("@CDORT", RigaOrdine.NumeroOrdine & "")
                            ComandoListaCommit.ExecuteNonQuery()
                        End If

                    End If
                    ' The second database commits before the main one. Setting it to Nothing keeps
                    ' the Catch block from rolling back a transaction that is already committed.
                    TransazioneOrdiniRilasciato.Commit()
                    TransazioneOrdiniRilasciato = Nothing
                    DBRstOrdiniRilasciato.Close()
                End If
            End If

            ' The main commit is the last database step before the redirect. Nothing on the main
            ' database is persisted before this point.
            TransazioneOrdini.Commit()
            TransazioneOrdini = Nothing
            DBRstOrdini.Close()

            ' DBRstFasiOrdine holds no transaction, so closing it only releases the connection.
            DBRstFasiOrdine.Close()

            ' The redirect goes back to the page given by provenienza: the search page for
            ' ricercaordine, otherwise the order sheet.
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                VaiRicercaOrdine("ok_rilasciaordine")
            Else
                VaiSchedaOrdine("ok_rilasciaordine")
            End If

        Catch ex As Exception
            ' On any failure the same provenienza choice is made, but with the er_rilasciaordine
            ' key.
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                VaiRicercaOrdine("er_rilasciaordine")
            Else
                VaiSchedaOrdine("er_rilasciaordine")
            End If
            ' Rolls back only a transaction that was opened and not yet committed.
            If TransazioneOrdini IsNot Nothing Then
                TransazioneOrdini.Rollback()
            End If

            If TransazioneOrdiniRilasciato IsNot Nothing Then
                TransazioneOrdiniRilasciato.Rollback()
            End If

            ' The original exception, including the er_ message set above, is logged with the
            ' current user.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Each connection is closed here if an exception left it open; the success path has
            ' already closed them.
            If DBRstOrdini.State <> ConnectionState.Closed Then
                DBRstOrdini.Close()
            End If
            If DBRstOrdiniRilasciato.State <> ConnectionState.Closed Then
                DBRstOrdiniRilasciato.Close()
            End If
            If DBRstFasiOrdine.State <> ConnectionState.Closed Then
                DBRstFasiOrdine.Close()
            End If
        End Try

    End Sub


End Class
