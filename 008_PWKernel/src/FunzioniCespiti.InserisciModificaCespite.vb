' Inserts and updates fixed-asset rows in the an_prod_cesp table. Each operation comes in layers:
' a self-contained overload opens a connection to Login.DBAziendaString, starts a transaction,
' delegates to an overload that takes a caller's connection and transaction, then commits or rolls
' back on its Boolean result. The worker overloads build SQL text that mixes inlined literals with
' "?" placeholders, collect the placeholder values in a list in the same order, and bind them
' through AggiungiParametri. The insert and the full update also keep a bill-of-materials link
' from CespitePadre to the asset through FunzioniDistintaBase, inside the same transaction. Every
' public method catches exceptions, logs them with Login.Utente and returns False instead of
' throwing.
Imports System.Collections.Generic
Imports System.Data.Odbc
Partial Public Class FunzioniCespiti

	''' <summary>
	''' ODBC placeholders are positional, so the "?" name is ignored and values bind strictly in
	''' list order. With UsaDitta set, the insert list starts Utente, ApplicazioneDelTab, Azienda,
	''' CodiceProdotto, matching the first four "?" in its SQL.
	''' </summary>
	Private Sub AggiungiParametri(ByVal cmd As OdbcCommand, ByVal valori As List(Of String))
		For Each valore As String In valori
			' A Nothing value is sent as an empty string, so a column bound here never receives a
			' database NULL.
			cmd.Parameters.AddWithValue("?", If(valore, ""))
		Next
	End Sub

	''' <summary>
	''' Unpacks a Cespite into the positional insert overload on the caller's connection and
	''' transaction. It neither commits nor rolls back, so the caller owns the transaction outcome.
	''' The asset starts with no assigned employee, because the insert takes no assignment
	''' arguments.
	''' </summary>
	Public Function InserisciCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cespite As Cespite, ByVal UsaDitta As Boolean) As Boolean

		Try
			' The positional overload already logs its own failure and returns False. Throwing
			' here writes a second log record whose message carries the asset code.
			If InserisciCespite(DBdata, DBdataTran, Cespite.CodiceProdotto, Cespite.CodiceAlias1, Cespite.CodiceAlias2, Cespite.DescCespite, CBool(Cespite.Alienato), Cespite.DataAlienazione, Cespite.Matricola, Cespite.Categoria, Cespite.NormaCEE, Cespite.Marca, Cespite.Modello, Cespite.DataCostruzione, Cespite.AnnoAmmortamentoIniziale, Cespite.AnnoAmmortamentoAttuale, Cespite.CategoriaContabile, Cespite.LineaProdotto, Cespite.UnitaProduttiva, Cespite.AnnoAcquisto, Cespite.ValoreAcquisto, Cespite.ValoreResiduo, Cespite.ValoreFondoAtt, Cespite.ValoreTotCespite, Cespite.RifAcquisto, Cespite.Nota, Cespite.Capitalizzato, Cespite.ImportoAlienazione, Cespite.RifAlienazione, Cespite.Famiglia, Cespite.CespitePadre, UsaDitta) = False Then
				Throw New Exception("Er_InsertCespite_" + Cespite.CodiceProdotto)
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Self-contained insert. Because it runs in its own transaction, the new row and any parent
	''' link are either both committed or both rolled back.
	''' </summary>
	Public Function InserisciCespite(ByVal CodiceProdotto As String, ByVal CodiceAlias1 As String, ByVal CodiceAlias2 As String, ByVal DescCespite As String, ByVal Alienato As Boolean, ByVal DataAlienazione As Integer, ByVal Matricola As String, ByVal Categoria As String, ByVal NormaCEE As Boolean, ByVal Marca As String, ByVal Modello As String, ByVal DataCostruzione As Integer, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAmmortamentoAttuale As Integer, ByVal CategoriaContabile As String, ByVal LineaProdotto As String, ByVal UnitaProduttiva As String, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreResiduo As Decimal, ByVal ValoreFondoAtt As Decimal, ByVal ValoreTotCespite As Decimal, ByVal rifAcquisto As String, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal ImportoAlienazione As Decimal, ByVal RifAlienazione As String, ByVal Famiglia As String, ByVal CespitePadre As String, ByVal UsaDitta As Boolean) As Boolean
		' --------------------------------------------------------
		' Inserisce un nuovo Cespite sul database dell'azienda
		' --------------------------------------------------------
		Dim iDBVar_Cespiti As New OdbcConnection
		Dim TRAN As OdbcTransaction = Nothing

		Try

			' The connection string is read from Login on every call, so nothing is shared between
			' calls.
			iDBVar_Cespiti.ConnectionString = Login.DBAziendaString

			' Apro il database
			iDBVar_Cespiti.Open()

			' Apro la transazione
			TRAN = iDBVar_Cespiti.BeginTransaction()

			' Richiamo la routine di interrogazione
			If InserisciCespite(iDBVar_Cespiti, TRAN, CodiceProdotto, CodiceAlias1, CodiceAlias2, DescCespite, Alienato, DataAlienazione, Matricola, Categoria, NormaCEE, Marca, Modello, DataCostruzione, AnnoAmmortamentoIniziale, AnnoAmmortamentoAttuale, CategoriaContabile, LineaProdotto, UnitaProduttiva, AnnoAcquisto, ValoreAcquisto, ValoreResiduo, ValoreFondoAtt, ValoreTotCespite, rifAcquisto, Nota, Capitalizzato, ImportoAlienazione, RifAlienazione, Famiglia, CespitePadre, UsaDitta) = False Then
				' Throwing instead of returning sends control to the catch block, which is where
				' the rollback happens.
				Throw New Exception("Er_InsertCespite_" + CodiceProdotto)
			End If

			' se è andato tutto bene chiudo la transazione
			TRAN.Commit()

			' Closing here covers the success path. The Finally block closes the connection on any
			' path where an exception left it open.
			iDBVar_Cespiti.Close()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' TRAN is still Nothing when Open or BeginTransaction failed, so in that case there is
			' nothing to roll back.
			If TRAN IsNot Nothing Then TRAN.Rollback()
			Return False
		Finally
			If Not iDBVar_Cespiti.State = ConnectionState.Closed Then iDBVar_Cespiti.Close()
		End Try

	End Function

	''' <summary>
	''' Worker insert on DBdata, enlisting DBdataTran when one is given. It returns True only when
	''' exactly one row was inserted and, if CespitePadre is non-blank, the parent link was also
	''' added.
	''' </summary>
	Public Function InserisciCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceAlias1 As String, ByVal CodiceAlias2 As String, ByVal DescCespite As String, ByVal Alienato As Boolean, ByVal DataAlienazione As Integer, ByVal Matricola As String, ByVal Categoria As String, ByVal NormaCEE As Boolean, ByVal Marca As String, ByVal Modello As String, ByVal DataCostruzione As Integer, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAmmortamentoAttuale As Integer, ByVal CategoriaContabile As String, ByVal LineaProdotto As String, ByVal UnitaProduttiva As String, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreResiduo As Decimal, ByVal ValoreFondoAtt As Decimal, ByVal ValoreTotCespite As Decimal, ByVal rifAcquisto As String, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal ImportoAlienazione As Decimal, ByVal RifAlienazione As String, ByVal Famiglia As String, ByVal CespitePadre As String, ByVal UsaDitta As Boolean) As Boolean
		' --------------------------------------------------------
		' Inserisce un nuovo Cespite sul database dell'azienda
		' --------------------------------------------------------
		Dim SQLquery As String = ""
		Dim cmdMySQL As OdbcCommand

		Try

			' Each "?" appended to SQLquery is immediately followed by the Add of its value. Keep
			' that pairing whenever columns are reordered, or values will bind to the wrong
			' columns.
			Dim parametri As New List(Of String)

			' The column list names 39 columns, and the VALUES part built below must supply
			' exactly 39 values in the same order.
			SQLquery = "INSERT INTO an_prod_cesp (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEPRODOTTO,CODICEALIAS1,CODICEALIAS2,DESCCESPITE,ALIENATO,DATAALIENAZIONE,MATRICOLA,CATEGORIA,NORMACEE,MARCA,MODELLO,DATACOSTRUZIONE,ANNOAMMORTAMENTOINIZIALE,ANNOAMMORTAMENTOATTUALE,CATEGORIACONTABILE,LINEAPRODOTTO,UNITAPRODUTTIVA,ANNOACQUISTO,VALOREACQUISTO,VALORERESIDUO,VALOREFONDOATT,VALORETOTCESPITE,RIFACQUISTO,NOTA,CAPITALIZZATO,IMPORTOALIENAZIONE,RIFALIENAZIONE,DIPASSEGNATO,DATAASSEGNAZIONE,FAMIGLIA,CESPITEPADRE)"
			' A new row starts with INUSE 0, empty USERINUSE and PRGINUSE, and the server's
			' current timestamp in PWDATA. Only the user and program are bound.
			SQLquery += " VALUES(" & "0,'','',CURRENT_TIMESTAMP,?,?,"
			parametri.Add(Login.Utente)
			parametri.Add(Login.ApplicazioneDelTab)
			' DITTA gets Login.Azienda only when UsaDitta is set; otherwise it is empty. The
			' update methods match a blank or NULL DITTA for any company, so a row inserted
			' without a company can still be updated later with UsaDitta set.
			If UsaDitta Then
				SQLquery += "?,"
				parametri.Add(Login.Azienda)
			Else
				SQLquery += "'',"
			End If
			' STATO is always inserted empty.
			SQLquery += "'',"
			SQLquery += "?,"
			parametri.Add(CodiceProdotto)
			SQLquery += "'" & Utility.ValidateString(If(CodiceAlias1, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "'" & Utility.ValidateString(If(CodiceAlias2, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "'" & Utility.ValidateString(If(DescCespite, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			' Boolean flags are inlined as whatever Utility.Convert_BooleanToInt returns for them.
			SQLquery += Utility.Convert_BooleanToInt(Alienato) & ","
			' Integer dates and years are inlined through VB string concatenation. For example, a
			' value of 0 produces "0,".
			SQLquery += DataAlienazione & ","
			SQLquery += "'" & Utility.ValidateString(If(Matricola, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "'" & Utility.ValidateString(If(Categoria, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += Utility.Convert_BooleanToInt(NormaCEE) & ","
			SQLquery += "'" & Utility.ValidateString(If(Marca, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "'" & Utility.ValidateString(If(Modello, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += DataCostruzione & ","
			SQLquery += AnnoAmmortamentoIniziale & ","
			SQLquery += AnnoAmmortamentoAttuale & ","
			SQLquery += "?,"
			parametri.Add(CategoriaContabile)
			SQLquery += "?,"
			parametri.Add(LineaProdotto)
			SQLquery += "?,"
			parametri.Add(UnitaProduttiva)
			SQLquery += AnnoAcquisto & ","
			' Each amount is rounded to 6 decimals with the default banker's rounding, then any
			' comma is replaced by a dot. Under a comma-decimal culture, 1234.5678915 rounds to
			' 1234.567892, prints as "1234,567892" and is sent as 1234.567892. The default Decimal
			' format adds no group separators, so the only comma present is the decimal one.
			SQLquery += Math.Round(ValoreAcquisto, 6).ToString.Replace(",", ".") & ","
			SQLquery += Math.Round(ValoreResiduo, 6).ToString.Replace(",", ".") & ","
			SQLquery += Math.Round(ValoreFondoAtt, 6).ToString.Replace(",", ".") & ","
			SQLquery += Math.Round(ValoreTotCespite, 6).ToString.Replace(",", ".") & ","
			SQLquery += "'" & Utility.ValidateString(If(rifAcquisto, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "?,"
			parametri.Add(Nota)
			SQLquery += Utility.Convert_BooleanToInt(Capitalizzato) & ","
			SQLquery += Math.Round(ImportoAlienazione, 6).ToString.Replace(",", ".") & ","
			' RIFALIENAZIONE is bound. DIPASSEGNATO is set to empty and DATAASSEGNAZIONE to 0, so
			' a new asset always starts unassigned. ModificaDatiAssegnazioneCespite or the full
			' update set these two columns later.
			SQLquery += "?,'',0,"
			parametri.Add(RifAlienazione)
			SQLquery += "'" & Utility.ValidateString(Famiglia, TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += "'" & Utility.ValidateString(CespitePadre, TelnoVan.TelnoVan.MatchType.CompleteString) & "')"

			cmdMySQL = Nothing

			' The command is enlisted in the caller's transaction only when one was passed in;
			' with Nothing, it runs on the connection alone.
			If DBdataTran Is Nothing Then
				cmdMySQL = New OdbcCommand(SQLquery, DBdata)
			Else
				cmdMySQL = New OdbcCommand(SQLquery, DBdata, DBdataTran)
			End If
			' Parameters are bound after the command is built. The following ExecuteNonQuery must
			' report exactly one affected row, or the insert is treated as failed.
			AggiungiParametri(cmdMySQL, parametri)

			' Eseguo la query
			If Not cmdMySQL.ExecuteNonQuery = 1 Then Throw New Exception


			' When a parent code is given, the asset is also registered as a child line of that
			' parent. Because this uses the same connection and transaction, a failure here also
			' undoes the insert in the self-contained caller.
			If If(CespitePadre, "").Trim <> "" Then


				Dim xFunzDistBase As New FunzioniDistintaBase(Login)
				' The new link line takes its sequence number from CalcolaNumSequenzaSuccessivo
				' for this parent, so it is placed after the parent's existing lines.
				Dim NumSeq As Integer = xFunzDistBase.CalcolaNumSequenzaSuccessivo(DBdata, DBdataTran, CespitePadre, "")

				' These fixed arguments are the same ones the full update uses when it re-links
				' the asset to a new parent, so both paths create identical link rows.
				If Not xFunzDistBase.AggiungiFiglio(DBdata, DBdataTran,
													CespitePadre,
													CodiceProdotto,
													1D,
													0,
													99999999,
													NumSeq,
													False,
													0D,
													"",
													False) Then Throw New Exception("er_AggiungiFiglio_" + CodiceProdotto + "_Padre_" + CespitePadre)

			End If

			' This point is reached only after the row insert and, where requested, the parent
			' link have both succeeded.
			Return True

		Catch ex As Exception
			' Only logging and a False result happen here. A caller-supplied transaction is left
			' open, and the caller decides whether to roll it back.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Self-contained full update from a Cespite object. It opens its own connection and calls the
	''' positional worker directly, also passing DipendenteAssegnato and DataAssegnazione. The
	''' worker's argument order puts UsaDitta before the assignment fields, unlike the insert, where
	''' UsaDitta comes last.
	''' </summary>
	Public Function ModificaCespite(ByVal Cespite As Cespite, ByVal UsaDitta As Boolean) As Boolean
		' --------------------------------------------------------
		' Modifica un Cespite esistente
		' --------------------------------------------------------
		Dim iDBVar_Cespiti As New OdbcConnection
		Dim TRAN As OdbcTransaction = Nothing

		Try

			iDBVar_Cespiti.ConnectionString = Login.DBAziendaString

			' Apro il database
			iDBVar_Cespiti.Open()

			' Apro la transazione
			TRAN = iDBVar_Cespiti.BeginTransaction()

			' Richiamo la routine di interrogazione
			If ModificaCespite(iDBVar_Cespiti, TRAN, Cespite.CodiceProdotto, Cespite.CodiceAlias1, Cespite.CodiceAlias2, Cespite.DescCespite, CBool(Cespite.Alienato), Cespite.DataAlienazione, Cespite.Matricola, Cespite.Categoria, Cespite.NormaCEE, Cespite.Marca, Cespite.Modello, Cespite.DataCostruzione, Cespite.AnnoAmmortamentoIniziale, Cespite.AnnoAmmortamentoAttuale, Cespite.CategoriaContabile, Cespite.LineaProdotto, Cespite.UnitaProduttiva, Cespite.AnnoAcquisto, Cespite.ValoreAcquisto, Cespite.ValoreResiduo, Cespite.ValoreFondoAtt, Cespite.ValoreTotCespite, Cespite.RifAcquisto, Cespite.Nota, Cespite.Capitalizzato, Cespite.ImportoAlienazione, Cespite.RifAlienazione, UsaDitta, Cespite.DipendenteAssegnato, Cespite.DataAssegnazione, Cespite.Famiglia, Cespite.CespitePadre) = False Then
				' Throwing makes the catch block roll back the update and any change to the parent
				' link.
				Throw New Exception("Er_ModificaCespite_" + Cespite.CodiceProdotto)
			End If

			' se è andato tutto bene chiudo la transazione
			TRAN.Commit()

			iDBVar_Cespiti.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If TRAN IsNot Nothing Then TRAN.Rollback()
			Return False
		Finally
			' Closes the connection on every exception path, whether or not a transaction was
			' opened.
			If Not iDBVar_Cespiti.State = ConnectionState.Closed Then iDBVar_Cespiti.Close()
		End Try

	End Function

	''' <summary>
	''' Same as the self-contained object overload, but it runs on the caller's connection and
	''' transaction and leaves commit and rollback to the caller.
	''' </summary>
	Public Function ModificaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cespite As Cespite, ByVal UsaDitta As Boolean) As Boolean

		Try
			If ModificaCespite(DBdata, DBdataTran, Cespite.CodiceProdotto, Cespite.CodiceAlias1, Cespite.CodiceAlias2, Cespite.DescCespite, CBool(Cespite.Alienato), Cespite.DataAlienazione, Cespite.Matricola, Cespite.Categoria, Cespite.NormaCEE, Cespite.Marca, Cespite.Modello, Cespite.DataCostruzione, Cespite.AnnoAmmortamentoIniziale, Cespite.AnnoAmmortamentoAttuale, Cespite.CategoriaContabile, Cespite.LineaProdotto, Cespite.UnitaProduttiva, Cespite.AnnoAcquisto, Cespite.ValoreAcquisto, Cespite.ValoreResiduo, Cespite.ValoreFondoAtt, Cespite.ValoreTotCespite, Cespite.RifAcquisto, Cespite.Nota, Cespite.Capitalizzato, Cespite.ImportoAlienazione, Cespite.RifAlienazione, UsaDitta, Cespite.DipendenteAssegnato, Cespite.DataAssegnazione, Cespite.Famiglia, Cespite.CespitePadre) = False Then
				Throw New Exception("Er_ModificaCespite_" + Cespite.CodiceProdotto)
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Self-contained full update taking every field positionally. It wraps the worker in its own
	''' transaction, so a failure while moving the parent link also undoes the row update.
	''' </summary>
	Public Function ModificaCespite(ByVal CodiceProdotto As String, ByVal CodiceAlias1 As String, ByVal CodiceAlias2 As String, ByVal DescCespite As String, ByVal Alienato As Boolean, ByVal DataAlienazione As Integer, ByVal Matricola As String, ByVal Categoria As String, ByVal NormaCEE As Boolean, ByVal Marca As String, ByVal Modello As String, ByVal DataCostruzione As Integer, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAmmortamentoAttuale As Integer, ByVal CategoriaContabile As String, ByVal LineaProdotto As String, ByVal UnitaProduttiva As String, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreResiduo As Decimal, ByVal ValoreFondoAtt As Decimal, ByVal ValoreTotCespite As Decimal, ByVal rifAcquisto As String, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal ImportoAlienazione As Decimal, ByVal RifAlienazione As String, ByVal UsaDitta As Boolean, ByVal DipendenteAssegnato As String, ByVal DataAssegnazione As Integer, ByVal Famiglia As String, ByVal CespitePadre As String) As Boolean
		' --------------------------------------------------------
		' Modifica un Cespite esistente
		' --------------------------------------------------------
		Dim iDBVar_Cespiti As New OdbcConnection
		Dim TRAN As OdbcTransaction = Nothing

		Try

			iDBVar_Cespiti.ConnectionString = Login.DBAziendaString

			' Apro il database
			iDBVar_Cespiti.Open()

			' Apro la transazione
			TRAN = iDBVar_Cespiti.BeginTransaction()

			' Richiamo la routine di interrogazione
			If ModificaCespite(iDBVar_Cespiti, TRAN, CodiceProdotto, CodiceAlias1, CodiceAlias2, DescCespite, Alienato, DataAlienazione, Matricola, Categoria, NormaCEE, Marca, Modello, DataCostruzione, AnnoAmmortamentoIniziale, AnnoAmmortamentoAttuale, CategoriaContabile, LineaProdotto, UnitaProduttiva, AnnoAcquisto, ValoreAcquisto, ValoreResiduo, ValoreFondoAtt, ValoreTotCespite, rifAcquisto, Nota, Capitalizzato, ImportoAlienazione, RifAlienazione, UsaDitta, DipendenteAssegnato, DataAssegnazione, Famiglia, CespitePadre) = False Then
				Throw New Exception("Er_ModificaCespite_" + CodiceProdotto)
			End If

			' se è andato tutto bene chiudo la transazione
			TRAN.Commit()

			iDBVar_Cespiti.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If TRAN IsNot Nothing Then TRAN.Rollback()
			Return False
		Finally
			If Not iDBVar_Cespiti.State = ConnectionState.Closed Then iDBVar_Cespiti.Close()
		End Try

	End Function

	''' <summary>
	''' Worker full update. It reads the current row first, because the old CespitePadre is needed
	''' to move the bill-of-materials link. It then rewrites the row and re-links the asset only if
	''' its parent changed.
	''' </summary>
	Public Function ModificaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceAlias1 As String, ByVal CodiceAlias2 As String, ByVal DescCespite As String, ByVal Alienato As Boolean, ByVal DataAlienazione As Integer, ByVal Matricola As String, ByVal Categoria As String, ByVal NormaCEE As Boolean, ByVal Marca As String, ByVal Modello As String, ByVal DataCostruzione As Integer, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAmmortamentoAttuale As Integer, ByVal CategoriaContabile As String, ByVal LineaProdotto As String, ByVal UnitaProduttiva As String, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal ValoreResiduo As Decimal, ByVal ValoreFondoAtt As Decimal, ByVal ValoreTotCespite As Decimal, ByVal rifAcquisto As String, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal ImportoAlienazione As Decimal, ByVal RifAlienazione As String, ByVal UsaDitta As Boolean, ByVal DipendenteAssegnato As String, ByVal DataAssegnazione As Integer, ByVal Famiglia As String, ByVal CespitePadre As String) As Boolean
		' --------------------------------------------------------
		' Modifica un Cespite esistente
		' --------------------------------------------------------
		Dim SQLquery As String = ""
		Dim cmdMySQL As OdbcCommand
		Dim cespiteEsistente As Cespite

		Try


			' The read uses the same connection and transaction, so it sees earlier uncommitted
			' writes from the same caller. Only the result's CodiceProdotto and CespitePadre are
			' used below.
			cespiteEsistente = PrelevaCespite(DBdata, DBdataTran, CodiceProdotto, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' A blank CodiceProdotto on the returned record means no row was found. The method
			' then stops before any write.
			If If(cespiteEsistente.CodiceProdotto, "").Trim = "" Then Throw New Exception("er_PrelevaCespite_" + CodiceProdotto)


			Dim parametri As New List(Of String)

			' This UPDATE leaves INUSE, DITTA, STATO and CODICEPRODOTTO untouched and overwrites
			' every other column from the arguments. Callers must therefore pass all current
			' values, not just the ones that changed.
			SQLquery = "UPDATE an_prod_cesp SET"
			SQLquery += " PWDATA=CURRENT_TIMESTAMP,"
			SQLquery += " PWUTENTE=?,"
			parametri.Add(Login.Utente)
			SQLquery += " PWPROGRAMMA=?,"
			parametri.Add(Login.ApplicazioneDelTab)
			SQLquery += " CODICEALIAS1='" & Utility.ValidateString(If(CodiceAlias1, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " CODICEALIAS2='" & Utility.ValidateString(If(CodiceAlias2, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " DESCCESPITE='" & Utility.ValidateString(If(DescCespite, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " ALIENATO=" & Utility.Convert_BooleanToInt(Alienato) & ","
			SQLquery += " DATAALIENAZIONE=" & DataAlienazione & ","
			SQLquery += " MATRICOLA='" & Utility.ValidateString(If(Matricola, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " CATEGORIA='" & Utility.ValidateString(If(Categoria, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " NORMACEE=" & Utility.Convert_BooleanToInt(NormaCEE) & ","
			SQLquery += " MARCA='" & Utility.ValidateString(If(Marca, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " MODELLO='" & Utility.ValidateString(If(Modello, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " DATACOSTRUZIONE=" & DataCostruzione & ","
			SQLquery += " ANNOAMMORTAMENTOINIZIALE=" & AnnoAmmortamentoIniziale & ","
			SQLquery += " ANNOAMMORTAMENTOATTUALE=" & AnnoAmmortamentoAttuale & ","
			SQLquery += " CATEGORIACONTABILE=?,"
			parametri.Add(CategoriaContabile)
			SQLquery += " LINEAPRODOTTO=?,"
			parametri.Add(LineaProdotto)
			SQLquery += " UNITAPRODUTTIVA=?,"
			parametri.Add(UnitaProduttiva)
			SQLquery += " ANNOACQUISTO=" & AnnoAcquisto & ","
			SQLquery += " VALOREACQUISTO=" & Math.Round(ValoreAcquisto, 6).ToString.Replace(",", ".") & ","
			SQLquery += " VALORERESIDUO=" & Math.Round(ValoreResiduo, 6).ToString.Replace(",", ".") & ","
			SQLquery += " VALOREFONDOATT=" & Math.Round(ValoreFondoAtt, 6).ToString.Replace(",", ".") & ","
			SQLquery += " VALORETOTCESPITE=" & Math.Round(ValoreTotCespite, 6).ToString.Replace(",", ".") & ","
			SQLquery += " RIFACQUISTO='" & Utility.ValidateString(If(rifAcquisto, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " NOTA=?,"
			parametri.Add(Nota)
			SQLquery += " CAPITALIZZATO=" & Utility.Convert_BooleanToInt(Capitalizzato) & ","
			SQLquery += " IMPORTOALIENAZIONE=" & Math.Round(ImportoAlienazione, 6).ToString.Replace(",", ".") & ","
			SQLquery += " RIFALIENAZIONE=?,"
			parametri.Add(RifAlienazione)
			SQLquery += " DIPASSEGNATO='" & Utility.ValidateString(If(DipendenteAssegnato, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " DATAASSEGNAZIONE=" & DataAssegnazione & ","
			SQLquery += " FAMIGLIA='" & Utility.ValidateString(If(Famiglia, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			SQLquery += " CESPITEPADRE='" & Utility.ValidateString(If(CespitePadre, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "'"

			' The WHERE placeholders come after all SET placeholders in the SQL, so their values
			' must also be added to the list after all SET values.
			SQLquery += " WHERE CODICEPRODOTTO=?"
			parametri.Add(CodiceProdotto)
			' With UsaDitta set, rows whose DITTA is NULL or empty also match. If both a company
			' row and a blank row share this code, two rows are updated, the one-row check below
			' fails, and the self-contained callers roll back.
			If UsaDitta = True Then
				SQLquery += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
				parametri.Add(Login.Azienda)
			End If

			cmdMySQL = Nothing

			If DBdataTran Is Nothing Then
				cmdMySQL = New OdbcCommand(SQLquery, DBdata)
			Else
				cmdMySQL = New OdbcCommand(SQLquery, DBdata, DBdataTran)
			End If
			' ExecuteNonQuery must report exactly one updated row. Zero rows, which happens when
			' no row matches the code or company, also counts as a failure.
			AggiungiParametri(cmdMySQL, parametri)

			' Eseguo la query
			If Not cmdMySQL.ExecuteNonQuery = 1 Then Throw New Exception


			' Gestione Distinta Base e Padre

			If If(CespitePadre, "").Trim <> If(cespiteEsistente.CespitePadre, "").Trim Then

				' The link is moved only when the trimmed parent code changed, with Nothing
				' treated as empty. For example, changing the parent from A to B deletes the A
				' link and adds a B link; A to blank only deletes; blank to B only adds.
				Dim xFDB As New FunzioniDistintaBase(Login)


				' Leggo la Riga di DB del vecchio Padre ...
				'   ... per cercare e Eliminare ...
				'      ... la vecchia riga di DB
				Dim rigaDB As FunzioniDistintaBase.DistintaBase
				' Looks up the existing link line from the old parent to this asset, so that
				' exactly that line can be removed.
				rigaDB = xFDB.RecuperaDistinta(DBdata, DBdataTran, If(cespiteEsistente.CespitePadre, "").Trim,
											   If(CodiceProdotto, "").Trim,
											   -1,
											   0)
				' A blank Padre on the result means no old link line was found, so the delete is
				' skipped.
				If If(rigaDB.Padre, "").Trim <> "" Then


					' The delete is keyed on the found line's own Padre, Codice and Sequenza, not
					' on the arguments passed in.
					If Not xFDB.EliminaDistinta(DBdata, DBdataTran,
												rigaDB.Padre,
												rigaDB.Codice,
												rigaDB.Sequenza,
												False,
												0) Then Throw New Exception("er_EliminaDistinta_Padre_" + If(rigaDB.Padre, "").Trim + "_Figlio_" + If(rigaDB.Codice, "").Trim)

				End If


				' A blank new parent leaves the asset unlinked after any old link has been
				' removed.
				If If(CespitePadre, "").Trim <> "" Then


					' The sequence number is computed for the new parent, after any delete on the
					' old parent has already run in this transaction.
					Dim NumSeq As Integer = xFDB.CalcolaNumSequenzaSuccessivo(DBdata, DBdataTran, CespitePadre, "")

					' Same fixed arguments as the insert path, so an asset re-linked here gets the
					' same kind of link line as a newly inserted one.
					If Not xFDB.AggiungiFiglio(DBdata, DBdataTran,
											   CespitePadre,
											   CodiceProdotto,
											   1D,
											   0,
											   99999999,
											   NumSeq,
											   False,
											   0D,
											   "",
											   False) Then Throw New Exception("er_AggiungiFiglio_" + CodiceProdotto + "_Padre_" + CespitePadre)

				End If

			End If


			' Reached only after the row update and any needed link move have both succeeded.
			Return True

		Catch ex As Exception
			' A caller-supplied transaction is left open here; the caller must roll it back when
			' it gets False.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Self-contained wrapper that updates only an asset's assignment fields inside its own
	''' transaction.
	''' </summary>
	Public Function ModificaDatiAssegnazioneCespite(ByVal CodiceProdotto As String, ByVal UsaDitta As Boolean, ByVal DipendenteAssegnato As String, ByVal DataAssegnazione As Integer) As Boolean
		' ------------------------------------------------------------------------
		' Modifica i dati di assegnazione di un Cespite esistente
		' ------------------------------------------------------------------------
		Dim iDBVar_Cespiti As New OdbcConnection
		Dim TRAN As OdbcTransaction = Nothing

		Try

			iDBVar_Cespiti.ConnectionString = Login.DBAziendaString

			' Apro il database
			iDBVar_Cespiti.Open()

			' Apro la transazione
			TRAN = iDBVar_Cespiti.BeginTransaction()

			' Richiamo la routine di interrogazione
			If ModificaDatiAssegnazioneCespite(iDBVar_Cespiti, TRAN, CodiceProdotto, UsaDitta, DipendenteAssegnato, DataAssegnazione) = False Then
				Throw New Exception("erModificaDatiAssegnazioneCespite_" + CodiceProdotto)
			End If

			' se è andato tutto bene chiudo la transazione
			TRAN.Commit()
			iDBVar_Cespiti.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If TRAN IsNot Nothing Then TRAN.Rollback()
			Return False
		Finally
			If Not iDBVar_Cespiti.State = ConnectionState.Closed Then iDBVar_Cespiti.Close()
		End Try

	End Function

	''' <summary>
	''' Updates only the audit columns plus DIPASSEGNATO and DATAASSEGNAZIONE. It does not read the
	''' row first and does not touch the parent link. An unknown code updates zero rows and returns
	''' False.
	''' </summary>
	Public Function ModificaDatiAssegnazioneCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal UsaDitta As Boolean, ByVal DipendenteAssegnato As String, ByVal DataAssegnazione As Integer) As Boolean
		' ------------------------------------------------------------------------
		' Modifica i dati di assegnazione di un Cespite esistente
		' ------------------------------------------------------------------------
		Dim SQLquery As String = ""
		Dim cmdMySQL As OdbcCommand

		Try

			Dim parametri As New List(Of String)

			SQLquery = "UPDATE an_prod_cesp SET"
			SQLquery += " PWDATA=CURRENT_TIMESTAMP,"
			SQLquery += " PWUTENTE=?,"
			parametri.Add(Login.Utente)
			SQLquery += " PWPROGRAMMA=?,"
			parametri.Add(Login.ApplicazioneDelTab)
			SQLquery += " DIPASSEGNATO='" & Utility.ValidateString(If(DipendenteAssegnato, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "',"
			' As the last SET column, this one has no trailing comma before WHERE.
			SQLquery += " DATAASSEGNAZIONE=" & DataAssegnazione
			SQLquery += " WHERE CODICEPRODOTTO=?"
			parametri.Add(CodiceProdotto)
			' The same company filter as the full update, with the same effect: rows with a blank
			' or NULL DITTA also match.
			If UsaDitta = True Then
				SQLquery += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
				parametri.Add(Login.Azienda)
			End If

			cmdMySQL = Nothing

			If DBdataTran Is Nothing Then
				cmdMySQL = New OdbcCommand(SQLquery, DBdata)
			Else
				cmdMySQL = New OdbcCommand(SQLquery, DBdata, DBdataTran)
			End If
			AggiungiParametri(cmdMySQL, parametri)

			' Eseguo la query
			If Not cmdMySQL.ExecuteNonQuery = 1 Then Throw New Exception

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Self-contained wrapper that updates only an asset's purchase fields inside its own
	''' transaction.
	''' </summary>
	Public Function ModificaDatiAcquistoCespite(ByVal CodiceProdotto As String, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal rifAcquisto As String, ByVal UsaDitta As Boolean) As Boolean
		' ------------------------------------------------------------------------
		' Modifica i dati di Acquisto Cespite esistente
		' ------------------------------------------------------------------------
		Dim iDBVar_Cespiti As New OdbcConnection
		Dim TRAN As OdbcTransaction = Nothing

		Try

			iDBVar_Cespiti.ConnectionString = Login.DBAziendaString

			' Apro il database
			iDBVar_Cespiti.Open()

			' Apro la transazione
			TRAN = iDBVar_Cespiti.BeginTransaction()

			' Richiamo la routine di interrogazione
			If ModificaDatiAcquistoCespite(iDBVar_Cespiti, TRAN, CodiceProdotto, AnnoAmmortamentoIniziale, AnnoAcquisto, ValoreAcquisto, rifAcquisto, UsaDitta) = False Then
				Throw New Exception("er_ModificaDatiAcquistoCespite_" + CodiceProdotto)
			End If

			' se è andato tutto bene chiudo la transazione
			TRAN.Commit()
			iDBVar_Cespiti.Close()

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If TRAN IsNot Nothing Then TRAN.Rollback()
			Return False
		Finally
			If Not iDBVar_Cespiti.State = ConnectionState.Closed Then iDBVar_Cespiti.Close()
		End Try

	End Function

	''' <summary>
	''' Updates only ANNOAMMORTAMENTOINIZIALE, ANNOACQUISTO, VALOREACQUISTO and RIFACQUISTO, plus
	''' the audit columns. VALORERESIDUO, VALOREFONDOATT and VALORETOTCESPITE are left as they are,
	''' even though the purchase value changes.
	''' </summary>
	Public Function ModificaDatiAcquistoCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal AnnoAmmortamentoIniziale As Integer, ByVal AnnoAcquisto As Integer, ByVal ValoreAcquisto As Decimal, ByVal rifAcquisto As String, ByVal UsaDitta As Boolean) As Boolean
		' ------------------------------------------------------------------------
		' Modifica i dati di Acquisto di un Cespite esistente
		' ------------------------------------------------------------------------
		Dim SQLquery As String = ""
		Dim cmdMySQL As OdbcCommand

		Try

			Dim parametri As New List(Of String)

			SQLquery = "UPDATE an_prod_cesp SET"
			SQLquery += " PWDATA=CURRENT_TIMESTAMP,"
			SQLquery += " PWUTENTE=?,"
			parametri.Add(Login.Utente)
			SQLquery += " PWPROGRAMMA=?,"
			parametri.Add(Login.ApplicazioneDelTab)
			SQLquery += " ANNOAMMORTAMENTOINIZIALE=" & AnnoAmmortamentoIniziale & ","
			SQLquery += " ANNOACQUISTO=" & AnnoAcquisto & ","
			' Rounded and dot-formatted like the insert. For example, 1500.1234567 is sent as
			' 1500.123457.
			SQLquery += " VALOREACQUISTO=" & Math.Round(ValoreAcquisto, 6).ToString.Replace(",", ".") & ","
			SQLquery += " RIFACQUISTO='" & Utility.ValidateString(If(rifAcquisto, ""), TelnoVan.TelnoVan.MatchType.CompleteString) & "'"
			SQLquery += " WHERE CODICEPRODOTTO=?"
			parametri.Add(CodiceProdotto)
			If UsaDitta = True Then
				SQLquery += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
				parametri.Add(Login.Azienda)
			End If

			cmdMySQL = Nothing

			If DBdataTran Is Nothing Then
				cmdMySQL = New OdbcCommand(SQLquery, DBdata)
			Else
				cmdMySQL = New OdbcCommand(SQLquery, DBdata, DBdataTran)
			End If
			AggiungiParametri(cmdMySQL, parametri)

			' Eseguo la query
			If Not cmdMySQL.ExecuteNonQuery = 1 Then Throw New Exception

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

End Class
