Option Explicit On

Imports System.Data.Odbc

Public Class FunzioniWidget

	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	Private Utility As TelnoVan.TelnoVan

	Public Const SqlOggi As String = "#|OGGI|#"

	'***************************************************************************************
	' TIPI DI DATO
	'***************************************************************************************


	Enum FunzioniAggregate
		[Nothing] = 0
		COUNT = 1
		COUNT_DISTINCT = 2
		SUM = 3
		AVG = 4
		MIN = 5
		MAX = 6
	End Enum

	Enum TipoConf
		Filtro = 0
		ColX = 1
		ColY = 2
		Valore = 3
		Titolo = 4
	End Enum

	Public Structure AnagWidget
		Public Codice As String
		Public Ascx As String
		Public Tipo As String
		Public Programma As String
		Public Modulo As String
		Public Tabella As String
		Public Config As Boolean
	End Structure

	Public Structure ConfWidget
		Public kWidget As Integer
		Public KDett As Integer
		Public CodWidget As String
		Public Tipo As TipoConf
		Public CodFiltro As String
		Public Valore1 As String
		Public Valore2 As String
		Public Modalita As String
		Public Aggregata As FunzioniAggregate
		Public Ordine As TelnoVan.TelnoVan.OrdinamentoSQL
		Public TipoAggr As String
		Public ValoreAggr As Decimal
	End Structure

	Public Structure AnagFilter
		Public CodWidget As String
		Public NomeTabella As String
		Public Campo As String
		Public Tipo As String
		Public Lunghezza As String
		Public Obbligatorio As Boolean
		Public ValoreDefault As String
		Public ListaValori As String
		Public DBRif As String
		Public TabRif As String
		Public CodRif As String
		Public DescRif As String
		Public Condizioni As String
		Public ListaAggregate As Collections.ArrayList
	End Structure


	'***************************************************************************************
	' METODI - PUBBLICI - WIDGET
	'***************************************************************************************

	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
	End Sub

	''' <summary>
	''' trasferisce dai dati del datareader i valori della Struttura
	''' </summary>
	''' <param name="RigheDati"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function RiempiStrutturaAnagWidget(ByVal RigheDati As IEnumerator) As AnagWidget
		Try
			Dim objTemp As New AnagWidget
			objTemp.Codice = RigheDati.Current("CODICE")
			objTemp.Ascx = RigheDati.Current("ASCX")
			objTemp.Tipo = RigheDati.Current("TIPO")
			objTemp.Programma = RigheDati.Current("PROGRAMMA")
			objTemp.Modulo = RigheDati.Current("MODULO")
			objTemp.Tabella = RigheDati.Current("TABELLA")
			objTemp.Config = CBool(RigheDati.Current("CONFIG"))

			RiempiStrutturaAnagWidget = objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera le anagrafiche widget usando le tabelle condivise con sql
	''' </summary>
	''' <param name="Codice">codice del widget</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaAnagraficaWidget(ByVal Codice As String) As AnagWidget
		Using DBSys As New System.Data.Odbc.OdbcConnection
			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				Dim Valore As AnagWidget = RecuperaAnagraficaWidget(DBSys, Codice)
				DBSys.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una classe vuota
				Return Nothing
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' recupera le anagrafiche widget usando le tabelle condivise con sql
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="Codice">codice del widget</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaAnagraficaWidget(ByRef DBSys As System.Data.Odbc.OdbcConnection, ByVal Codice As String) As AnagWidget
		Try
			Return RecuperaAnagraficaWidget(DBSys, Nothing, Codice)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera le anagrafiche widget usando le tabelle condivise con sql
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="Codice">codice del widget</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaAnagraficaWidget(ByRef DBSys As System.Data.Odbc.OdbcConnection, ByRef DBSysTran As System.Data.Odbc.OdbcTransaction, ByVal Codice As String) As AnagWidget
		Try
			'QUERY
			Dim SQL As String = ""
			SQL = "SELECT * FROM an_widget WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "'"

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'leggo l'unica riga restituita
			Dim objTemp As AnagWidget = Nothing
			While RigheDati.MoveNext
				objTemp = RiempiStrutturaAnagWidget(RigheDati)
			End While

			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' trasferisce dai dati del datareader i valori della Struttura
	''' </summary>
	''' <param name="RigheDati"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function RiempiStrutturaConfWidget(ByVal RigheDati As IEnumerator) As ConfWidget
		Try
			Dim objTemp As New ConfWidget

			objTemp.kWidget = CInt(RigheDati.Current("KWIDGET"))
			objTemp.KDett = CInt(RigheDati.Current("KDETT"))
			objTemp.CodWidget = RigheDati.Current("CODWIDGET")
			objTemp.Tipo = CType(CInt(RigheDati.Current("TIPO")), TipoConf)
			objTemp.CodFiltro = RigheDati.Current("CODFILTRO")
			objTemp.Valore1 = RigheDati.Current("VALORE1")
			objTemp.Valore2 = RigheDati.Current("VALORE2")
			objTemp.Modalita = RigheDati.Current("MODALITA")
			objTemp.Aggregata = CType(CInt(RigheDati.Current("AGGREGATA")), FunzioniAggregate)
			objTemp.Ordine = CType(CInt(RigheDati.Current("ORDINE")), TelnoVan.TelnoVan.OrdinamentoSQL)
			objTemp.TipoAggr = RigheDati.Current("TIPOAGGR")
			objTemp.ValoreAggr = CType(RigheDati.Current("VALOREAGGR"), Decimal)

			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la lista delle configurazioni del widget
	''' </summary>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigWidget(ByVal KWidget As Integer) As Collections.ArrayList
		Dim DBSys As New System.Data.Odbc.OdbcConnection
		Try
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			Dim Valore As Collections.ArrayList = RecuperaConfigWidget(DBSys, KWidget)
			DBSys.Close()

			Return Valore

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		Finally
			If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
		End Try
	End Function

	''' <summary>
	''' recupera la lista delle configurazioni del widget
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigWidget(ByRef DBSys As OdbcConnection, ByVal KWidget As Integer) As Collections.ArrayList
		Try
			Return RecuperaConfigWidget(DBSys, Nothing, KWidget)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la lista delle configurazioni del widget
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigWidget(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer) As Collections.ArrayList
		Try
			Dim KAzi As String = ""
			Dim KGru As String = ""
			Dim KUte As String = ""

			'QUERY PER RECUPERARE LA CHIAVE DELLA CONFIGURAZIONE DA USARE
			Dim SQL As String = "SELECT DISTINCT DITTA, GRUPPO, UTENTE FROM pw_widget_conf WHERE "
			SQL &= "KWIDGET = " & KWidget & " AND "
			SQL &= "(DITTA = '' OR DITTA = '" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Completo) & "') AND "
			SQL &= "(GRUPPO = '' OR GRUPPO = '" & Utility.ValidateString(Login.Gruppo, TelnoVan.TelnoVan.MatchType.Completo) & "') AND "
			SQL &= "(UTENTE = '' OR UTENTE = '" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Completo) & "') "
			SQL &= "ORDER BY UTENTE DESC, GRUPPO DESC,  DITTA DESC "

			Dim Comando As System.Data.Odbc.OdbcCommand = Nothing
			If DBSysTran Is Nothing Then
				Comando = New OdbcCommand(SQL, DBSys)
			Else
				Comando = New OdbcCommand(SQL, DBSys, DBSysTran)
			End If
			Dim Reader As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(Comando)
			Dim TabellaTemp As DataTable = New DataTable
			Reader.Fill(TabellaTemp)
			Dim righe As IEnumerator = TabellaTemp.Rows.GetEnumerator()

			While righe.MoveNext()
				KAzi = righe.Current("DITTA")
				KGru = righe.Current("GRUPPO")
				KUte = righe.Current("UTENTE")
				Exit While
			End While

			'QUERY PER IL CARICAMENTO DELLE RIGHE
			SQL = "SELECT * FROM pw_widget_conf WHERE "
			SQL &= "KWIDGET= " & KWidget & " AND DITTA ='"
			If (KAzi & "").Trim <> "" Then SQL &= Utility.ValidateString((KAzi & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)
			SQL &= "' AND GRUPPO='"
			If (KGru & "").Trim <> "" Then SQL &= Utility.ValidateString((KGru & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)
			SQL &= "' AND UTENTE='"
			If (KUte & "").Trim <> "" Then SQL &= Utility.ValidateString((KUte & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)
			SQL &= "'"

			Dim objListaValoriTemp As Collections.ArrayList
			If DBSysTran Is Nothing Then
				Comando = New OdbcCommand(SQL, DBSys)
			Else
				Comando = New OdbcCommand(SQL, DBSys, DBSysTran)
			End If
			Reader = New System.Data.Odbc.OdbcDataAdapter(Comando)
			TabellaTemp = New DataTable
			Reader.Fill(TabellaTemp)
			righe = TabellaTemp.Rows.GetEnumerator()

			objListaValoriTemp = New Collections.ArrayList
			While righe.MoveNext()
				objListaValoriTemp.Add(RiempiStrutturaConfWidget(righe))
			End While

			Return objListaValoriTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del widget per chiave e dettaglio
	''' </summary>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigDaKWidgetKDettaglio(ByVal KWidget As Integer, ByVal KDett As Integer) As ConfWidget
		Using DBSys As New System.Data.Odbc.OdbcConnection
			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				Dim Valore As ConfWidget = RecuperaConfigDaKWidgetKDettaglio(DBSys, KWidget, KDett)
				DBSys.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una classe vuota
				Return Nothing
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' recupera la configurazione del widget per chiave e dettaglio
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigDaKWidgetKDettaglio(ByRef DBSys As OdbcConnection, ByVal KWidget As Integer, ByVal KDett As Integer) As ConfWidget
		Try
			Return RecuperaConfigDaKWidgetKDettaglio(DBSys, Nothing, KWidget, KDett)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del widget per chiave e dettaglio
	''' </summary>
	''' <param name="DBSys">connessione necessaria</param>
	''' <param name="KWidget">filtro per chiave dell'anagrafica</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigDaKWidgetKDettaglio(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer, ByVal KDett As Integer) As ConfWidget
		Try
			Dim SQL As String = "SELECT * FROM pw_widget_conf WHERE KWIDGET = " & KWidget & " AND KDETT = " & KDett

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'leggo l'unica riga restituita
			Dim objTemp As ConfWidget = Nothing
			While RigheDati.MoveNext
				objTemp = RiempiStrutturaConfWidget(RigheDati)
			End While

			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' inserisce la configurazione per un componente widget
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Tipo"></param>
	''' <param name="CodFiltro"></param>
	''' <param name="Valore1"></param>
	''' <param name="Valore2"></param>
	''' <param name="Modalita"></param>
	''' <param name="Aggregata"></param>
	''' <param name="Ordine"></param>
	''' <param name="TipoAggr"></param>
	''' <param name="ValoreAggr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciConfigurazione(ByVal KWidget As Integer, _
  ByVal CodWidget As String, ByVal Tipo As TipoConf, ByVal CodFiltro As String, _
  ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String, ByVal Aggregata As FunzioniAggregate, ByVal Ordine As TelnoVan.TelnoVan.OrdinamentoSQL, _
  ByVal TipoAggr As String, ByVal ValoreAggr As Decimal) As Integer
		Dim DBSys As New System.Data.Odbc.OdbcConnection
		Try
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			Dim Valore As Integer = InserisciConfigurazione(DBSys, KWidget, _
			 CodWidget, Tipo, CodFiltro, Valore1, Valore2, Modalita, Aggregata, Ordine, _
			 TipoAggr, ValoreAggr)

			DBSys.Close()
			Return Valore

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore il codice di formato non valido
			Return -1
		Finally
			If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
		End Try
	End Function

	''' <summary>
	''' inserisce la configurazione per un componente widget
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="KWidget"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Tipo"></param>
	''' <param name="CodFiltro"></param>
	''' <param name="Valore1"></param>
	''' <param name="Valore2"></param>
	''' <param name="Modalita"></param>
	''' <param name="Aggregata"></param>
	''' <param name="Ordine"></param>
	''' <param name="TipoAggr"></param>
	''' <param name="ValoreAggr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciConfigurazione(ByRef DBSys As OdbcConnection, ByVal KWidget As Integer, _
	 ByVal CodWidget As String, ByVal Tipo As TipoConf, ByVal CodFiltro As String, _
	 ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String, ByVal Aggregata As FunzioniAggregate, ByVal Ordine As TelnoVan.TelnoVan.OrdinamentoSQL, _
	 ByVal TipoAggr As String, ByVal ValoreAggr As Decimal) As Integer
		Try
			Return InserisciConfigurazione(DBSys, Nothing, KWidget, _
			 CodWidget, Tipo, CodFiltro, Valore1, Valore2, Modalita, Aggregata, Ordine, _
			 TipoAggr, ValoreAggr)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore il codice di formato non valido
			Return -1
		End Try
	End Function

	''' <summary>
	''' inserisce la configurazione per un componente widget
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="DBSysTran"></param>
	''' <param name="KWidget"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Tipo"></param>
	''' <param name="CodFiltro"></param>
	''' <param name="Valore1"></param>
	''' <param name="Valore2"></param>
	''' <param name="Modalita"></param>
	''' <param name="Aggregata"></param>
	''' <param name="Ordine"></param>
	''' <param name="TipoAggr"></param>
	''' <param name="ValoreAggr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciConfigurazione(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer, _
	 ByVal CodWidget As String, ByVal Tipo As TipoConf, ByVal CodFiltro As String, _
	 ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String, ByVal Aggregata As FunzioniAggregate, ByVal Ordine As TelnoVan.TelnoVan.OrdinamentoSQL, _
	 ByVal TipoAggr As String, ByVal ValoreAggr As Decimal) As Integer
		Try
			Return InserisciConfigurazione(DBSys, DBSysTran, Login.Azienda, Login.Gruppo, Login.Utente, KWidget, _
			CodWidget, Tipo, CodFiltro, Valore1, Valore2, Modalita, Aggregata, Ordine, TipoAggr, ValoreAggr)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore il codice di formato non valido
			Return -1
		End Try
	End Function

	''' <summary>
	''' inserisce la configurazione per un componente widget
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="DBSysTran"></param>
	''' <param name="Azienda"></param>
	''' <param name="Gruppo"></param>
	''' <param name="Utente"></param>
	''' <param name="KWidget"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Tipo"></param>
	''' <param name="CodFiltro"></param>
	''' <param name="Valore1"></param>
	''' <param name="Valore2"></param>
	''' <param name="Modalita"></param>
	''' <param name="Aggregata"></param>
	''' <param name="Ordine"></param>
	''' <param name="TipoAggr"></param>
	''' <param name="ValoreAggr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciConfigurazione(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Azienda As String, ByVal Gruppo As String, ByVal Utente As String, ByVal KWidget As Integer, _
	 ByVal CodWidget As String, ByVal Tipo As TipoConf, ByVal CodFiltro As String, _
	 ByVal Valore1 As String, ByVal Valore2 As String, ByVal Modalita As String, ByVal Aggregata As FunzioniAggregate, ByVal Ordine As TelnoVan.TelnoVan.OrdinamentoSQL, _
	 ByVal TipoAggr As String, ByVal ValoreAggr As Decimal) As Integer
		Try
			'INSERT
			Dim SQL As String = "INSERT INTO pw_widget_conf (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, KWIDGET, KDETT, DITTA, GRUPPO, UTENTE, CODWIDGET, TIPO, CODFILTRO, VALORE1, VALORE2, MODALITA, AGGREGATA, ORDINE, TIPOAGGR, VALOREAGGR)"
			SQL &= " VALUES (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', "
			SQL &= KWidget & ","
			SQL &= "(SELECT COALESCE(MAX(KDETT)+1,1) FROM pw_widget_conf AS NEWK),"
			SQL &= "'" & Utility.ValidateString((Azienda & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((Gruppo & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((Utente & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((CodWidget & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= CInt(Tipo) & ","
			SQL &= "'" & Utility.ValidateString((CodFiltro & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((Valore1 & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((Valore2 & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= "'" & Utility.ValidateString((Modalita & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= CInt(Aggregata) & ","
			SQL &= CInt(Ordine) & ","
			SQL &= "'" & Utility.ValidateString((TipoAggr & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "',"
			SQL &= Math.Round(ValoreAggr, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ")"

			Dim Comando As System.Data.Odbc.OdbcCommand = Nothing
			If DBSysTran Is Nothing Then
				Comando = New OdbcCommand(SQL, DBSys)
			Else
				Comando = New OdbcCommand(SQL, DBSys, DBSysTran)
			End If
			Dim intRisultato = Comando.ExecuteNonQuery()
			If intRisultato <> 1 Then
				Throw New Exception("er_INSERT pw_widget_conf " & KWidget)
			End If

			'QUERY PER LA LETTURA DEL VALORE ASSEGNATO
			SQL = "SELECT MAX(KDETT) FROM pw_widget_conf WHERE USERINUSE = '" & Login.SessionID & "' AND KWIDGET = " & KWidget
			If DBSysTran Is Nothing Then
				Comando = New OdbcCommand(SQL, DBSys)
			Else
				Comando = New OdbcCommand(SQL, DBSys, DBSysTran)
			End If
			Dim Risultato As Integer = 0
			Dim StrRis As String = CStr(Comando.ExecuteScalar & "")
			If StrRis.Trim <> "" Then Risultato = Integer.Parse(StrRis)

			Return Risultato

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore il codice di formato non valido
			Return -1
		End Try
	End Function

	''' <summary>
	''' elimina la configurazione del componente widget per l'utente
	''' </summary>
	''' <param name="KWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaConfigurazione(ByVal KWidget As Integer) As Boolean
		Using DBSys As New OdbcConnection
			Dim DBSysTran As OdbcTransaction = Nothing

			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				DBSysTran = DBSys.BeginTransaction()
				If Not EliminaConfigurazione(DBSys, DBSysTran, KWidget) Then Throw New Exception("er_EliminaConfigurazione_" & KWidget)
				DBSysTran.Commit()
				DBSys.Close()

				Return True

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)
				If Not DBSysTran Is Nothing Then DBSysTran.Rollback()

				'torna in caso di errore una struttura vuota
				Return False
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' elimina la configurazione del componente widget per l'utente
	''' </summary>
	''' <param name="KWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaConfigurazione(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer) As Boolean
		Try
			'catena delle eliminazioni
			Dim objTempWidget As Collections.ArrayList = RecuperaConfigWidget(DBSys, DBSysTran, KWidget)
			If objTempWidget Is Nothing Then Throw New Exception("er_RecuperaConfigWidget_" & KWidget)

			Dim objWhereTemp As Collections.Specialized.StringCollection = Nothing
			For Each elem As ConfWidget In objTempWidget
				objWhereTemp = New Collections.Specialized.StringCollection
				objWhereTemp.Add("DITTA = '" & Login.Azienda & "'")
				objWhereTemp.Add("GRUPPO = '" & Login.Gruppo & "'")
				objWhereTemp.Add("UTENTE = '" & Login.Utente & "'")
				objWhereTemp.Add("KWIDGET = '" & elem.kWidget & "'")
				objWhereTemp.Add("KDETT = '" & elem.KDett & "'")
				If Utility.DeleteRecord(DBSys, DBSysTran, "pw_widget_conf", objWhereTemp, True) < 0 Then Throw New Exception("er_DeleteRecord_KWIDGET:" & elem.kWidget & "_KDETT:" & elem.KDett)
			Next

			Return True

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una struttura vuota
			Return False
		End Try
	End Function

	''' <summary>
	''' elimina la configurazione del componente widget per l'utente
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="KDett"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaConfigurazioneDettaglio(ByVal KWidget As Integer, ByVal KDett As Integer) As Boolean
		Using DBSys As New OdbcConnection
			Dim DBSysTran As OdbcTransaction = Nothing

			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				DBSysTran = DBSys.BeginTransaction()
				If Not EliminaConfigurazioneDettaglio(DBSys, DBSysTran, KWidget, KDett) Then Throw New Exception("er_EliminaConfigurazioneDettaglio_" & KWidget & "_" & KDett)
				DBSysTran.Commit()
				DBSys.Close()

				Return True

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)
				If Not DBSysTran Is Nothing Then DBSysTran.Rollback()

				'torna in caso di errore una struttura vuota
				Return False
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' elimina la configurazione del componente widget per l'utente
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="KDett"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaConfigurazioneDettaglio(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer, ByVal KDett As Integer) As Boolean
		Try
			Dim objWhereTemp As New Collections.Specialized.StringCollection
			objWhereTemp.Add("DITTA = '" & Login.Azienda & "'")
			objWhereTemp.Add("GRUPPO = '" & Login.Gruppo & "'")
			objWhereTemp.Add("UTENTE = '" & Login.Utente & "'")
			objWhereTemp.Add("KWIDGET = '" & KWidget & "'")
			objWhereTemp.Add("KDETT = '" & KDett & "'")

			If Utility.DeleteRecord(DBSys, DBSysTran, "pw_widget_conf", objWhereTemp, True) < 0 Then Throw New Exception("er_DeleteRecord_KWIDGET:" & KWidget & "_KDETT:" & KDett)

			Return True

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una struttura vuota
			Return False
		End Try
	End Function

	'***************************************************************************************
	' METODI - PUBBLICI - FILTRI
	'***************************************************************************************

	''' <summary>
	''' trasferisce dai dati del datareader i valori della Struttura
	''' </summary>
	''' <param name="RigheDati"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function RiempiStrutturaAnagraficaFiltro(ByVal RigheDati As IEnumerator) As AnagFilter
		Try
			'valori base
			Dim objTemp As New AnagFilter
			objTemp.CodWidget = RigheDati.Current("CODWIDGET")
			objTemp.NomeTabella = RigheDati.Current("NOMETABELLA")
			objTemp.Campo = RigheDati.Current("CAMPO")
			objTemp.Tipo = RigheDati.Current("TIPO")
			objTemp.Lunghezza = RigheDati.Current("LUNGHEZZA")
			objTemp.Obbligatorio = CBool(RigheDati.Current("OBBLIGATORIO"))
			objTemp.ValoreDefault = RigheDati.Current("VALOREDEFAULT")
			objTemp.ListaValori = RigheDati.Current("LISTAVALORI")
			objTemp.DBRif = RigheDati.Current("DBRIF")
			objTemp.TabRif = RigheDati.Current("TABRIF")
			objTemp.CodRif = RigheDati.Current("CODRIF")
			objTemp.DescRif = RigheDati.Current("DESCRIF")
			objTemp.Condizioni = RigheDati.Current("CONDIZIONI")

			objTemp.ListaAggregate = New Collections.ArrayList
			Dim StrAggr As String = RigheDati.Current("AGGREGATE")
			If (StrAggr & "").Trim <> "" Then
				Dim Elem As String() = StrAggr.Split(CChar(","))
				For i As Integer = 0 To Elem.Length - 1
					Dim strtemp As FunzioniAggregate = CType(CInt(Elem(i)), FunzioniAggregate)
					If Not objTemp.ListaAggregate.Contains(strtemp) Then
						objTemp.ListaAggregate.Add(strtemp)
					End If
				Next
			End If

			RiempiStrutturaAnagraficaFiltro = objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' restituisce la lista degli elementi filtro per il widget specificato
	''' </summary>
	''' <param name="CodiceWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaFiltri(ByVal CodiceWidget As String) As Collections.ArrayList
		Using DBSys As New System.Data.Odbc.OdbcConnection
			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				Dim Valore As Collections.ArrayList = RecuperaListaFiltri(DBSys, CodiceWidget)
				DBSys.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una cosa vuota
				Return Nothing
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' restituisce la lista degli elementi filtro per il widget specificato
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="CodiceWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaFiltri(ByRef DBSys As OdbcConnection, ByVal CodiceWidget As String) As Collections.ArrayList
		Try
			Return RecuperaListaFiltri(DBSys, Nothing, CodiceWidget)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' restituisce la lista degli elementi filtro per il widget specificato
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="CodiceWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaFiltri(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodiceWidget As String) As Collections.ArrayList
		Try
			'QUERY
			Dim SQL As String = "SELECT * FROM an_widget_filt WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
			SQL &= " AND CODWIDGET = '" & Utility.ValidateString((CodiceWidget & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "'"

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'leggo la riga corrente
			Dim objTemp As New Collections.ArrayList
			While RigheDati.MoveNext
				objTemp.Add(RiempiStrutturaAnagraficaFiltro(RigheDati))
			End While

			'torna la struttura
			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="CodWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByVal CodWidget As String, ByVal Campo As String) As AnagFilter
		Using DBSys As New System.Data.Odbc.OdbcConnection
			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				Dim Valore As AnagFilter = RecuperaConfigurazioneFiltro(DBSys, CodWidget, Campo)
				DBSys.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una cosa vuota
				Return Nothing
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByRef DBSys As OdbcConnection, ByVal CodWidget As String, ByVal Campo As String) As AnagFilter
		Try
			Return RecuperaConfigurazioneFiltro(DBSys, Nothing, CodWidget, Campo)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="DBSys"></param>
	''' <param name="CodWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal CodWidget As String, ByVal Campo As String) As AnagFilter
		Try
			'QUERY
			Dim SQL As String = "SELECT * FROM an_widget_filt WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
			SQL &= " AND CODWIDGET = '" & Utility.ValidateString((CodWidget & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "'"
			SQL &= " AND CAMPO = '" & Utility.ValidateString((Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "'"

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'leggo l'unica riga restituita
			Dim objTemp As AnagFilter = Nothing
			While RigheDati.MoveNext
				objTemp = RiempiStrutturaAnagraficaFiltro(RigheDati)
			End While

			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByVal KWidget As Integer, ByVal Campo As String) As ConfWidget
		Using DBSys As New System.Data.Odbc.OdbcConnection
			Try
				DBSys.ConnectionString = Login.DBString
				DBSys.Open()

				Dim Valore As ConfWidget = RecuperaConfigurazioneFiltro(DBSys, KWidget, Campo)
				DBSys.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una cosa vuota
				Return Nothing
			Finally
				If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByRef DBSys As OdbcConnection, ByVal KWidget As Integer, ByVal Campo As String) As ConfWidget
		Try
			Return RecuperaConfigurazioneFiltro(DBSys, Nothing, KWidget, Campo)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la configurazione del filtro widget specificato
	''' </summary>
	''' <param name="KWidget"></param>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaConfigurazioneFiltro(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal KWidget As Integer, ByVal Campo As String) As ConfWidget
		Try
			'QUERY
			Dim SQL As String = "SELECT * FROM pw_widget_conf"
			SQL &= " WHERE (DITTA = '' OR DITTA = '" & Login.Azienda & "')"
			SQL &= " AND (GRUPPO = '' OR GRUPPO = '" & Login.Gruppo & "')"
			SQL &= " AND (UTENTE = '' OR UTENTE = '" & Login.Utente & "')"
			SQL &= " AND KWIDGET = " & KWidget
			SQL &= " AND CODFILTRO = '" & Utility.ValidateString((Campo & "").Trim, TelnoVan.TelnoVan.MatchType.Completo) & "'"
			SQL &= " AND TIPO = " & CInt(TipoConf.Filtro)
			SQL &= " ORDER BY DITTA DESC, GRUPPO DESC, UTENTE DESC"

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBSys, DBSysTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'leggo la prima riga restituita
			Dim objTemp As ConfWidget = Nothing
			While RigheDati.MoveNext
				objTemp = RiempiStrutturaConfWidget(RigheDati)
				Exit While
			End While

			Return objTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function


	'***************************************************************************************
	' METODI - PUBBLICI - SQL
	'***************************************************************************************

	''' <summary>
	''' crea la stringa sql da usare per la raccolta dei dati
	''' </summary>
	''' <param name="ObjWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ComponiSQL(ByVal ObjWidget As AnagWidget, ByVal ListaConf As ArrayList, ByVal PerDistinct As Boolean) As String
		Dim DBSys As New System.Data.Odbc.OdbcConnection
		Try
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			Dim Valore As String = ComponiSQL(DBSys, ObjWidget, ListaConf, PerDistinct)
			DBSys.Close()

			Return Valore

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return ""
		Finally
			If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
		End Try
	End Function

	''' <summary>
	''' crea la stringa sql da usare per la raccolta dei dati
	''' </summary>
	''' <param name="ObjWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ComponiSQL(ByRef DBSys As OdbcConnection, ByVal ObjWidget As AnagWidget, ByVal ListaConf As ArrayList, ByVal PerDistinct As Boolean) As String
		Try
			Dim SQL As String

			Dim Origine As String = "SELECT"
			Dim Origine_Aggiungi As Boolean = False

			Dim From As String = "FROM"

			Dim Where As String = "WHERE (STATO IS NULL OR STATO = '')"
			Dim Where_Aggiungi As Boolean = True

			Dim GroupBy As String = "GROUP BY"
			Dim GroupBy_Aggiungi As Boolean = False

			Dim Having As String = "HAVING"
			Dim Having_Aggiungi As Boolean = False

			Dim OrderBy As String = "ORDER BY"
			Dim OrderBy_Aggiungi As Boolean = False

			'inserisco la tabella
			If (ObjWidget.Tabella & "").Trim = "" Then Throw New Exception("er_NoTabella")
			From &= " " & Utility.ValidateString((ObjWidget.Tabella & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)

			'loop configurazioni
			For Each elem As ConfWidget In ListaConf
				Select Case elem.Tipo
					'COLONNA - SELECT + GROUPBY

					'RIGA - SELECT
					Case TipoConf.ColX, TipoConf.ColY
						If (elem.CodFiltro & "").Trim <> "" Then
							'VALORE ESATTO
							Dim NomeAggr As String = ""
							Dim Chiave As String = RecuperaValoreCampoPerSQL(elem, NomeAggr)
							If (Chiave & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_" & elem.CodFiltro)

							Origine &= " " & (Chiave & "").Trim & ","
							GroupBy &= " " & (Chiave & "").Trim & ","
							Origine_Aggiungi = True
							GroupBy_Aggiungi = True

							'AGGIUNGO LA PARTE DI ORDINE
							Select Case elem.Ordine
								Case TelnoVan.TelnoVan.OrdinamentoSQL.[Nothing]
									OrderBy &= " " & (elem.CodFiltro & "").Trim & ","
									OrderBy_Aggiungi = True
								Case TelnoVan.TelnoVan.OrdinamentoSQL.Ascendente
									OrderBy &= " " & (elem.CodFiltro & "").Trim & " ASC,"
									OrderBy_Aggiungi = True
								Case TelnoVan.TelnoVan.OrdinamentoSQL.Discendente
									OrderBy &= " " & (elem.CodFiltro & "").Trim & " DESC,"
									OrderBy_Aggiungi = True
							End Select
						End If

					'VALORE - SELECT
					Case TipoConf.Valore
						If (elem.CodFiltro & "").Trim <> "" Then
							'recupero il valore esatto
							Dim NomeAggr As String = ""
							Dim Chiave As String = RecuperaValoreCampoPerSQL(elem, NomeAggr)
							If (Chiave & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_" & elem.CodFiltro)

							Origine &= " " & (Chiave & "").Trim & ","
							Origine_Aggiungi = True
						End If

					'FILTRO - WHERE + HAVING
					Case TipoConf.Filtro
						If (elem.CodFiltro & "").Trim <> "" Then
							'controllo se ho già messo un AND o un OR
							If Having_Aggiungi Then Having &= " AND"

							'aggiungo la parte hidden che sarà usata per la creazione delle condizioni di raggruppamento
							Dim Condizione As String = ""

							'aggiungo il filtro relativo
							If (elem.Aggregata <> FunzioniAggregate.[Nothing]) AndAlso ((elem.TipoAggr & "").Trim <> "") Then
								Condizione = RecuperaValoreCampoPerSQL_Filtro_HAVING(elem)
								If (Condizione & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_Filtro_HAVING_" & elem.CodFiltro)

								Having &= " " & (Condizione & "").Trim
								Having_Aggiungi = True
							End If

							'AGGIUNGO IL NORMALE WHERE CON GLI IN O AND CORRISPONDENTI
							If Where_Aggiungi Then
								'controllo se ho già messo un AND o un OR
								If (elem.Modalita & "").ToLower = "aggiungi" Then
									Where &= " OR"
								Else
									Where &= " AND"
								End If
							End If

							'aggiungo il filtro relativo
							Condizione = RecuperaValoreCampoPerSQL_Filtro_WHERE(elem)
							If (Condizione & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_Filtro_WHERE_" & elem.CodFiltro)

							Where &= " " & (Condizione & "").Trim
							Where_Aggiungi = True
						End If
				End Select

			Next

			'controllo se ho trovato le basi di select 
			If Not Origine_Aggiungi Then Throw New Exception("er_NoSELECTFound")

			'RIMUOVO EVENTUALI VIRGOLE SOSPESE
			If (Origine & "").Trim.EndsWith(",") Then Origine = (Origine & "").TrimEnd(CChar(","))
			If (GroupBy & "").Trim.EndsWith(",") Then GroupBy = (GroupBy & "").TrimEnd(CChar(","))
			If (OrderBy & "").Trim.EndsWith(",") Then OrderBy = (OrderBy & "").TrimEnd(CChar(","))

			'compongo il sql finale
			SQL = (Origine & "").Trim & " " & (From & "").Trim
			If Where_Aggiungi Then SQL &= " " & (Where & "").Trim

			'aggiungo eventuali azioni per record specifici
			If (ObjWidget.Programma & "").Trim.ToUpper() = "GESTIONETICKET" Then
				'applico filtro sugli utenti del responsabile, IN ALTERNATIVA LO STESSO
				Dim objPegaso As New FunzioniPegasoWeb(Login)
				Dim objTempLista As Collections.ArrayList = objPegaso.RecuperaAlberoCompletoSottopostiDaResponsabile(DBSys, Login.Utente)
				If objTempLista Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoSottopostiDaResponsabile_" & Login.Utente)

				'azioni particolari sugli utenti
				Dim strFiltroUtenti As String = ""
				If Where_Aggiungi Then strFiltroUtenti &= " AND ("
				strFiltroUtenti &= " UTENTEIMMISSIONE='" & Login.Utente & "' OR UTENTICOINVOLTI LIKE '%" & Login.Utente & "%' "
				For Each UtenteLoop As String In objTempLista
					strFiltroUtenti &= " OR UTENTICOINVOLTI LIKE '%" & UtenteLoop & "%'"
				Next
				strFiltroUtenti &= ")"

				SQL &= strFiltroUtenti
			End If

			If GroupBy_Aggiungi Then SQL &= " " & (GroupBy & "").Trim
			If Having_Aggiungi Then SQL &= " " & (Having & "").Trim
			If Not PerDistinct AndAlso OrderBy_Aggiungi Then SQL &= " " & (OrderBy & "").Trim

			Return SQL

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return ""
		End Try
	End Function

	''' <summary>
	''' crea la stringa sql da usare per la raccolta dei dati per uno specifico valore di y
	''' </summary>
	''' <param name="ObjWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ComponiSQLPerRiga(ByVal ObjWidget As AnagWidget, ByVal ListaConf As ArrayList, ByVal ValoreY As String) As String
		Dim DBSys As New System.Data.Odbc.OdbcConnection
		Try
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			Dim Valore As String = ComponiSQLPerRiga(DBSys, ObjWidget, ListaConf, ValoreY)
			DBSys.Close()

			Return Valore

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return ""
		Finally
			If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
		End Try
	End Function

	''' <summary>
	''' crea la stringa sql da usare per la raccolta dei dati per uno specifico valore di y
	''' </summary>
	''' <param name="ObjWidget"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ComponiSQLPerRiga(ByRef DBSys As OdbcConnection, ByVal ObjWidget As AnagWidget, ByVal ListaConf As ArrayList, ByVal ValoreY As String) As String
		Try
			Dim SQL As String

			Dim Origine As String = "SELECT"
			Dim Origine_Aggiungi As Boolean = False

			Dim From As String = "FROM"

			Dim Where As String = "WHERE (STATO IS NULL OR STATO = '')"
			Dim Where_Aggiungi As Boolean = True

			Dim GroupBy As String = "GROUP BY"
			Dim GroupBy_Aggiungi As Boolean = False

			Dim Having As String = "HAVING"
			Dim Having_Aggiungi As Boolean = False

			Dim OrderBy As String = "ORDER BY"
			Dim OrderBy_Aggiungi As Boolean = False

			'inserisco la tabella
			If (ObjWidget.Tabella & "").Trim = "" Then Throw New Exception("er_NoTabella")
			From &= " " & Utility.ValidateString((ObjWidget.Tabella & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)
			Dim CampoY As String = ""

			'loop configurazioni
			For Each elem As ConfWidget In ListaConf
				Select Case elem.Tipo
					'COLONNA - SELECT + GROUPBY

					'RIGA - SELECT
					Case TipoConf.ColX, TipoConf.ColY
						If (elem.CodFiltro & "").Trim <> "" Then
							'VALORE ESATTO
							Dim NomeAggr As String = ""
							Dim Chiave As String = RecuperaValoreCampoPerSQL(elem, NomeAggr)
							If (Chiave & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_" & elem.CodFiltro)

							Origine &= " " & (Chiave & "").Trim & ","
							GroupBy &= " " & (Chiave & "").Trim & ","
							Origine_Aggiungi = True
							GroupBy_Aggiungi = True

							'salvo il nome del campo "Y" per poterlo usare nel filtro
							If elem.Tipo = TipoConf.ColY Then CampoY = Utility.ValidateString((elem.CodFiltro & "").Trim, TelnoVan.TelnoVan.MatchType.Completo)

							'AGGIUNGO LA PARTE DI ORDINE
							Select Case elem.Ordine
								Case TelnoVan.TelnoVan.OrdinamentoSQL.[Nothing]
									OrderBy &= " " & (elem.CodFiltro & "").Trim & ","
									OrderBy_Aggiungi = True
								Case TelnoVan.TelnoVan.OrdinamentoSQL.Ascendente
									OrderBy &= " " & (elem.CodFiltro & "").Trim & " ASC,"
									OrderBy_Aggiungi = True
								Case TelnoVan.TelnoVan.OrdinamentoSQL.Discendente
									OrderBy &= " " & (elem.CodFiltro & "").Trim & " DESC,"
									OrderBy_Aggiungi = True
							End Select
						End If

					'VALORE - SELECT
					Case TipoConf.Valore
						If (elem.CodFiltro & "").Trim <> "" Then
							'recupero il valore esatto
							Dim NomeAggr As String = ""
							Dim Chiave As String = RecuperaValoreCampoPerSQL(elem, NomeAggr)
							If (Chiave & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_" & elem.CodFiltro)

							Origine &= " " & (Chiave & "").Trim & ","
							Origine_Aggiungi = True
						End If

					'FILTRO - WHERE + HAVING
					Case TipoConf.Filtro
						If (elem.CodFiltro & "").Trim <> "" Then
							'aggiungo la parte hidden che sarà usata per la creazione delle condizioni di raggruppamento
							Dim Condizione As String = ""

							'aggiungo il filtro relativo
							If (elem.Aggregata <> FunzioniAggregate.[Nothing]) AndAlso ((elem.TipoAggr & "").Trim <> "") Then
								Condizione = RecuperaValoreCampoPerSQL_Filtro_HAVING(elem)
								If (Condizione & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_Filtro_HAVING_" & elem.CodFiltro)

								'controllo se ho già messo un AND
								If Having_Aggiungi Then Having &= " AND"

								Having &= " " & (Condizione & "").Trim
								Having_Aggiungi = True
							End If

							'AGGIUNGO IL NORMALE WHERE CON GLI IN O AND CORRISPONDENTI
							If Where_Aggiungi Then
								'controllo se ho già messo un AND o un OR
								If (elem.Modalita & "").ToLower = "aggiungi" Then
									Where &= " OR"
								Else
									Where &= " AND"
								End If
							End If

							'aggiungo il filtro relativo
							Condizione = RecuperaValoreCampoPerSQL_Filtro_WHERE(elem)
							If (Condizione & "").Trim = "" Then Throw New Exception("er_RecuperaValoreCampoPerSQL_Filtro_WHERE_" & elem.CodFiltro)

							Where &= " " & (Condizione & "").Trim
							Where_Aggiungi = True
						End If
				End Select

			Next

			'controllo se ho trovato le basi di select 
			If Not Origine_Aggiungi Then Throw New Exception("er_NoSELECTFound")

			'RIMUOVO EVENTUALI VIRGOLE SOSPESE
			If (Origine & "").Trim.EndsWith(",") Then Origine = (Origine & "").TrimEnd(CChar(","))
			If (GroupBy & "").Trim.EndsWith(",") Then GroupBy = (GroupBy & "").TrimEnd(CChar(","))
			If (OrderBy & "").Trim.EndsWith(",") Then OrderBy = (OrderBy & "").TrimEnd(CChar(","))

			'compongo il sql finale
			SQL = (Origine & "").Trim & " " & (From & "").Trim
			If Where_Aggiungi Then SQL &= " " & (Where & "").Trim

			'aggiungo eventuali azioni per record specifici
			If (ObjWidget.Programma & "").Trim.ToUpper() = "GESTIONETICKET" Then
				'applico filtro sugli utenti del responsabile, IN ALTERNATIVA LO STESSO
				Dim objPegaso As New FunzioniPegasoWeb(Login)
				Dim objTempLista As Collections.ArrayList = objPegaso.RecuperaAlberoCompletoSottopostiDaResponsabile(DBSys, Login.Utente)
				If objTempLista Is Nothing Then Throw New Exception("er_RecuperaAlberoCompletoSottopostiDaResponsabile_" & Login.Utente)

				'azioni particolari sugli utenti
				Dim strFiltroUtenti As String = ""
				If Where_Aggiungi Then strFiltroUtenti &= " AND ("
				strFiltroUtenti &= " UTENTEIMMISSIONE='" & Login.Utente & "' OR UTENTICOINVOLTI LIKE '%" & Login.Utente & "%' "
				For Each UtenteLoop As String In objTempLista
					strFiltroUtenti &= " OR UTENTICOINVOLTI LIKE '%" & UtenteLoop & "%'"
				Next
				strFiltroUtenti &= ")"

				SQL &= strFiltroUtenti
			End If

			If GroupBy_Aggiungi Then SQL &= " " & (GroupBy & "").Trim
			'aggiungo filtro specifico della riga richiesta
			Dim NewValoreY As String = ValoreY
			Dim tempDate As Date = Nothing
			If Date.TryParse((ValoreY & "").Trim, tempDate) Then
				NewValoreY = tempDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
			End If
			If Having_Aggiungi Then
				SQL &= " " & (Having & "").Trim & " AND " & CampoY & " = '" & Utility.ValidateString(NewValoreY, TelnoVan.TelnoVan.MatchType.Completo) & "'"
			Else
				SQL &= " " & (Having & "").Trim & " " & CampoY & " = '" & Utility.ValidateString(NewValoreY, TelnoVan.TelnoVan.MatchType.Completo) & "'"
			End If

			If OrderBy_Aggiungi Then SQL &= " " & (OrderBy & "").Trim

			Return SQL

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return ""
		End Try
	End Function

	''' <summary>
	''' recupera la lista dei DISTINCT valori validi per il campo specifico di una tabella
	''' </summary>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaDISTINCTValoriCampoTabella(ByVal ObjWidget As AnagWidget, ByVal Campo As String, ByVal fromWidgValues As Boolean, Optional ByVal listaConf As ArrayList = Nothing) As ArrayList
		Using DBData As New System.Data.Odbc.OdbcConnection
			Try
				DBData.ConnectionString = Login.DBAziendaString
				DBData.Open()

				Dim Valore As ArrayList = RecuperaDISTINCTValoriCampoTabella(DBData, ObjWidget, Campo, fromWidgValues, listaConf)
				DBData.Close()

				Return Valore

			Catch Err As Exception
				Utility.LogRecord(Err, Login.Utente)

				'torna in caso di errore una classe vuota
				Return Nothing
			Finally
				If DBData.State <> ConnectionState.Closed Then DBData.Close()
			End Try
		End Using
	End Function

	''' <summary>
	''' recupera la lista dei DISTINCT valori validi per il campo specifico di una tabella
	''' </summary>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaDISTINCTValoriCampoTabella(ByRef DBData As OdbcConnection, ByVal ObjWidget As AnagWidget, ByVal Campo As String, ByVal fromWidgValues As Boolean, Optional ByVal listaConf As ArrayList = Nothing) As ArrayList
		Try
			Return RecuperaDISTINCTValoriCampoTabella(DBData, Nothing, ObjWidget, Campo, fromWidgValues, listaConf)

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera la lista dei DISTINCT valori validi per il campo specifico di una tabella
	''' </summary>
	''' <param name="Campo"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaDISTINCTValoriCampoTabella(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjWidget As AnagWidget, ByVal Campo As String, ByVal fromWidgValues As Boolean, Optional ByVal listaConf As ArrayList = Nothing) As ArrayList
		Try
			Dim NuovaSQLTabella As String = ObjWidget.Tabella
			'se sono una lista ricavata da conf widg aggiusto comunque la select
			If fromWidgValues AndAlso Not listaConf Is Nothing Then
				NuovaSQLTabella = ComponiSQL(ObjWidget, listaConf, True)
				If (NuovaSQLTabella & "").Trim = "" Then Throw New Exception("er_ComponiSQL_" & ObjWidget.Tabella)
			End If

			Dim CampoSQL As String = NomeCampoSQL(Campo)
			Dim SQL As String = "SELECT DISTINCT TB." & CampoSQL
			SQL &= " FROM (" & NuovaSQLTabella & ") AS TB"
			If Not fromWidgValues OrElse listaConf Is Nothing Then
				SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
			End If
			If Not fromWidgValues OrElse listaConf Is Nothing Then
				SQL &= " AND NOT TB." & CampoSQL & " IS NULL"
			Else
				SQL &= " WHERE NOT TB." & CampoSQL & " IS NULL"
			End If

			Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQL)
			If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			'aggiungo il valore alla lista se non è gia presente
			Dim objListaTemp As New ArrayList

			While RigheDati.MoveNext
				'controllo il valore
				If Not objListaTemp.Contains(RigheDati.Current(Campo)) Then
					objListaTemp.Add(RigheDati.Current(Campo))
				End If
			End While

			RecuperaDISTINCTValoriCampoTabella = objListaTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una classe vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' restituisce la formula associata al campo e alla relativa aggregazione
	''' </summary>
	''' <param name="conf"></param>
	''' <param name="NomeAggr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaValoreCampoPerSQL(ByVal conf As ConfWidget, Optional ByRef NomeAggr As String = "") As String
		Try
			Dim strTemp As String = ""
			Dim strCampo As String = (conf.CodFiltro & "").Trim
			If (strCampo & "").Trim.ToUpper = "(ALL)" Then
				strCampo = "*"
			Else
				strCampo = NomeCampoSQL(strCampo)
			End If

			Select Case conf.Aggregata
				Case FunzioniAggregate.[Nothing]
					strTemp = (strCampo & "").Trim
				Case FunzioniAggregate.COUNT
					strTemp = "COUNT(" & (strCampo & "").Trim & ") AS AGGR"

				Case FunzioniAggregate.COUNT_DISTINCT
					strTemp = "COUNT(DISTINCT " & (strCampo & "").Trim & ") AS AGGR"

				Case FunzioniAggregate.MAX
					strTemp = "MAX(" & (strCampo & "").Trim & ") AS AGGR"

				Case FunzioniAggregate.MIN
					strTemp = "MIN(" & (strCampo & "").Trim & ") AS AGGR"

				Case FunzioniAggregate.AVG
					strTemp = "AVG(" & (strCampo & "").Trim & ") AS AGGR"

				Case FunzioniAggregate.SUM
					strTemp = "SUM(" & (strCampo & "").Trim & ") AS AGGR"
			End Select

			'salvo il nome della aggregazione
			If conf.Aggregata <> FunzioniAggregate.[Nothing] Then NomeAggr = "AGGR"

			Return strTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return ""
		End Try
	End Function

	''' <summary>
	'''  restituisce la formula associata al campo e al tipo di filtro
	''' </summary>
	''' <param name="conf"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaValoreCampoPerSQL_Filtro_WHERE(ByVal conf As ConfWidget) As String
		Try
			'VALUTO LA MODALITA DI FILTRO
			Dim strTemp As String = ""
			Dim strCampo As String = NomeCampoSQL(conf.CodFiltro)

			Select Case (conf.Modalita & "").Trim.ToLower
				Case "uguale", "="
					'valore 1 possibilmente in aggiunta
					strTemp = strCampo & " = '" & (conf.Valore1 & "").Trim.Replace("'", "''") & "'"
				Case ">"
					strTemp = strCampo & " > " & ValoreConfrontoSQL(conf.Valore1)
				Case ">="
					strTemp = strCampo & " >= " & ValoreConfrontoSQL(conf.Valore1)
				Case "<"
					strTemp = strCampo & " < " & ValoreConfrontoSQL(conf.Valore1)
				Case "<="
					strTemp = strCampo & " <= " & ValoreConfrontoSQL(conf.Valore1)
				Case "daa"
					strTemp = strCampo & " >= '" & (conf.Valore1 & "").Trim.Replace("'", "''") & "'"
					strTemp &= " AND " & strCampo & " <= '" & (conf.Valore2 & "").Trim.Replace("'", "''") & "'"
				Case "like"
					strTemp = strCampo & " LIKE '%" & (conf.Valore1 & "").Trim.Replace("'", "''") & "%'"
				Case "multi"
					strTemp = strCampo & " IN ('" & (conf.Valore1 & "").Trim.Replace("'", "''").Replace(",", "','") & "')"
				Case "escludi"
					strTemp = strCampo & " NOT IN ('" & (conf.Valore1 & "").Trim.Replace("'", "''").Replace(",", "','") & "')"

				'IMPLEMENTAZIONI PER IL WIDGET RIEPILOGO TICKET 
				Case "aggiungi"
					strTemp = strCampo & " IN ('" & (conf.Valore1 & "").Trim.Replace("'", "''").Replace(",", "','") & "')"

			End Select

			'aggiungo eventuali valori "#|OGGI|#" con il giorno corrente
			If strTemp.IndexOf(SqlOggi) <> -1 Then
				strTemp = strTemp.Replace(SqlOggi, Date.Today.ToString("yyyyMMdd"))
			End If

			Return strTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return ""
		End Try
	End Function

	''' <summary>
	'''  restituisce la formula associata al campo e al tipo di filtro
	''' </summary>
	''' <param name="conf"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaValoreCampoPerSQL_Filtro_HAVING(ByVal conf As ConfWidget) As String
		Try
			'VALUTO LA MODALITA DI FILTRO
			Dim strTemp As String = ""

			If conf.Aggregata <> FunzioniAggregate.[Nothing] AndAlso ((conf.TipoAggr & "").Trim <> "") Then
				strTemp = (RecuperaValoreCampoPerSQL(conf) & "").Replace(" AS AGGR", "").Trim & " " & (conf.TipoAggr & "").Trim & " " & (conf.ValoreAggr & "").Trim.Replace(",", ".")
			End If

			'aggiungo eventuali valori "#|OGGI|#" con il giorno corrente
			If strTemp.IndexOf(SqlOggi) <> -1 Then
				strTemp = strTemp.Replace(SqlOggi, Date.Today.ToString("yyyyMMdd"))
			End If

			Return strTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return ""
		End Try
	End Function


	''' <summary>
	''' restituisce il nome del campo verificando che sia un identificatore
	''' </summary>
	Private Function NomeCampoSQL(ByVal Campo As String) As String
		Dim strCampo As String = (Campo & "").Trim
		If strCampo = "" Then Throw New Exception("er_NomeCampoVuoto")
		For Each c As Char In strCampo
			If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c) Then Throw New Exception("er_NomeCampo_" & strCampo)
		Next
		Return strCampo
	End Function

	''' <summary>
	''' restituisce il valore di confronto come numero o come stringa tra apici
	''' </summary>
	Private Function ValoreConfrontoSQL(ByVal Valore As String) As String
		Dim strValore As String = (Valore & "").Trim
		Dim numTemp As Decimal
		If Decimal.TryParse(strValore.Replace(",", "."), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, numTemp) Then
			Return numTemp.ToString(System.Globalization.CultureInfo.InvariantCulture)
		End If
		Return "'" & strValore.Replace("'", "''") & "'"
	End Function


	'***************************************************************************************
	' METODI - PUBBLICI - GENERICI PER FUNZIONAMENTO
	'***************************************************************************************


	''' <summary>
	''' crea la codifica HashTable per una Enum popolandola con i valori
	''' </summary>
	''' <param name="EnumStr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaHashEnum(ByVal EnumStr As String) As Collections.Hashtable
		Try
			Dim Tipo As Type = RecuperaTipoEnum((EnumStr & "").Trim)
			If Tipo Is Nothing Then Throw New Exception("er_RecuperaTipoEnum_" & EnumStr)

			'tutto per loop
			Dim Risultato As System.Array = System.Enum.GetValues(Tipo)
			Dim Oggetto As New Collections.Hashtable
			Dim StrTemp As String = ""

			For Each Valore As Integer In Risultato
				StrTemp = System.Enum.GetName(Tipo, Valore)
				If (StrTemp & "").Trim = "" Then Throw New Exception("er_System.Enum.GetName_" & Tipo.ToString & "_" & Valore)

				'aggiungo il valore solo se non presente
				If Not Oggetto.ContainsKey(Valore) Then Oggetto.Add(Valore, StrTemp)
			Next

			Return Oggetto

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' recupera il tipo enumerativo specificato
	''' </summary>
	''' <param name="EnumStr"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function RecuperaTipoEnum(ByVal EnumStr As String) As Type
		Try
			If (EnumStr & "").Trim = "" Then Throw New Exception("er_EnumStrVuoto")
			If (EnumStr & "").Trim.IndexOf("+") = -1 Then
				Dim indice As Integer = EnumStr.LastIndexOf(".")
				If indice <> -1 Then
					EnumStr = EnumStr.Remove(indice, 1).Insert(indice, "+")
				End If

			End If
			Dim Tipo As Type = Type.GetType(EnumStr)

			Return Tipo

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' restituisce la chiave di una enumerativa dato il gli hash ed il valore
	''' </summary>
	''' <param name="h"></param>
	''' <param name="v"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaChiaveDaValoreHash(ByVal h As Collections.Hashtable, ByVal v As String) As String
		Try
			Dim strTemp As String = Nothing

			If h.ContainsValue(v) Then
				Dim ChiaviLoop As IDictionaryEnumerator = h.GetEnumerator()
				While ChiaviLoop.MoveNext
					Dim Elem As Collections.DictionaryEntry = CType(ChiaviLoop.Current, Collections.DictionaryEntry)

					If strTemp Is Nothing AndAlso (Elem.Value & "").Trim = (v & "").Trim Then
						strTemp = CStr(Elem.Key)
						Exit While
					End If
				End While
			End If

			Return strTemp

		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			'torna in caso di errore una cosa vuota
			Return Nothing
		End Try
	End Function

End Class
