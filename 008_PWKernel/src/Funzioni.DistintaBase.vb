Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.ConversioneDati
Imports TelnoVan.TelnoVan.ReportMake
Imports Ionic.Zip

Partial Public Class FunzioniDistintaBase

#Region "Strutture"

#Region "dt_distin_psc"

	''' <summary>
	''' Definizione Distinta Base pseudorecord
	''' </summary>
	''' <remarks></remarks>
	Public Structure DefinizioneDistintaBaseAlternativa
		Public Padre As String									' Codice del padre
		Public Codice As String									' Codice del figlio
		Public Sequenza As Integer								' Sequenza
		Public DataInizio As Integer							' Data inizio validità
		Public DataFine As Integer								' Data fine validità
		Public Coefficiente As Decimal							' Coefficiente di impiego per unità di misura di prodotto finito
		Public Formula As String								' (NON USATO) Formula di impiego valida soltanto in fase di caricamento ordini produzione
		Public Recupero As Boolean								' Indica se il componente a causa di uno scarto può essere recuperato senza produrre nuove fasi (NON USATO) 
		Public Scarto As Decimal								' (NON USATO) Percentuale di scarto da non prendere in considerazione ai fini dell'impegno del componente
		Public FaseProduzioneAssociata As String				' In controllo di produzione, nel magazzino lavorazione il componente viene impegnato a livello di fase di produzione
		Public LineaProduzione As String						' Linea di produzione associata
		Public ImpegnaSotto As Boolean							' In caso di sottoscorta, viene gestita la composizione del componente. 
		Public Escludi As Boolean								' Usato in preventivazione, indica che il componente deve essere escluso dalla preventivazione 
		Public Alternativa As Boolean							' In preventivazione, solo una tra le alternative viene preventivata
	End Structure

#End Region

#Region "dt_distin"

	''' <summary>
	''' Distinta Base pseudorecord
	''' </summary>
	''' <remarks></remarks>
	Public Structure DistintaBase
		Public Padre As String									' Codice del padre
		Public Codice As String									' Codice del figlio
		Public Sequenza As Integer								' Sequenza
		Public DataInizio As Integer							' Data inizio validità
		Public DataFine As Integer								' Data fine validità
		Public Coefficiente As Decimal							' Coefficiente di impiego per unità di misura di prodotto finito
		Public Formula As String								' (NON USATO) Formula di impiego valida soltanto in fase di caricamento ordini produzione
		Public Recupero As Boolean								' Indica se il componente a causa di uno scarto può essere recuperato senza produrre nuove fasi (NON USATO) 
		Public Scarto As Decimal								' (NON USATO) Percentuale di scarto da non prendere in considerazione ai fini dell'impegno del componente
		Public FaseProduzioneAssociata As String				' In controllo di produzione, nel magazzino lavorazione il componente viene impegnato a livello di fase di produzione
	End Structure

#End Region

	''' <summary>
	''' Parametri analizza scarti distinta pseudorecord
	''' </summary>
	''' <remarks></remarks>
	Public Structure ParametriAnalizzaScartiDistinta
		''' <summary>
		''' One default scrap action is stored per parent, child and production line in
		''' dt_distin_psc.
		''' </summary>
		Public Padre As String
		Public Codice As String
		Public LineaProduzione As String
		Public AzioneScartiDefault As String
	End Structure

#End Region

