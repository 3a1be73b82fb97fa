' Inserts and deletes rows of dt_coge_lg_ces over ODBC, and loads rows of dt_coge_lg_save into
' RecordGiornaleSave objects. Most operations come in pairs. One overload opens its own connection
' from Login.DBAziendaString, wraps any write in a transaction, delegates, and then commits and
' closes. The other overload takes the caller's connection and an optional transaction, so several
' steps can share one transaction. The inner overloads never commit or roll back; that is left to
' whoever opened the transaction. Every method logs exceptions through Utility.LogRecord and
' returns -1, False or Nothing instead of rethrowing, so callers must check the return value.
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Resources
Partial Public Class FunzioniContabilita

#Region " Metodi - Common "

	''' <summary>
	''' funzione per inserire RiceveGiornale ceespiti
	''' </summary>
	Public Function InserisciRecordGiornaleCesp(ByVal KReg As Integer, Contropartita As String, CespiteRif As String,
																			Qta As Decimal, ImportoUnit As Decimal, ImportoUnitVa As Decimal,
																			ImportoAss As Decimal, ImportoAssVa As Decimal, SegnoRecord As SegnoRecord, CostoAggiuntivo As Boolean) As Integer

		' Owned by this method; the Finally block closes it on every path, including failures
		' before the transaction starts.
		Dim DBData As New OdbcConnection
		Dim DBTran As OdbcTransaction = Nothing

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' transazione
			DBTran = DBData.BeginTransaction()
			Dim keyGen As Integer = InserisciRecordGiornaleCesp(DBData, DBTran, KReg, Contropartita, CespiteRif,
																	  Qta, ImportoUnit, ImportoUnitVa,
																	  ImportoAss, ImportoAssVa, SegnoRecord, CostoAggiuntivo)
			' The inner overload returns -1 on error and 0 when the key lookup finds nothing, so
			' both cases count as failure and undo the insert.
			If keyGen <= 0 Then Throw New Exception("er_InserisciRecordGiornaleCesp")

			DBTran.Commit()
			DBData.Close()

			Return keyGen

		Catch ex As Exception
			' DBTran is still Nothing if Open or BeginTransaction failed, so rollback is attempted
			' only when a transaction was actually started.
			If DBTran IsNot Nothing Then DBTran.Rollback()
			Utility.LogRecord(ex, "PWNET")
			Return -1
		Finally
			If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
		End Try

	End Function

	''' <summary>
	''' Runs on the caller's connection and transaction and does not commit, so the new row stays
	''' invisible to others until the caller commits. It returns the new CHIAVE, 0 if the key can't
	''' be read back, or -1 on error.
	''' </summary>
	Public Function InserisciRecordGiornaleCesp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReg As Integer, Contropartita As String, CespiteRif As String,
																			Qta As Decimal, ImportoUnit As Decimal, ImportoUnitVa As Decimal,
																			ImportoAss As Decimal, ImportoAssVa As Decimal, SegnoRecord As SegnoRecord, CostoAggiuntivo As Boolean) As Integer


		Try

			' The licence is checked before any SQL runs, so an unlicensed call changes nothing
			' and returns -1.
			If Not Login.validLicense Then
				Throw New Exception("er_validLicense")
			End If

			Dim strsql As String = ""
			Dim ODBCcmd As OdbcCommand = Nothing

			' Only USERINUSE, PWUTENTE and PWPROGRAMMA are bound as ? parameters. Every other
			' value is concatenated into the text: strings go through Utility.ValidateString and
			' numbers are formatted inline.
			strsql = "INSERT INTO  dt_coge_lg_ces (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KREG,CONTROPARTITA,CESPITERIF,QTA,IMPORTOUNI,IMPORTOUNIVA,IMPORTOASS,IMPORTOASSVA,SEGNORECORD,COSTOAGGIUNTIVO,"
			strsql &= " PWINUSER,PWINDATE) "

			strsql &= " VALUES(0,?,'',"
			strsql &= "CURRENT_TIMESTAMP,?,?,"
			strsql &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Alfanumerico) & "',''," 'stato
			' The key is computed inside the statement as the current maximum plus one, falling
			' back to 1 on an empty table; with a maximum of 41 the new row gets 42.
			strsql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_lg_ces AS NEWK),"
			strsql &= KReg & "," 'kreg
			strsql &= "'" & Utility.ValidateString(Contropartita, MatchType.Alfanumerico) & "'," 'contropartita
			strsql &= "'" & Utility.ValidateString(CespiteRif, MatchType.Alfanumerico) & "'," ' cespite
			' Quantities are rounded to 6 decimals and amounts to 2. Math.Round defaults to
			' banker's rounding, so 12.345 becomes 12.34 and 12.355 becomes 12.36. The comma
			' replace turns a culture-formatted "1234,5" into the SQL literal 1234.5.
			strsql &= Math.Round(Qta, 6).ToString.Replace(",", ".") & "," 'Qta
			strsql &= Math.Round(ImportoUnit, 2).ToString.Replace(",", ".") & "," 'ImportoUnit
			strsql &= Math.Round(ImportoUnitVa, 2).ToString.Replace(",", ".") & "," 'ImportoUniVa
			strsql &= Math.Round(ImportoAss, 2).ToString.Replace(",", ".") & "," 'ImportoAssieme
			strsql &= Math.Round(ImportoAssVa, 2).ToString.Replace(",", ".") & "," 'ImportoAssiemeVa
			strsql &= CInt(SegnoRecord) & ","
			strsql &= Utility.Convert_BooleanToInt(CostoAggiuntivo) & ","
			strsql &= "'" & Utility.ValidateString(Login.Utente, MatchType.Alfanumerico) & "'," 'pwinuser
			' PWINDATE is written as a bare eight-digit yyyyMMdd number, not a date literal.
			strsql &= Date.Now.ToString("yyyyMMdd") & ")" 'pwindate

			ODBCcmd = New OdbcCommand(strsql, DBdata, DBdataTran)
			' ODBC binds parameters by position, so these three calls must stay in the same order
			' as the ? marks: USERINUSE, PWUTENTE, PWPROGRAMMA. Appending "" turns Nothing into an
			' empty string.
			ODBCcmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
			ODBCcmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			ODBCcmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")

			' esecuzione query
			If ODBCcmd.ExecuteNonQuery() <> 1 Then
				' Any row count other than exactly one is treated as failure.
				Throw New Exception("er_InserisciRecordGiornaleCesp")
			End If

			' recupero chiave record
			Dim PRGNUM As Integer = 0
			Dim STRNUM As String = ""
			' The key is read back as the highest CHIAVE tagged with this session's ID, inside the
			' same transaction, so the query can see the row just inserted.
			strsql = "SELECT MAX(CHIAVE) FROM dt_coge_lg_ces WHERE USERINUSE=?"
			ODBCcmd = New OdbcCommand(strsql, DBdata, DBdataTran)
			ODBCcmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
			' A NULL result concatenates to "", which leaves PRGNUM at 0.
			STRNUM = ODBCcmd.ExecuteScalar() & ""
			If STRNUM <> "" Then PRGNUM = Integer.Parse(STRNUM)

			Return PRGNUM

		Catch ex As Exception
			' No rollback here: the transaction belongs to the caller, which sees -1 and decides.
			Utility.LogRecord(ex, "PWNET")
			Return -1
		End Try

	End Function


	''' <summary>
	''' Funzione che elimina i record del giornale dei cespiti legato al RicevutoreGiornale
	''' </summary>
	Public Function EliminaRecordsCesp(ByVal KRegCont As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' transazione
			DBDataTran = DBData.BeginTransaction()

			' All or nothing: if any single delete fails, the whole set is rolled back.
			If Not EliminaRecordsCesp(DBData, DBDataTran, KRegCont) Then
				Throw New Exception("er_EliminaRecordsCesp_" & KRegCont)
			End If

			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try


	End Function

	''' <summary>
	''' Loads every ledger row linked to the registration and deletes each one by its key. An empty
	''' list returns True.
	''' </summary>
	Public Function EliminaRecordsCesp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As Boolean

		Try

			Dim ListaRecord As ArrayList = RecuperaListaRecordCespDaKRegistrazione(DBdata, DBdataTran, KRegCont)
			If ListaRecord.Count > 0 Then
				For Each riga As RecordGiornaleCesp In ListaRecord
					' The first failed delete stops the loop. Rows already deleted stay pending in
					' the transaction until the caller rolls back.
					If Not EliminaRecordCesp(DBdata, DBdataTran, riga.Chiave) Then Throw New Exception("er_EliminaRecordCesp_" & riga.Chiave)
				Next
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
			Return False
		End Try

	End Function


	''' <summary>
	''' Funzione che elimina il record del giornale cespiti legato al Giornale
	''' </summary>
	Public Function EliminaRecordCesp(ByVal Key As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' transazione
			DBDataTran = DBData.BeginTransaction()

			If EliminaRecordCesp(DBData, DBDataTran, Key) = False Then
				Throw New Exception("er_EliminaRecordCesp_" & Key)
			End If

			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
		End Try


	End Function

	''' <summary>
	''' Key is an Integer, so the concatenated text is always a numeric literal. A key that matches
	''' no row affects 0 rows and counts as failure.
	''' </summary>
	Public Function EliminaRecordCesp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Key As Integer) As Boolean

		Try

			Dim strsql As String = "DELETE FROM dt_coge_lg_ces WHERE CHIAVE=" & Key
			Dim ODBCCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
			If ODBCCmd.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_EliminaRecordCesp_" & Key)
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, "PWNET")
			Return False
		End Try

	End Function

