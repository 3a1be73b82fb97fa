' Confirms a production-program simulation by turning the rows of dt_ordprz_simu_gg into official
' programs and loads in dt_ordprz_prog_gg, all inside the caller's ODBC transaction. It first
' rebuilds the programs that already exist in the simulation, merging loads on consecutive
' calendar days into one program. It then creates programs for simulated 'OP' rows that have no
' program yet, resets phase dates, and replaces the official 'OL' rows with sums of the simulated
' ones. Phase and order progress is refreshed after each program or plant-and-phase group, and the
' simulation is regenerated at the end. Any failing step throws, is logged and yields False;
' committing or rolling back is left to the caller.
Partial Public Class FunzioniOrdiniProduzione

#Region "Simulazione Programma"
	''' <summary>
	''' Returns True only when every step succeeded. dbDataRead is only handed on to the program and
	''' phase helpers; every query here runs on DBdata within DBdataTran. Nothing is committed or
	''' rolled back here, so after a False result the partial writes are still in the transaction
	''' for the caller to undo.
	''' </summary>
	Public Function ConfermaSimulazioneProgProd(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Boolean
		Try
			' Simulation progress is brought up to date before any simulated rows are read, and a
			' failure here aborts the whole confirmation.
			If AggiornaSimulazioneAvanzProduzione(DBdata, DBdataTran, 1) = False Then Throw New Exception("er_AggiornaSimulazioneAvanzProduzione")
			' Maps a yyyyMMdd integer and a plant to a production calendar day, whose Progressivo
			' decides below whether two load days are consecutive.
			Dim FunzioniCalendarioProduzione As New FunzioniCalendario(Login)
			Dim strSQL As String = ""
			Dim cmd As Odbc.OdbcCommand
			Dim TL As Integer = 0

			Dim ProgrammaOrigine As New ProgrammaProduzione
			Dim ProgrammaNew As New ProgrammaProduzione
			Dim GiornoCalendario As New FunzioniCalendario.GiornoCalendarioProduzione
			' Key of the last load inserted for the current program; a second load on the
			' program's end day is merged into it instead of adding another row.
			Dim ChiaveCarico As Integer = 0
			' Stays Nothing when the program has no recordings, which selects the delete branch
			' below.
			Dim UltimaDataFincarico As Date = Nothing
			Dim oTmp As Object
			' Fallback when no simulated program rows exist: one month before now, as an integer
			' in the same yyyyMMdd form that DATA uses.
			Dim dataVbogg As Date = Now.AddMonths(-1)
			Dim MinDataVb As Integer = Integer.Parse(dataVbogg.ToString("yyyyMMdd"))

			' Earliest simulated day that has a program, ignoring recorded ('OR') rows; the
			' day-by-day walk below starts here.
			strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE DITTA=?"
			strSQL += " AND CHIAVEPROGRAMMA>0"
			strSQL += " AND TIPORIGA<>'OR'"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			oTmp = cmd.ExecuteScalar
			' ExecuteScalar yields DBNull when MIN finds no rows, so the fallback is kept in that
			' case.
			If oTmp IsNot DBNull.Value And oTmp IsNot Nothing Then
				MinDataVb = CType(oTmp, Integer)
			End If
			' ParseExact needs exactly eight digits, so DATA must hold a full yyyyMMdd value.
			Dim DataInizioPrimoProgramma As Date = Date.ParseExact(CType(MinDataVb, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

			dataVbogg = Now.AddMonths(-1)
			Dim MaxDataVb As Integer = Integer.Parse(dataVbogg.ToString("yyyyMMdd"))

			' Latest such day; the day walk stops once it passes this date.
			strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE DITTA=?"
			strSQL += " AND CHIAVEPROGRAMMA>0"
			strSQL += " AND TIPORIGA<>'OR'"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			oTmp = cmd.ExecuteScalar
			If oTmp IsNot DBNull.Value And oTmp IsNot Nothing Then
				MaxDataVb = CType(oTmp, Integer)
			End If
			Dim DataFineUltimoProgramma As Date = Date.ParseExact(CType(MaxDataVb, String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)


			Dim UltimoProgrammaInserito As ProgrammaProduzione = Nothing
			' One row per plant and program with the program's first simulated day, ordered by
			' plant then day, so programs of a plant are handled in time order and
			' UltimoProgrammaInserito can carry over from one to the next.
			strSQL = "SELECT distinct IMPIANTO, MIN(DATA) AS DATA, CHIAVEPROGRAMMA FROM dt_ordprz_simu_gg WHERE DITTA=?"
			strSQL += " AND CHIAVEPROGRAMMA>0"
			strSQL += " GROUP BY IMPIANTO, CHIAVEPROGRAMMA ORDER BY IMPIANTO,DATA"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			Dim da As New Odbc.OdbcDataAdapter(cmd)
			Dim dt As New DataTable
			Dim aEn As IEnumerator(Of DataRow)
			Dim TT As Integer
			da.Fill(dt)
			aEn = dt.Rows.GetEnumerator
			While aEn.MoveNext
				'Aggiorna il programma
				ProgrammaOrigine = RecuperaProgrammaProduzione(DBdata, DBdataTran, CType(aEn.Current.Item("CHIAVEPROGRAMMA"), Integer))
				' A program that cannot be loaded aborts the whole confirmation instead of being
				' skipped.
				If ProgrammaOrigine.Chiave <= 0 Then Throw New Exception("er_ProgrammaOrigine_" & aEn.Current.Item("CHIAVEPROGRAMMA"))
				' The program's official loads are cleared, except recorded ('OR') ones, before
				' being rebuilt from the simulation; this also happens for confirmed-finished
				' programs, which are not rebuilt afterwards.
				strSQL = "DELETE FROM dt_ordprz_prog_gg  WHERE DITTA=?"
				strSQL += " AND CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave
				strSQL += " AND TIPORIGA<>'OR'"
				cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
				cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
				TT = cmd.ExecuteNonQuery

				' FinitoConfermato programs keep only their recorded loads; any other state is
				' rebuilt below.
				If ProgrammaOrigine.StatoProgramma <> StatoOrdineProduzione.FinitoConfermato Then
					'Aggiorna il programma 
					ProgrammaNew = New ProgrammaProduzione
					GiornoCalendario = New FunzioniCalendario.GiornoCalendarioProduzione
					ChiaveCarico = 0
					UltimaDataFinCarico = Nothing
					' The latest recording start time in dt_ordprz_ril becomes the cut-off for the
					' program.
					strSQL = "SELECT MAX(DATAORAINIZIO) FROM dt_ordprz_ril WHERE CHIAVEPROGRAMMA=" & aEn.Current.Item("CHIAVEPROGRAMMA")
					cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
					oTmp = cmd.ExecuteScalar
					If oTmp IsNot Nothing AndAlso oTmp IsNot System.DBNull.Value Then UltimaDataFinCarico = CDate(oTmp)
					' With recordings, the program is cut back to the quantity actually produced
					' and ends at the last recording. Without recordings, the program is deleted
					' and its simulated loads are placed afresh.
					If UltimaDataFinCarico <> Nothing Then
					If ModificaProgrammaProduzione(dbDataRead, DBdata, DBdataTran, CInt(aEn.Current.Item("CHIAVEPROGRAMMA")), ProgrammaOrigine.QuantitaProdotta, ProgrammaOrigine.DataInizio, UltimaDataFinCarico, ProgrammaOrigine.NumeroOperai, ProgrammaOrigine.StatoProgramma, False, False, False, ProgrammaOrigine.Impianto, ProgrammaOrigine.Efficienza) = False Then Throw New Exception("er_ModificaProgrammaProduzione")
					ProgrammaNew = ProgrammaOrigine
					ProgrammaNew.DataFine = UltimaDataFinCarico
					ProgrammaNew.Quantita = ProgrammaOrigine.QuantitaProdotta
					' Calendar day of the cut-off, used as the reference for deciding whether the
					' next load day is contiguous.
					GiornoCalendario = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(UltimaDataFinCarico.ToString("yyyyMMdd")), ProgrammaOrigine.Impianto)
						Else
						If EliminaProgrammaProduzione(dbDataRead, DBdata, DBdataTran, CInt(aEn.Current.Item("CHIAVEPROGRAMMA")), False, False) = False Then Throw New Exception("er_EliminaProgrammaProduzione")
					End If


					' A deleted program whose plant and phase match the previous program processed
					' continues that program, so its loads are appended to it instead of opening a
					' new one.
					If UltimaDataFinCarico = Nothing AndAlso UltimoProgrammaInserito.Chiave > 0 AndAlso UltimoProgrammaInserito.Impianto = ProgrammaOrigine.Impianto AndAlso UltimoProgrammaInserito.ChiaveFase = ProgrammaOrigine.ChiaveFase Then
						ProgrammaNew = UltimoProgrammaInserito
						GiornoCalendario = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(ProgrammaNew.DataFine.ToString("yyyyMMdd")), ProgrammaNew.Impianto)
					End If


					' Only programmed ('OP' type) simulated loads of the original program are
					' placed, walking day by day from the earliest simulated program day.
					Dim CaricoProduzioneList As ArrayList = RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(DBdata, DBdataTran, ProgrammaOrigine.Chiave, TipoRigaCaricoProduzione.OrdineProduzioneProgrammato)
					If CaricoProduzioneList.Count > 0 Then
						Dim DataInizioCarico As Date = DataInizioPrimoProgramma
						' Each day, every load dated that day is placed; loads dated other days
						' are skipped and picked up on their own day.
						For i As Integer = 0 To 364
							For Each CaricoProduzione As CaricoProduzione In CaricoProduzioneList
								' Fetched for every load in the list on every day, including loads
								' not dated on the current day.
								Dim GiornoCalendarioCarico As FunzioniCalendario.GiornoCalendarioProduzione = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CInt(CaricoProduzione.Data), CaricoProduzione.Impianto)
								If CInt(CaricoProduzione.Data) = Integer.Parse(DataInizioCarico.ToString("yyyyMMdd")) Then
									If ProgrammaNew.Chiave > 0 AndAlso ProgrammaNew.Impianto = CaricoProduzione.Impianto Then
										' A load extends the current program only if its calendar
										' Progressivo is the same as or one after the program's
										' end day. For example, an end at Progressivo 40 accepts
										' loads at 40 or 41, while 42, or an earlier day, opens a
										' new program.
										If GiornoCalendario.Progressivo <= GiornoCalendarioCarico.Progressivo AndAlso (GiornoCalendarioCarico.Progressivo - GiornoCalendario.Progressivo) <= 1 Then
											' The program grows by the load's quantity and its end
											' moves to the load's day.
											Dim NewQuantita As Decimal = ProgrammaNew.Quantita + CaricoProduzione.Quantita
											Dim TempMinData As Integer = CaricoProduzione.Data
											If ModificaProgrammaProduzione(dbDataRead, DBdata, DBdataTran, ProgrammaNew.Chiave, NewQuantita, ProgrammaNew.DataInizio, Date.ParseExact(TempMinData.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), ProgrammaNew.NumeroOperai, ProgrammaNew.StatoProgramma, False, False, False, ProgrammaNew.Impianto, ProgrammaOrigine.Efficienza) = False Then Throw New Exception("er_ModificaProgrammaProduzione")
											' If the program already ends on this day and a load
											' was inserted for it, that load absorbs the time and
											' quantity instead of a second row being added for the
											' same day.
											If ProgrammaNew.DataFine = Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo) AndAlso ChiaveCarico > 0 Then
												Dim UltimoCaricoProduzione As CaricoProduzione = RecuperaCaricoProduzione(DBdata, DBdataTran, ChiaveCarico)
												If UltimoCaricoProduzione.Chiave <= 0 Then Throw New Exception("er_CaricoInsPrecedente")
												If ModificaTempoCaricoProduzione(DBdata, DBdataTran, UltimoCaricoProduzione.Chiave, CaricoProduzione.TempoTotale, CaricoProduzione.Quantita) = False Then Throw New Exception("er_ModificaTempoCaricoProduzione")
											Else
												'Inserisco un carico Produzione
												Dim chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, CaricoProduzione.TipoRiga, CaricoProduzione.Data, CaricoProduzione.ChiaveOrdine, CaricoProduzione.ChiaveFase, ProgrammaNew.Chiave, CaricoProduzione.CodiceProdotto, CaricoProduzione.UM, CaricoProduzione.Quantita, CaricoProduzione.TempoTotale, CaricoProduzione.Impianto, CaricoProduzione.LineaProduzione, CaricoProduzione.Reparto)
												If chiave <= 0 Then Throw New Exception("er_ChiaveNewCarico")
												' Remembered so that a later load on the same day
												' merges into this one.
												ChiaveCarico = chiave
											End If
											' The local copy tracks the new end, total and
											' calendar day, so that the next load is compared
											' against them.
											ProgrammaNew.DataFine = Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
											ProgrammaNew.Quantita = NewQuantita
											GiornoCalendario = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CaricoProduzione.Data, CaricoProduzione.Impianto)
										Else
											'Aggiunta in automatico di un programma 
											Dim chiaveProgramma As Integer = InserisciProgrammaProduzione(dbDataRead, DBdata, DBdataTran, CaricoProduzione.ChiaveOrdine, CaricoProduzione.ChiaveFase, CaricoProduzione.CodiceProdotto, CaricoProduzione.UM, CaricoProduzione.Quantita, CaricoProduzione.Impianto, CaricoProduzione.LineaProduzione, CaricoProduzione.Reparto, Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), ProgrammaOrigine.Turno, ProgrammaOrigine.NumeroOperai, ProgrammaOrigine.NumeroMacchine, ProgrammaOrigine.Avanzamento, ProgrammaOrigine.OperazioneEsterna, ProgrammaOrigine.StatoProgramma, False, False, False, 1)
											' The program just created is one day long on the
											' load's date and holds the load's quantity. It copies
											' shift, workers, machines, progress, external flag
											' and state from the original program.
											If chiaveProgramma <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
											Dim chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, CaricoProduzione.TipoRiga, CaricoProduzione.Data, CaricoProduzione.ChiaveOrdine, CaricoProduzione.ChiaveFase, chiaveProgramma, CaricoProduzione.CodiceProdotto, CaricoProduzione.UM, CaricoProduzione.Quantita, CaricoProduzione.TempoTotale, CaricoProduzione.Impianto, CaricoProduzione.LineaProduzione, CaricoProduzione.Reparto)
											If chiave <= 0 Then Throw New Exception("er_ChiaveNewCarico")
											' Reloaded so that later loads are compared against
											' the stored program and its new key.
											ProgrammaNew = RecuperaProgrammaProduzione(DBdata, DBdataTran, chiaveProgramma)
											If ProgrammaNew.Chiave <= 0 Then Throw New Exception("er_UltimoProgrammaInserito")
											GiornoCalendario = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CaricoProduzione.Data, CaricoProduzione.Impianto)
											ChiaveCarico = chiave
										End If
									Else
										'Aggiunta in automatico di un programma 
										Dim chiaveProgramma As Integer = InserisciProgrammaProduzione(dbDataRead, DBdata, DBdataTran, CaricoProduzione.ChiaveOrdine, CaricoProduzione.ChiaveFase, CaricoProduzione.CodiceProdotto, CaricoProduzione.UM, CaricoProduzione.Quantita, CaricoProduzione.Impianto, CaricoProduzione.LineaProduzione, CaricoProduzione.Reparto, Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), Date.ParseExact(CaricoProduzione.Data.ToString.Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), ProgrammaOrigine.Turno, ProgrammaOrigine.NumeroOperai, ProgrammaOrigine.NumeroMacchine, ProgrammaOrigine.Avanzamento, ProgrammaOrigine.OperazioneEsterna, ProgrammaOrigine.StatoProgramma, False, False, False, 1)
										' With no current program or a different plant, the same
										' one-day program is created as in the calendar-gap case.
										If chiaveProgramma <= 0 Then Throw New Exception("er_InserisciProgrammaProduzione")
										Dim chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, CaricoProduzione.TipoRiga, CaricoProduzione.Data, CaricoProduzione.ChiaveOrdine, CaricoProduzione.ChiaveFase, chiaveProgramma, CaricoProduzione.CodiceProdotto, CaricoProduzione.UM, CaricoProduzione.Quantita, CaricoProduzione.TempoTotale, CaricoProduzione.Impianto, CaricoProduzione.LineaProduzione, CaricoProduzione.Reparto)
										If chiave <= 0 Then Throw New Exception("er_ChiaveNewCarico")
										ProgrammaNew = RecuperaProgrammaProduzione(DBdata, DBdataTran, chiaveProgramma)
										If ProgrammaNew.Chiave <= 0 Then Throw New Exception("er_UltimoProgrammaInserito")
										GiornoCalendario = FunzioniCalendarioProduzione.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, CaricoProduzione.Data, CaricoProduzione.Impianto)
										ChiaveCarico = chiave
									End If
								End If
							Next
							DataInizioCarico = DataInizioCarico.AddDays(1)
								' The walk ends once the day passes the last simulated program
								' day. The loop is also capped at 365 days, so loads more than 364
								' days after the start are never reached.
								If DataFineUltimoProgramma.Subtract(DataInizioCarico).Days < 0 Then Exit For
						Next
					End If

					' Progress of the original phase and order is recalculated once per program,
					' after all its loads are placed.
					If AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase) = False Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
					If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, ProgrammaOrigine.ChiaveOrdine, False) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
					' Carried to the next program, so that a deleted program of the same plant and
					' phase can continue it.
					UltimoProgrammaInserito = ProgrammaNew
				End If

			End While
			Dim ReturnValue As Boolean = True

			' Reset to key 0, so the second pass starts with no open program.
			UltimoProgrammaInserito = New ProgrammaProduzione

			' Simulated programmed rows not yet tied to a program, ordered by plant, phase and
			' day, so that the rows of each plant-and-phase run are adjacent.
			strSQL = "SELECT * FROM dt_ordprz_simu_gg WHERE DITTA=?"
			strSQL += " AND CHIAVEPROGRAMMA=0 AND TIPORIGA='OP'"
			strSQL += " ORDER BY IMPIANTO,CHIAVEFASE,DATA"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			da = New Odbc.OdbcDataAdapter(cmd)
			dt = New DataTable
			da.Fill(dt)
			aEn = dt.Rows.GetEnumerator
			While aEn.MoveNext

				' A change of plant or phase closes the current run: its phase and order progress
				' is refreshed, and the next row opens a new program.
				If UltimoProgrammaInserito.Impianto <> aEn.Current.Item("IMPIANTO") OrElse UltimoProgrammaInserito.ChiaveFase <> aEn.Current.Item("CHIAVEFASE") Then
					If UltimoProgrammaInserito.ChiaveFase > 0 Then
						If AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, UltimoProgrammaInserito.ChiaveFase) = False Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_UltimoProgrammaInserito")
						If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, UltimoProgrammaInserito.ChiaveOrdine, False) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_UltimoProgrammaInserito")
					End If
					UltimoProgrammaInserito = New ProgrammaProduzione
				End If


				' Within a run, every row is added to the same program regardless of gaps between
				' days. For example, rows of quantity 10 and 5 for one plant and phase give a
				' single program of 15 ending on the second row's day.
				If UltimoProgrammaInserito.Chiave > 0 Then
					Dim ufficiale As Decimal = UltimoProgrammaInserito.Quantita + aEn.Current.Item("QUANTITA")
					If ModificaProgrammaProduzione(dbDataRead, DBdata, DBdataTran, UltimoProgrammaInserito.Chiave, ufficiale, UltimoProgrammaInserito.DataInizio, Date.ParseExact(aEn.Current.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), UltimoProgrammaInserito.NumeroOperai, UltimoProgrammaInserito.StatoProgramma, True, True, False, UltimoProgrammaInserito.Impianto, UltimoProgrammaInserito.Efficienza) = False Then Throw New Exception("er_ModificaProgrammaProduzione")
					UltimoProgrammaInserito.Quantita = ufficiale
					' Each simulated row becomes an official load linked to the program, and the
					' simulated row is then deleted by its CHIAVE.
					Dim Chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OrdineProduzioneProgrammato, aEn.Current.Item("DATA"), aEn.Current.Item("CHIAVEORDINE"), aEn.Current.Item("CHIAVEFASE"), UltimoProgrammaInserito.Chiave, aEn.Current.Item("CODICEPRODOTTO"), aEn.Current.Item("UM"), aEn.Current.Item("QUANTITA"), aEn.Current.Item("TEMPOTOTALE"), aEn.Current.Item("IMPIANTO"), aEn.Current.Item("LINEAPRODUZIONE"), aEn.Current.Item("REPARTO"))
					If Chiave <= 0 Then Throw New Exception("er_InserisciCaricoProduzione")
					If EliminaCaricoProduzioneSimulato(DBdata, DBdataTran, aEn.Current.Item("CHIAVE")) = False Then Throw New Exception("er_EliminaCaricoProduzioneSimulato")
				Else
					Dim FaseProduzione As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, aEn.Current.Item("CHIAVEFASE"))
					If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_OldFase")
					' The first row of a run opens a one-day program built from the phase's order,
					' product, unit and staffing. It is in state NonIniziato, with empty shift and
					' progress text.
					Dim chiaveProgramma As Integer = InserisciProgrammaProduzione(dbDataRead, DBdata, DBdataTran, FaseProduzione.ChiaveOrdine, FaseProduzione.Chiave, FaseProduzione.CodiceProdotto, FaseProduzione.UnitaMisura, aEn.Current.Item("QUANTITA"), aEn.Current.Item("IMPIANTO"), aEn.Current.Item("LINEAPRODUZIONE"), aEn.Current.Item("REPARTO"), Date.ParseExact(aEn.Current.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), Date.ParseExact(aEn.Current.Item("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo), "", FaseProduzione.NumeroOperai, FaseProduzione.NumeroMacchine, "", FaseProduzione.OperazioneEsterna, StatoOrdineProduzione.NonIniziato, True, True, False, 1)
					If chiaveProgramma <= 0 Then Throw New Exception("er_ChiaveNewProgramma")
					UltimoProgrammaInserito = RecuperaProgrammaProduzione(DBdata, DBdataTran, chiaveProgramma)
					If UltimoProgrammaInserito.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione")
					Dim chiave As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OrdineProduzioneProgrammato, aEn.Current.Item("DATA"), aEn.Current.Item("CHIAVEORDINE"), aEn.Current.Item("CHIAVEFASE"), UltimoProgrammaInserito.Chiave, aEn.Current.Item("CODICEPRODOTTO"), aEn.Current.Item("UM"), aEn.Current.Item("QUANTITA"), aEn.Current.Item("TEMPOTOTALE"), aEn.Current.Item("IMPIANTO"), aEn.Current.Item("LINEAPRODUZIONE"), aEn.Current.Item("REPARTO"))
					If chiave <= 0 Then Throw New Exception("er_InserisciCaricoProduzione")
					If EliminaCaricoProduzioneSimulato(DBdata, DBdataTran, aEn.Current.Item("CHIAVE")) = False Then Throw New Exception("er_EliminaCaricoProduzioneSimulato")
				End If
			End While
			' The last run is closed here, because the loop only closes a run when the next row
			' differs.
			If UltimoProgrammaInserito.ChiaveFase > 0 Then
				If AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, UltimoProgrammaInserito.ChiaveFase) = False Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_UltimoProgrammaInserito")
				If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, UltimoProgrammaInserito.ChiaveOrdine, False) = False Then Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_UltimoProgrammaInserito")
			End If

			'modifica le fase
			strSQL = "SELECT DISTINCT CHIAVEFASE FROM dt_ordprz_simu_gg WHERE DITTA=?"
			' Phases that have forecast ('OL') simulated rows get their first and last day reset
			' from the simulation.
			strSQL += " AND TIPORIGA='OL'"
			strSQL += " ORDER BY DATA"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			da = New Odbc.OdbcDataAdapter(cmd)
			dt = New DataTable
			da.Fill(dt)
			aEn = dt.Rows.GetEnumerator
			While aEn.MoveNext
				Dim FaseProduzione As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, aEn.Current.Item("CHIAVEFASE"))
				If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
				Dim MinimoData As Integer = 0
				' Min and max cover all simulated rows of the phase, whatever their row type; the
				' phase came from that table, so the scalars are not null.
				strSQL = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & aEn.Current.Item("CHIAVEFASE")
				cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
				MinimoData = CInt(cmd.ExecuteScalar)


				Dim MassimoData As Integer
				strSQL = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & aEn.Current.Item("CHIAVEFASE")
				MassimoData = 0
				cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
				MassimoData = CInt(cmd.ExecuteScalar)

				' Only the two day integers change; every other phase field is passed back as it
				' was read.
				If ModificaFaseDiProduzione(dbDataRead, DBdata, DBdataTran, FaseProduzione.Chiave, FaseProduzione.MagazzinoPrelievo, FaseProduzione.MagazzinoVersamento, FaseProduzione.SoggettaRilevazione, FaseProduzione.OperazioneEsterna, FaseProduzione.CentroDiLavoroPrevisto, FaseProduzione.DataInizioPrevista, FaseProduzione.DataFinePrevista, FaseProduzione.Quantita, FaseProduzione.Sequenza, MinimoData, MassimoData, True, FaseProduzione.Istruzioni) = False Then Throw New Exception("er_ModificaFaseDiProduzione")

			End While


			' All official forecast rows of the company are removed and rebuilt below from the
			' summed simulated ones; TL receives the number removed.
			strSQL = "DELETE FROM dt_ordprz_prog_gg  WHERE DITTA=?"
			strSQL += " AND TIPORIGA='OL'"
			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			TL = cmd.ExecuteNonQuery

			Dim DataView As New DataTable
			' Simulated forecast rows are summed per day, order, phase, program, product, unit,
			' plant, line and department. For example, two rows of quantity 3 and 4 with equal
			' keys become one official row of 7.
			strSQL = "SELECT SUM(QUANTITA) AS QUANTITA,SUM(TEMPOTOTALE) AS TEMPOTOTALE,TIPORIGA,DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CODICEPRODOTTO,UM,IMPIANTO,LINEAPRODUZIONE,REPARTO FROM dt_ordprz_simu_gg "
			strSQL += " WHERE DITTA=?"
			strSQL += " AND TIPORIGA='OL'"
			strSQL += " GROUP BY TIPORIGA,DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CODICEPRODOTTO,UM,IMPIANTO,LINEAPRODUZIONE,REPARTO"

			cmd = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
			da = New Odbc.OdbcDataAdapter(cmd)
			da.Fill(DataView)
			Dim chiaveNuovoCarico As Integer
			Dim tiporiga As TipoRigaCaricoProduzione
			Dim RecordFoundEnum As IEnumerator(Of DataRow) = DataView.Rows.GetEnumerator
			While RecordFoundEnum.MoveNext
				' Given the 'OL' filter only that case can match; if no case matched, tiporiga
				' would keep its previous value.
				Select Case RecordFoundEnum.Current.Item("TIPORIGA")
					Case "OR"
						tiporiga = TipoRigaCaricoProduzione.OridineProduzioneRilevato
					Case "OP"
						tiporiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
					Case "OL"
						tiporiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione
				End Select
				' Forecast loads are inserted with program key 0, so they are linked to no
				' program.
				chiaveNuovoCarico = InserisciCaricoProduzione(DBdata, DBdataTran, tiporiga, RecordFoundEnum.Current.Item("DATA"), RecordFoundEnum.Current.Item("CHIAVEORDINE"), RecordFoundEnum.Current.Item("CHIAVEFASE"), 0, RecordFoundEnum.Current.Item("CODICEPRODOTTO"), RecordFoundEnum.Current.Item("UM"), RecordFoundEnum.Current.Item("QUANTITA"), RecordFoundEnum.Current.Item("TEMPOTOTALE"), RecordFoundEnum.Current.Item("IMPIANTO"), RecordFoundEnum.Current.Item("LINEAPRODUZIONE"), RecordFoundEnum.Current.Item("REPARTO"))
				If chiaveNuovoCarico <= 0 Then Throw New Exception("er_ChieveNewCarico")
			End While


			' Regenerating the simulation is the last step, and its failure also makes the whole
			' call return False.
			If GeneraSimulazioneProgProd(DBdata, DBdataTran) = False Then Throw New Exception("er_GeneraSimulazioneProgProd")

			Return True

		Catch ex As Exception
			' Every failure path ends here: the exception is logged for the current user and False
			' is returned, with the transaction left as it is.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region
End Class