#Region "Inserimento e modifica ParametriAnalizzaScartiDistinta"

	''' <summary>
	''' Inserisce un nuovo record ParametriAnalizzaScartiDistinta
	''' </summary>
	''' <param name="CodicePadre"></param>
	''' <param name="CodiceFiglio"></param>
	''' <param name="LineaProduzione"></param>
	''' <param name="AzioneScartiDefault"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciParametriAnalizzaScartiDistinta(ByVal CodicePadre As String, _
														  ByVal CodiceFiglio As String, _
														  ByVal LineaProduzione As String, _
														  ByVal AzioneScartiDefault As String) As Boolean

		Dim DBData As New Odbc.OdbcConnection
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try

			' Apertura database & transazione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			' The shared overload does all the work inside this transaction. When it fails, the
			' exception thrown here logs the failure a second time and leads to the rollback.
			DBDataTran = DBData.BeginTransaction

			' Inserimento record
			If Not InserisciParametriAnalizzaScartiDistinta(DBData, DBDataTran, _
				CodicePadre, CodiceFiglio, LineaProduzione, AzioneScartiDefault) Then Throw New Exception("er_InserisciParametriAnalizzaScartiDistinta")

			' Accettazione transazione
			DBDataTran.Commit()
			DBData.Close()
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			' The transaction is still Nothing when Open or BeginTransaction failed, and then
			' there is nothing to roll back.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False

		Finally

			' This closes the connection only when an exception skipped the Close above. On
			' success it is already closed.
			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function

	''' <summary>
	''' Inserisce un nuovo record ParametriAnalizzaScartiDistinta
	''' </summary>
	''' <param name="DBdata"></param>
	''' <param name="DBdataTran"></param>
	''' <param name="CodicePadre"></param>
	''' <param name="CodiceFiglio"></param>
	''' <param name="LineaProduzione"></param>
	''' <param name="AzioneScartiDefault"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function InserisciParametriAnalizzaScartiDistinta(ByRef DBdata As Odbc.OdbcConnection, _
														  ByRef DBdataTran As Odbc.OdbcTransaction, _
														  ByVal CodicePadre As String, _
														  ByVal CodiceFiglio As String, _
														  ByVal LineaProduzione As String, _
														  ByVal AzioneScartiDefault As String) As Boolean

		' This overload works on a connection and transaction it does not own. It logs its own
		' failure and returns False instead of throwing.
		Try

			' Inserimento record
			Dim SQL As String = "INSERT INTO dt_distin_psc (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
			SQL &= "PADRE,CODICE,LINEAPRODUZIONE,AZIONESCARTIDEFAULT)"
			' A new row starts with INUSE 0 and blank lock fields. User and company come from the
			' login. Appending an empty string turns Nothing into "" before escaping.
			SQL &= " VALUES(0,'','','" & Utility.ValidateString(Login.Utente & "", MatchType.StringaSQL) & "','','" & Utility.ValidateString(Login.Azienda & "", MatchType.StringaSQL) & "','',"
			SQL &= "'" & Utility.ValidateString(CodicePadre, MatchType.StringaSQL) & "',"
			SQL &= "'" & Utility.ValidateString(CodiceFiglio, MatchType.StringaSQL) & "',"
			SQL &= "'" & Utility.ValidateString(LineaProduzione & "", MatchType.StringaSQL) & "',"
			SQL &= "'" & Utility.ValidateString(AzioneScartiDefault & "", MatchType.StringaSQL) & "')"
			Dim OdbcCmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
			' The insert must report exactly one row. Any other count is logged and returned as
			' False, leaving rollback to the owner of the transaction.
			If OdbcCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciParametriAnalizzaScartiDistinta")

			' Comando esplicito
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try

	End Function

	''' <summary>
	''' Modifica un record ParametriAnalizzaScartiDistinta
	''' </summary>
	''' <param name="CodicePadre"></param>
	''' <param name="CodiceFiglio"></param>
	''' <param name="LineaProduzione"></param>
	''' <param name="AzioneScartiDefault"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ModificaParametriAnalizzaScartiDistinta(ByVal CodicePadre As String, _
														  ByVal CodiceFiglio As String, _
														  ByVal LineaProduzione As String, _
														  ByVal AzioneScartiDefault As String) As Boolean

		Dim DBData As New Odbc.OdbcConnection
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try

			' Apertura database & transazione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBDataTran = DBData.BeginTransaction

			' Modifica record
			If Not ModificaParametriAnalizzaScartiDistinta(DBData, DBDataTran, _
				CodicePadre, CodiceFiglio, LineaProduzione, AzioneScartiDefault) Then Throw New Exception("er_ModificaParametriAnalizzaScartiDistinta")

			' Accettazione transazione
			DBDataTran.Commit()
			DBData.Close()
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			' The rollback runs only when BeginTransaction was reached.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function

	''' <summary>
	''' Modifica un record ParametriAnalizzaScartiDistinta
	''' </summary>
	''' <param name="DBdata"></param>
	''' <param name="DBdataTran"></param>
	''' <param name="CodicePadre"></param>
	''' <param name="CodiceFiglio"></param>
	''' <param name="LineaProduzione"></param>
	''' <param name="AzioneScartiDefault"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ModificaParametriAnalizzaScartiDistinta(ByRef DBdata As Odbc.OdbcConnection, _
														  ByRef DBdataTran As Odbc.OdbcTransaction, _
														  ByVal CodicePadre As String, _
														  ByVal CodiceFiglio As String, _
														  ByVal LineaProduzione As String, _
														  ByVal AzioneScartiDefault As String) As Boolean

		' A blank action means the setting should be dropped. A non-blank action is inserted when
		' no stored row matches, and updated in place otherwise. All of it runs in the caller's
		' transaction, which this method never commits or rolls back.
		Try

			' Lettura Parametri Analizza Scarti
			Dim ParamAnalizzaScarti As ParametriAnalizzaScartiDistinta = RecuperaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, CodicePadre, CodiceFiglio, LineaProduzione)

			' Aggiornamento Parametri Analizza Scarti
			If (AzioneScartiDefault & "").Trim = "" Then

				' Verifica presenza Record
				If (ParamAnalizzaScarti.Codice & "").Trim <> "" OrElse _
					(ParamAnalizzaScarti.LineaProduzione & "").Trim = LineaProduzione Then

					' Cancellazione record
					If Not EliminaParametriAnalizzaScartiDistinta(DBdata, DBdataTran, CodicePadre, CodiceFiglio, LineaProduzione) Then _
						Throw New Exception("er_EliminaParametriAnalizzaScartiDistinta")

				End If

			Else

				' A row read back with a blank child code, or with a different production line,
				' counts as absent, so a new row is inserted instead of updated.
				If (ParamAnalizzaScarti.Codice & "").Trim = "" OrElse _
					(ParamAnalizzaScarti.LineaProduzione & "").Trim <> LineaProduzione Then

					' Inserimento record
					If Not InserisciParametriAnalizzaScartiDistinta(DBdata, DBdataTran, CodicePadre, CodiceFiglio, _
								LineaProduzione, AzioneScartiDefault) Then Throw New Exception("er_InserisciParametriAnalizzaScartiDistinta")

				Else

					' Modifica record
					Dim SQL As String = "UPDATE dt_distin_psc"
					' PWDATA takes the database's clock rather than the client's. The insert
					' leaves it to the table.
					SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
					SQL &= " PWUTENTE='" & Utility.ValidateString(Login.Utente & "", MatchType.StringaSQL) & "',"
					' The update records the current application in PWPROGRAMMA, while the insert
					' writes it blank.
					SQL &= " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.StringaSQL) & "',"
					SQL &= " AZIONESCARTIDEFAULT='" & Utility.ValidateString(AzioneScartiDefault & "", MatchType.StringaSQL) & "'"
					' Parent, child and production line together identify the row, matching the
					' key used by the read and the delete.
					SQL &= " WHERE PADRE='" & Utility.ValidateString(CodicePadre, MatchType.StringaSQL) & "'"
					SQL &= " AND CODICE='" & Utility.ValidateString(CodiceFiglio, MatchType.StringaSQL) & "'"
					SQL &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione, MatchType.StringaSQL) & "'"
					Dim OdbcCmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
					' Exactly one row must change. Zero or several rows make the call return
					' False, and the public overload then rolls back.
					If OdbcCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaParametriAnalizzaScartiDistinta")

				End If

			End If

			' Comando esplicito
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try

	End Function

