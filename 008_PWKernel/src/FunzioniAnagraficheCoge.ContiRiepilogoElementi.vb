' Groups query helpers for summary accounts. Each is exposed as three overloads: one opens and
' closes its own ODBC connection from Login.DBAziendaString, one takes an open connection, and one
' also takes an optional transaction and does the real work. Reclassified-plan numbers are read
' from the configuration keys PIANORICL1 to PIANORICL3, and LivelloRiclassificato (1 to 3) picks
' the one that applies, with 0 meaning the base plan. One routine walks a summary account's
' children recursively and collects the ledger account codes below it. Another lists distinct
' labels from an_enti_pfin, and the rest count active ledger accounts that point at a summary
' code, with errors logged and returned as False, Nothing or an error string.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

#Region " Proprietà"

#End Region

#Region " Metodi per CONTI "

	''' <summary>
	''' Opens a connection just for this call and delegates to the overloads below. The Finally
	''' closes it whenever its state is not Closed, and any exception is logged and reported as
	''' False.
	''' </summary>
	Public Function RecuperaHashContiDaContoRiepilogo(ByVal Conto As String, ByRef HashContiGe As HashSet(Of String), ByRef HashContiAn As HashSet(Of String), ByVal LivelloRiclassificato As Integer, Optional ByVal SoloAttivi As Boolean = False) As Boolean
		Dim DBData As New Odbc.OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Return RecuperaHashContiDaContoRiepilogo(DBData, Conto, HashContiGe, HashContiAn, LivelloRiclassificato, SoloAttivi)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			DBData.Close()
			Return False
		Finally
			If DBData.State <> 0 Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Passes Nothing as the transaction, so commands are created on the bare connection.
	''' </summary>
	Public Function RecuperaHashContiDaContoRiepilogo(ByVal DBData As Odbc.OdbcConnection, ByVal Conto As String, ByRef HashContiGe As HashSet(Of String), ByRef HashContiAn As HashSet(Of String), ByVal LivelloRiclassificato As Integer, Optional ByVal SoloAttivi As Boolean = False) As Boolean
		Try
			Dim _DBDataTran As Odbc.OdbcTransaction = Nothing
			Return RecuperaHashContiDaContoRiepilogo(DBData, _DBDataTran, Conto, HashContiGe, HashContiAn, LivelloRiclassificato, SoloAttivi)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Fills the two caller-owned sets in place for the given summary account and every descendant
    ''' summary account: codes of ledger accounts flagged UsaAnalitica go to HashContiAn and all
    ''' others go to HashContiGe. It returns False if any level fails, and the sets keep whatever
    ''' was added before the failure.
    ''' </summary>
    Public Function RecuperaHashContiDaContoRiepilogo(ByRef DBData As Odbc.OdbcConnection, _
                                                     ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                     ByVal Conto As String, _
                                                     ByRef HashContiGe As HashSet(Of String), _
                                                     ByRef HashContiAn As HashSet(Of String), _
                                                     ByVal LivelloRiclassificato As Integer, _
                                                     Optional ByVal SoloAttivi As Boolean = False, _
                                                     Optional ByVal PianoRicl1 As String = Nothing, _
                                                     Optional ByVal PianoRicl2 As String = Nothing, _
                                                     Optional ByVal PianoRicl3 As String = Nothing _
                                                     ) As Boolean
		Try
			Dim myConto As ContoRiepilogo
			Dim FunzioniPWeb As New FunzioniPegasoWeb(Login)
			' Recupero i valori dei piani dei conti riclassificati
			If PianoRicl1 Is Nothing Then PianoRicl1 = FunzioniPWeb.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL1")
			If PianoRicl2 Is Nothing Then PianoRicl2 = FunzioniPWeb.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL2")
			If PianoRicl3 Is Nothing Then PianoRicl3 = FunzioniPWeb.RecuperaValoreDefConfConta(DBData, DBDataTran, "PIANORICL3")
			' Maps the level to its plan number: for example, level 2 with PIANORICL2 set to 5
			' gives Piano 5. Level 0, or any value outside 1 to 3, leaves Piano at 0.
			Dim Piano As Integer = 0
			If LivelloRiclassificato <> 0 Then
				Select Case LivelloRiclassificato
					Case 1
						Piano = PianoRicl1
					Case 2
						Piano = PianoRicl2
					Case 3
						Piano = PianoRicl3
				End Select
			End If
			' Children are fetched and processed first, depth-first, so codes from deeper summary
			' accounts are added before this account's own ledger accounts.
			Dim ListaContiDaScorrere As ArrayList = RecuperaContiRiepFigli(DBData, DBDataTran, Conto, Piano, True) 'Questo mi ritorna i miei figli
			If ListaContiDaScorrere.Count > 0 Then
				For Each myConto In ListaContiDaScorrere
					If myConto.Codice <> "" Then
            ' A failing child aborts the whole walk: the thrown message carries the child code,
            ' and each catch up the recursion logs it and returns False to its caller.
            If Not RecuperaHashContiDaContoRiepilogo(DBData, DBDataTran, myConto.Codice, HashContiGe, HashContiAn, LivelloRiclassificato, SoloAttivi, PianoRicl1, PianoRicl2, PianoRicl3) Then Throw New Exception("er_RecuperaHashContiDaContoRiepilogo_" & myConto.Codice)

					End If
				Next
			End If
            ' Fetches the ledger accounts attached directly to this summary account, with no
            ' section filter; a Nothing result is treated as a failure.
            ListaContiDaScorrere = RecuperaContiDaContoRiepilogo(DBData, DBDataTran, Conto, SezConto.Nessuno, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, True)
			If ListaContiDaScorrere Is Nothing Then Throw New Exception("er_RecuperaContiDaContoRiepilogo_" & Conto)
			For Each MyContoCoge As Conto In ListaContiDaScorrere
				' With SoloAttivi, any account whose Stato is non-empty is skipped, so only
				' accounts with a blank status count as active.
				If SoloAttivi And MyContoCoge.Stato <> "" Then Continue For
        If MyContoCoge.Codice <> "" Then
          ' HashSet.Add ignores codes already present, so an account reached through two summary
          ' paths is stored once.
          If MyContoCoge.UsaAnalitica Then
            HashContiAn.Add(MyContoCoge.Codice)
          Else
            HashContiGe.Add(MyContoCoge.Codice)
          End If
        End If
      Next
            Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function


	' Permette di recuperare i conti di un piano dei conti
	'in base alla selezione di TipoElemento e VisualSoloAttivi
	Public Function RecuperaContiRiepilogoElementi(ByVal TipoElemento As String, ByVal VisualSoloAttivi As Boolean, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer) As ArrayList
		' Self-contained variant that opens its own connection and returns Nothing on any error.
		Dim DBData As New Odbc.OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Return RecuperaContiRiepilogoElementi(DBData, TipoElemento, VisualSoloAttivi, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			DBData.Close()
			Return Nothing
		Finally
			If DBData.State <> 0 Then DBData.Close()
		End Try
	End Function

	Public Function RecuperaContiRiepilogoElementi(ByRef DBData As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal VisualSoloAttivi As Boolean, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer) As ArrayList
		Try
			Return RecuperaContiRiepilogoElementi(DBData, Nothing, TipoElemento, VisualSoloAttivi, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Returns distinct, trimmed labels from an_enti_pfin for the current company, optionally only
	''' active rows and only one TipoElemento. Which column supplies each label depends on the level
	''' and on whether a plan is configured for it.
	''' </summary>
	Public Function RecuperaContiRiepilogoElementi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal VisualSoloAttivi As Boolean, ByVal LivelloRiclassificato As Integer, ByVal PianoRicl1 As Integer, ByVal PianoRicl2 As Integer, ByVal PianoRicl3 As Integer) As ArrayList
		Try
			Dim Piano As Integer = 0
			If LivelloRiclassificato <> 0 Then
				Select Case LivelloRiclassificato
					Case 1
						Piano = PianoRicl1
					Case 2
						Piano = PianoRicl2
					Case 3
						Piano = PianoRicl3
				End Select
			End If
			Dim ElementiDaVisualizzare As New ArrayList

			' The DITTA test also accepts rows with a null or blank company, so shared rows appear
			' for every company.
			Dim qSQL As String = "SELECT ALIASDESCCONTABILITA,CONTORIEPILOGOA1,CONTORIEPILOGOA2,CONTORIEPILOGOA3 FROM an_enti_pfin WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
			If VisualSoloAttivi Then
				qSQL = qSQL & " AND (STATO IS NULL OR STATO = '') "
			End If

			' Concatenating with an empty string lets a Nothing TipoElemento be trimmed without
			' error; a blank value drops the filter.
			If (TipoElemento & "").Trim <> "" Then
				qSQL = qSQL & " AND TIPOELEMENTO=?"
			End If

			Dim MyCmd As Odbc.OdbcCommand = Nothing
			If DBDataTran Is Nothing Then
				MyCmd = New Odbc.OdbcCommand(qSQL, DBData)
			Else
				MyCmd = New Odbc.OdbcCommand(qSQL, DBData, DBDataTran)
			End If
			' ODBC binds ? placeholders by position, so DITTA must be added before TIPOELEMENTO to
			' match their order in qSQL. The names given here play no part in the matching.
			MyCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
			If (TipoElemento & "").Trim <> "" Then MyCmd.Parameters.AddWithValue("TIPOELEMENTO", TipoElemento)
			Dim MyDataAdp As New Odbc.OdbcDataAdapter(MyCmd)
			Dim MyTable As New DataTable
			MyDataAdp.Fill(MyTable)
			For Each MyRow In MyTable.Rows
				' Level 0 lists ALIASDESCCONTABILITA for every row, including blank values.
				If LivelloRiclassificato = 0 Then
					' The Contains check keeps the list free of duplicates in first-seen order.
					' Values differing by anything other than surrounding blanks stay separate
					' entries.
					If Not ElementiDaVisualizzare.Contains((MyRow("ALIASDESCCONTABILITA") & "").trim) Then
						ElementiDaVisualizzare.Add((MyRow("ALIASDESCCONTABILITA") & "").trim)
					End If
				Else
					' With no plan configured for the level, a row whose level column is blank
					' falls back to its alias. For example, level 2 reads CONTORIEPILOGOA2 and, if
					' that is blank, uses ALIASDESCCONTABILITA when it is non-blank.
					If Piano = 0 Then
						If (MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim <> "" Then
							If Not ElementiDaVisualizzare.Contains((MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim) Then
								ElementiDaVisualizzare.Add((MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim)
							End If
						Else
							If (MyRow("ALIASDESCCONTABILITA") & "").trim <> "" Then
								If Not ElementiDaVisualizzare.Contains((MyRow("ALIASDESCCONTABILITA") & "").trim) Then
									ElementiDaVisualizzare.Add((MyRow("ALIASDESCCONTABILITA") & "").trim)
								End If
							End If
						End If
					Else
						' With a plan configured, only rows that carry a value in the level's
						' column contribute; blank ones are skipped.
						If (MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim <> "" Then
							If Not ElementiDaVisualizzare.Contains((MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim) Then
								ElementiDaVisualizzare.Add((MyRow("CONTORIEPILOGOA" & LivelloRiclassificato) & "").trim)
							End If
						End If
					End If
				End If
			Next
			Return ElementiDaVisualizzare
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	' Permette di verificare se il conto è utilizzato in un qualsiasi piano in FLCF
	Public Function VerificaUtilizzoContoRiepilogo(ByVal CodContoRiep As String, ByVal Piano As Integer) As String
		' Reports a string status rather than a Boolean, and on failure the caller receives the
		' error token.
		Dim DBData As New Odbc.OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Dim _DBDataTran As Odbc.OdbcTransaction = Nothing
			Return VerificaUtilizzoContoRiepilogo(DBData, _DBDataTran, CodContoRiep, Piano)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return "er_verificautilizzocontoriepilogo"
		Finally
			If DBData.State <> 0 Then DBData.Close()
		End Try
	End Function

	Public Function VerificaUtilizzoContoRiepilogo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiep As String, ByVal Piano As Integer) As String
		Try
			Return VerificaUtilizzoContoRiepilogo(DBdata, Nothing, CodContoRiep, Piano)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return "er_verificautilizzocontoriepilogo"
		End Try
	End Function

	''' <summary>
	''' Counts active ledger accounts of the current company in vl_conti_coge whose summary column
	''' for the given plan equals CodContoRiep. It answers utilizzato when at least one exists.
	''' </summary>
	Public Function VerificaUtilizzoContoRiepilogo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal Piano As Integer) As String
		Try
			Dim FunzioniPWeb As New FunzioniPegasoWeb(Login)
			Dim ListaContiFigli As New ArrayList ' Elenco dei conti che sono control da considerare solo se stanno al livello del Model
			Dim ConditionString As String = ""
			' Reperimento che dal Piano interrogato, esiste un Piano Riclassificato del CF collegato... ricerco quindi i suoi codici corrispondenti
			Dim PianoRicl1 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1")
			Dim PianoRicl2 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2")
			Dim PianoRicl3 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3")

			Dim qSQL As String = "SELECT COUNT(*) FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
			qSQL = qSQL & " AND ("
			' Each matching plan adds one OR branch. Piano 0 checks the base CONTORIEPILOGO
			' column, and every reclassified plan equal to Piano adds its own column, so several
			' columns can be tested at once.
			If Piano = 0 Then ConditionString = ConditionString & " CONTORIEPILOGO=? OR"
			If PianoRicl1 = Piano Then ConditionString = ConditionString & " CONTORIEPILOGOA1=? OR"
			If PianoRicl2 = Piano Then ConditionString = ConditionString & " CONTORIEPILOGOA2=? OR"
			If PianoRicl3 = Piano Then ConditionString = ConditionString & " CONTORIEPILOGOA3=?OR"
			' Strips the trailing OR: for example, ' CONTORIEPILOGO=? OR' loses the R and then the
			' O, leaving ' CONTORIEPILOGO=? '. The leading space keeps Trim from removing anything
			' at the start.
			ConditionString = ConditionString.TrimEnd("R"c).Trim("O"c)
			qSQL = qSQL & ConditionString & ")"
			Dim Mycmd As Odbc.OdbcCommand = Nothing
			If DBdataTran Is Nothing Then
				Mycmd = New Odbc.OdbcCommand(qSQL, DBdata)
			Else
				Mycmd = New Odbc.OdbcCommand(qSQL, DBdata, DBdataTran)
			End If
			' Parameters are added under the same conditions and in the same order as the
			' placeholders, because ODBC matches them by position.
			Mycmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
			If Piano = 0 Then Mycmd.Parameters.AddWithValue("CONTORIEPILOGO", CodContoRiep & "")
			If PianoRicl1 = Piano Then Mycmd.Parameters.AddWithValue("CONTORIEPILOGOA1", CodContoRiep & "")
			If PianoRicl2 = Piano Then Mycmd.Parameters.AddWithValue("CONTORIEPILOGOA2", CodContoRiep & "")
			If PianoRicl3 = Piano Then Mycmd.Parameters.AddWithValue("CONTORIEPILOGOA3", CodContoRiep & "")
			Dim myResult = Mycmd.ExecuteScalar

			' ExecuteScalar yields the COUNT(*) value, and any positive count means the code is
			' referenced.
			If myResult > 0 Then
				Return "utilizzato"
			Else
				Return "nonutilizzato"
			End If
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return "er_verificautilizzocontoriepilogo"
		End Try
	End Function

	''' <summary>
	''' Opens its own connection, passes Nothing as the transaction and reports any failure as
	''' False.
	''' </summary>
	Public Function VerificaUtilizzoContoRiepilogoDaPadre(ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, Optional StampaContiCogeVuoti As Boolean = False) As Boolean
		Dim DBData As New Odbc.OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Dim _DBDataTran As Odbc.OdbcTransaction = Nothing
			Return VerificaUtilizzoContoRiepilogoDaPadre(DBData, _DBDataTran, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, StampaContiCogeVuoti)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBData.State <> 0 Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Forwards with a Nothing transaction; the caller keeps ownership of the open connection.
	''' </summary>
	Public Function VerificaUtilizzoContoRiepilogoDaPadre(ByRef DBdata As Odbc.OdbcConnection, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, Optional StampaContiCogeVuoti As Boolean = False) As Boolean
		Try
			Return VerificaUtilizzoContoRiepilogoDaPadre(DBdata, Nothing, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, StampaContiCogeVuoti)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Resolves the three reclassified plan numbers from configuration and forwards them, with the
	''' other arguments unchanged, to the overload that takes the plan numbers explicitly.
	''' </summary>
	Public Function VerificaUtilizzoContoRiepilogoDaPadre(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodContoRiep As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal HashFiltri As Hashtable, ByVal ColonnaData As String, ByVal SezConto As SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer, Optional StampaContiCogeVuoti As Boolean = False) As Boolean
		Try
			Dim FunzioniPWeb As New FunzioniPegasoWeb(Login)
			Dim PianoRicl1 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL1")
			Dim PianoRicl2 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL2")
			Dim PianoRicl3 As Integer = FunzioniPWeb.RecuperaValoreDefConfConta(DBdata, DBdataTran, "PIANORICL3")
			Return VerificaUtilizzoContoRiepilogoDaPadre(DBdata, DBdataTran, CodContoRiep, DataDa, DataA, HashFiltri, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato, PianoRicl1, PianoRicl2, PianoRicl3, StampaContiCogeVuoti)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function


#End Region


End Class
