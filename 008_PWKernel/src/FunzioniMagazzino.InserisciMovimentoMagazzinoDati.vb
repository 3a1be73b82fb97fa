' Records one warehouse movement row in dt_maga_mov, and runs a movement update inside its own
' transaction. The private insert works inside a connection and transaction that the caller owns.
' It builds one INSERT that mixes ODBC "?" placeholders with numbers and one-letter type codes
' written straight into the SQL text. It then reads back the highest key stamped with the current
' session id. The public update opens a connection, begins a transaction, hands both to the
' overload that takes them, then commits or rolls back. Errors are logged and become -1 or False
' rather than being rethrown.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan
Imports System.Data.SqlClient
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Box
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc.OdbcType
Imports System.Net.Mail

Partial Public Class FunzioniMagazzino

	''' <summary>
	''' Returns the new CHIAVE, 0 if the read-back finds nothing, or -1 on any error. It never
	''' commits or rolls back, so the caller decides the fate of the transaction.
	''' </summary>
	Private Function InserisciMovimentoMagazzino_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Magazzino As String, Prodotto As String, Causale As String, Segno As String, UnitaMisura As String, Quantita As Double, Prezzo As Double, Data As Integer,
													TipoElemento As String, CodiceElemento As String, ChiaveDDT As Integer, ChiaveRigaDDT As Integer, NumeroDDT As String, DataDDT As Integer, TipoDDT As TipoDDT, ChiaveFattura As Integer, ChiaveRigaFattura As Integer, TipoFattura As TipoFattura, NumeroFattura As String, DataFattura As Integer, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, NumeroOrdine As String, DataOrdine As Integer, TipoOrdine As TipoOrdine, RiferimentoNumeroMovimentoContabile As String, RiferimentoChiaveDettaglioCommessa As Integer, CodiceCommessa As String, ChiaveDettaglioRigaCommessa As Integer, ChiaveMovimentoOrigine As Integer, VoceDiCosto As String, ChiaveCollegamentoMovimenti As Integer, ChiaveLotto As Integer, ChiaveTestataLotto As Integer, ChiavePrelievo As Integer, Nota As String, ChiaveRigaLista As Integer, MovUbi As Boolean, UbixMov As String) As Integer
		Try
			'Verifica Licenza
			If Login.validLicense = False Then Throw New Exception("er_validLicense")

			' Appending "" turns Nothing into an empty string before Trim, so a missing or blank
			' warehouse is rejected instead of failing on the Trim call.
			If (Magazzino & "").Trim = "" Then Throw New Exception("er_Magazzino")

			Dim StrSQL As String

			StrSQL = "INSERT INTO dt_maga_mov (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,MAGAZZINO,PRODOTTO,CAUSALE,SEGNO,UM,QUANTITA,PREZZO,DATA,TIPOELEMENTO,CODICEELEMENTO,CHIAVEDDT,CHIAVERIGADDT,NUMERODDT,DATADDT,TIPODDT,CHIAVEFATTURA,CHIAVERIGAFATTURA,TIPOFATTURA,NUMEROFATTURA,DATAFATTURA,CHIAVEORDINE,CHIAVERIGAORDINE,NUMEROORDINE,DATAORDINE,TIPOORDINE,RIFNUMMOVCONTABILE,RIFCHIAVEDETTAGLIOCOMMESSA,CODICECOMMESSA,CHIAVEDETTAGLIORIGACOMMESSA,CHIAVEMOVIMENTOORIGINE,VOCEDICOSTO,CHIAVECOLLEGAMENTOMOVIMENTI,CHIAVELOTTO,CHIAVETESTATALOTTO,CHIAVEPRELIEVO,CHIAVECONTROLLOQ,NOTA,ANALIZZATO,"
			StrSQL &= "VAAG1,VAAG2,VAAG3,VATOT,PWINUSER,PWINDATE,CHIAVERIGALISTA,MOVUBI,UBIXMOV)"
			' ODBC binds "?" markers by position, not by name, so the AddWithValue calls below
			' must keep exactly the order of the markers in this text.
			StrSQL &= " VALUES(0,?,'',"
			StrSQL &= "CURRENT_TIMESTAMP,?,?,"
			StrSQL &= "?,'',"
			' The key is computed inside the INSERT itself: with a current maximum of 41 the row
			' gets 42, and an empty table gives 1.
			StrSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_mov AS NEWK),"
			StrSQL &= "?,"
			StrSQL &= "?,"
			StrSQL &= "?,"
			StrSQL &= "?,"
			StrSQL &= "?,"
			' Rounding to 6 decimals and replacing the comma keeps the literal valid SQL under a
			' comma-decimal culture, so 2,5 becomes 2.5.
			StrSQL &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
			StrSQL &= Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
			StrSQL &= Data & ","
			StrSQL &= "?,"
			StrSQL &= "?,"
			StrSQL &= ChiaveDDT & ","
			StrSQL &= ChiaveRigaDDT & ","
			StrSQL &= "?,"
			StrSQL &= DataDDT & ","
			' Maps the DDT type to a letter: Fornitore to F, Cliente to T, Vettura to V, and
			' anything else to an empty string.
			Select Case TipoDDT
				Case TelnoVan.TelnoVan.TipoDDT.Fornitore
					StrSQL &= "'F',"
				Case TelnoVan.TelnoVan.TipoDDT.Cliente
					StrSQL &= "'T',"
				Case TelnoVan.TelnoVan.TipoDDT.Vettura
					StrSQL &= "'V',"
				Case TelnoVan.TelnoVan.TipoDDT.Vuoto
					StrSQL &= "'',"
				Case Else
					StrSQL &= "'',"
			End Select
			StrSQL &= ChiaveFattura & ","
			StrSQL &= ChiaveRigaFattura & ","
			' Unlike the DDT and order mappings, an unmatched invoice type is stored as 'F', the
			' same as Fornitore.
			Select Case TipoFattura
				Case TelnoVan.TelnoVan.TipoFattura.Fornitore
					StrSQL &= "'F',"
				Case TelnoVan.TelnoVan.TipoFattura.Cliente
					StrSQL &= "'V',"
				Case TelnoVan.TelnoVan.TipoFattura.Nota
					StrSQL &= "'N',"
				Case TelnoVan.TelnoVan.TipoFattura.Vuoto
					StrSQL &= "'',"
				Case Else
					StrSQL &= "'F',"
			End Select
			StrSQL &= "?,"
			StrSQL &= DataFattura & ","
			StrSQL &= ChiaveOrdine & ","
			StrSQL &= ChiaveRigaOrdine & ","
			StrSQL &= "?,"
			StrSQL &= DataOrdine & ","
			' Maps the order type: Acquisto to A, Cliente to C, Produzione to P,
			' DerivatoDaProduzione to V, and anything else to an empty string.
			Select Case TipoOrdine
				Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
					StrSQL &= "'A',"
				Case TelnoVan.TelnoVan.TipoOrdine.Cliente
					StrSQL &= "'C',"
				Case TelnoVan.TelnoVan.TipoOrdine.Produzione
					StrSQL &= "'P',"
				Case TelnoVan.TelnoVan.TipoOrdine.DerivatoDaProduzione
					StrSQL &= "'V',"
				Case TelnoVan.TelnoVan.TipoOrdine.Vuoto
					StrSQL &= "'',"
				Case Else
					StrSQL &= "'',"
			End Select
			StrSQL &= "?,"
			StrSQL &= RiferimentoChiaveDettaglioCommessa & ","
			StrSQL &= "?,"
			StrSQL &= ChiaveDettaglioRigaCommessa & ","
			StrSQL &= ChiaveMovimentoOrigine & ","
			StrSQL &= "?,"
			StrSQL &= ChiaveCollegamentoMovimenti & ","
			StrSQL &= ChiaveLotto & ","
			StrSQL &= ChiaveTestataLotto & ","
			StrSQL &= ChiavePrelievo & ","
			' Literal zero for CHIAVECONTROLLOQ; the "0" two lines below fills ANALIZZATO.
			StrSQL &= "0,"
			StrSQL &= "?,"
			StrSQL &= "0,"
			' Fills VAAG1, VAAG2, VAAG3 and VATOT with zero, binds PWINUSER, and writes PWINDATE
			' as an eight-digit year-month-day number taken from the local clock.
			StrSQL &= "0,0,0,0,?," & Now.ToString("yyyyMMdd") & ","
			' ChiaveRigaLista is written as a quoted string even though it is an Integer.
			StrSQL &= "'" & ChiaveRigaLista & "',"
			StrSQL &= Utility.Convert_BooleanToInt(MovUbi) & ","
			StrSQL &= "?)"
			Dim cmdSQL As New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
			' The order of these values follows the placeholders, from USERINUSE through UBIXMOV.
			' The session id stored here is what the read-back query below filters on.
			cmdSQL.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
			cmdSQL.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
			cmdSQL.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			cmdSQL.Parameters.AddWithValue("DITTA", Login.Azienda & "")
			cmdSQL.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
			cmdSQL.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
			cmdSQL.Parameters.AddWithValue("CAUSALE", Causale & "")
			cmdSQL.Parameters.AddWithValue("SEGNO", Segno & "")
			cmdSQL.Parameters.AddWithValue("UM", UnitaMisura & "")
			cmdSQL.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento & "")
			cmdSQL.Parameters.AddWithValue("CODICEELEMENTO", CodiceElemento & "")
			cmdSQL.Parameters.AddWithValue("NUMERODDT", NumeroDDT & "")
			cmdSQL.Parameters.AddWithValue("NUMEROFATTURA", NumeroFattura & "")
			cmdSQL.Parameters.AddWithValue("NUMEROORDINE", NumeroOrdine & "")
			cmdSQL.Parameters.AddWithValue("RIFNUMMOVCONTABILE", RiferimentoNumeroMovimentoContabile & "")
			cmdSQL.Parameters.AddWithValue("CODICECOMMESSA", CodiceCommessa & "")
			cmdSQL.Parameters.AddWithValue("VOCEDICOSTO", VoceDiCosto & "")
			' If(Nota, "") only replaces Nothing with an empty string and keeps any other value as
			' it is.
			cmdSQL.Parameters.AddWithValue("NOTA", If(Nota, ""))
			cmdSQL.Parameters.AddWithValue("PWINUSER", Login.Utente & "")
			cmdSQL.Parameters.AddWithValue("UbixMov", UbixMov & "")
			' Any affected-row count other than exactly 1 counts as a failure.
			If cmdSQL.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciMovimentoMagazzino")

			Dim ChiaveMov As Integer = 0
			' Runs inside the same transaction, so the row just inserted is visible. If this
			' session had written keys 42 and 57, the query returns 57.
			StrSQL = "SELECT MAX(CHIAVE) FROM dt_maga_mov "
			StrSQL &= "WHERE USERINUSE=?"
			cmdSQL = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
			cmdSQL.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
			Dim ChiaveString As String = cmdSQL.ExecuteScalar & ""
			' A NULL result becomes "" after concatenation, so the method returns 0 instead of
			' failing in Integer.Parse.
			If ChiaveString <> "" Then ChiaveMov = Integer.Parse(ChiaveString)

			Return ChiaveMov
		Catch ex As Exception
			' Errors are only logged here; rollback is left to whoever owns DBdataTran.
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function
	Public Function ModificaMovimentoMagazzino(ChiaveMovimento As Integer, Quantita As Double, Prezzo As Double, Data As Integer, CodElemento As String, ChiaveLotto As Integer, ModificaMovimentoOrigine As Boolean, Magazzino As String) As Boolean
		'Creazione connessione al db
		Dim DBdata As New Odbc.OdbcConnection
		' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached. If
		' Open fails, there is nothing to roll back.
		Dim DBdataTran As Odbc.OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			' A False result from the overload is turned into an exception, so it takes the same
			' rollback path as a thrown error.
			If ModificaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, Quantita, Prezzo, Data, CodElemento, ChiaveLotto, ModificaMovimentoOrigine, Magazzino) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")

			DBdataTran.Commit()
			DBdata.Close()
			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Closes the connection on every failure path. After a successful Close its state is
			' already Closed, so it is not closed a second time.
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function
End Class