#End Region

#Region "Cancellazione ParametriAnalizzaScartiDistinta"

	''' <summary>
	''' Elimina un record ParametriAnalizzaScartiDistinta
	''' </summary>
	''' <param name="CodicePadre"></param>
	''' <param name="CodiceFiglio"></param>
	''' <param name="LineaProduzione"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaParametriAnalizzaScartiDistinta(ByVal CodicePadre As String, _
									   ByVal CodiceFiglio As String, _
									   ByVal LineaProduzione As String) As Boolean

		Dim DBData As New Odbc.OdbcConnection
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try

			' Apertura database & transazione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBDataTran = DBData.BeginTransaction

			' Cancellazione record
			If Not EliminaParametriAnalizzaScartiDistinta(DBData, DBDataTran, CodicePadre, CodiceFiglio, LineaProduzione) Then _
				Throw New Exception("er_EliminaParametriAnalizzaScartiDistinta")

			' Accettazione transazione
			DBDataTran.Commit()
			DBData.Close()
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			' The rollback runs only when BeginTransaction was reached. A failed Open leaves no
			' transaction behind.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function

	''' <summary>
	''' Cancella il record ParametriAnalizzaScartiDistinta 
	''' </summary>
	''' <param name="DBdata"></param>
	''' <param name="DBdataTran"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EliminaParametriAnalizzaScartiDistinta(ByRef DBdata As Odbc.OdbcConnection, _
									   ByRef DBdataTran As Odbc.OdbcTransaction, _
									   ByVal CodicePadre As String, _
									   ByVal CodiceFiglio As String, _
									   ByVal LineaProduzione As String) As Boolean

		Try

			' Cancellazione record
			Dim SQLWhere As New Specialized.StringCollection
			' These three escaped conditions identify the row, the same key the update uses.
			SQLWhere.Add("PADRE='" & Utility.ValidateString(CodicePadre, MatchType.StringaSQL) & "'")
			SQLWhere.Add("CODICE='" & Utility.ValidateString(CodiceFiglio, MatchType.StringaSQL) & "'")
			SQLWhere.Add("LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione, MatchType.StringaSQL) & "'")
			' More than one deleted row, or the error value -1, counts as an error. Zero rows is
			' accepted, so deleting a setting that does not exist still succeeds.
			Dim Righe As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_distin_psc", SQLWhere, True)
			If Righe > 1 OrElse Righe < 0 Then _
				Throw New Exception("er_DeleteRecord")

			' Comando esplicito
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try

	End Function

#End Region

End Class
