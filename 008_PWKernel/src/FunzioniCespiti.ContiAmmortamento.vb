' Reads the general and depreciation account codes of fixed asset categories, builds the
' description of a depreciation entry, and inserts or updates depreciation rows in
' an_prod_cesp_ammo. Each operation is layered as overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection and passes Nothing as transaction, and the
' deepest takes connection plus optional transaction and does the work. Lookups by asset code load
' the asset through PrelevaCespite and then delegate to the lookup by category. Errors are never
' rethrown: they go to Utility.LogRecord and become sentinel results such as "", -1, False or
' "er_recuperadescrizioneammortamento".
Imports TelnoVan
Imports System
Imports System.Data.Odbc
Imports Siberix.Report

Partial Public Class FunzioniCespiti

	''' <summary>
	''' Opens a private connection only for this lookup and returns "" on any failure, including an
	''' empty category or no matching row, since the inner overload logs and returns "" too.
	''' </summary>
	Public Function RecuperaContoContDaCategCespite(ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Dim DBdata As New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			Dim RetVal As String = RecuperaContoContDaCategCespite(DBdata, Nothing, CategoriaContabile, UsaDitta)

			' Closing here covers the normal path; the Finally block closes again only when an
			' exception left the connection open, for example after a failed query.
			DBdata.Close()

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Runs on the caller's open connection with no transaction, so the command is not enlisted in
	''' any pending transaction the caller may hold.
	''' </summary>
	Public Function RecuperaContoContDaCategCespite(ByRef DBdata As OdbcConnection, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Try
			Return RecuperaContoContDaCategCespite(DBdata, Nothing, CategoriaContabile, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Core lookup of CODCONTOCONTA by category code; the command joins DBdataTran only when one is
	''' supplied, which lets callers read inside their own uncommitted work.
	''' </summary>
	Public Function RecuperaContoContDaCategCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Try
			' An empty category is rejected before touching the database; the thrown text is only
			' logged, so the caller still sees "" as for a missing row.
			If CategoriaContabile = "" Then Throw New Exception("er_CategoriaContabile_RecuperaContoContDaCategCespite")

			Dim strSQL As String = "SELECT CODCONTOCONTA FROM an_ces_catco WHERE"
			' With UsaDitta a row matches if it belongs to the current company or has no company
			' at all; if both exist, there is no ORDER BY, so ExecuteScalar takes whichever row
			' the database returns first.
			If UsaDitta = True Then strSQL &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
			strSQL &= "  CODICE=?"

			Dim myCMD As OdbcCommand = Nothing
			If DBdataTran Is Nothing Then
				myCMD = New Odbc.OdbcCommand(strSQL, DBdata)
			Else
				myCMD = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			End If
			' ODBC binds "?" markers by position, not by name, so this parameter must be added
			' before @Codice and only when the DITTA clause was appended; Login.Azienda & "" turns
			' Nothing into "".
			If UsaDitta = True Then myCMD.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
			myCMD.Parameters.AddWithValue("@Codice", CategoriaContabile)

			' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null;
			' VB concatenation with "" turns both into "", so "not found" and "no account set"
			' look the same. A value like " 123 " comes back as "123".
			Dim RetVal As String = (myCMD.ExecuteScalar() & "").Trim

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Same connection handling as the general-account wrapper, but for the depreciation account.
	''' </summary>
	Public Function RecuperaContoAmmortamentoDaCategCespite(ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Dim DBdata As New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			Dim RetVal As String = RecuperaContoAmmortamentoDaCategCespite(DBdata, Nothing, CategoriaContabile, UsaDitta)

			DBdata.Close()

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	Public Function RecuperaContoAmmortamentoDaCategCespite(ByRef DBdata As OdbcConnection, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Try
			Return RecuperaContoAmmortamentoDaCategCespite(DBdata, Nothing, CategoriaContabile, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Mirrors the general-account lookup but reads CODCONTOCONTAAMM; the same company rule,
	''' parameter order and "" results apply.
	''' </summary>
	Public Function RecuperaContoAmmortamentoDaCategCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CategoriaContabile As String, ByVal UsaDitta As Boolean) As String
		Try
			If CategoriaContabile = "" Then Throw New Exception("er_CategoriaContabile_RecuperaContoContDaCategCespite")

			Dim strSQL As String = "SELECT CODCONTOCONTAAMM FROM an_ces_catco WHERE"
			If UsaDitta = True Then strSQL &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
			strSQL &= " CODICE=?"

			Dim myCMD As Odbc.OdbcCommand = Nothing
			If DBdataTran Is Nothing Then
				myCMD = New Odbc.OdbcCommand(strSQL, DBdata)
			Else
				myCMD = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
			End If
			' Positional binding again: DITTA must precede CODICE in both the SQL text and the
			' parameter list.
			If UsaDitta = True Then myCMD.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
			myCMD.Parameters.AddWithValue("@Codice", CategoriaContabile)

			Dim RetVal As String = (myCMD.ExecuteScalar() & "").Trim

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Resolves an asset code to its general account by loading the asset and reading its category,
	''' all on one private connection.
	''' </summary>
	Public Function RecuperaContoContDaCespite(ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Dim DBdata As New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			Dim RetVal As String = RecuperaContoContDaCespite(DBdata, Nothing, CodCespite, UsaDitta)

			DBdata.Close()

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	Public Function RecuperaContoContDaCespite(ByRef DBdata As OdbcConnection, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			Return RecuperaContoContDaCespite(DBdata, Nothing, CodCespite, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return -1
		End Try
	End Function

	''' <summary>
	''' Loads the asset record with notes in TextBox mode, then hands the object to the overload
	''' below so the checks and the category lookup live in one place.
	''' </summary>
	Public Function RecuperaContoContDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			Dim Cespite As FunzioniCespiti.Cespite = PrelevaCespite(DBdata, DBdataTran, CodCespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

			Return RecuperaContoContDaCespite(DBdata, DBdataTran, Cespite, CodCespite, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Accepts an already loaded asset so callers holding it avoid a second read; CodCespite is
	''' used only in error messages. An empty CodiceProdotto is treated as "flagged as asset but no
	''' asset data", and an empty category also fails; both end as "".
	''' </summary>
	Public Function RecuperaContoContDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCespite As Cespite, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			If ObjCespite.CodiceProdotto = "" Then Throw New Exception("FLAGGATO COME CESPITE, MA SENZA DATI CESPITE: " & CodCespite & "_Da RecuperaContoContDaCespite")
			If ObjCespite.CategoriaContabile = "" Then Throw New Exception("IL CESPITE NON HA LA CATEGORIA CONTABILE " & CodCespite & "_Da RecuperaContoContDaCespite")

			Return RecuperaContoContDaCategCespite(DBdata, DBdataTran, ObjCespite.CategoriaContabile, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Depreciation-account counterpart of the asset-code lookup, with its own connection.
	''' </summary>
	Public Function RecuperaContoAmmortamentoDaCespite(ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Dim DBdata As New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			Dim RetVal As String = RecuperaContoAmmortamentoDaCespite(DBdata, Nothing, CodCespite, UsaDitta)

			DBdata.Close()

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	Public Function RecuperaContoAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			Return RecuperaContoAmmortamentoDaCespite(DBdata, Nothing, CodCespite, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return -1
		End Try
	End Function

	''' <summary>
	''' Loads the asset, then delegates to the object overload, which checks it and resolves the
	''' category's depreciation account.
	''' </summary>
	Public Function RecuperaContoAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			Dim Cespite As FunzioniCespiti.Cespite = PrelevaCespite(DBdata, DBdataTran, CodCespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

			Return RecuperaContoAmmortamentoDaCespite(DBdata, DBdataTran, Cespite, CodCespite, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Same two checks as the general-account version; the result is the category's
	''' CODCONTOCONTAAMM, or "" after logging.
	''' </summary>
	Public Function RecuperaContoAmmortamentoDaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCespite As Cespite, ByVal CodCespite As String, ByVal UsaDitta As Boolean) As String
		Try
			If ObjCespite.CodiceProdotto = "" Then Throw New Exception("FLAGGATO COME CESPITE, MA SENZA DATI CESPITE: " & CodCespite & "_Da RecuperaContoContDaCespite")
			If ObjCespite.CategoriaContabile = "" Then Throw New Exception("IL CESPITE NON HA LA CATEGORIA CONTABILE " & CodCespite & "_Da RecuperaContoContDaCespite")

			Return RecuperaContoAmmortamentoDaCategCespite(DBdata, DBdataTran, ObjCespite.CategoriaContabile, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return ""
		End Try
	End Function

	''' <summary>
	''' Unlike the account lookups, failure returns the fixed text
	''' "er_recuperadescrizioneammortamento", not "", so callers must compare against that string to
	''' detect errors.
	''' </summary>
	Public Function RecuperaDescrizioneAmmortamento(ByVal Componente As String, ByVal Cespite As String, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As String
		Dim DBdata As New Odbc.OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			Dim RetVal As String = RecuperaDescrizioneAmmortamento(DBdata, Nothing, Componente, Cespite, ChiaveCostoFattura, UsaDitta)

			DBdata.Close()

			Return RetVal
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return "er_recuperadescrizioneammortamento"
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	Public Function RecuperaDescrizioneAmmortamento(ByRef DBdata As OdbcConnection, ByVal Componente As String, ByVal Cespite As String, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As String
		Try
			Return RecuperaDescrizioneAmmortamento(DBdata, Nothing, Componente, Cespite, ChiaveCostoFattura, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return "er_recuperadescrizioneammortamento"
		End Try
	End Function

	''' <summary>
	''' Builds the description by precedence: an automatic invoice-less cost with a note returns
	''' that note as-is; otherwise the component's description, then the asset's. A ContoLavoro cost
	''' adds the "Manutenzione: " prefix, e.g. component with DescCespite "Motore" gives
	''' "Manutenzione: Motore".
	''' </summary>
	Public Function RecuperaDescrizioneAmmortamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Componente As String, ByVal Cespite As String, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As String
		Try
			Dim DescrizioneComponente As String = ""
			Dim DescrizioneCespite As String = ""
			Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
			Dim ObjProdottoComponente As New FunzioniProdotti.Prodotto
			Dim ObjProdottoCespite As New FunzioniProdotti.Prodotto
			Dim ObjCespItem As New FunzioniCespiti.Cespite
			Dim PrefMsg As String = ""

			' A cost key of zero or less skips the cost record entirely, so no note shortcut and
			' no prefix apply.
			If ChiaveCostoFattura > 0 Then
				Dim ObjCostoFattura As FunzioniCespiti.CostoFattura = RecuperaCostoFattura(DBdata, DBdataTran, ChiaveCostoFattura, UsaDitta)
				' A returned cost with Chiave <= 0 is taken as not found and turns the whole call
				' into the error string.
				If ObjCostoFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaCostoFattura_" & ChiaveCostoFattura)

				' This early return bypasses PrefMsg and both description lookups; all three
				' conditions must hold, so a manual cost or an empty note falls through.
				If ObjCostoFattura.ChiaveFattura = 0 AndAlso ObjCostoFattura.Manuale = FunzioniCespiti.TipoCostoManuale.Automatico AndAlso ObjCostoFattura.Nota <> "" Then
					Return ObjCostoFattura.Nota
				End If

				If ObjCostoFattura.TipoCosto = FunzioniCespiti.TipoCosto.ContoLavoro Then PrefMsg = "Manutenzione: "
			End If

			' When component and asset are the same code, the component step is skipped and the
			' asset's own description is used below.
			If Cespite <> Componente Then
				ObjCespItem = PrelevaCespite(DBdata, DBdataTran, Componente, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
				' The asset's own description wins; the product description is only the fallback
				' when DescCespite is Nothing or empty.
				If Not ObjCespItem.DescCespite Is Nothing AndAlso ObjCespItem.DescCespite <> "" Then
					DescrizioneComponente = ObjCespItem.DescCespite
				Else
					ObjProdottoComponente = ObjFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, Componente, False, False)
					' A missing product (empty Codice) aborts with the error string instead of
					' falling back to the asset's description.
					If ObjProdottoComponente.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & Componente)

					DescrizioneComponente = ObjProdottoComponente.Descrizione
				End If
			End If

			' If the component resolved to an empty description, control falls through to the
			' asset lookup, so the asset's text is used instead.
			If DescrizioneComponente <> "" Then Return PrefMsg & DescrizioneComponente

			' Reuses ObjCespItem, overwriting any component data loaded above.
			ObjCespItem = PrelevaCespite(DBdata, DBdataTran, Cespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
			If Not ObjCespItem.DescCespite Is Nothing AndAlso ObjCespItem.DescCespite <> "" Then
				DescrizioneCespite = ObjCespItem.DescCespite
			Else
				ObjProdottoCespite = ObjFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, Cespite, False, False)
				' Here too a missing product yields the error string rather than an empty
				' description.
				If ObjProdottoCespite.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & Cespite)

				DescrizioneCespite = ObjProdottoCespite.Descrizione
			End If

			Return PrefMsg & DescrizioneCespite
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return "er_recuperadescrizioneammortamento"
		End Try
	End Function

	''' <summary>
	''' Wraps the insert and the follow-up asset update in one transaction so both commit or both
	''' roll back; returns the new key, or -1.
	''' </summary>
	Public Function InserisciAmmortamento(ByVal ChiaveAmmoOrigine As Integer, ByVal ChiaveCostoFattura As Integer, ByVal Descrizione As String, ByVal Cespite As String, ByVal Componente As String, ByVal Anno As Integer, ByVal AnnoCosto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreAmmortamento As Decimal, ByVal ValoreFondo As Decimal, ByVal ValoreResiduo As Decimal, _
															ByVal ValoreResiduoAnnoPrecedente As Decimal, _
															ByVal PercentualeAmmortamento As Decimal, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As Integer
		Dim DBData As New System.Data.Odbc.OdbcConnection
		Dim DBTran As OdbcTransaction = Nothing

		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBTran = DBData.BeginTransaction

			Dim TmpChiave As Integer = InserisciAmmortamento(DBData, DBTran, ChiaveAmmoOrigine, ChiaveCostoFattura, Descrizione, Cespite, Componente, Anno, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreResiduo, ValoreResiduoAnnoPrecedente, PercentualeAmmortamento, ChiaveRaggruppamento, UsaDitta)
			' The inner overload reports failure as -1 rather than throwing, so this check turns
			' it into an exception to reach the rollback.
			If TmpChiave <= 0 Then Throw New Exception("er_InserisciAmmortamento")

			DBTran.Commit()
			DBData.Close()

			Return TmpChiave
		Catch Err As Exception
			' DBTran stays Nothing if Open or BeginTransaction failed, so rollback is attempted
			' only once a transaction exists.
			If Not DBTran Is Nothing Then DBTran.Rollback()

			Utility.LogRecord(Err, Login.Utente)

			Return -1
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Without a transaction each statement commits on its own, so if the asset update fails after
	''' the insert, the new row stays while -1 is returned.
	''' </summary>
	Public Function InserisciAmmortamento(ByRef DBData As OdbcConnection, ByVal ChiaveAmmoOrigine As Integer, ByVal ChiaveCostoFattura As Integer, ByVal Descrizione As String, ByVal Cespite As String, ByVal Componente As String, ByVal Anno As Integer, ByVal AnnoCosto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreAmmortamento As Decimal, ByVal ValoreFondo As Decimal, ByVal ValoreResiduo As Decimal, _
															ByVal ValoreResiduoAnnoPrecedente As Decimal, _
															ByVal PercentualeAmmortamento As Decimal, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As Integer
		Try
			Return InserisciAmmortamento(DBData, Nothing, ChiaveAmmoOrigine, ChiaveCostoFattura, Descrizione, Cespite, Componente, Anno, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreResiduo, ValoreResiduoAnnoPrecedente, PercentualeAmmortamento, ChiaveRaggruppamento, UsaDitta)
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return -1
		End Try
	End Function

	''' <summary>
	''' Core insert: computes the next key, writes one row, then calls AggiornaAmmortamentoCespite
	''' for the asset on the same connection and transaction. Returns the new key or -1.
	''' </summary>
	Public Function InserisciAmmortamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAmmoOrigine As Integer, ByVal ChiaveCostoFattura As Integer, ByVal Descrizione As String, ByVal Cespite As String, ByVal Componente As String, ByVal Anno As Integer, ByVal AnnoCosto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreAmmortamento As Decimal, ByVal ValoreFondo As Decimal, ByVal ValoreResiduo As Decimal, _
															ByVal ValoreResiduoAnnoPrecedente As Decimal, _
															ByVal PercentualeAmmortamento As Decimal, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As Integer
		Try
			Dim strSQL As String
			Dim myCMD As OdbcCommand = Nothing

			' Prelevo la chiave successiva
			strSQL = "SELECT MAX(CHIAVE) FROM an_prod_cesp_ammo"

			If DBdataTran Is Nothing Then
				myCMD = New OdbcCommand(strSQL, DBdata)
			Else
				myCMD = New OdbcCommand(strSQL, DBdata, DBdataTran)
			End If

			Dim NewChiave As Integer = 0
			' MAX on an empty table yields null, which becomes "", so TryParse fails, NewChiave
			' stays 0 and the first key is 1; with MAX 41 the new key is 42.
			Integer.TryParse((myCMD.ExecuteScalar() & "").Trim, NewChiave)
			NewChiave += 1

			strSQL = "INSERT INTO an_prod_cesp_ammo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEAMMOORIGINE,CHIAVECOSTOFATTURA,CHIAVERAGGRUPPAMENTO,DESCRIZIONE,CESPITE,COMPONENTE,ANNO,ANNOCOSTO,VALOREACQUISTO,VALOREAMMORTAMENTO,VALOREFONDO,VALORERESIDUO,VALORERESIDUOANNOPRECEDENTE,PERCENTUALEAMMORTAMENTO,CHIUSURA,KREGCONT)"
			' The three markers are PWUTENTE, PWPROGRAMMA and DITTA, bound by position through the
			' parameters added after the SQL is built; row lock fields start cleared.
			strSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
			strSQL &= "?,"
			strSQL &= "''," & NewChiave & ","
			' An origin key of zero or less makes the row its own origin: with new key 42,
			' CHIAVEAMMOORIGINE is also 42.
			If ChiaveAmmoOrigine > 0 Then
				strSQL &= ChiaveAmmoOrigine & ","
			Else
				strSQL &= NewChiave & ","
			End If
			strSQL &= ChiaveCostoFattura & ","
			strSQL &= ChiaveRaggruppamento & ","
			' Text values are inlined between quotes after passing through Utility.ValidateString
			' rather than bound as parameters.
			strSQL &= "'" & Utility.ValidateString(Descrizione) & "',"
			strSQL &= "'" & Utility.ValidateString(Cespite) & "',"
			strSQL &= "'" & Utility.ValidateString(Componente) & "',"
			strSQL &= Anno & ","
			strSQL &= AnnoCosto & ","
			' Values are rounded to 6 decimals and formatted with the current culture; replacing
			' "," with "." gives an SQL literal, e.g. 0.1234567 becomes "0,123457" on an Italian
			' culture and then "0.123457".
			strSQL &= Math.Round(ValoreAcquisto, 6).ToString().Replace(",", ".") & ","
			strSQL &= Math.Round(ValoreAmmortamento, 6).ToString().Replace(",", ".") & ","
			strSQL &= Math.Round(ValoreFondo, 6).ToString().Replace(",", ".") & ","
			strSQL &= Math.Round(ValoreResiduo, 6).ToString().Replace(",", ".") & ","
			strSQL &= Math.Round(ValoreResiduoAnnoPrecedente, 6).ToString().Replace(",", ".") & ","
			strSQL &= Math.Round(PercentualeAmmortamento, 6).ToString().Replace(",", ".") & ","
			' CHIUSURA and KREGCONT always start at 0 for a new row.
			strSQL &= "0,0)"

			If DBdataTran Is Nothing Then
				myCMD = New OdbcCommand(strSQL, DBdata)
			Else
				myCMD = New OdbcCommand(strSQL, DBdata, DBdataTran)
			End If
			myCMD.Parameters.AddWithValue("@Utente", Login.Utente & "")
			myCMD.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
			' Without UsaDitta the row is stored with an empty DITTA, which the category lookups
			' above treat as shared.
			myCMD.Parameters.AddWithValue("@Ditta", If(UsaDitta = True, Login.Azienda & "", ""))

			' Exactly one affected row counts as success; anything else aborts before the asset
			' update runs.
			If myCMD.ExecuteNonQuery <> 1 Then Throw New Exception("Er_InserisciAmmortamento")

			' A False result throws, so the transactional wrapper rolls back the row just
			' inserted.
			If AggiornaAmmortamentoCespite(DBdata, DBdataTran, Cespite, UsaDitta) = False Then Throw New Exception("er_AggiornaAmmortamentoCespite_" & Cespite)

			Return NewChiave
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return -1
		End Try
	End Function

	''' <summary>
	''' Updates on a private connection with no transaction, so every statement of the update
	''' commits on its own; AggiornaDatiSuCespite is passed through unchanged.
	''' </summary>
	Public Function ModificaAmmortamento(ByVal Chiave As Integer, ByVal ChiaveAmmoOrigine As Integer, ByVal ChiaveCostoFattura As Integer, ByVal Descrizione As String, ByVal Cespite As String, ByVal Componente As String, ByVal Anno As Integer, ByVal AnnoCosto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreAmmortamento As Decimal, ByVal ValoreFondo As Decimal, ByVal ValoreResiduo As Decimal, _
															ByVal ValoreResiduoAnnoPrecedente As Decimal, _
															ByVal PercentualeAmmortamento As Decimal, ByVal UsaDitta As Boolean, _
															ByVal AggiornaDatiSuCespite As Boolean) As Boolean
		Dim DBData As New Odbc.OdbcConnection

		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' The inner overload signals failure with False, turned into an exception here so that
			' it is logged with the row key.
			If ModificaAmmortamento(DBData, Nothing, Chiave, ChiaveAmmoOrigine, ChiaveCostoFattura, Descrizione, Cespite, Componente, Anno, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreResiduo, ValoreResiduoAnnoPrecedente, PercentualeAmmortamento, UsaDitta, AggiornaDatiSuCespite) = False Then Throw New Exception("er_ModificaAmmortamento_" & Chiave)

			DBData.Close()

			Return True
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Same as above but on the caller's connection; the caller keeps ownership and must close it.
	''' </summary>
	Public Function ModificaAmmortamento(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal ChiaveAmmoOrigine As Integer, ByVal ChiaveCostoFattura As Integer, ByVal Descrizione As String, ByVal Cespite As String, ByVal Componente As String, ByVal Anno As Integer, ByVal AnnoCosto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreAmmortamento As Decimal, ByVal ValoreFondo As Decimal, ByVal ValoreResiduo As Decimal, _
															ByVal ValoreResiduoAnnoPrecedente As Decimal, _
															ByVal PercentualeAmmortamento As Decimal, ByVal UsaDitta As Boolean, _
															ByVal AggiornaDatiSuCespite As Boolean) As Boolean
		Try
			If ModificaAmmortamento(DBData, Nothing, Chiave, ChiaveAmmoOrigine, ChiaveCostoFattura, Descrizione, Cespite, Componente, Anno, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreResiduo, ValoreResiduoAnnoPrecedente, PercentualeAmmortamento, UsaDitta, AggiornaDatiSuCespite) = False Then Throw New Exception("er_ModificaAmmortamento_" & Chiave)

			Return True
		Catch Err As Exception
			Utility.LogRecord(Err, Login.Utente)

			Return False
		End Try
	End Function

End Class
