' Stores material lines attached to a work report in dt_rapportini_mat, and declares the data
' types for report headers, hour lines, schedules, contracts and permission flags. Update and
' delete each have two overloads. The outer one opens a connection from Login.DBAziendaString,
' starts a transaction, calls the overload that takes a connection and transaction, then commits
' or rolls back. Insert exists only in the inner form, so the caller supplies the open connection
' and transaction. Errors are logged through Utility.LogRecord and returned as -1 or False instead
' of being thrown.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports System.Math
Imports System.Data

Partial Public Class FunzioniRapportini
	
	''' <summary>
	''' Reads the next key inside the caller's transaction and returns it, or -1 on any failure.
	''' COALESCE makes the first key 1 when the table is empty.
	''' </summary>
	Public Function InserisciMaterialeRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal MaterialeInserito As String, ByVal QtaInserita As Decimal, ByVal UMInserita As String, ByVal Prodotto As String, ByVal Qta As Decimal, ByVal UM As String) As Integer
		Try
			'Calcolo Chiave
			Dim NewChiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_rapportini_mat", DBdata, DBdataTran).ExecuteScalar())
			'Insert
			Dim Sql As String = "INSERT INTO dt_rapportini_mat (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERAPPORTINO,MATERIALEINSERITO,QTAINSERITA,UMINSERITA,PRODOTTO,QTA,UM,UTENTECREAZIONE, DATACREAZIONE) VALUES"
			' Fills the lock and audit columns: INUSE is 0, the current user, application and
			' company are stamped, STATO is empty, and the timestamps come from the database
			' clock.
			Sql &= " (0,'','',CURRENT_TIMESTAMP,'" & Utility.ValidateSQL(Login.Utente) & "','" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "','" & Utility.ValidateSQL(Login.Azienda) & "',''," 
			Sql &= NewChiave & ","
			Sql &= ChiaveRapportino & ","
			Sql &= "'" & Utility.ValidateSQL(MaterialeInserito) & "',"
			' Rounds to six decimals and builds the literal with the current culture, so a comma
			' separator is turned into a dot for SQL; with an Italian culture, 2,5 becomes 2.5.
			Sql &= Math.Round(QtaInserita, 6).ToString.Replace(",", ".") & ","
			Sql &= "'" & Utility.ValidateSQL(UMInserita) & "',"
			Sql &= "'" & Utility.ValidateSQL(Prodotto) & "',"
			Sql &= Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
			Sql &= "'" & Utility.ValidateSQL(UM) & "',"
			Sql &= "'" & Utility.ValidateSQL(Login.Utente) & "',"
			Sql &= "CURRENT_TIMESTAMP)"
			Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
			' Exactly one inserted row is required; any other count throws, and the Catch turns
			' that into -1.
			If Cmd.ExecuteNonQuery <> 1 Then
				Throw New Exception
			End If
			Return NewChiave
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function
	
	''' <summary>
	''' Self-contained overload that owns its connection and transaction. It returns True only after
	''' the commit.
	''' </summary>
	Public Function ModificaMaterialeRapportino(ByVal Chiave As Integer, ByVal MaterialeInserito As String, ByVal QtaInserita As Decimal, ByVal UMInserita As String, ByVal Prodotto As String, ByVal Qta As Decimal, ByVal UM As String) As Boolean
		Dim DBAzienda As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			DBAzienda.ConnectionString = Login.DBAziendaString
			DBAzienda.Open()
			DBdataTran = DBAzienda.BeginTransaction
			' The inner overload reports failure as False rather than throwing, so the failure is
			' raised here to reach the rollback in the Catch.
			If ModificaMaterialeRapportino(DBAzienda, DBdataTran, Chiave, MaterialeInserito, QtaInserita, UMInserita, Prodotto, Qta, UM) = False Then
				Throw New Exception("Er_Edit")
			End If
			DBdataTran.Commit()
			DBAzienda.Close()
			Return True
		Catch ex As Exception
			' The transaction is still Nothing when Open or BeginTransaction failed, so there is
			' nothing to roll back.
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Closes the connection on the error paths; the success path has already closed it.
			If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
		End Try
	End Function

	''' <summary>
	''' Rewrites every material field and the PW audit columns but leaves the creation user and date
	''' untouched. If DBdataTran is Nothing, the command runs outside any transaction.
	''' </summary>
	Public Function ModificaMaterialeRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal MaterialeInserito As String, ByVal QtaInserita As Decimal, ByVal UMInserita As String, ByVal Prodotto As String, ByVal Qta As Decimal, ByVal UM As String) As Boolean
		Try
			'Update 
			Dim Sql As String = "UPDATE dt_rapportini_mat SET"
			Sql &= " PWDATA=CURRENT_TIMESTAMP,"
			Sql &= " PWUTENTE='" & Utility.ValidateSQL(Login.Utente) & "',"
			Sql &= " PWPROGRAMMA='" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "',"
			Sql &= " MATERIALEINSERITO='" & Utility.ValidateString(MaterialeInserito, MatchType.SQL) & "',"
			Sql &= " QTAINSERITA=" & Math.Round(QtaInserita, 6).ToString.Replace(",", ".") & ","
			Sql &= " UMINSERITA='" & Utility.ValidateString(UMInserita, MatchType.SQL) & "',"
			Sql &= " PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.SQL) & "',"
			Sql &= " QTA=" & Math.Round(Qta, 6).ToString.Replace(",", ".") & ","
			Sql &= " UM='" & Utility.ValidateString(UM, MatchType.SQL) & "'"
			Sql &= " WHERE CHIAVE=" & Chiave
			Dim Cmd As OdbcCommand = Nothing
			If DBdataTran Is Nothing Then
				Cmd = New OdbcCommand(Sql, DBdata)
			Else
				Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
			End If
			' Zero rows (unknown key) or more than one matching row both count as failure, so
			' False is returned.
			If Cmd.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_ModificaMaterialeRapportino_" & Chiave)
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	
	''' <summary>
	''' Same open, delegate, commit or rollback pattern as the self-contained update overload.
	''' </summary>
	Public Function EliminaMaterialeRapportino(ByVal Chiave As Integer) As Boolean
		Dim DBAzienda As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			DBAzienda.ConnectionString = Login.DBAziendaString
			DBAzienda.Open()
			DBdataTran = DBAzienda.BeginTransaction
			If EliminaMaterialeRapportino(DBAzienda, DBdataTran, Chiave) = False Then
				Throw New Exception("Er_EliminaMaterialeRapportino_" & Chiave)
			End If
			DBdataTran.Commit()
			DBAzienda.Close()
			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
		End Try
	End Function

	''' <summary>
	''' Passes the key condition as a single "CHIAVE=n" entry to Utility.DeleteRecord and succeeds
	''' only when that call returns 1.
	''' </summary>
	Public Function EliminaMaterialeRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
		Try
			Dim SC As New Specialized.StringCollection
			SC.Add("CHIAVE=" & Chiave)
			If Utility.DeleteRecord(DBdata, DBdataTran, "dt_rapportini_mat", SC, True) <> 1 Then
				Throw New Exception("Er_EliminaMaterialeRapportino_" & Chiave)
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Plain data holder for a report header. Data is an integer date, and Ore stays Nothing until
	''' a caller assigns a list.
	''' </summary>
	Public Class TestataRapportino
		Public InUse As Boolean
		Public UserInUse As String
		Public PrgInUse As String
		Public PWData As Date
		Public PWUtente As String
		Public PWProgramma As String
		Public Ditta As String
		Public Stato As String
		Public Chiave As Integer
		Public Data As Integer
		Public Cliente As String
		Public OperatoriCoinvolti As String
		Public Nota As String
		Public Inviato As Boolean
		Public Archiviato As Boolean
		Public Firmato As Boolean
		Public Firmatario As String
		Public DataFirma As Date?
		Public Numero As String
		Public UtenteCreazione As String
		Public DataCreazione As Date
		Public Matricola As String
		Public NotaAggiuntiva As String
		Public Revisione As Integer
		Public Ore As List(Of OraRapportino)
		Public ChiaveOfferta As Integer
	End Class

	''' <summary>
	''' One time entry of a report. Date and times are stored separately and combined by the two
	''' properties below.
	''' </summary>
	Public Class OraRapportino
		Public Chiave As Integer
		Public ChiaveRapportino As Integer
		Public Data As Integer
		Public Operatore As String
		Public OraInizio As TimeSpan
		Public OraFine As TimeSpan
		Public MinutiLavorati As Decimal
		Public MinutiViaggio As Decimal
		Public MinutiTotale As Integer
		Public DistanzaViaggio As Integer
		Public ChiaveOfferta As Integer
		Public ChiaveRigaOfferta As Integer
		Public Nota As String
		Public Tipo As TipoRapportino
		Public Urgenza As Boolean
		Public Garanzia As Boolean
		Public ChiaveTicket As Integer
		Public OmaggioUscita As Boolean
		Public AttivConcl As Boolean

		Public ReadOnly Property DataOraInizio As Date
			Get
				' Converts the integer date through the DateFromString extension and adds the
				' start time; an OraInizio of 08:30 adds 8.5 hours to the date that conversion
				' returns.
				Return Me.Data.DateFromString.Add(Me.OraInizio)
			End Get
		End Property

		Public ReadOnly Property DataOraFine As Date
			Get
				Return Me.Data.DateFromString.Add(Me.OraFine)
			End Get
		End Property
	End Class

	''' <summary>
	''' Operatore holds a comma-separated list of operators, which is exposed as an array by
	''' Operatori.
	''' </summary>
	Public Structure Orario
		Public Chiave As Integer
		Public Operatore As String
		Public Descrizione As String
		Public OreSt As String
		Public Extra1 As String
		Public Extra2 As String
		Public Uscita As String
		Public Urgenza As String
		Public ModMail As String
		Public Helpdesk As String
		Public Istruzione As String
		Public TipoDefault As TipoRapportino
		ReadOnly Property Operatori() As String()
			Get
				' A Nothing value is treated as empty and empty entries are dropped, so "A,,B"
				' gives {"A","B"}. Entries are not trimmed, so "A, B" yields " B".
				Return If(Me.Operatore, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
			End Get
		End Property
	End Structure

	Public Structure ContrattoRapportino
		Public Chiave As Integer
		Public Numero As String
		Public Descrizione As String
		Public Cliente As String
		Public Tipo As TipoContratto
		Public DataContr As Integer
		Public DataInizio As Integer
		Public DataFine As Integer
		Public Stato As StatoContratto
		Public DataChiusura As Integer
		''' <summary>
		''' Counts calendar months inclusively from the start month to the end month, ignoring days.
		''' The property has no declared type, so it returns Object.
		''' </summary>
		ReadOnly Property MesiTotali
			Get
				Dim DataDa As Date = CInt(Me.DataInizio).DateFromString
				Dim DataA As Date = CInt(Me.DataFine).DateFromString
				' Falls back to 1 when either date is invalid or the start is not before the end.
				If If(DataDa.IsValidDate AndAlso DataA.IsValidDate, DataDa >= DataA, True) Then
					Return 1
				Else
					Dim MeseTotali As Integer = 0
					If DataDa.Year <> DataA.Year Then
						' Across years, counts the months left in the start year including its own
						' month, plus the months of the end year. November to February two years
						' later gives 2 + 2 + 12 = 16.
						MeseTotali = DataA.Month + (12 - DataDa.Month + 1)
						MeseTotali += (DataA.Year - DataDa.Year - 1) * 12
					Else
						' Within one year, March to June gives 6 - 3 + 1 = 4.
						MeseTotali = DataA.Month - DataDa.Month + 1
					End If
					Return MeseTotali
				End If
			End Get
		End Property
	End Structure

	''' <summary>
	''' Flag values combine with Or; AllPermission is 3, and Visualize is an alias of Visualizza
	''' (1).
	''' </summary>
	<Flags()> Public Enum AzioniAllegato As Integer
		<ComponentModel.Description("None")> Nessuna = 0
		<ComponentModel.Description("View")> Visualizza = 1 << 0
		<ComponentModel.Description("Edit")> Modifica = 1 << 1
		AllPermission = Visualizza Or Modifica : Visualize = Visualizza
	End Enum

	<Flags()> Public Enum AzioniMateriale As Integer
		<ComponentModel.Description("None")> Nessuna = 0
		<ComponentModel.Description("View")> Visualizza = 1 << 0
		<ComponentModel.Description("Edit")> Modifica = 1 << 1
		''' <summary>
		''' ModificaMateriale and CancellaMateriale both equal Modifica (2), so testing either
		''' checks the same bit.
		''' </summary>
		ModificaMateriale = Modifica : CancellaMateriale = Modifica
	End Enum

	<Flags()> Public Enum AzioniOraRapportino As Integer
		<ComponentModel.Description("None")> Nessuna = 0
		<ComponentModel.Description("View")> Visualizza = 1 << 0
		<ComponentModel.Description("Edit")> Modifica = 1 << 1
		<ComponentModel.Description("Delete")> Eliminare = 1 << 2
	End Enum

	<Flags()> Public Enum AzioniRapportino As Integer
		<ComponentModel.Description("None")> Nessuna = 0
		<ComponentModel.Description("View")> Visualizza = 1 << 0
		<ComponentModel.Description("Edit")> ModificaTestata = 1 << 1
		<ComponentModel.Description("Delete")> Elimina = 1 << 2
		<ComponentModel.Description("CreateOffer")> CreazioneOfferta = 1 << 3
		<ComponentModel.Description("DisableOfferCreation")> DisabilitaCreazioneOfferta = 1 << 4
		<ComponentModel.Description("EnableOfferCreation")> AbilitaCreazioneOfferta = 1 << 5
		<ComponentModel.Description("CreatePDF")> GeneraPDF = 1 << 6
		<ComponentModel.Description("SendEMail")> InviaMail = 1 << 7
		<ComponentModel.Description("AddToTimeTable")> AggiungiOre = 1 << 8
		<ComponentModel.Description("AddAttachment")> AggiungiAllegati = 1 << 9
		<ComponentModel.Description("AddMaterial")> AggiungiMateriali = 1 << 10
		''' <summary>
		''' &amp;H7FF is 2047, which sets bits 0 through 10, the eleven flags declared above.
		''' </summary>
		<ComponentModel.Description("All")> Tutti = &H7FF
		''' <summary>
		''' Each alias shares the value of an existing flag, so a permission check through an alias
		''' tests that flag's bit.
		''' </summary>
		ModificaMateriale = AggiungiMateriali : InserisciMateriale = AggiungiMateriali : VisualizzaAllegati = Visualizza : VisualizzaModificaTuttiAlleg = AggiungiAllegati : Modificare = ModificaTestata : Modify = ModificaTestata : InserisciAllegato = AggiungiAllegati : EliminaAllegato = AggiungiAllegati : Invio = InviaMail : AggiungiOraRapportino = AggiungiOre
	End Enum

	''' <summary>
	''' Mirrors the columns written by InserisciMaterialeRapportino, plus the creation user and
	''' date.
	''' </summary>
	Public Structure MaterialeRapportino
		Public Chiave As Integer
		Public ChiaveRapportino As Integer
		Public MaterialeInserito As String
		Public QtaInserita As Decimal
		Public UMInserita As String
		Public Prodotto As String
		Public Qta As Decimal
		Public UM As String
		Public UtenteCreazione As String
		Public DataCreazione As Date
	End Structure

	''' <summary>
	''' Row of a contract with its own validity range stored as integer dates.
	''' </summary>
	Public Structure RigaContratto
		Public Chiave As Integer
		Public ChiaveContratto As Integer
		Public Prodotto As String
		Public DataInizio As Integer
		Public DataFine As Integer
		Public QtaEffettiva As Decimal
	End Structure

	Public Structure RigaContrattoPrevista
		Public Chiave As Integer
		Public ChiaveContratto As Integer
		Public Prodotto As String
		Public QtaPrevista As Decimal
	End Structure

	Public Structure RigaContrattoPrevistaFamiglia
		Public Chiave As Integer
		Public ChiaveContratto As Integer
		Public Famiglia As String
		Public QtaPrevista As Decimal
	End Structure

	''' <summary>
	''' Values are implicit, starting at 0 in declaration order.
	''' </summary>
	Public Enum StatoContratto As Integer
		Aperto
		Chiuso
	End Enum

	Public Enum TipoCalcoloUscita As Integer
		Uscita
		Km
		Ore
	End Enum

	Public Enum TipoContratto As Integer
		PacchettoOre
		ManutMensile
	End Enum

	''' <summary>
	''' Tutti is 99, kept outside the 0 to 6 range of the real types.
	''' </summary>
	Public Enum TipoRapportino As Integer
		Tutti = 99
		Remota = 0
		InSede = 1
		HelpDesk = 2
		Istruzione = 3
		NormaleInUrgenza = 4 : NormaleImmediata = 5 : AttivitaConclusa = 6
	End Enum

End Class
