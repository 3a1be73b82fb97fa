Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports OfficeOpenXml
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Drawing
Imports Siberix

Imports OfficeOpenXml.Style
Imports OfficeOpenXml.DataValidation.Contracts

Imports System.Data.SqlClient

Partial Public Class FunzioniOrdiniProduzione

#Region "Funzioni per la gestione delle Rilevazioni di produzione"

	''' <summary>
	''' Inserisce su database un rilevazione secondo gli argomenti passati come parametri.
	''' </summary>
	''' <param name="DBdata">Conessione al database</param>
	''' <param name="DBdataTran">Transazione durante il quale è invocata la funzione</param>
	''' <param name="ChiaveOrdine">Chiave della testata dell'ordine</param>
	''' <param name="ChiaveFase">Chiave della fase di produzione</param>
	''' <param name="ChiaveProgramma">Chiave del programma di produzione</param>
	''' <param name="CodiceProdotto">Codice del prodotto prodotto/lavorato</param>
	''' <param name="CodiceCentroDiLavoro">Macchina usata nella rilevazione</param>
	''' <param name="Nota">Annotazioni su quello che ha fatto il dipendente</param>
	''' <param name="NumDipendenti">Numero di dipendenti coinvolti</param>
	''' <param name="TotaleDifettosita">Numero di pezzi difettosi della rilevazione</param>
	''' <param name="TotOrePausaOr">Numero di ore di pausa programmata</param>
	''' <param name="TotOrePausaSt">Numero di ore di pausa non programmata</param>
	''' <param name="LineaProduzione">Linea sulla quale è stato svolto il lavoro</param>
	''' <param name="Reparto">Reparto di produzione</param>
	''' <param name="NumeroMacchine">Numero di macchine coinvolte nella rilevazione</param>
	''' <param name="CodiceCommessa">Codice della commessa di questo ordine di produzione</param>
	''' <param name="AggProgramma">Ricalcola l'avanzamento del programma di produzione?</param>
	''' <param name="AggFase">Ricalcola l'avanzamento della fase associata?</param>
	''' <param name="AggOrdine">Ricalcola l'avanzamento dell'ordine?</param>
	''' <returns>senza errori intero positivo (chiave della rilevazione appena creata), con errori intero negativo</returns>
	Public Function InserisciRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal ChiaveOrdine As Integer,
											ByVal ChiaveFase As Integer, ByVal ChiaveProgramma As Integer, ByVal CodiceProdotto As String, ByVal DataOraInizio As Date,
											ByVal DataOraFine As Date, ByVal CodiceDipendente As String, ByVal CodiceCentroDiLavoro As String, ByVal Nota As String,
											ByVal NumDipendenti As Decimal, ByVal TotaleDifettosita As Integer, ByVal TotOrePausaOr As Decimal, ByVal TotOrePausaSt As Decimal,
											ByVal LineaProduzione As String, ByVal Reparto As String, ByVal NumeroMacchine As Decimal, ByVal CodiceCommessa As String, ByVal AggProgramma As Boolean, ByVal AggFase As Boolean,
											ByVal AggOrdine As Boolean) As Integer

		Try

			Dim ChiaveRilevazione As Integer

			'Istanzio le funzioni utilizzate
			Dim FunzioniAn As New FunzioniAnagrafiche(Login)
			Dim FunzioniRic As New FunzioniRichieste(Login)

			'Recupero i dati dell'impianto
			Dim objImpianto As FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAn.RecuperaImpiantoProduzione(DBDataRead, CodiceCentroDiLavoro)
			' A work centre that cannot be found aborts the insert, since its machine rate and
			' department drive the cost.
			If If(objImpianto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & CodiceCentroDiLavoro)

			'Prelevo il numero di ore trascorse tra l'inizio e la fine della lavorazione meno le pause
			Dim oreTrascorse As Double = 0.0
			' Hours are computed only when an end time is set, so an open entry records 0 hours
			' and a cost based on 0 hours. Only the programmed pause is subtracted; the
			' unprogrammed pause is stored but not deducted. Example: 08:00 to 12:30 with a 0.5 h
			' programmed pause gives 4.0 hours.
			If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then
				oreTrascorse = DataOraFine.Subtract(DataOraInizio).TotalHours
				oreTrascorse -= CType(TotOrePausaOr, Double)
			End If

			'Calcola il costo manodopera orario della rilevazione.
			Dim impCostoOrarioManodopera As Decimal = 0.0
			If Not CalcolaCostoOrarioManodoperaRilevazione(DBdata, DBdataTran, DBDataRead, NumDipendenti, CodiceDipendente, objImpianto, impCostoOrarioManodopera) Then
				Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione")
			End If

			'Calcoliamo il costo della rilevazione
			Dim impCosto As Decimal = CalcolaCostiRilevazione(oreTrascorse, objImpianto.CostoOrarioMacchina, NumeroMacchine, impCostoOrarioManodopera, NumDipendenti)
			' A result of -1 from the cost calculation is treated as failure.
			If impCosto = -1 Then Throw New Exception("er_CalcolaCostiRilevazione")

			'Recupero la chiave della fase di produzione alla quale è associata la rilevazione in modo tale da poter prelevare il codice della fase di produzione
			Dim objFase As FunzioniOrdiniProduzione.FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ChiaveFase)
			' The phase code read here is needed to find the phase master data and its default
			' quantity.
			If objFase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)

			'Recupero l'anagrafica della fase di produzione
			Dim objFaseProduzione As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAn.RecuperaAnagraficaFasediProduzione(DBdata, DBdataTran, objFase.CodiceFase)
			If If(objFaseProduzione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & objFase.CodiceFase)

			'Verifico se la fase prevede una quantità di rilevazione di default diversa da -1
			Dim ReportedAvanzamento As Decimal = 0
			Dim peso As Decimal = 0
			' A default of -1 means the phase records no quantity, so progress and weight stay 0.
			If objFaseProduzione.QtaRilevazioneDefault > -1 Then
				ReportedAvanzamento = objFaseProduzione.QtaRilevazioneDefault

			End If
			If ReportedAvanzamento > 0 Then
				'Prelevo il peso, considerando che potrebbe essere denominato in diverse unità
				Dim FunzioniPr = New FunzioniProdotti(Login)
				Dim CodiceTipoProdotto As FunzioniProdotti.Prodotto = FunzioniPr.PrelevaProdotto(DBDataRead, CodiceProdotto, False, False)
				If If(CodiceTipoProdotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
				' Weight is the converted unit weight times the reported quantity, rounded to 2
				' decimals away from zero. For example, 0.125 × 3 = 0.375 becomes 0.38.
				peso = Math.Round(Utility.ConversionePesoProdotti(CodiceTipoProdotto.UnitaMisuraPeso, CodiceTipoProdotto.Peso) * ReportedAvanzamento, 2, MidpointRounding.AwayFromZero)
			End If
			'La rilevazione si trova associata ad un componente d'ordine?
			Dim ChiaveDettaglio As Integer = 0
			' The first linked request that carries a contract detail key supplies
			' ChiaveDettaglio; with none it stays 0. A linked request that cannot be read aborts
			' the insert.
			Dim ElencoOrdini As ArrayList = FunzioniRic.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
			For Each objOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ElencoOrdini
				Dim objRichiesta As FunzioniRichieste.Richiesta = FunzioniRic.RecuperaRichiesta(DBdata, DBdataTran, objOrdineLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
				If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
				If objRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
					ChiaveDettaglio = objRichiesta.ChiaveDettaglioRigaCommessa
					Exit For
				End If
			Next

			'Chiamo la funzione che inserisce fisicamente la rilevazione
			ChiaveRilevazione = InserisciRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveFase, ChiaveProgramma, CodiceProdotto, DataOraInizio, DataOraFine, CodiceDipendente, objImpianto.Codice, ReportedAvanzamento, 0, 0, objImpianto.CostoOrarioMacchina, CodiceCommessa, ChiaveDettaglio, oreTrascorse, impCosto, Nota, NumDipendenti, TotaleDifettosita, TotOrePausaOr, TotOrePausaSt, LineaProduzione, Reparto, NumeroMacchine, peso, impCostoOrarioManodopera, objImpianto.Sede)
			If ChiaveRilevazione <= 0 Then Throw New Exception("er_InserisciRilevazioneOre_Dati")

			' Progress is recalculated only after the insert, so the new entry is counted. The
			' order is programme, then phase, then order.
			If AggProgramma Then
				If Not AggiornaAvanzamentoProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma) Then Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione")
			End If
			If AggFase Then
				If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFase) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
			End If
			If AggOrdine Then
				If Not AggiornaAvanzamentoOrdineProduzione(DBDataRead, DBdata, DBdataTran, ChiaveOrdine, False) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
			End If

			Return ChiaveRilevazione

		Catch ex As Exception
			' The transaction is not rolled back here. It belongs to the caller, who must roll
			' back when -1 is returned.
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function

	Public Function InserisciRilevazioneOre_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveFase As Integer,
										   ByVal ChiaveProgramma As Integer, ByVal CodiceProdotto As String, ByVal DataOraInizio As Date, ByVal DataOraFine As Date, ByVal CodiceDipendente As String,
										   ByVal CentroDiLavoro As String, ByVal Quantita As Decimal, ByVal QuantitaSpecifica As Decimal, ByVal QuantitaControllata As Decimal,
										   ByVal CostoOrarioMacchina As Double, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal TotaleOre As Double, ByVal ValoreTotale As Double,
										   ByVal Nota As String, ByVal NumDipendenti As Decimal, ByVal TotaleDifettosita As Integer, ByVal TotOrePausaOr As Decimal, ByVal TotOrePausaSt As Decimal,
										   ByVal LineaProduzione As String, ByVal Reparto As String, ByVal NumeroMacchine As Decimal, ByVal Peso As Decimal, ByVal CostoOrarioManodopera As Decimal, ByVal Sede As String) As Integer

		Try
			'Preparo la stringa per l'istruzione SQL
			Dim strSQL = "INSERT INTO dt_ordprz_ril (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
			' The column list and the values appended below must stay in the same order. Adding a
			' column means adding its value at the matching position.
			strSQL += "CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,CODICEPRODOTTO,DATAORAINIZIO,DATAORAFINE,CODICEDIPENDENTE,CENTRODILAVORO,QUANTITA,QUANTITASPECIFICA,QUANTITACONTROLLATA,COSTOORARIO,CODICECOMMESSA,CHIAVECOMPONENTE,"
			strSQL += "TOTALEORE,VALORETOTALE,NOTA,NUMDIPENDENTI,TOTALEDIFETTOSITA,TOTALENONRECUPERATI,TOTOREPAUSAOR,TOTOREPAUSAST,LINEAPRODUZIONE,REPARTO,QUANTITAVERSATA,NUMEROMACCHINE,QTARECUPERATA,PESO,COSTOORARIOMANODOPERA,SEDE)"
			strSQL += " VALUES(0,?,'',"
			strSQL += "CURRENT_TIMESTAMP,?,?,"
			strSQL += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Int) & "','',"
			' The key is computed inside the INSERT itself as the current maximum plus one. On an
			' empty table COALESCE yields 1.
			strSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_ril AS NEWK),"

			'Aggiorno l'istruzione con i valori
			strSQL += ChiaveOrdine & ","
			strSQL += ChiaveFase & ","
			strSQL += ChiaveProgramma & ","
			strSQL += "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += "'" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

			'Se la data fine non è valorizzata (01/01/0001) memorizzo null, altrimenti il valore di DataOraFine
			If DataOraFine.Year = 1 AndAlso DataOraFine.Month = 1 AndAlso DataOraFine.Day = 1 Then
				strSQL += "null,"
			Else
				strSQL += "'" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
			End If

			strSQL += "'" & Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += "'" & Utility.ValidateString(CentroDiLavoro, TelnoVan.TelnoVan.MatchType.Int) & "',"
			' Values are rounded and any comma is swapped for a dot, because ToString follows the
			' current culture while the SQL literal needs a dot separator. For example, 12,5
			' becomes 12.5.
			strSQL += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
			strSQL += Math.Round(QuantitaSpecifica, 6).ToString.Replace(",", ".") & ","
			strSQL += Math.Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
			strSQL += Math.Round(CostoOrarioMacchina, 6).ToString.Replace(",", ".") & ","
			strSQL += "'" & Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += ChiaveComponente & ","
			strSQL += Math.Round(TotaleOre, 6).ToString.Replace(",", ".") & ","
			strSQL += Math.Round(ValoreTotale, 6).ToString.Replace(",", ".") & ","
			strSQL += "'" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += Math.Round(NumDipendenti, 2).ToString.Replace(",", ".") & ","
			strSQL += TotaleDifettosita & ","
			' TOTALENONRECUPERATI starts at 0. QUANTITAVERSATA and QTARECUPERATA below are also
			' inserted as 0.
			strSQL += "0,"
			strSQL += (Math.Round(TotOrePausaOr, 6)).ToString.Replace(",", ".") & ","
			strSQL += (Math.Round(TotOrePausaSt, 6)).ToString.Replace(",", ".") & ","
			strSQL += "'" & Utility.ValidateString(If(LineaProduzione, ""), TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += "'" & Utility.ValidateString(If(Reparto, ""), TelnoVan.TelnoVan.MatchType.Int) & "',"
			strSQL += "0,"
			strSQL += Math.Round(NumeroMacchine, 2).ToString.Replace(",", ".") & ","
			strSQL += "0,"
			strSQL += Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
			strSQL += Math.Round(CostoOrarioManodopera, 6).ToString.Replace(",", ".") & ","
			strSQL += "'" & Utility.ValidateString(Sede, TelnoVan.TelnoVan.MatchType.Int) & "'"
			strSQL += ")"

			'Inserisco la rilevazione sul database
			Dim OrdinaryCommand As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
			' ODBC placeholders are positional, so these three values must be added in the same
			' order as the ? marks: USERINUSE, PWUTENTE, PWPROGRAMMA. The names given here are not
			' used for matching.
			OrdinaryCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
			OrdinaryCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
			OrdinaryCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			' Exactly one row must be inserted; any other count is treated as failure.
			If OrdinaryCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRilevazioneOre_Dati")

			'Recupera chiave inserita
			Dim ChiaveIns As Integer = 0
			' The new key is read back as the highest key that carries this session's USERINUSE,
			' which the insert set from Login.SessionID. If nothing matches, ChiaveIns stays 0 and
			' callers treat that as failure.
			strSQL = "SELECT MAX(CHIAVE) FROM dt_ordprz_ril WHERE USERINUSE=?"
			OrdinaryCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
			OrdinaryCommand.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
			' Appending "" turns a null scalar into an empty string, which leaves ChiaveIns at 0.
			Dim chiaveRead As String = OrdinaryCommand.ExecuteScalar & ""
			If chiaveRead <> "" Then ChiaveIns = Integer.Parse(chiaveRead)

			Return ChiaveIns

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function

	''' <summary>
	''' Modifica la data e l'ora di una rilevazione.
	''' </summary>
	''' <param name="ChiaveRilevazione">Chiave della rilevazione da modificare.</param>
	''' <param name="DataInizio">Data che specifica l'inizio dell'attività rilevata (AAAAMMGG).</param>
	''' <param name="OraInizio">Ora che specifica l'inizio dell'attività rilevata (hh).</param>
	''' <param name="MinutiInizio">Minuti che specificano l'inizio dell'attività rilevata (mm).</param>
	''' <param name="DataFine">Data che specifica la fine dell'attività rilevata (AAAAMMGG).</param>
	''' <param name="OraFine">Ora che specifica la fine dell'attività rilevata (hh).</param>
	''' <param name="MinutiFine">Minuti che specificano la fine dell'attività rilevata (mm).</param>
	Public Function ModificaRilevazioneOre(ByVal ChiaveRilevazione As Integer, ByVal DataInizio As Integer, ByVal OraInizio As Integer, ByVal MinutiInizio As Integer, _
											ByVal DataFine As Integer, ByVal OraFine As Integer, ByVal MinutiFine As Integer) As Boolean

		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try

			'Apro il database
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction()

			If Not ModificaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione, DataInizio, OraInizio, MinutiInizio, DataFine, OraFine, MinutiFine) Then Throw New Exception("er_ModificaRilevazioneOre")

			' The commit happens only after the inner call succeeds. On failure the Finally block
			' closes the connection without committing.
			DBdataTran.Commit()
			DBdata.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Modifica la data e l'ora di una rilevazione.
	''' </summary>
	''' <param name="DBdata">Database su cui operare.</param>
	''' <param name="DBdataTran">Transazione durante la quale viene invocata la funzione.</param>
	''' <param name="ChiaveRilevazione">Chiave della rilevazione da modificare.</param>
	''' <param name="DataInizio">Data che specifica l'inizio dell'attività rilevata (AAAAMMGG).</param>
	''' <param name="OraInizio">Ora che specifica l'inizio dell'attività rilevata (hh).</param>
	''' <param name="MinutiInizio">Minuti che specificano l'inizio dell'attività rilevata (mm).</param>
	''' <param name="DataFine">Data che specifica la fine dell'attività rilevata (AAAAMMGG).</param>
	''' <param name="OraFine">Ora che specifica la fine dell'attività rilevata (hh).</param>
	''' <param name="MinutiFine">Minuti che specificano la fine dell'attività rilevata (mm).</param>
	Public Function ModificaRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal DataInizio As Integer, ByVal OraInizio As Integer, ByVal MinutiInizio As Integer, _
											ByVal DataFine As Integer, ByVal OraFine As Integer, ByVal MinutiFine As Integer) As Boolean

		Try

			'Trasformo i valori passati come parametro in date
			Dim StringaDataInizio = CType(DataInizio, String) & " " & OraInizio.ToString.PadLeft(2, "0"c) & ":" & MinutiInizio.ToString.PadLeft(2, "0"c) & ":00"
			' The integer date and the padded hour and minutes form a fixed "yyyyMMdd HH:mm:ss"
			' string; hour 8 and minute 5 give "08:05:00" after the date digits. A new
			' DateTimeFormatInfo is culture-independent. Any value that does not parse throws, and
			' the method returns False.
			Dim dataOraInizio As Date = Date.ParseExact(StringaDataInizio, "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)

			Dim StringaDataFine = CType(DataFine, String) & " " & OraFine.ToString.PadLeft(2, "0"c) & ":" & MinutiFine.ToString.PadLeft(2, "0"c) & ":00"
			Dim dataOraFine As Date = Date.ParseExact(StringaDataFine, "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo)

			If Not ModificaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione, dataOraInizio, dataOraFine) Then Throw New Exception("er_ModificaRilevazioneOre")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Modifica la data e l'ora di una rilevazione.
	''' </summary>
	''' <param name="ChiaveRilevazione">Chiave della rilevazione da modificare.</param>
	''' <param name="DataOraInizio">Data che specifica l'inizio dell'attività rilevata.</param>
	''' <param name="DataOraFine">Data che specifica la fine dell'attività rilevata.</param>
	Public Function ModificaRilevazioneOre(ByVal ChiaveRilevazione As Integer, ByVal DataOraInizio As Date, ByVal DataOraFine As Date) As Boolean

		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try

			'Apro il database
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction()

			If Not ModificaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione, DataOraInizio, DataOraFine) Then Throw New Exception("er_ModificaRilevazioneOre")
			' The commit happens only after the inner call succeeds. On failure the Finally block
			' closes the connection without committing.
			DBdataTran.Commit()
			DBdata.Close()
			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Modifica la data e l'ora di una rilevazione.
	''' </summary>
	''' <param name="DBdata">Database su cui operare.</param>
	''' <param name="DBdataTran">Transazione durante la quale viene invocata la funzione.</param>
	''' <param name="ChiaveRilevazione">Chiave della rilevazione da modificare.</param>
	''' <param name="DataOraInizio">Data che specifica l'inizio dell'attività rilevata.</param>
	''' <param name="DataOraFine">Data che specifica la fine dell'attività rilevata.</param>
	Public Function ModificaRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer, ByVal DataOraInizio As Date, ByVal DataOraFine As Date) As Boolean

		' This read connection is separate from DBdata and outside DBdataTran. The work centre,
		' department and team lookups go through it.
		Dim DBDataRead As New OdbcConnection
		Try

			'Apro il database
			DBDataRead.ConnectionString = Login.DBAziendaString
			DBDataRead.Open()

			'Istanzio le funzioni utilizzate
			Dim FunzioniRic As New FunzioniRichieste(Login)
			Dim FunzioniAn As New FunzioniAnagrafiche(Login)

			'Recupero le informazioni della rilevazione data la sua chiave
			Dim objRilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)
			If objRilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & ChiaveRilevazione)

			'Recupero i dati dell'impianto
			Dim objImpianto As FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAn.RecuperaImpiantoProduzione(DBDataRead, objRilevazione.CentroDiLavoro)
			If If(objImpianto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaImpiantoProduzione_" & objRilevazione.CentroDiLavoro)

			'Prelevo il numero di ore trascorse tra l'inizio e la fine della lavorazione
			Dim oreTrascorse As TimeSpan = DataOraFine.Subtract(DataOraInizio)
			' Here the end time is always used. The programmed pause comes from the stored entry,
			' not from the caller.
			Dim totOreTrascorse As Double = oreTrascorse.TotalHours - CType(objRilevazione.TotOrePausaOr, Double)

			'Calcola il costo manodopera orario della rilevazione.
			Dim impCostoOrarioManodopera As Decimal = 0.0
			If Not CalcolaCostoOrarioManodoperaRilevazione(DBdata, DBdataTran, DBDataRead, objRilevazione.NumDipendenti, objRilevazione.CodiceDipendente, objImpianto, impCostoOrarioManodopera) Then Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione_" & objRilevazione.Chiave)

			'Calcoliamo il costo della rilevazione
			Dim impCosto As Decimal = CalcolaCostiRilevazione(totOreTrascorse, objImpianto.CostoOrarioMacchina, objRilevazione.NumeroMacchine, impCostoOrarioManodopera, objRilevazione.NumDipendenti)
			If impCosto = -1 Then Throw New Exception("er_CalcolaCostiRilevazione_" & objRilevazione.Chiave)

			'Chiamo la funzione che modifica fisicamente la rilevazione
			If Not ModificaRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveRilevazione, DataOraInizio, DataOraFine, totOreTrascorse, impCosto, objRilevazione.NumDipendenti, objRilevazione.CodiceDipendente, objRilevazione.TotaleDifettosita, objRilevazione.QtaRecuperata, objRilevazione.TotaleNonRecuperati, objRilevazione.TotOrePausaOr, objRilevazione.TotOrePausaSt, objRilevazione.Quantita, objRilevazione.QuantitaSpecifica, objRilevazione.QuantitaControllata, objRilevazione.QuantitaVersata, objRilevazione.Nota, objRilevazione.NumeroMacchine, objRilevazione.Peso, objImpianto.CostoOrarioMacchina, impCostoOrarioManodopera) Then Throw New Exception("er_ModificaRilevazioneOre_Dati")

			'Verifico se ci siano ordini cliente legati all'ordine di produzione che deve essere aggiornato
			'Ricalcoliamo quindi il prezzo dei movimenti di magazzino legati all'ordine
			Dim ElencoOrdini As ArrayList = FunzioniRic.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, 0, objRilevazione.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
			For Each objOrdineLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ElencoOrdini
				Dim objRichiesta As FunzioniRichieste.Richiesta = FunzioniRic.RecuperaRichiesta(DBdata, DBdataTran, objOrdineLegame.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
				If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
				If objRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
					' This runs after the entry is rewritten, so the component total already
					' includes the recomputed cost.
					Dim impTotaleComponenteOrdineAcq As Double = CalcolaPrezzoTotaleRilevazioniSuComponente(DBdata, DBdataTran, objRichiesta.CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa)
					If impTotaleComponenteOrdineAcq = -1 Then Throw New Exception("er_CalcolaPrezzoTotaleRilevazioniSuComponente")
					' The total of all entries on the component is spread over this entry's stored
					' quantity, e.g. 450 over 30 gives 15. That value becomes the price of every
					' warehouse movement linked to the production order.
					Dim CostoOrario As Double = impTotaleComponenteOrdineAcq / objRilevazione.Quantita
					Dim FunzioniMg As New FunzioniMagazzino(Login)
					Dim ElencoMovimentiMag As ArrayList = FunzioniMg.RecuperaMovimentiMagazzinoDaChiaveRigaOrdine(DBdata, DBdataTran, objRilevazione.ChiaveOrdine, objRilevazione.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.OrdineProduzione)
					For Each objMovimento As FunzioniMagazzino.MovimentoMagazzino In ElencoMovimentiMag
						If Not FunzioniMg.ModificaPrezzoMovimentoMagazzino(DBdata, DBdataTran, objMovimento.Chiave, CostoOrario) Then Throw New Exception("er_ModificaPrezzoMovimentoMagazzino")

					Next
				End If
			Next

			'Chiudo la connessione
			DBDataRead.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
		End Try
	End Function

	''' <summary>
	''' Callers pass NumDipendenti as a Decimal. The conversion to Integer rounds to the nearest
	''' whole number with halves going to even, so 2.5 arrives as 2 and 1.5 as 2.
	''' </summary>
	Private Function CalcolaCostoOrarioManodoperaRilevazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, numeroDipendenti As Integer, elencoDipendenti As String, objImpianto As FunzioniAnagrafiche.ImpiantoProduzione, ByRef CostoOrarioManodopera As Decimal) As Boolean

		Try

			'Verifico se sull'impianto sia settato un reparto.
			Dim FunzioniAn As New FunzioniAnagrafiche(Login)
			Dim objReparto As New FunzioniAnagrafiche.RepartoProduzione()
			' The department is looked up only when the work centre names one. A named but missing
			' department aborts the calculation.
			If If(objImpianto.Reparto, "").Trim <> "" Then
				objReparto = FunzioniAn.RecuperaRepartoProduzione(DBDataRead, objImpianto.Reparto)
				If If(objReparto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaRepartoProduzione_" & objImpianto.Reparto)
			End If

			'Calcoliamo il costo della manodopera orario, considerando che potrebbe essere composto da una serie di dipendenti, ognuno con un suo costo orario.
			CostoOrarioManodopera = 0

			' With employee codes, the costs are summed and then divided by the declared head
			' count, not by the number of codes found. For example, two codes costing 20 and 30
			' with a count of 2 give 25 per hour per employee. A count of 0 keeps the undivided
			' sum.
			If If(elencoDipendenti, "").Trim <> "" Then

				'Creo la funzione di gestione dei dipendenti e delle squadre
				Dim FunzioniPers = New FunzioniHR(Login)

				'Dichiaro gli oggetti per la gestione delle anagrafiche
				Dim objDipendente As New FunzioniHR.DatiHrDipendente
				Dim objSquadraCosto As New FunzioniHR.SquadraCosti

				'Leggo tutti i dipendenti passati come parametro e calcolo il costo orario della manodopera
				For Each CodDipendente As String In If(elencoDipendenti, "").Trim.Split(","c)

					'Verifico se il codice del dipendente è vuoto. Evidentemente in caso di rilevazioni mistilinea, ci sarà uno o più valori a zero
					If If(CodDipendente, "").Trim = "" Then Continue For

					'Recupera l'anagrafica del dipendente
					objDipendente = FunzioniPers.PrelevaAnagraficaDatiHR(DBData, DBDataTran, CodDipendente)
					' Empty codes from the comma-separated list, e.g. "D1,,D2", are skipped. Any
					' non-empty code without HR data aborts the whole calculation.
					If If(objDipendente.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodDipendente)

					'Recupera la squadra del dipendente
					objSquadraCosto = New FunzioniHR.SquadraCosti
					' The team object is reset for each employee before this check. An employee
					' without a team therefore never picks up the previous employee's team cost.
					If If(objDipendente.SquadraCosti, "").Trim <> "" Then
						objSquadraCosto = FunzioniPers.RecuperaSquadraCosti(DBDataRead, objDipendente.SquadraCosti)
						If If(objSquadraCosto.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaSquadraCosti_" & objDipendente.SquadraCosti)
					End If

					'CASO A - Se il dipendente ha costo orario settato usa quello.
					If objDipendente.CostoOrario <> 0 Then
						' The priority per employee is own cost, then team cost, then work-centre
						' labour cost, then department. An employee matching none of these adds
						' nothing but still counts in the divisor.
						CostoOrarioManodopera += objDipendente.CostoOrario

						'CASO B - Altrimenti se il dipendente ha settata una squadra con un costo orario lo usa
					ElseIf If(objSquadraCosto.Codice, "").Trim <> "" AndAlso objSquadraCosto.CostoOrario <> 0 Then
						CostoOrarioManodopera += objSquadraCosto.CostoOrario

						'CASO C - Altrimenti, se il costo della manodopera è settato sull'impianto usa quello.
					ElseIf objImpianto.CostoOrarioManodopera <> 0 Then
						CostoOrarioManodopera += objImpianto.CostoOrarioManodopera

						'CASO D - Altrimenti, se il costo della manodopera è settato nel reparto associato all'impianto usa quello.
					ElseIf If(objReparto.Codice, "").Trim <> "" Then
						' This adds the department cost whenever the department exists, even when
						' that cost is 0.
						CostoOrarioManodopera += objReparto.CostoOrarioManodopera

					End If

				Next

				'Se sono stati inseriti più dipendenti per la rilevazione, modifica il costo orario manodopera riconducendolo ad uno di tipo standard (ovvero espresso per ora per dipendente)
				If numeroDipendenti <> 0 Then CostoOrarioManodopera /= numeroDipendenti

			Else

				'Recupera il costo orario della manodopera secondo queste priorità
				'1) costo impianto
				'2) costo reparto associato

				'CASO E - Se il costo della manodopera è settato sull'impianto usa quello.
				If objImpianto.CostoOrarioManodopera <> 0 Then
					' Without employee codes the rate is taken as it is, with no division by head
					' count. If neither the work centre nor the department supplies a rate, it
					' stays 0.
					CostoOrarioManodopera = objImpianto.CostoOrarioManodopera

					'CASO F - Altrimenti se il costo della manodopera è settato nel reparto associato all'impianto usa quello.
				ElseIf If(objReparto.Codice, "").Trim <> "" Then
					CostoOrarioManodopera = objReparto.CostoOrarioManodopera

				End If

			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

#End Region

End Class
