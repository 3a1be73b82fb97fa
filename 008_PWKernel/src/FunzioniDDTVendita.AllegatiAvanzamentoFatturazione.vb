Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniDDTVendita

#Region "Allegati"

	''' <summary>
	''' Inserisce una riga per un allegato con dei riferimenti ad un documento sulla DB di Archivio
	''' </summary>
	''' <param name="DBdata">Connessione si SQL alla base dati della azienda</param>
	''' <param name="DBdataTran">Transazione su SQL</param>
	''' <param name="ChiaveDDT">Chiave pratica</param>
	''' <param name="CodiceDocumento">Codice Documento archiviato</param>
	''' <param name="DescrizioneAllegato">Descrizione Allegato</param>
	''' <param name="TipoDocumento">Tipo Documento</param>
	''' <returns>Intero > 0 chiave di dt_ddtven_all, Intero = -1 errore</returns>
	''' <remarks></remarks>
	Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal CodiceDocumento As Integer, _
										  ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
		Dim Qry As String
		Dim Chiave As Integer

		Try

			'---------------------------------------------
			'Calcolo nuovo numero Chiave per la dt_ddtven_all
			'---------------------------------------------
			Chiave = 1
			' The new key is the highest existing key plus one, read inside the caller's
			' transaction, so a maximum of 41 gives 42. On an empty table MAX returns NULL, which
			' becomes an empty string below, so the key stays 1.
			Qry = "SELECT MAX(CHIAVE) FROM dt_ddtven_all"
			Dim oCmd As New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
			Dim LastChiave As String
			' Appending an empty string turns a NULL result into "" instead of raising an error.
			LastChiave = oCmd.ExecuteScalar() & ""
			If LastChiave.Trim <> "" Then
				Chiave = Integer.Parse(LastChiave) + 1
			End If

			'--------------------------------------------
			'Inserimento Dati in dt_ddtven_all
			'--------------------------------------------
			Qry = "INSERT INTO dt_ddtven_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
			Qry += " VALUES(0,'','',"
			Qry += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
			Qry += "'" & Login.Azienda & "','',"
			Qry += Chiave & ","
			Qry += ChiaveDDT & ","
			Qry += CodiceDocumento & ","
			Qry += "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.CercaInizioCampo) & "',"
			Qry += "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.CercaInizioCampo) & "'"
			Qry += ")"

			oCmd = New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
			Dim Ris As Integer
			Ris = oCmd.ExecuteNonQuery()
			' Any row count other than one is treated as a failure and reported as -1.
			If Ris <> 1 Then
				Throw New Exception("er_inseriscirigaallegato")
			End If

			' This overload never commits or rolls back. When it returns -1, the caller owns the
			' transaction and must roll it back.
			InserisciRigaAllegato = Chiave

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			InserisciRigaAllegato = -1
		End Try
	End Function

	''' <summary>
	''' Modifica i dati dell'allegato
	''' </summary>
	''' <param name="Chiave">Chiave di collegamento</param>
	''' <param name="ChiaveAllegato">ChiaveAllegato</param>
	''' <param name="ChiaveDocumento">Chiave Documento</param>
	''' <param name="DescrizioneAllegato">Descrizione Allegato</param>
	''' <param name="NumeroDocumento">Numero</param>
	''' <param name="DataDocumento">Data</param>
	''' <param name="TipoDocumento">Tipo Documento</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, _
									 ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
		Dim DBdata As New OdbcConnection
		'Connessione su DB Azienda
		Dim DBdataTran As OdbcTransaction = Nothing
		'Transazione su aziende(DBdata)
		Dim DBArchivio As New OdbcConnection
		'Connessione su DB Archivio
		Dim DBArchivioTran As OdbcTransaction = Nothing
		'Transazione su archivio(DBArchivio)

		Try

			'--------------------------------------------
			'Apre la transazione su archivio
			'--------------------------------------------
			DBdata.ConnectionString = Login.DBAziendaString
			' Both transactions are opened before any work so that the row change and the archive
			' change are committed or rolled back together here.
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction()

			DBArchivio.ConnectionString = Login.DBArchivioString
			DBArchivio.Open()
			DBArchivioTran = DBArchivio.BeginTransaction()

			'***Call OverLoad
			If Not ModificaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, _
									NumeroDocumento, DataDocumento, TipoDocumento) Then
				Throw New Exception("er_ModificaAllegatoPratica")
			End If

			DBdataTran.Commit()
			DBdataTran = Nothing
			DBArchivioTran.Commit()
			DBdata.Close()
			DBArchivio.Close()

			ModificaAllegato = True

		Catch ex As Exception
			' A transaction is rolled back only if it was begun. A failure in Open leaves it
			' Nothing.
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			ModificaAllegato = False
		Finally
			' This runs on every path, so a connection left open by a failure is still closed.
			If DBdata.State <> System.Data.ConnectionState.Closed Then
				DBdata.Close()
			End If
			If DBArchivio.State <> System.Data.ConnectionState.Closed Then
				DBArchivio.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Modifica i dati dell'allegato
	''' </summary>
	''' <param name="DBdata">Connessione su DB Azienda</param>
	''' <param name="DBdataTran">Transazione su DB Azienda</param>
	''' <param name="DBArchivio">Connesione su DB archivio</param>
	''' <param name="DBArchivioTran">Transazione su DB Archivio</param>
	''' <param name="Chiave">Chiave di collegamento</param>
	''' <param name="ChiaveAllegato">ChiaveAllegato</param>
	''' <param name="ChiaveDocumento">Chiave Documento</param>
	''' <param name="DescrizioneAllegato">Descrizione Allegato</param>
	''' <param name="NumeroDocumento">Numero</param>
	''' <param name="DataDocumento">Data</param>
	''' <param name="TipoDocumento">Tipo Documento</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
									 ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, _
									 ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
		' DataDocumento is an Integer here, while the String-taking wrapper converts its value on
		' the call. A value that is not a whole number fails that conversion before this method
		' runs, and the wrapper then rolls back and returns False.
		Try

			If Not ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
				Throw New Exception("er_modificaallegato")
			End If

			ModificaAllegato = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			ModificaAllegato = False
		End Try
	End Function

	''' <summary>
	''' Modifica un allegato associato ad a una pratica
	''' </summary>
	''' <param name="DBdata">Connessione au DB</param>
	''' <param name="DBdataTran">Transazione su DB</param>
	''' <param name="ChiaveAllegato">Chiave dell'allegato</param>
	''' <param name="Chiave">Chiave ddt</param>
	''' <param name="ChiaveDocumento">Chiave Documento</param>
	''' <param name="Descrizione">Descrizione documento</param>
	''' <param name="Tipo">Tipo documento</param>
	''' <param name="Numero">Numero documento</param>
	''' <param name="Data">Data documento</param>
	''' <returns>True di successo, flase errore</returns>
	''' <remarks></remarks>
	Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, _
										 ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, _
										 ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
		Try
			Dim Doc As New PWKernel.FunzioniDocumentale(Login)
			Dim DocProprietà As FunzioniDocumentale.DocumentProperty = Doc.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
			' The archived document must exist before anything is changed. A Codice of 0 or less
			' means it was not found.
			If DocProprietà.Codice <= 0 Then
				Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
			End If

			Dim Qry As String
			'--------------------------------------------
			'Aggiornamento Dati in dt_ddtven_all
			'--------------------------------------------
			Qry = "UPDATE dt_ddtven_all SET"
			Qry += " PWDATA=CURRENT_TIMESTAMP,"
			Qry += " PWUTENTE='" & Login.Utente & "',"
			Qry += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			Qry += " DESCRIZIONE=?,"
			Qry += " TIPODOCUMENTO=?"
			Qry += " WHERE CHIAVE = " & ChiaveAllegato

			Dim oCmd As New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
			' Nothing is stored as an empty string. The two text values are bound as parameters
			' rather than spliced into the query.
			oCmd.Parameters.AddWithValue("DESCRIZIONE", If(Descrizione, ""))
			oCmd.Parameters.AddWithValue("TIPODOCUMENTO", If(Tipo, ""))
			Dim Ris As Integer
			Ris = oCmd.ExecuteNonQuery()
			' Exactly one row must match the key. Zero means the attachment does not exist, and
			' the caller's transaction is then rolled back.
			If Ris <> 1 Then
				Throw New Exception("er_modificarigaallegato")
			End If

			' This runs after the row update in the same transaction, so a failure here undoes the
			' row update through the caller's rollback.
			If Not Doc.ModificaAttributiFile(DBdata, DBdataTran, DocProprietà.Codice, Tipo, Numero, Data, _
					Descrizione, DocProprietà.EleIntestatario, 0) Then
				Throw New Exception("er_ModificaAttributiFile_" & DocProprietà.Codice)
			End If

			ModificaRigaAllegato = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			ModificaRigaAllegato = False
		End Try
	End Function

	''' <summary>
	''' Elimina un allegato
	''' </summary>
	''' <param name="Chiave">Chiave dell'allegato</param>
	''' <returns>True di successo, flase errore</returns>
	''' <remarks></remarks>
	Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
		Dim DBdata As New OdbcConnection
		'Connessione su DB Azienda
		Dim DBdataTran As OdbcTransaction = Nothing
		'Transazione su aziende(DBdata)
		Dim DBArchivio As New OdbcConnection
		'Connessione su DB Archivio
		Dim DBArchivioTran As OdbcTransaction = Nothing
		'Transazione su archivio(DBArchivio)

		Try

			'--------------------------------------------
			'Apre la transazione su archivio
			'--------------------------------------------
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction()

			DBArchivio.ConnectionString = Login.DBArchivioString
			DBArchivio.Open()
			DBArchivioTran = DBArchivio.BeginTransaction()

			'***Call OverLoad
			If Not EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then
				Throw New Exception("er_EliminaAllegato")
			End If

			DBdataTran.Commit()
			DBdataTran = Nothing
			DBArchivioTran.Commit()
			DBdata.Close()
			DBArchivio.Close()

			EliminaAllegato = True

		Catch ex As Exception
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			EliminaAllegato = False
		Finally
			If DBdata.State = System.Data.ConnectionState.Open Then
				DBdata.Close()
			End If
			If DBArchivio.State = System.Data.ConnectionState.Open Then
				DBArchivio.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Cancella un allegato
	''' </summary>
	''' <param name="DBdata">Connessione su DB Azienda</param>
	''' <param name="DBdataTran">Transazione su DB Azienda</param>
	''' <param name="DBArchivio">Connesione su DB archivio</param>
	''' <param name="DBArchivioTran">Transazione su DB Archivio</param>
	''' <param name="Chiave">Chiave dell'allegato</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
									ByVal Chiave As String) As Boolean
		Try
			Dim ChiaveAllegato As Integer
			' A key that is not an integer is rejected before any read. The delete filter is built
			' from the parsed value with the invariant culture, so it is always plain digits.
			If Not Integer.TryParse(Chiave, ChiaveAllegato) Then
				Throw New Exception("er_Allegato_" & Chiave)
			End If

			' The attachment is read before its row is deleted because its CodiceDocumento is
			' needed afterwards to remove the archived file.
			Dim Allegato As PWKernel.FunzioniDDTVendita.AllegatoDDT = RecuperaAllegato(DBdata, DBdataTran, Chiave)
			If Allegato.Chiave <= 0 Then
				Throw New Exception("er_Allegato_" & Chiave)
			End If

			'Cancellazione Record da Data
			Dim WhereFields As New System.Collections.Specialized.StringCollection()
			WhereFields.Add("CHIAVE=" & ChiaveAllegato.ToString(System.Globalization.CultureInfo.InvariantCulture))

			Dim Cancellazioni As Integer
			Cancellazioni = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_all", WhereFields, True)
			If Cancellazioni <= 0 Then
				Throw New Exception("er_delete_dt_ddtven_all_" & Chiave)
			End If

			'Cancella file
			Dim Doc As New PWKernel.FunzioniDocumentale(Login)
			' The file is removed only after the row delete succeeds, inside the caller's two
			' transactions. If this step fails, the caller's rollback restores the row as well.
			If Not Doc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then
				Throw New Exception("er_EliminaFile")
			End If

			EliminaAllegato = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			EliminaAllegato = False
		End Try
	End Function

#End Region

#Region "Righe"

	''' <summary>
	'''	Iincrementa l'avanzamento di fatturazione di una riga
	''' </summary>
	''' <param name="kRigaDDTVen">Chiave riga ordine origine</param>
	''' <param name="aggAvanzFattDDTVen">Flag di aggiornamento righe</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function aggAvanzFattRigaDDTVen(ByVal kRigaDDTVen As Integer, ByVal aggAvanzFattDDTVen As Boolean) As Boolean

		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try

			'--------------------------------------------
			'Connessione su DB
			'--------------------------------------------
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			'******* Call Overload ********
			If Not aggAvanzFattRigaDDTVen(DBdata, DBdataTran, kRigaDDTVen, aggAvanzFattDDTVen) Then
				Throw New Exception("er_aggAvanzFattRigaDDTVen_" & kRigaDDTVen)
			End If
			'****************************

			DBdataTran.Commit()
			DBdata.Close()
			aggAvanzFattRigaDDTVen = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If Not DBdataTran Is Nothing Then
				DBdataTran.Rollback()
			End If
			aggAvanzFattRigaDDTVen = False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	''' <summary>
	'''	Incrementa l'avanzamento di fatturazione di una riga
	''' </summary>
	''' <param name="dbData">Connessione al db Aziende</param>
	''' <param name="dbDataTran">Transazione su DB</param>
	''' <param name="kRigaDDTVen">Chiave riga ordine origine</param>
	''' <param name="aggAvanzFattDDTVen">Flag di aggiornamento righe</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function aggAvanzFattRigaDDTVen(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kRigaDDTVen As Integer, _
										   ByVal aggAvanzFattDDTVen As Boolean) As Boolean
		Try

			'--------------------------------------------
			'Recupero riga ordine origine
			'--------------------------------------------
			Dim objRigaDDTVen_Ori As RigaDDT = RecuperaRigaDDTVendita(dbData, dbDataTran, kRigaDDTVen, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' A Chiave of 0 or less means the note line was not found.
			If objRigaDDTVen_Ori.Chiave <= 0 Then
				Throw New Exception("er_objRigaDDTVen_Ori_" & kRigaDDTVen)
			End If

			'--------------------------------------------
			'Recupero la qta evasa
			'--------------------------------------------
			Dim qtaEvasa As Decimal = 0
			Dim DataFattura As Integer = 0
			Dim Qry As String
			' Adds up every invoice row that points at this note line. The GROUP BY yields one row
			' or none. With no invoice rows the loop never runs, so both the quantity and the
			' invoice date stay 0.
			Qry = "SELECT SUM(QUANTITA) AS QTATOT,MAX(DATAFATTURA) AS MAXDATA FROM dt_fatven_rows where CHIAVERIGADDT=" & objRigaDDTVen_Ori.Chiave
			Qry += " GROUP BY CHIAVERIGADDT"

			Dim oCmdTMP As New Odbc.OdbcCommand(Qry, dbData, dbDataTran)
			Dim Rec_TMP As Odbc.OdbcDataReader
			Rec_TMP = oCmdTMP.ExecuteReader()
			Do While Rec_TMP.Read()
				qtaEvasa = Rec_TMP("QTATOT")
				DataFattura = Rec_TMP("MAXDATA")
			Loop
			Rec_TMP.Close()
			'--------------------------------------------

			'--------------------------------------------
			'Aggiorna riga ddt
			'--------------------------------------------
			Qry = "UPDATE dt_ddtven_rows"
			Qry += " SET PWDATA=CURRENT_TIMESTAMP,"
			Qry += " PWUTENTE='" & Login.Utente & "',"
			Qry += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

			'--- MOD20180821 ---'
			If (DataFattura = 0) AndAlso (objRigaDDTVen_Ori.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva) Then
				Qry += " AVANZAMENTOFATTURAZIONE='N',"
			Else
				If (qtaEvasa = objRigaDDTVen_Ori.Quantita) OrElse (objRigaDDTVen_Ori.Quantita > 0 AndAlso qtaEvasa > objRigaDDTVen_Ori.Quantita) Then
					Qry += " AVANZAMENTOFATTURAZIONE='C',"
				ElseIf (qtaEvasa > 0) Then
					Qry += " AVANZAMENTOFATTURAZIONE='P',"
				ElseIf (qtaEvasa = 0) Then
					Qry += " AVANZAMENTOFATTURAZIONE='N',"
				End If
			End If
			'--- MOD20180821 ---'

			Qry += " DATAFATTURAZIONE=" & DataFattura & ","
			' The quantity is rounded to 4 decimals and formatted with the current culture. A
			' comma decimal separator is swapped for a dot to make a valid SQL number, so 2,5
			' becomes 2.5.
			Qry += " QUANTITAFATTURAZIONE=" & Math.Round(qtaEvasa, 4).ToString.Replace(",", ".")
			Qry += " WHERE CHIAVE=" & objRigaDDTVen_Ori.Chiave

			Dim oCmd As New Odbc.OdbcCommand(Qry, dbData, dbDataTran)
			Dim K As Integer
			K = oCmd.ExecuteNonQuery()
			' Exactly one line must be updated, or the whole step fails.
			If K <> 1 Then
				Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaOrdineVendita")
			End If
			'--------------------------------------------

			'--------------------------------------------
			'Aggiorna riferimenti su movimenti magazzino
			'--------------------------------------------
			If (qtaEvasa = 0) AndAlso (objRigaDDTVen_Ori.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard) Then
				Dim Mag As New PWKernel.FunzioniMagazzino(Login)
				If Not Mag.AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino(dbData, dbDataTran, objRigaDDTVen_Ori.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.Vendita, _
					   objRigaDDTVen_Ori.Chiave, TelnoVan.TelnoVan.TipoFattura.None, 0, "", 0, 0) Then
					Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentiMagazzino_KRDDT_" & objRigaDDTVen_Ori.Chiave)
				End If
			End If

			'--------------------------------------------
			'Orchestrazione 
			'Aggiorna testata ddt
			'--------------------------------------------
			If aggAvanzFattDDTVen Then
				If Not AggiornaAvanzamentoFatturazioneTestataDDTVendita(dbData, dbDataTran, objRigaDDTVen_Ori.ChiaveDDT) Then
					Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTVendita")
				End If
			End If

			aggAvanzFattRigaDDTVen = True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			aggAvanzFattRigaDDTVen = False
		End Try
	End Function

	''' <summary>
	'''	Calcola lo stato di avanzamento di una pratica
	''' </summary>
	''' <param name="ChiaveDDT">Chiave DDT</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function AggiornaAvanzamentoFatturazioneTestataDDTVendita(ByVal ChiaveDDT As Integer) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			'--------------------------------------------
			'Connessione su DB
			'--------------------------------------------
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			'objData Call Overload
			Dim Ris As Boolean
			Ris = AggiornaAvanzamentoFatturazioneTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)

			If Not Ris Then
				Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTVendita")
			End If

			DBdataTran.Commit()
			DBdata.Close()
			AggiornaAvanzamentoFatturazioneTestataDDTVendita = Ris

		Catch ex As Exception
			If Not DBdataTran Is Nothing Then
				DBdataTran.Rollback()
			End If
			Utility.LogRecord(ex, Login.Utente)
			AggiornaAvanzamentoFatturazioneTestataDDTVendita = False
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function

	''' <summary>
	'''	Calcola lo stato di avanzamento di una pratica
	''' </summary>
	''' <param name="DBdata">Connessione al db Aziende</param>
	''' <param name="DBdataTran">Transazione su DB</param>
	''' <param name="ChiaveDDT">Chiave DDT</param>
	''' <returns>True se flag di successo</returns>
	''' <remarks></remarks>
	Public Function AggiornaAvanzamentoFatturazioneTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
		Try
			'--------------------------------------------
			'Elenco Righe
			'--------------------------------------------
			Dim numCompletate As Integer = 0
			Dim numParziali As Integer = 0
			Dim numNonIniziate As Integer = 0
			Dim ImportoFatture As Decimal = 0
			Dim statiAvanz As String = "1,5,2,3"
			Dim ListaRighe As ArrayList = RecuperaRigheDDTVendita(DBdata, DBdataTran, ChiaveDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, statiAvanz, 0, "")
			For Each objRiga As RigaDDT In ListaRighe

				Select Case objRiga.AvanzamentoFatturazione
					Case Avanzamento.Completata
						numCompletate += 1
					Case Avanzamento.Parziale
						numParziali += 1
					Case Avanzamento.NonIniziata
						numNonIniziate += 1
				End Select

				' Each line adds its discounted price times its invoiced quantity. A price of
				' 12.50 with 4 invoiced adds 50.00.
				Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaDDT(objRiga)

				'Aggiorno Importo Fattura
				ImportoFatture += (PrezzoScontato * objRiga.QuantitaFatturazione)
			Next
			'--------------------------------------------

			'--------------------------------------------
			'Ricostruzione avanzamento
			'--------------------------------------------
			Dim StatoAvanzamento As Avanzamento
			' A note with no lines in the listed states counts as not started. Only a note whose
			' lines are all complete gives 'C', and any mix gives 'P'. For example, 2 complete
			' lines and 1 not started give 'P'.
			If numCompletate > 0 AndAlso numParziali = 0 AndAlso numNonIniziate = 0 Then
				StatoAvanzamento = Avanzamento.Completata
			ElseIf numCompletate = 0 AndAlso numParziali = 0 AndAlso numNonIniziate > 0 Then
				StatoAvanzamento = Avanzamento.NonIniziata
			ElseIf numCompletate = 0 AndAlso numParziali = 0 AndAlso numNonIniziate = 0 Then
				StatoAvanzamento = Avanzamento.NonIniziata
			Else
				StatoAvanzamento = Avanzamento.Parziale
			End If
			'--------------------------------------------

			'--------------------------------------------
			'Aggiorna testata
			'--------------------------------------------
			Dim Qry As String
			Qry = "UPDATE dt_ddtven_head"
			Qry += " SET PWDATA=CURRENT_TIMESTAMP,"
			Qry += " PWUTENTE='" & Login.Utente & "',"
			Qry += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			' StatoAvanzamento is always one of the three values, so a status clause is always
			' written.
			Select Case StatoAvanzamento
				Case Avanzamento.Completata
					Qry += " AVANZAMENTOFATTURAZIONE='C',"
				Case Avanzamento.Parziale
					Qry += " AVANZAMENTOFATTURAZIONE='P',"
				Case Avanzamento.NonIniziata
					Qry += " AVANZAMENTOFATTURAZIONE='N',"
			End Select
			' This uses the same comma-to-dot swap as the line quantity, but the total is written
			' without rounding.
			Qry += " VALOREFATTURAZIONE=" & ImportoFatture.ToString.Replace(",", ".")
			Qry += " WHERE CHIAVE=" & ChiaveDDT

			Dim oCmd As New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
			Dim Ris As Integer
			Ris = oCmd.ExecuteNonQuery()
			If Ris <> 1 Then
				Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTVendita")
			End If
			'--------------------------------------------

			AggiornaAvanzamentoFatturazioneTestataDDTVendita = True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			AggiornaAvanzamentoFatturazioneTestataDDTVendita = False
		End Try
	End Function

	''' <summary>
	''' Restituisce un arraylist di ddt vendita con gli estremi dei ddt senza stato da una rotta
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaDDTDaRotta(ByVal CodiceRotta As String) As ArrayList
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			' This method only reads, so no transaction is opened and Nothing is passed on.
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()

			RecuperaListaDDTDaRotta = RecuperaListaDDTDaRotta(DBdata, DBdataTran, CodiceRotta)
			DBdata.Close()

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			RecuperaListaDDTDaRotta = Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then
				DBdata.Close()
			End If
		End Try
	End Function


	''' <summary>
	''' Restituisce un arraylist di ddt vendita con gli estremi dei ddt senza stato
	''' </summary>
	''' <param name="DBdata">Connessione al db</param>
	''' <param name="CodiceRotta">Codice della rotta</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaDDTDaRotta(ByRef DBdata As OdbcConnection, ByVal CodiceRotta As String) As ArrayList
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			RecuperaListaDDTDaRotta = RecuperaListaDDTDaRotta(DBdata, DBdataTran, CodiceRotta)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			RecuperaListaDDTDaRotta = Nothing
		End Try
	End Function


	''' <summary>
	''' Restituisce un arraylist di ddt vendita con gli estremi dei ddt senza stato
	''' </summary>
	''' <param name="DBdata">Connessione al db</param>
	''' <param name="DBdataTran">Transazione associata al db</param>
	''' <param name="CodiceRotta">Codice della rotta</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function RecuperaListaDDTDaRotta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceRotta As String) As ArrayList
		Try

			Dim lista As New ArrayList

			'recupero i ddt da fatturare per quella rotta specifica
			Dim Qry As String
			Qry = "SELECT * FROM dt_ddtven_head"
			' Rows with no company are included along with those of the current company. Only
			' notes with an empty or NULL STATO are listed, and they must match the route exactly.
			Qry += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
			Qry += " AND (STATO IS NULL OR STATO = '')"
			Qry += " AND ROTTA = '" & Utility.ValidateString(CodiceRotta, TelnoVan.TelnoVan.MatchType.CercaInizioCampo) & "'"

			Dim oCmd As Odbc.OdbcCommand = Nothing
			' When there is no transaction, as when called from the two-argument overload, the
			' command runs on the connection alone.
			If DBdataTran Is Nothing Then
				oCmd = New Odbc.OdbcCommand(Qry, DBdata)
			Else
				oCmd = New Odbc.OdbcCommand(Qry, DBdata, DBdataTran)
			End If

			Dim oData As New Odbc.OdbcDataAdapter(oCmd)
			Dim Dt As New DataTable()
			oData.Fill(Dt)

			For Each row As DataRow In Dt.Rows
				lista.Add(RiempiStrutturaTestataDDTVendita(row))
			Next
			Return lista
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' Errors return Nothing, not an empty list, so callers must check for it.
			Return Nothing
		End Try
	End Function
#End Region

End Class