#End Region

#Region " Metodi - Giornale SAVE"

	''' <summary>
	''' Maps the enumerator's current row, so the caller must already have had MoveNext return True.
	''' Each Current(...) is a late-bound column lookup. A missing column or a value that can't be
	''' converted to the property's type is logged and yields Nothing.
	''' </summary>
	Public Function RiempiStrutturaRecordGiornaleSave(RigheDati As IEnumerator) As RecordGiornaleSave
		Try

			Return New RecordGiornaleSave With {
				.Chiave = RigheDati.Current("CHIAVE"),
				.SegnoRecord = RigheDati.Current("SEGNORECORD"),
				.MovProvv = RigheDati.Current("MOVPROVVI"),
				.NumReg = RigheDati.Current("NUMREG"),
				.NumRegRow = RigheDati.Current("NUMRREG"),
				.CausCont = RigheDati.Current("CAUSCONT"),
				.TipoRiga = RigheDati.Current("TIPORIGA"),
				.DescRiga = RigheDati.Current("DESCRIGA"),
				.Valuta = RigheDati.Current("VALUTA"),
				.ImportoMov = RigheDati.Current("IMPORTOMOV"),
				.ImportoMovValAz = RigheDati.Current("IMPORTOMOVVALAZ"),
				.Cambio = RigheDati.Current("CAMBIO"),
				.CodConto = RigheDati.Current("CODCONTO"),
				.DataDoc = RigheDati.Current("DATADOC"),
				.NumDoc = RigheDati.Current("NUMDOC"),
				.AnnoGiornale = RigheDati.Current("ANNOGIORNALE"),
				.AnnoCoge = RigheDati.Current("ANNOCOGE"),
				.DataRegistrazione = RigheDati.Current("DATAREGISTRAZIONE"),
				.DataCompetenza = RigheDati.Current("DATACOMPETENZA"),
				.CodModPag = RigheDati.Current("MODALITAPAGAMENTO"),
				.KFatt = RigheDati.Current("KFATT"),
				.NumPrIva = RigheDati.Current("NUMPRIVA"),
				.NumSDI = RigheDati.Current("NUMSDI"),
				.CodIva = RigheDati.Current("CODICEIVA"),
				.CodRegIva = RigheDati.Current("CODREGIVA"),
				.TipoRegIva = RigheDati.Current("TIPOREGISTRO"),
				.ImponibileMov = RigheDati.Current("IMPONIBILEMOV"),
				.ImpostaMov = RigheDati.Current("IMPOSTAMOV"),
				.ImponibileMovValAz = RigheDati.Current("IMPONIBILEMOVVALAZ"),
				.ImpostaMovValAz = RigheDati.Current("IMPOSTAMOVVALAZ"),
				.StatoReg = RigheDati.Current("STATOREG"),
				.PercIndetr = RigheDati.Current("PERCINDETR"),
				.KregTestata = RigheDati.Current("KREGTESTATA"),
				.NumRigaGiornaleIva = RigheDati.Current("NUMRIGAGIORNALEIVA"),
				.PwInUser = RigheDati.Current("PWINUSER"),
				.PwInDate = RigheDati.Current("PWINDATE"),
				.CodContatoreProtocollo = RigheDati.Current("CODICECONTNUMPROTO")
			}
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Opens its own connection without a transaction, because this is a read only.
	''' </summary>
	Public Function RecuperaRecordGiornaleSave(Chiave As Integer) As RecordGiornaleSave
		Dim DBData As OdbcConnection = New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim IVA = RecuperaRecordGiornaleSave(DBData, Nothing, Chiave)

			DBData.Close()

			Return IVA
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If

		End Try
	End Function

	Public Function RecuperaRecordGiornaleSave(ByRef DBdata As OdbcConnection, Chiave As Integer) As RecordGiornaleSave
		Try

			Dim MyRecord As RecordGiornaleSave = RecuperaRecordGiornaleSave(DBdata, Nothing, Chiave)

			Return MyRecord

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' If no row matches, the loop body never runs and an empty RecordGiornaleSave is returned
	''' rather than Nothing. If several rows matched, the last one would win.
	''' </summary>
	Public Function RecuperaRecordGiornaleSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As RecordGiornaleSave
		Try

			Dim MyRecord As New RecordGiornaleSave
			Dim strSql As String
			Dim ds As DataTable
			Dim Da As OdbcDataAdapter
			Dim ODBCcmd As OdbcCommand

			strSql = "SELECT * FROM dt_coge_lg_save WHERE  CHIAVE=" & CInt(Chiave)
			' The command is rebuilt with the transaction when one is given, so the read runs
			' inside the caller's transaction and sees its uncommitted rows.
			ODBCcmd = New OdbcCommand(strSql, DBdata)
			If DBdataTran IsNot Nothing Then
				ODBCcmd = New OdbcCommand(strSql, DBdata, DBdataTran)
			End If

			Da = New OdbcDataAdapter(ODBCcmd)
			ds = New DataTable
			Da.Fill(ds)
			Dim Righe As IEnumerator = ds.Rows.GetEnumerator()
			While Righe.MoveNext()
				MyRecord = RiempiStrutturaRecordGiornaleSave(Righe)
			End While

			Return MyRecord

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	Public Function RecuperaListaRecordSave() As ArrayList

		Dim DBData As OdbcConnection = New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim Mylist As New ArrayList
			Mylist = RecuperaListaRecordSave(DBData, Nothing)

			DBData.Close()

			Return Mylist
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
		End Try

	End Function

	Public Function RecuperaListaRecordSave(ByRef DBdata As OdbcConnection) As ArrayList
		Try

			Return RecuperaListaRecordSave(DBdata, Nothing)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function


	Public Function RecuperaListaRecordSave(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As ArrayList
		Try


			' The Coge settings dictionary controls whether the causale filter below is applied.
			Dim Funzionalita As Dictionary(Of String, String) = Utility.GetFunctions("Coge", "", True, False)
			Dim MyList As New ArrayList
			Dim Parametri As New List(Of String)

			Dim selectSQL As String = "SELECT DISTINCT KREGTESTATA FROM dt_coge_lg_save WHERE  "
			' Keeps rows whose company is unset or matches Login.Azienda and whose STATO is NULL
			' or blank. The company is the first positional parameter.
			selectSQL &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
			Parametri.Add(Login.Azienda & "")

			' A missing or blank setting means False. Any other value goes to Boolean.Parse, which
			' accepts only true/false; anything else throws, so the whole method returns Nothing.
			Dim GestionePrimaNota = If(Funzionalita.ContainsKey("GESTISCI_PRIMANOTA") AndAlso (Funzionalita("GESTISCI_PRIMANOTA") & "").Trim <> "", Boolean.Parse(Funzionalita("GESTISCI_PRIMANOTA")), False)

			If GestionePrimaNota Then

				If Funzionalita.ContainsKey("CAUSALIABILITATE") AndAlso (Funzionalita("CAUSALIABILITATE") & "").Trim <> "" Then
					' For example, "A1,B2" adds " AND CAUSCONT IN (?,?)" and two parameters. Items
					' are not trimmed, so in "A1, B2" the second parameter keeps its leading
					' space.
					Dim Causali As String() = (Funzionalita("CAUSALIABILITATE") & "").Trim.Split(","c)
					selectSQL &= " AND CAUSCONT IN (" & String.Join(",", Enumerable.Repeat("?", Causali.Length)) & ")"
					Parametri.AddRange(Causali)
				End If

			End If

			selectSQL &= " ORDER BY KREGTESTATA"

			Dim cmd As OdbcCommand = Nothing
			If DBdataTran Is Nothing Then
				cmd = New OdbcCommand(selectSQL, DBdata)
			Else
				cmd = New OdbcCommand(selectSQL, DBdata, DBdataTran)
			End If

			For Each Valore As String In Parametri
				' The names @P0, @P1, … only keep the names distinct. Binding follows the list
				' order, which matches the order of the ? marks.
				cmd.Parameters.AddWithValue("@P" & cmd.Parameters.Count, Valore)
			Next

			Dim Adapter = New OdbcDataAdapter(cmd)
			Dim ds = New DataTable
			Adapter.Fill(ds)

			For Each row As DataRow In ds.Rows
				' Each distinct KREGTESTATA is looked up as a CHIAVE, one query per key. A key
				' with no matching row adds an empty record, and a failed lookup adds Nothing.
				MyList.Add(RecuperaRecordGiornaleSave(DBdata, DBdataTran, row("KREGTESTATA")))
			Next

			Return MyList

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Opens its own connection and delegates without a transaction. TipoRiga defaults to "" and is
	''' passed through unchanged.
	''' </summary>
	Public Function RecuperaListaRecordDaKRegistrazioneSave(ByVal KRegCont As Integer, Optional TipoRiga As String = "") As ArrayList

		Dim DBData As OdbcConnection = New OdbcConnection
		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim Mylist As New ArrayList
			Mylist = RecuperaListaRecordDaKRegistrazioneSave(DBData, Nothing, KRegCont, TipoRiga)

			DBData.Close()

			Return Mylist
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then
				DBData.Close()
			End If
		End Try

	End Function

	Public Function RecuperaListaRecordDaKRegistrazioneSave(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer, Optional TipoRiga As String = "") As ArrayList
		Try

			Return RecuperaListaRecordDaKRegistrazioneSave(DBdata, Nothing, KRegCont, TipoRiga)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

#End Region


End Class
