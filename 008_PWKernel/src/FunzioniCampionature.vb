' Reads, inserts and updates opportunity records in the dt_camp_nopp table over ODBC, using the
' company connection string from the login. The wrappers that take no connection open their own,
' and for writes their own transaction, which they commit or roll back. They then delegate to
' overloads that take the caller's connection and transaction, so several calls can share one unit
' of work. Reads map each result row into an Opportunita through a private filler. The data
' methods catch their exceptions, log them with the login's user through Utility, and report
' failure by returning Nothing, -1 or False.
Imports System.Data.Odbc

Partial Public Class FunzioniCampionature

	''' <summary>
	''' Session data given at construction; it supplies the connection string, and the session ID,
	''' user, program and company written into inserted rows and passed to the log.
	''' </summary>
	Private Login As TelnoVan.TelnoVan.StrutturaLogin
	''' <summary>
	''' Helper built from Login; it is used for logging in every catch, for reading query rows, and
	''' for vetting text before it is spliced into SQL.
	''' </summary>
	Private Utility As TelnoVan.TelnoVan

	''' <summary>
	''' Utility is created here from the same login, so both fields are ready before any data method
	''' can log a failure.
	''' </summary>
	Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
	End Sub


	''' <summary>
	''' Builds one Opportunita from the row the enumerator currently points at, so the caller must
	''' already have called MoveNext and got True. Only DATACREAZIONE, DATAOPP and DATAFINALE are
	''' checked for DBNull; those fields keep their default when null. A null in any other column
	''' makes its CStr/CInt/CDec conversion throw, so the whole row is logged and returned as
	''' Nothing rather than as a partial record.
	''' </summary>
	Private Function RiempiStrutturaOpportunita(RigheDati As IEnumerator(Of DataRow)) As Opportunita

		Try
			Dim Tipo As New Opportunita

			Tipo.Chiave = CInt(RigheDati.Current("CHIAVE"))

			Tipo.Utente = CStr(RigheDati.Current("UTENTE"))
			Tipo.Responsabile = CStr(RigheDati.Current("RESPONSABILE"))
			Tipo.UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE"))
			If RigheDati.Current("DATACREAZIONE") IsNot DBNull.Value Then Tipo.DataCreazione = CInt(RigheDati.Current("DATACREAZIONE"))
			Tipo.NumOpp = CInt(RigheDati.Current("NUMOPP"))
			If RigheDati.Current("DATAOPP") IsNot DBNull.Value Then Tipo.DataOpp = CInt(RigheDati.Current("DATAOPP"))
			' The stored integer is cast straight to the enum; CType does not check that the value
			' is a defined member, so an unknown code passes through unchanged.
			Tipo.StatoNOpp = CType(CInt(RigheDati.Current("STATONOPP")), StatoNopp)
			Tipo.Revisione = CInt(RigheDati.Current("REVISIONE"))
			Tipo.UnitaProd = CStr(RigheDati.Current("UNITAPROD"))
			Tipo.Ufficio = CStr(RigheDati.Current("UFFICIO"))
			Tipo.Applicazione = CStr(RigheDati.Current("APPLICAZIONE"))
			Tipo.Prodotto = CStr(RigheDati.Current("PRODOTTO"))
			Tipo.ClienteRich = CStr(RigheDati.Current("CLIENTERICH"))
			Tipo.ClienteFin = CStr(RigheDati.Current("CLIENTEFIN"))
			Tipo.ContattiRich = CInt(RigheDati.Current("CONTATTORICH"))
			Tipo.ContattiFin = CInt(RigheDati.Current("CONTATTOFIN"))
			Tipo.ConsegnaPrevista = CStr(RigheDati.Current("CONSEGNAPREVISTA"))
			Tipo.NoteCliente = CStr(RigheDati.Current("NOTECLIENTE"))
			Tipo.TipoProdotto = CStr(RigheDati.Current("TIPOPRODOTTO"))
			Tipo.RifProdEsist = CStr(RigheDati.Current("RIFPRODESIST"))
			Tipo.NoteProdotto = CStr(RigheDati.Current("NOTEPROD"))
			Tipo.QtaPrevPrimoOrd = CDec(RigheDati.Current("QTAPREVPRIMOORD"))
			Tipo.QtaPrevAnnua = CDec(RigheDati.Current("QTAPREVANNUA"))
			Tipo.CadConsegne = CStr(RigheDati.Current("CADCONSEGNE"))
			Tipo.PrezzoTarget = CDec(RigheDati.Current("PREZZOTARGET"))
			Tipo.AttConcorrenza = CStr(RigheDati.Current("ATTCONCORRENZA"))
			Tipo.MacchinariClie = CType(CInt(RigheDati.Current("MACCHINARICLIE")), MacchinariClie)
			Tipo.ComportamentoMercato = CType(CInt(RigheDati.Current("COMPMERCATO")), ComportamentoMercato)
			Tipo.NoteMercato = CStr(RigheDati.Current("NOTEMERCATO"))
			Tipo.DescProdTec = CStr(RigheDati.Current("DESCPRODTEC"))
			Tipo.DescProgetto = CStr(RigheDati.Current("DESCPROGETTO"))
			Tipo.CostoTotale = CDec(RigheDati.Current("COSTOTOTALE"))
			Tipo.Pmv = CDec(RigheDati.Current("PMV"))
			Tipo.Roi = CDec(RigheDati.Current("ROI"))
			' CBool turns any nonzero numeric value into True and zero into False.
			Tipo.Fattibilita = CBool(RigheDati.Current("FATTIBILITA"))
			Tipo.MotivoFatt = CStr(RigheDati.Current("MOTIVOFATT"))
			If RigheDati.Current("DATAFINALE") IsNot DBNull.Value Then Tipo.DataFinale = CInt(RigheDati.Current("DATAFINALE"))
			Tipo.ControlloGestione = CStr(RigheDati.Current("CONTRGESTIONE"))
			Tipo.DirIndust = CStr(RigheDati.Current("DIRINDU"))
			Tipo.DirTecnico = CStr(RigheDati.Current("DIRTECNICO"))


			Return Tipo

		Catch ex As Exception

			' Returning Nothing here tells the caller the row could not be mapped.
			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		End Try

	End Function

	''' <summary>
	''' Standalone read: opens a connection without a transaction for this one lookup and returns
	''' Nothing on any failure.
	''' </summary>
	Public Function RecuperaOpportunita(Chiave As Integer) As Opportunita

		Dim DBData As New OdbcConnection

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Nothing is passed as the transaction, so the query runs outside any transaction.
			Dim Tipo As Opportunita = RecuperaOpportunita(DBData, Nothing, Chiave)

			DBData.Close()

			Return Tipo

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		Finally

			' Covers the failure path, where the Close above was skipped, so the connection is
			' never left open.
			If Not DBData.State = ConnectionState.Closed Then DBData.Close()

		End Try

	End Function

	''' <summary>
	''' Reads on a connection the caller has already opened and still owns, with no transaction;
	''' this method neither opens nor closes it.
	''' </summary>
	Public Function RecuperaOpportunita(ByRef DBdata As OdbcConnection, Chiave As Integer) As Opportunita

		Try

			Dim Tipo As Opportunita = RecuperaOpportunita(DBdata, Nothing, Chiave)

			Return Tipo

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		End Try

	End Function

	Public Function RecuperaOpportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Opportunita

		Try

			' Chiave is an Integer, so it is concatenated without quotes.
			Dim SQL As String = "SELECT * FROM dt_camp_nopp" & " WHERE CHIAVE=" & CStr(Chiave)

			Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
			' A Nothing enumerator means the query itself failed; throwing sends the SQL text to
			' the log.
			If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			Dim Tipo As New Opportunita
			' Each row overwrites Tipo, so the last row wins. With no rows, a new empty
			' Opportunita is returned, not Nothing. If the filler fails on a row, Tipo becomes
			' Nothing.
			While Righe.MoveNext
				Tipo = RiempiStrutturaOpportunita(Righe)
			End While

			Return Tipo

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		End Try

	End Function

	''' <summary>
	''' Standalone insert: runs the insert overload inside its own transaction and commits only when
	''' that overload returns a positive key. Otherwise it rolls back and returns -1.
	''' </summary>
	Public Function Inserisciopportunita(Utente As String, Responsabile As String,
	   UtenteCreazione As String, DataCreazione As Integer, NumOpp As Integer,
	   DataOpp As Integer, Revisione As Integer, UnitaProd As String, Ufficio As String,
	   Applicazione As String, Prodotto As String, ClienteRich As String, ClienteFin As String,
	   ContattoRich As Integer, ContattoFin As Integer, ConsegnaPrev As String,
	   NoteClie As String, TipoProd As String, RifProdEsist As String, NoteProd As String,
	   QtaPrevPrimoOrd As Decimal, QtaPrevAnnua As Decimal, CadCons As String,
	   PrezzoTarget As Decimal, AttConcorrenza As String, MacchinariClie As MacchinariClie,
	   CompMercato As ComportamentoMercato, NoteMercato As String,
	   DescProdTecnico As String, DescProgetto As String, CostoTot As Decimal, Pmv As Decimal, Roi As Decimal,
	   Fattibilita As Boolean, MotivoFatt As String, DataFinale As Integer, ControlloGestione As String, DirIndustr As String, DirTecnico As String) As Integer

		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			DBDataTran = DBData.BeginTransaction 'avvio transazione

			Dim K As Integer = Inserisciopportunita(DBData, DBDataTran, Utente, Responsabile,
	   UtenteCreazione, DataCreazione, NumOpp, DataOpp, Revisione, UnitaProd, Ufficio,
	   Applicazione, Prodotto, ClienteRich, ClienteFin, ContattoRich, ContattoFin,
	   ConsegnaPrev, NoteClie, TipoProd, RifProdEsist, NoteProd, QtaPrevPrimoOrd, QtaPrevAnnua,
	   CadCons, PrezzoTarget, AttConcorrenza, MacchinariClie, CompMercato, NoteMercato, DescProdTecnico, DescProgetto, CostoTot, Pmv, Roi,
	   Fattibilita, MotivoFatt, DataFinale, ControlloGestione, DirIndustr, DirTecnico)

			' The inner overload returns -1 on error and 0 if the key could not be read back, so
			' both cases abort and roll back.
			If K <= 0 Then Throw New Exception("er_Inserisciopportunita")

			DBDataTran.Commit()
			DBData.Close()
			Inserisciopportunita = K

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)

			' DBDataTran is still Nothing if opening the connection or starting the transaction
			' failed, so there is nothing to roll back.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback() 'Rollback sulla transazione

			Inserisciopportunita = -1

		Finally

			If Not DBData.State = ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Inserts one row on the caller's connection and transaction and returns its new CHIAVE, or -1
	''' on error. It never commits or rolls back; the caller owns the transaction and must undo it
	''' when -1 or 0 comes back.
	''' </summary>
	Public Function Inserisciopportunita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
		Utente As String, Responsabile As String, UtenteCreazione As String,
	   DataCreazione As Integer, NumOpp As Integer, DataOpp As Integer, Revisione As Integer,
	   UnitaProd As String, Ufficio As String, Applicazione As String, Prodotto As String,
	   ClienteRich As String, ClienteFin As String, ContattoRich As Integer, ContattoFin As Integer,
	   ConsegnaPrev As String, NoteClie As String, TipoProd As String, RifProdEsist As String,
	   NoteProd As String, QtaPrevPrimoOrd As Decimal, QtaPrevAnnua As Decimal, CadCons As String,
	   PrezzoTarget As Decimal, AttConcorrenza As String, MacchinariClie As MacchinariClie, CompMercato As ComportamentoMercato,
	   NoteMercato As String, DescProdTecnico As String, DescProgetto As String, CostoTot As Decimal,
	   Pmv As Decimal, Roi As Decimal, Fattibilita As Boolean, MotivoFatt As String, DataFinale As Integer,
	   ControlloGestione As String, DirIndustr As String, DirTecnico As String) As Integer

		Try

			Dim SQL As String =
			"INSERT INTO dt_camp_nopp " &
		"(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,UTENTE,RESPONSABILE,UTENTECREAZIONE,DATACREAZIONE,NUMOPP,DATAOPP,STATONOPP,REVISIONE,UNITAPROD,UFFICIO,APPLICAZIONE,PRODOTTO,"

			SQL = SQL &
					 "CLIENTERICH,CLIENTEFIN,CONTATTORICH,CONTATTOFIN,CONSEGNAPREVISTA,NOTECLIENTE," &
					  "TIPOPRODOTTO,RIFPRODESIST,NOTEPROD," &
					  "QTAPREVPRIMOORD,QTAPREVANNUA,CADCONSEGNE,PREZZOTARGET,ATTCONCORRENZA,MACCHINARICLIE,COMPMERCATO,NOTEMERCATO," &
					 "DESCPRODTEC,DESCPROGETTO,COSTOTOTALE,PMV,ROI,FATTIBILITA,MOTIVOFATT,DATAFINALE,CONTRGESTIONE,DIRINDU,DIRTECNICO)"

			' INUSE is fixed at 0, PRGINUSE and STATO at empty, and PWDATA at the server clock.
			' The four ? markers take, in order, USERINUSE, PWUTENTE, PWPROGRAMMA and DITTA.
			SQL = SQL & " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"

			' CHIAVE is one past the table's highest key, or 1 when the table is empty: with a
			' maximum of 41 the row gets 42. STATONOPP is always 0 on insert, whatever the caller
			' holds. Each text field has & "" added so Nothing becomes an empty string before
			' validation. Decimals are rounded to 6 places with Math.Round's default
			' round-half-to-even and their comma swapped for a dot. For example, 1.2345675 becomes
			' 1.234568, and under a comma-decimal culture "1234,5" becomes "1234.5".
			SQL = SQL &
			"(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_nopp AS NEWK)," & 'CHIAVE
			"'" & Utility.ValidateString(Utente & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Utente
			"'" & Utility.ValidateString(Responsabile & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Responsabile
			"'" & Utility.ValidateString(UtenteCreazione & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Utente Creazione
			CStr(DataCreazione) & "," & 'Data Creazione
			CStr(NumOpp) & "," & 'Numero Opportunita
			CStr(DataOpp) & "," & 'Data Opportunita
			CStr(0) & "," & 'Stato Nopp
			CStr(Revisione) & "," & 'Revisione
			"'" & Utility.ValidateString(UnitaProd & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Unita Prod
			"'" & Utility.ValidateString(Ufficio & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Ufficio
			"'" & Utility.ValidateString(Applicazione & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Applicazione
			"'" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Prodotto
			"'" & Utility.ValidateString(ClienteRich & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Cliente Richiedente
			"'" & Utility.ValidateString(ClienteFin & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Cliente Finale
			CStr(ContattoRich) & "," & 'Contatto Richiedente
			CStr(ContattoFin) & "," & 'Contatto Finale
			"'" & Utility.ValidateString(ConsegnaPrev & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Consegna Prevista
			"'" & Utility.ValidateString(NoteClie & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Note Cliente
			"'" & Utility.ValidateString(TipoProd & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Tipo Prodotto 
			"'" & Utility.ValidateString(RifProdEsist & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Rif prod Esist
			"'" & Utility.ValidateString(NoteProd & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Note Prodotto
			(Math.Round(QtaPrevPrimoOrd, 6)).ToString.Replace(",", ".") & "," & 'Qta Prw
			(Math.Round(QtaPrevAnnua, 6)).ToString.Replace(",", ".") & "," & 'Qta Prev Annua
			"'" & Utility.ValidateString(CadCons & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Cad consegne
			(Math.Round(PrezzoTarget, 6)).ToString.Replace(",", ".") & "," & 'Prezzo target
			"'" & Utility.ValidateString(AttConcorrenza & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Att Concorrenza
			CStr(CInt(MacchinariClie)) & "," & 'Macchinari Clienti
			CStr(CInt(CompMercato)) & "," & 'Comp Mercato
			"'" & Utility.ValidateString(NoteMercato & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Note Mercato
			"'" & Utility.ValidateString(DescProdTecnico & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Desc prod Tec
			"'" & Utility.ValidateString(DescProgetto & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Desc Progetto
			(Math.Round(CostoTot, 6)).ToString.Replace(",", ".") & "," & 'costo totale
			(Math.Round(Pmv, 6)).ToString.Replace(",", ".") & "," & 'PMV
			(Math.Round(Roi, 6)).ToString.Replace(",", ".") & "," & 'Roi
			CStr(Utility.Convert_BooleanToInt(Fattibilita)) & "," & 'Fattibilita
			"'" & Utility.ValidateString(MotivoFatt & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Motivo Fattibilita
			CStr(DataFinale) & "," & 'Data Finale
			"'" & Utility.ValidateString(ControlloGestione & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Controllo Gestione
			"'" & Utility.ValidateString(DirIndustr & "", TelnoVan.TelnoVan.MatchType.Contained) & "'," & 'Dir Industr
			"'" & Utility.ValidateString(DirTecnico & "", TelnoVan.TelnoVan.MatchType.Contained) & "'" & 'Dir Tecnico
			")"

			' The command runs inside the caller's transaction, so the key read-back below sees
			' this uncommitted row.
			Dim DBCommand As New OdbcCommand(SQL, DBdata, DBdataTran)
			' ODBC binds ? markers by position, not by name, so these four additions must stay in
			' the same order as the markers in the VALUES list.
			DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
			DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
			Dim X As Integer = DBCommand.ExecuteNonQuery()
			' Any row count other than exactly one is treated as a failed insert.
			If X <> 1 Then Throw New Exception("Er_Insertopportunita")


			Dim Chiave As Integer = 0

			' The key is read back as the highest CHIAVE stamped with this session's ID in
			' USERINUSE, which is the row just inserted in this transaction.
			SQL = "SELECT MAX(CHIAVE) FROM dt_camp_nopp" & " WHERE USERINUSE = ?"

			DBCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
			DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
			' If the scalar comes back empty, Chiave stays 0, which the wrapper treats as a
			' failure.
			Dim Chiave1 As String = CStr(DBCommand.ExecuteScalar & "")
			If Chiave1.Trim <> "" Then Chiave = Integer.Parse(Chiave1)

			Inserisciopportunita = Chiave

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Inserisciopportunita = -1

		End Try

	End Function
	''' <summary>
	''' Standalone update: runs the update overload inside its own transaction, commits when it
	''' returns True, and otherwise rolls back. Unlike insert, it takes Chiave to pick the row and
	''' an explicit StatoNopp.
	''' </summary>
	Public Function ModificaOpportunita(Chiave As Integer, Utente As String, Responsabile As String,
	   UtenteCreazione As String, DataCreazione As Integer, NumOpp As Integer,
	   DataOpp As Integer, StatoNopp As StatoNopp, Revisione As Integer, UnitaProd As String, Ufficio As String,
	   Applicazione As String, Prodotto As String, ClienteRich As String, ClienteFin As String,
	   ContattoRich As Integer, ContattoFin As Integer, ConsegnaPrev As String,
	   NoteClie As String, TipoProd As String, RifProdEsist As String, NoteProd As String,
	   QtaPrevPrimoOrd As Decimal, QtaPrevAnnua As Decimal, CadCons As String,
	   PrezzoTarget As Decimal, AttConcorrenza As String, MacchinariClie As MacchinariClie,
	   CompMercato As ComportamentoMercato, NoteMercato As String,
	   DescProdTecnico As String, DescProgetto As String, CostoTot As Decimal, Pmv As Decimal, Roi As Decimal,
	   Fattibilita As Boolean, MotivoFatt As String, DataFinale As Integer, ControlloGestione As String, DirIndustr As String, DirTecnico As String) As Boolean

		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' The transaction spans only the single overload call below, so a failure leaves the
			' row as it was.
			DBDataTran = DBData.BeginTransaction 'avvio transazione


			' The connection and the transaction are handed on; a False result is turned into an
			' exception so that the catch rolls back.
			If Not ModificaOpportunita(DBData, DBDataTran, Chiave, Utente, Responsabile,
			   UtenteCreazione, DataCreazione, NumOpp, DataOpp, StatoNopp, Revisione, UnitaProd, Ufficio,
			   Applicazione, Prodotto, ClienteRich, ClienteFin, ContattoRich, ContattoFin,
			   ConsegnaPrev, NoteClie, TipoProd, RifProdEsist, NoteProd, QtaPrevPrimoOrd, QtaPrevAnnua,
			   CadCons, PrezzoTarget, AttConcorrenza, MacchinariClie, CompMercato, NoteMercato, DescProdTecnico, DescProgetto,
			   CostoTot, Pmv, Roi, Fattibilita, MotivoFatt, DataFinale, ControlloGestione, DirIndustr, DirTecnico) Then
				Throw New Exception("er_ModificaOpportunita_" & CStr(Chiave))
			End If

			DBDataTran.Commit()
			DBData.Close()

			ModificaOpportunita = True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)

			' When Open or BeginTransaction failed, the transaction is still Nothing and only the
			' log entry remains.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback() 'Rollback sulla transazione

			ModificaOpportunita = False

		Finally

			If Not DBData.State = ConnectionState.Closed Then DBData.Close()

		End Try

	End Function

End Class
