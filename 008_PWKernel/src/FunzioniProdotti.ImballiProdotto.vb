' Reads, inserts, updates and deletes product packaging rows in table an_prod_imb, and copies a
' product's packaging and references onto the other products of its grid. Most operations come as
' a pair: a wrapper opens its own connection from Login.DBAziendaString, begins a transaction,
' calls the overload that takes the connection and transaction, and commits or rolls back. The
' inner overloads log errors and return False or Nothing rather than throwing, so a caller can
' chain several of them inside one transaction. Usage modes map to the letters V, P, T, F, Z, C
' and A in MODALITAUTILIZZO, with the same mapping for select, insert and update. Marking a row as
' default clears the default flag on every other row of the same product.
Imports TelnoVan.Extensions

Partial Public Class FunzioniProdotti

	''' <summary>
	''' Opens a connection without a transaction and passes Nothing as the transaction to the full
	''' overload. On any error it returns Nothing, not an empty list, so callers must check for
	''' both.
	''' </summary>
	Public Function RecuperaImballiProdottoDaModUtilizzo(ByVal CodiceProdotto As String, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
		Dim DBdata As New Odbc.OdbcConnection
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			Dim listaImballi As ArrayList = RecuperaImballiProdottoDaModUtilizzo(DBdata, Nothing, CodiceProdotto, ModalitaUtilizzo, CodiceElemento, IgnoraControlloElemento)
			' Closing here releases the connection before returning; the Finally block closes it
			' only if an exception left it open.
			DBdata.Close()
			Return listaImballi
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	''' <summary>
	''' Uses the caller's already open connection with no transaction; the caller keeps ownership of
	''' the connection and must close it.
	''' </summary>
	Public Function RecuperaImballiProdottoDaModUtilizzo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
		Try
			Return RecuperaImballiProdottoDaModUtilizzo(DBdata, Nothing, CodiceProdotto, ModalitaUtilizzo, CodiceElemento, IgnoraControlloElemento)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Builds one SELECT by string concatenation. A row matches when its company is blank or the
	''' current one, STATO is blank, and the product code matches. Code values go through
	''' Utility.ValidateString before being quoted.
	''' </summary>
	Public Function RecuperaImballiProdottoDaModUtilizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal CodiceElemento As String, Optional ByVal IgnoraControlloElemento As Boolean = False) As ArrayList
		Try
			Dim listaImballi As New ArrayList

			Dim selectStr As String
			selectStr = "SELECT * FROM an_prod_imb WHERE (" & _
			"DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
			"(STATO IS NULL OR STATO='') AND " & _
			"CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.All) & "'"

			' Each case opens a parenthesised group that the line after End Select closes with OR
			' 'A'. Rows marked A therefore match every requested mode: PerVendita yields "AND
			' (MODALITAUTILIZZO='V' OR MODALITAUTILIZZO='A')".
			Select Case ModalitaUtilizzo
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita
					selectStr = selectStr & " AND (MODALITAUTILIZZO='V'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerProduzione
					selectStr = selectStr & " AND (MODALITAUTILIZZO='P'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro
					selectStr = selectStr & " AND (MODALITAUTILIZZO='T'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura
					selectStr = selectStr & " AND (MODALITAUTILIZZO='F'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz
					selectStr = selectStr & " AND (MODALITAUTILIZZO='Z'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz
					selectStr = selectStr & " AND (MODALITAUTILIZZO='C'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerAll
					selectStr = selectStr & " AND (MODALITAUTILIZZO='A'"
			End Select
			selectStr = selectStr & " OR MODALITAUTILIZZO='A')"

			' When False, only rows with no element or with the given element are returned.
			' When True, rows for every element are returned.
			If IgnoraControlloElemento = False Then
				selectStr = selectStr & " AND (" & _
				"CODICEELEMENTO IS NULL OR CODICEELEMENTO=''"
				' With an empty element code, only rows with no element match. With a code,
				' element-specific rows are added to those rows.
				If CodiceElemento.IsNotEmpty() Then
					selectStr = selectStr & " OR CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.All) & "'"
				End If
				selectStr = selectStr & ")"
			End If

			' Most specific rows come first. Descending element code puts non-empty codes before
			' empty ones; where NULL sorts depends on the database. Next come default rows, then
			' specific mode letters, which all sort after 'A' and so precede A rows. With
			' PerVendita, a 'V' default row for the element leads the list.
			selectStr = selectStr & " ORDER BY " & _
			"CODICEELEMENTO DESC" & _
			", PREDEFINITO DESC" & _
			", MODALITAUTILIZZO DESC"

			Dim Comando As Odbc.OdbcCommand = Nothing
			' When the connection has a pending transaction, ADO.NET requires commands run on it
			' to carry that transaction, so one is attached only when it is supplied.
			If DBdataTran Is Nothing Then
				Comando = New Odbc.OdbcCommand(selectStr, DBdata)
			Else
				Comando = New Odbc.OdbcCommand(selectStr, DBdata, DBdataTran)
			End If
			Dim Adattatore As New Odbc.OdbcDataAdapter(Comando)
			Dim Tabella As New DataTable
			Adattatore.Fill(Tabella)

			' Rows are converted one by one with RiempiStrutturaImballoProdotto, keeping the
			' query's order.
			For Each Riga As DataRow In Tabella.Rows
				Dim imb As ImballoProdotto = RiempiStrutturaImballoProdotto(Riga)
				listaImballi.Add(imb)
			Next

			Return listaImballi
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	Public Function InserisciImballoProdotto(ByVal CodiceProdotto As String, ByVal TipoGruppoImballo As String, ByVal GruppoImballo As String, ByVal Predefinito As Boolean, _
	ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal Nota As String, ByVal CodiceElemento As String) As Boolean

		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			' The transaction makes the insert and the clearing of other defaults commit or roll
			' back together.
			DBdataTran = DBdata.BeginTransaction

			' A False result from the inner overload is turned into an exception so the Catch
			' block runs the rollback.
			If Not InserisciImballoProdotto(DBdata, DBdataTran, CodiceProdotto, TipoGruppoImballo, GruppoImballo, Predefinito, ModalitaUtilizzo, Nota, CodiceElemento) Then
				Throw New Exception("er_InserisciImballoProdotto")
			End If

			DBdataTran.Commit()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	''' <summary>
	''' Does the insert inside the caller's transaction. It returns False after logging, leaving
	''' commit or rollback to the caller.
	''' </summary>
	Public Function InserisciImballoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal TipoGruppoImballo As String, ByVal GruppoImballo As String, ByVal Predefinito As Boolean, _
	ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal Nota As String, ByVal CodiceElemento As String) As Boolean
		Try
			Dim chiave As Integer = 1
			Dim QUERY As String
			' The new key is MAX(CHIAVE)+1 over the whole table, not per product or company. On an
			' empty table the scalar is DBNull, which "& """ turns into "", so chiave stays 1. If
			' the maximum is 41, the new key is 42.
			QUERY = "SELECT MAX(CHIAVE) FROM an_prod_imb"
			Dim cmd As New Odbc.OdbcCommand(QUERY, DBdata, DBdataTran)
			Dim serMax As String = cmd.ExecuteScalar & ""
			If serMax <> "" Then
				chiave = Integer.Parse(serMax) + 1
			End If

			' DITTA is set to the current company and STATO to empty, so the new row passes the
			' filters of RecuperaImballiProdottoDaModUtilizzo. INUSE and the lock fields start
			' cleared, and the audit fields take the timestamp, user and program.
			QUERY = "INSERT INTO an_prod_imb (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
			QUERY = QUERY & "CHIAVE,CODICEPRODOTTO,TIPOGRUPPOIMBALLO,GRUPPOIMBALLO,PREDEFINITO,MODALITAUTILIZZO,NOTA,CODICEELEMENTO)"
			QUERY = QUERY & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
			QUERY = QUERY & chiave & ","
			QUERY = QUERY & "'" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.All) & "',"
			QUERY = QUERY & "'" & Utility.ValidateString(TipoGruppoImballo & "", TelnoVan.TelnoVan.MatchType.All) & "',"
			QUERY = QUERY & "'" & Utility.ValidateString(GruppoImballo & "", TelnoVan.TelnoVan.MatchType.All) & "',"
			' The flag is stored as the text 'true' or 'false', lower-cased from Boolean.ToString,
			' which gives "True" or "False".
			QUERY = QUERY & "'" & Predefinito.ToString.ToLower & "',"
			Select Case ModalitaUtilizzo
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita
					QUERY = QUERY & "'V',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerProduzione
					QUERY = QUERY & "'P',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro
					QUERY = QUERY & "'T',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura
					QUERY = QUERY & "'F',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz
					QUERY = QUERY & "'Z',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz
					QUERY = QUERY & "'C',"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerAll
					QUERY = QUERY & "'A',"
			End Select
			' Appending "" turns a Nothing note or element code into an empty string before
			' validation.
			QUERY = QUERY & "'" & Utility.ValidateString(Nota & "", TelnoVan.TelnoVan.MatchType.All) & "',"
			QUERY = QUERY & "'" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.All) & "')"

			cmd = New Odbc.OdbcCommand(QUERY, DBdata, DBdataTran)
			' The insert must affect exactly one row, otherwise the whole operation fails.
			If cmd.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_InserisciImballoProdotto")
			End If

			' Uses the new key to exclude the row just inserted. The filter is by product code
			' only, so a default set for one mode or element clears the default of every other
			' mode and element of that product.
			If Predefinito = True Then
				QUERY = "UPDATE an_prod_imb"
				QUERY = QUERY & " SET PWDATA=CURRENT_TIMESTAMP,"
				QUERY = QUERY & " PWUTENTE='" & Login.Utente & "',"
				QUERY = QUERY & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
				QUERY = QUERY & " PREDEFINITO='false'"
				QUERY = QUERY & " WHERE CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.All) & "'"
				QUERY = QUERY & " AND CHIAVE<>" & chiave

				cmd = New Odbc.OdbcCommand(QUERY, DBdata, DBdataTran)
				' Zero rows updated is normal when the product had no other packaging; only a
				' negative count is treated as an error.
				If cmd.ExecuteNonQuery() < 0 Then
					Throw New Exception("er_an_prod_imb_")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Wrapper around the inner update with its own connection and transaction; the error text
	''' carries the key.
	''' </summary>
	Public Function ModificaImballoProdotto(ByVal Chiave As Integer, ByVal CodiceProdotto As String, ByVal TipoGruppoImballo As String, ByVal GruppoImballo As String, ByVal Predefinito As Boolean, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal CodiceElemento As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not ModificaImballoProdotto(DBdata, DBdataTran, Chiave, CodiceProdotto, TipoGruppoImballo, GruppoImballo, Predefinito, ModalitaUtilizzo, CodiceElemento) Then
				Throw New Exception("er_ModificaImballoProdotto_" & Chiave)
			End If

			DBdataTran.Commit()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	''' <summary>
	''' Rewrites type, group, element, default flag and mode of the row identified by Chiave; NOTA
	''' and CODICEPRODOTTO are left unchanged. CodiceProdotto is used only to clear the other
	''' defaults, so it must be the product of the row being edited.
	''' </summary>
	Public Function ModificaImballoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceProdotto As String, ByVal TipoGruppoImballo As String, ByVal GruppoImballo As String, ByVal Predefinito As Boolean, ByVal ModalitaUtilizzo As FunzioniProdotti.ModalitaUtilizzoImballo, ByVal CodiceElemento As String) As Boolean
		Try
			Dim updateStr As String
			updateStr = "UPDATE an_prod_imb SET"
			updateStr = updateStr & " PWDATA=CURRENT_TIMESTAMP,"
			updateStr = updateStr & " PWUTENTE='" & Login.Utente & "',"
			updateStr = updateStr & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			updateStr = updateStr & " TIPOGRUPPOIMBALLO='" & Utility.ValidateString(TipoGruppoImballo, TelnoVan.TelnoVan.MatchType.All) & "',"
			updateStr = updateStr & " CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.All) & "',"
			updateStr = updateStr & " GRUPPOIMBALLO='" & Utility.ValidateString(GruppoImballo, TelnoVan.TelnoVan.MatchType.All) & "',"
			updateStr = updateStr & " PREDEFINITO='" & Predefinito.ToString.ToLower & "',"
			' Same letter mapping as the insert, but with no trailing comma, because the mode is
			' the last SET column before WHERE.
			updateStr = updateStr & " MODALITAUTILIZZO="
			Select Case ModalitaUtilizzo
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVendita
					updateStr = updateStr & "'V'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerProduzione
					updateStr = updateStr & "'P'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro
					updateStr = updateStr & "'T'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerFornitura
					updateStr = updateStr & "'F'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz
					updateStr = updateStr & "'Z'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz
					updateStr = updateStr & "'C'"
				Case FunzioniProdotti.ModalitaUtilizzoImballo.PerAll
					updateStr = updateStr & "'A'"
			End Select
			updateStr = updateStr & " WHERE CHIAVE = " & Chiave

			Dim Aggiorna As New Odbc.OdbcCommand(updateStr, DBdata, DBdataTran)
			' An unknown key updates zero rows and is reported as a failure.
			If Aggiorna.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_ModificaImballoProdotto_" & Chiave)
			End If

			' Same default-clearing step as the insert, excluding the edited row by its key.
			If Predefinito = True Then
				updateStr = "UPDATE an_prod_imb"
				updateStr = updateStr & " SET PWDATA=CURRENT_TIMESTAMP,"
				updateStr = updateStr & " PWUTENTE='" & Login.Utente & "',"
				updateStr = updateStr & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
				updateStr = updateStr & " PREDEFINITO='false'"
				updateStr = updateStr & " WHERE CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.All) & "'"
				updateStr = updateStr & " AND CHIAVE<>" & Chiave

				Aggiorna = New Odbc.OdbcCommand(updateStr, DBdata, DBdataTran)
				If Aggiorna.ExecuteNonQuery() < 0 Then
					Throw New Exception("er_an_prod_imb_")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Wrapper around the inner delete with its own connection and transaction.
	''' </summary>
	Public Function EliminaImballoProdotto(ByVal Chiave As Integer) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not EliminaImballoProdotto(DBdata, DBdataTran, Chiave) Then
				Throw New Exception("er_EliminaImballoProdotto")
			End If

			DBdataTran.Commit()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	Public Function EliminaImballoProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
		Try
			' The row is read first. A returned key of zero or less is treated as not found, so
			' deleting a missing key fails instead of silently succeeding.
			Dim imb As ImballoProdotto = RecuperaImballoProdotto(DBdata, DBdataTran, Chiave)
			If imb.Chiave <= 0 Then
				Throw New Exception("er_RecuperaImballoProdotto")
			End If

			Dim sWhere As New Collections.Specialized.StringCollection
			sWhere.Add("CHIAVE=" & Chiave)

			' Exactly one deleted row is required; any other count returns False.
			Dim deleteRecord As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_imb", sWhere, True)
			If deleteRecord <> 1 Then
				Throw New Exception("er_EliminaImballoProdotto")
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Runs the whole grid realignment in one transaction, so any deletion or insertion failure on
	''' any grid product rolls all of them back.
	''' </summary>
	Public Function RiallineaImballiProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not RiallineaImballiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
				Throw New Exception("er_RiallineaImballiProdDaGriglia")
			End If

			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	Public Function RiallineaImballiProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
		Try
			' The product must be found under exactly the requested code; a mismatch is treated as
			' a failure.
			Dim prod As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
			If prod.Codice <> CodiceProdotto Then
				Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
			End If

			' A product with a blank grid code needs no realignment, and the method returns True
			' without changes.
			If (prod.CodiceGriglia & "").Trim() <> "" Then
				' Grid products are those sharing the product's two code parts. The list may
				' include the main product itself, which the next overload skips.
				Dim listaProdottiDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, prod.CodiceParte1, prod.CodiceParte2)

				If Not RiallineaImballiProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, listaProdottiDaGriglia) Then
					Throw New Exception("er_RiallineaImballiProdDaGriglia")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Replaces the packaging of every other grid product with copies of the main product's
	''' packaging. The source list is read once, before any change. Example: with three source rows
	''' and a grid of four products including the main one, three products each lose their rows and
	''' get three new ones, nine inserts in all.
	''' </summary>
	Public Function RiallineaImballiProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
		Try
			Dim listaImballi As ArrayList = RecuperaImballiProdotto(DBdata, DBdataTran, CodiceProdotto, "", False)

			Dim prod As Prodotto
			For Each prod In ListaProdottiDaGriglia
				If prod.Codice <> CodiceProdotto Then
					'Cancello gli imballi sui prodotti di griglia perch sono cambiati gli imballi sul prodotto principale
					Dim imb As ImballoProdotto
					For Each imb In RecuperaImballiProdotto(DBdata, DBdataTran, prod.Codice, "", False)
						' Each deletion goes through the inner EliminaImballoProdotto, which
						' re-reads the row by key before deleting it.
						If Not EliminaImballoProdotto(DBdata, DBdataTran, imb.Chiave) Then
							Throw New Exception("er_EliminaImballoProdotto_" & imb.Chiave)
						End If
					Next

					'Reinserisco gli imballi del prodotto principale ai prodotti di griglia
					Dim imbp As ImballoProdotto
					For Each imbp In listaImballi
						' Copies get fresh keys and the current company. A copied default row
						' clears the defaults of the target product's rows already copied, as the
						' insert does.
						If Not InserisciImballoProdotto(DBdata, DBdataTran, prod.Codice, imbp.TipoGruppoImballo, imbp.GruppoImballo, imbp.Predefinito, imbp.ModalitaUtilizzo, imbp.Nota, imbp.CodiceElemento) Then
							Throw New Exception("er_InserisciImballoProdotto")
						End If
					Next
				End If
			Next

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Same transactional wrapper as the packaging realignment, applied to product references.
	''' </summary>
	Public Function RiallineaReferenzeProdDaGriglia(ByVal CodiceProdotto As String) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not RiallineaReferenzeProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then
				Throw New Exception("er_RiallineaReferenzeProdDaGriglia")
			End If

			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then
				DBdataTran.Rollback()
			End If
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function
	Public Function RiallineaReferenzeProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
		Try
			' Same checks as the packaging version: an exact code match is required, and a blank
			' grid code means no work.
			Dim prod As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
			If prod.Codice <> CodiceProdotto Then
				Throw New Exception("er_PrelevaProdotto")
			End If

			If (prod.CodiceGriglia & "").Trim() <> "" Then
				Dim listaProdottiDaGriglia As ArrayList = RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, prod.CodiceParte1, prod.CodiceParte2)

				Dim ret As Boolean = RiallineaReferenzeProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, listaProdottiDaGriglia)
				If Not ret Then
					Throw New Exception("er_RiallineaReferenzeProdDaGriglia")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	Public Function RiallineaReferenzeProdDaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean
		Try
			' References are read for the current date, formatted yyyyMMdd and converted to an
			' eight-digit integer. The date is computed again for each grid product.
			Dim listaReferenze As ArrayList = RecuperaListaReferenzeProdotto(DBdata, DBdataTran, CodiceProdotto, Convert.ToInt32(DateTime.Now.ToString("yyyyMMdd")))

			Dim prod As Prodotto
			For Each prod In ListaProdottiDaGriglia
				If prod.Codice <> CodiceProdotto Then
					'Cancello le referenze sui prodotti di griglia perch sono cambiate le referenze sul prodotto principale
					Dim ref As ReferenzaProdotto
					For Each ref In RecuperaListaReferenzeProdotto(DBdata, DBdataTran, prod.Codice, Convert.ToInt32(DateTime.Now.ToString("yyyyMMdd")))
						Dim ret As Boolean = EliminaReferenza(DBdata, DBdataTran, ref.Chiave)
						If Not ret Then
							Throw New Exception("er_EliminaReferenza")
						End If
					Next

					'Reinserisco le referenze del prodotto principale ai prodotti di griglia
					Dim refp As ReferenzaProdotto
					For Each refp In listaReferenze
						' Every field of the main product's reference is copied unchanged onto the
						' grid product, including the validity range.
						Dim ret As Boolean = InserisciReferenza(DBdata, DBdataTran, prod.Codice, refp.CodiceElemeto, refp.CodiceProdotto, refp.UMElemento, refp.RapportoUM, refp.DescrizioneReferenzaProdotto, refp.LottoMinimo, refp.UtilizzaMultipliLottoMin, refp.TariffaDoganale, refp.Etichette, refp.ValiditaDa, refp.ValiditaA, refp.TipoReferenza, refp.DescrizioneAggiuntiva)
						If Not ret Then
							Throw New Exception("er_InserisciReferenza")
						End If
					Next
				End If
			Next

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

End Class
