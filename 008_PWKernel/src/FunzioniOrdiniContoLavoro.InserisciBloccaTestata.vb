' Manages the header rows of contract-work orders in the dt_ordter_head table over ODBC: inserting
' them, locking and unlocking them, and choosing whether the order form opens for editing or
' viewing. Most public operations have two overloads. One opens its own connection from
' Login.DBAziendaString, starts a transaction and calls the other overload, which works on the
' caller's open connection and transaction, then commits, or rolls back on failure. Locks are set
' and cleared through Utility.DBRecordLock and tagged with the program name
' "GestioneOrdiniContoLavoro". ImpostaModalitaOrdineContoLavoro combines the lock check with the
' lock and unlock methods to decide the mode. Errors are logged with the current user and turned
' into return values rather than rethrown.
Partial Public Class FunzioniOrdiniContoLavoro


#Region "Testata"
	''' <summary>
	''' Inserts one header row inside the caller's transaction and returns its CHIAVE, or -1 on any
	''' error. The statement mixes "?" placeholders with values written straight into the text. ODBC
	''' binds positional markers in order, so each AddWithValue must be added in the same order as
	''' its "?" appears in SQL.
	''' </summary>
	Private Function InserisciTestataOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroOrdine As String, ByVal DataOrdine As Int32, ByVal TipoOrdine As TipoOrdineContoLavoroAAA, Fornitore As String, Causale As String, Valuta As String, ModalitaSpedizione As String, ModalitaConsegna As String, ByVal ModalitaPagamento As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As Integer, ByVal IndirizzoAltElementoAssociato As String, IndirizzoAltIndirizzoAssociato As Integer, Riferimenti As String, OpzioneIBAN As Boolean, Banca As String, FaseLavorazione As String, Magazzino As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ContattoRifFornitore As Integer, ContattoRifSpedizione As Integer, Imballi As String, ContrattoRiferimento As Integer, StatoApprovazioneDoc As TelnoVan.TelnoVan.StatoApprovazioneDoc, ByVal DataDecorrenzaPagamento As Integer) As Integer
		Try
			Dim SQL As String
			Dim Dbc As New Odbc.OdbcCommand(String.Empty, DBdata, DBdataTran)
			SQL = "INSERT INTO dt_ordter_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
			SQL &= "CHIAVE,NUMEROORDINE,DATAORDINE,TIPOORDINE,CODICEFORNITORE,CAUSALE,VALUTA,MODALITASPEDIZIONE,MODALITACONSEGNA,MODALITAPAGAMENTO,VETTORE,VETTORE2,INDIRIZZOALTELEMENTOASSOCIATO,INDIRIZZOALTINDIRIZZOASSOCIATO,"
			SQL &= "DATACREAZIONE,RIFERIMENTI,OPZIONEIBAN,BANCA,FASELAVORAZIONE,MAGAZZINO,AVANZAMENTOBOLLETTAZIONE,AVANZAMENTOFATTURAZIONE,STAMPATO,INVIATO,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACONSEGNAREALE,"
			SQL &= "TOTALEORDINE,TOTALEFATTURATO,TOTALEBOLLETTATO,TOTALEACCONTO,CHIAVIDDTTRASPORTOCOLLEGATE,AVANZAMENTOTRASPORTO,TOTALEAMAGAZZINO,INDIRIZZOPARTENZA,CONTATTORIFFORNITORE,CONTATTORIFSPEDIZIONE,"
			SQL &= "IMBALLI,REVISIONE,PREPARATOUSER,PREPARATODATA,APPROVATOUSER,APPROVATODATA,ESENZIONEIVA, USERCREAZIONE,CONTRATTORIFERIMENTO,STATOAPPROVAZIONE,DATADECORRENZAPAGAMENTO)"
			' The first three markers fill USERINUSE, PWUTENTE and PWPROGRAMMA. PRGINUSE is left
			' empty and PWDATA takes the database clock, so the new row carries the session ID in
			' USERINUSE, which the read-back below relies on.
			SQL = SQL & " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,"
			Dbc.Parameters.AddWithValue("?", Login.SessionID & "")
			Dbc.Parameters.AddWithValue("?", Login.Utente & "")
			Dbc.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
			SQL = SQL & "?,'',"
			Dbc.Parameters.AddWithValue("?", Login.Azienda & "")
			' The database computes the key as one more than the current maximum; on an empty
			' table MAX is NULL and COALESCE yields 1.
			SQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordter_head AS NEWK),"
			SQL = SQL & "?,"
			Dbc.Parameters.AddWithValue("?", NumeroOrdine & "")
			SQL = SQL & DataOrdine & ","
			' Maps the order type to its one-letter code: Lavorazione to 'L', Montaggio to 'M',
			' Manutenzione to 'N'.
			Select Case TipoOrdine
				Case TipoOrdineContoLavoroAAA.Lavorazione
					SQL &= "'L',"
				Case TipoOrdineContoLavoroAAA.Montaggio
					SQL &= "'M',"
				Case TipoOrdineContoLavoroAAA.Manutenzione
					SQL &= "'N',"
			End Select
			SQL = SQL & "?,?,?,?,?,?,?,?,?,"
			Dbc.Parameters.AddWithValue("?", Fornitore & "")
			Dbc.Parameters.AddWithValue("?", Causale & "")
			Dbc.Parameters.AddWithValue("?", Valuta & "")
			Dbc.Parameters.AddWithValue("?", ModalitaSpedizione & "")
			Dbc.Parameters.AddWithValue("?", ModalitaConsegna & "")
			Dbc.Parameters.AddWithValue("?", ModalitaPagamento & "")
			Dbc.Parameters.AddWithValue("?", Vettore & "")
			Dbc.Parameters.AddWithValue("?", Vettore2 & "")
			Dbc.Parameters.AddWithValue("?", IndirizzoAltElementoAssociato & "")
			SQL = SQL & IndirizzoAltIndirizzoAssociato & ","
			' DATACREAZIONE is today's date written as an eight-digit yyyyMMdd number.
			SQL = SQL & DateTime.Now.ToString("yyyyMMdd") & ","
			SQL = SQL & "?,?,?,?,?,"
			Dbc.Parameters.AddWithValue("?", Riferimenti & "")
			' Boolean.ToString gives "True" or "False", so OPZIONEIBAN is stored as the lowercase
			' text "true" or "false".
			Dbc.Parameters.AddWithValue("?", OpzioneIBAN.ToString.ToLower)
			Dbc.Parameters.AddWithValue("?", Banca & "")
			Dbc.Parameters.AddWithValue("?", FaseLavorazione & "")
			Dbc.Parameters.AddWithValue("?", Magazzino & "")
			' A new order starts with no progress: the two progress columns are 'N', STAMPATO is 0
			' and INVIATO is 'N'.
			SQL &= "'N',"
			SQL &= "'N',"
			SQL = SQL & 0 & ","
			SQL &= "'N',"
			SQL = SQL & DataConsegnaRichiesta & ","
			SQL = SQL & DataConsegnaConfermata & ","
			' The real delivery date and the four totals start at 0, the linked transport keys are
			' empty, transport progress is 'N' and the warehouse total is 0.
			SQL &= "0,"
			SQL &= "0,"
			SQL &= "0,"
			SQL &= "0,"
			SQL &= "0,"
			SQL &= "'',"
			SQL &= "'N',"
			SQL &= "0,"
			SQL = SQL & IndirizzoPartenza & ","
			SQL = SQL & ContattoRifFornitore & ","
			SQL = SQL & ContattoRifSpedizione & ","
			SQL = SQL & "?,"
			Dbc.Parameters.AddWithValue("?", Imballi & "")
			' REVISIONE is 0 and the order is marked as prepared by the current user today, with
			' no approval yet (empty user, date 0). The literal 0 that follows is ESENZIONEIVA,
			' and the next marker is USERCREAZIONE.
			SQL = SQL & "0,?," & DateTime.Now.ToString("yyyyMMdd") & ",'',0,"
			Dbc.Parameters.AddWithValue("?", Login.Utente & "")
			SQL &= "0,"
			SQL = SQL & "?,"
			Dbc.Parameters.AddWithValue("?", Login.Utente & "")
			SQL = SQL & ContrattoRiferimento & "," & StatoApprovazioneDoc & "," & DataDecorrenzaPagamento & ")"
			Dbc.CommandText = SQL
			' Any affected-row count other than one raises an error, so the method returns -1.
			If Dbc.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_InserisciTestataOrdineContoLavoro")
			End If

			Dim Chiave As Integer = 1
			' The new row has the table's highest key and this session's ID in USERINUSE, so the
			' highest CHIAVE for the session finds it within the same transaction.
			SQL = "SELECT MAX(CHIAVE) FROM dt_ordter_head WHERE USERINUSE=?"
			Dbc = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
			Dbc.Parameters.AddWithValue("?", Login.SessionID & "")
			Dim Codice As String = Dbc.ExecuteScalar & ""
			' A NULL result concatenates to an empty string, which leaves Chiave at 1.
			If Codice <> "" Then
				Chiave = Int32.Parse(Codice)
			End If
			Return Chiave
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function
#End Region
#Region "SbloccaLocking"

	''' <summary>
	''' Locks one order header in its own transaction. It returns True when the row ends up locked,
	''' and False after rollback when locking fails.
	''' </summary>
	Public Function BloccaRecordOrdineContoLavoro(ByVal ChiaveOrdine As Integer) As Boolean
		'Dichiaro le variabili
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			'Faccio partire la transazione
			DBdataTran = DBdata.BeginTransaction()
			' The overload reports failure through False rather than an exception, so the result
			' is turned into one here to reach the rollback.
			If BloccaRecordOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) = False Then Throw New Exception("er_BloccaRecordOrdineContoLavoro")
			DBdataTran.Commit()
			DBdata.Close()
			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Closes the connection if an exception left it open; on success it has already been
			' closed before returning.
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Builds the key condition "CHIAVE=n" from the integer. If IsDBRecordLock already reports a
	''' lock, no lock is attempted and True is returned whoever holds it. True therefore does not
	''' prove that this session owns the lock.
	''' </summary>
	Public Function BloccaRecordOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
		Try

			Dim ColKey As New System.Collections.Specialized.StringCollection
			ColKey.Add("CHIAVE" & "=" & ChiaveOrdine)
			If Utility.IsDBRecordLock(DBdata, DBdataTran, ColKey, "dt_ordter_head", True).isLock = False Then
				If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordter_head", ColKey, True, "SessionID", "GestioneOrdiniContoLavoro", True) = False Then Throw New Exception("er_BloccaRecord")
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Releases locks in its own transaction. The default "SessionID" is a marker meaning the
	''' current session, not a literal ID.
	''' </summary>
	Public Function SbloccaRecordOrdineContoLavoro(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

		'Dichiaro le variabili
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			'Faccio partire la transazione
			DBdataTran = DBdata.BeginTransaction()

			If Not SbloccaRecordOrdineContoLavoro(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordOrdineContoLavoro")

			DBdataTran.Commit()
			DBdata.Close()

			Return True

		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try

	End Function
	Public Function SbloccaRecordOrdineContoLavoro(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
		Try
			Dim ColKey As New System.Collections.Specialized.StringCollection

			' With SbloccaInteroLogin, every row whose USERINUSE starts with Login.IDLogin is
			' released, which covers all sessions of that login. Otherwise only one session's rows
			' are released, and single quotes in an explicit ID are doubled to keep the SQL
			' literal intact.
			If SbloccaInteroLogin = True Then
				ColKey.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
			Else
				If SessionID = "SessionID" Then
					ColKey.Add("USERINUSE='" & Login.SessionID & "'")
				Else
					ColKey.Add("USERINUSE='" & Replace(SessionID & "", "'", "''") & "'")
				End If
			End If
			' Limits the release to rows locked by this program name, so locks taken on the same
			' table by other programs stay in place.
			ColKey.Add("PRGINUSE='GestioneOrdiniContoLavoro'")

			' The call matches the locking one except for False in place of True, and it acts on
			' every row matching the conditions rather than on one key.
			If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordter_head", ColKey, False, "SessionID", "GestioneOrdiniContoLavoro", True) = False Then Throw New Exception("er_DBRecordLock")

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region
#Region "Modifica Ordine"
	''' <summary>
	''' Decides the form mode in its own transaction. It returns Nothing after rollback on failure,
	''' and hands the lock state back through RecordLock.
	''' </summary>
	Public Function ImpostaModalitaOrdineContoLavoro(ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
		'Dichiaro le variabili
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing

		Try


			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			'Faccio partire la transazione
			DBdataTran = DBdata.BeginTransaction()

			Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, RecordLock, ModalitaDaImpostare)

			DBdataTran.Commit()
			DBdata.Close()

			Return ModalitaScheda

		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try

	End Function
	''' <summary>
	''' Decision table. If the lock is held by this session, a "visualizza" request releases it and
	''' gives Interrogazione (Modifica if the release fails), and any other request keeps Modifica.
	''' If the lock is held by another session, the result is Interrogazione. If there is no lock, a
	''' "modifica" request tries to lock and gives Modifica on success, otherwise Interrogazione.
	''' Requests are compared in lower case, and an empty request counts as neither.
	''' </summary>
	Public Function ImpostaModalitaOrdineContoLavoro(ByRef DB As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
		Try

			Dim ModalitaScheda As New TelnoVan.TelnoVan.ModalitaScheda()

			Dim ColKey As New System.Collections.Specialized.StringCollection
			ColKey.Add("CHIAVE" & "=" & ChiaveOrdine)
			' RecordLock is ByRef, so the caller sees the lock state read here, including UserCode
			' when another session holds the row.
			RecordLock = Utility.IsDBRecordLock(DB, DBdataTran, ColKey, "dt_ordter_head", True)

			If RecordLock.isLock Then
				If RecordLock.UserCode = Login.SessionID Then
					If ModalitaDaImpostare.ToLower = "visualizza" Then
						' This release uses the current session and program, so it clears every
						' order header this session has locked in this program, not only
						' ChiaveOrdine.
						If SbloccaRecordOrdineContoLavoro(DB, DBdataTran, False) Then
							ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Interrogazione
						Else
							ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
						End If

					Else
						ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
					End If
				Else
					ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Interrogazione
				End If
			Else

				If ModalitaDaImpostare.ToLower = "modifica" Then
					If BloccaRecordOrdineContoLavoro(DB, DBdataTran, ChiaveOrdine) Then
						ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
					Else
						ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Interrogazione
					End If
				Else
					ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Interrogazione
				End If

			End If

			Return ModalitaScheda

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Edits an order header in its own transaction by delegating to the overload that takes the
	''' open connection. A False result from that overload becomes an exception, so nothing is
	''' committed and False is returned.
	''' </summary>
	Public Function ModificaTestataOrdineContoLavoro(ChiaveOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Int32, Causale As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String, ByVal Vettore As String, ByVal Vettore2 As String, IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, ByVal FaseLavorazione As String, Valuta As String, ByVal Banca As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal Imballi As String, ByVal EsenzioneIVA As Integer, ByVal Riferimenti As String, ContrattoRiferimento As Integer, ByVal DataDecorrenzaPagamento As Integer) As Boolean
		'Dichiaro le variabili

		Dim DBdata As New Odbc.OdbcConnection
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing

		Try

			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			'Faccio partire la transazione
			DBdataTran = DBdata.BeginTransaction()

			If ModificaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, NumeroOrdine, DataOrdine, Causale, ModalitaConsegna, ModalitaSpedizione, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, FaseLavorazione, Valuta, Banca, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, EsenzioneIVA, Riferimenti, ContrattoRiferimento, DataDecorrenzaPagamento) = False Then Throw New Exception("er_ModificaTestataOrdineContoLavoro")

			DBdataTran.Commit()
			DBdata.Close()

			Return True

		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try

	End Function
#End Region
End Class
