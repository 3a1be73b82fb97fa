' Stores, changes and deletes the rows of dt_fatfor_racst, which link a supplier invoice to lines
' of an advance invoice, together with their notes in dt_fatfor_racst_note. Most public operations
' come in pairs. One overload opens its own ODBC connection on Login.DBAziendaString, starts a
' transaction and calls the overload that takes a connection and transaction, then commits on
' success or rolls back on failure. The inner overloads never rethrow: they log the exception and
' return False, -1 or Nothing, which the outer wrapper turns back into an exception so the
' rollback runs. Deleting a row undoes its effect on the advance invoice line and can refresh the
' invoice, advance invoice and order headers within the same transaction.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniFattureFornitore

	''' <summary>
	''' Inserts one row and returns its new CHIAVE, or -1 after logging any failure. It never
	''' commits or rolls back, so the caller's transaction decides whether the row survives.
	''' </summary>
	Private Function InserisciRigaFatturaAccontoStornata_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAcconto As Integer,
															 ByVal ChiaveFatturaAcconto As Integer, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine,
															 ByVal ChiaveFattura As Integer, ByVal Valore As Double, ByVal TipoRiga As TipoRigaFatturaAcconto, ByVal ValoreAssoluto As Double,
															 ByVal RiferimentiCommesse As String, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                                             ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreAssolutoVA As Decimal) As Integer
		Try
			' The key is one more than the current maximum, read inside the caller's transaction.
			' If the maximum is 41 the new row gets 42, and an empty table gives 1.
			Dim NuovaChiave As Integer = 1
			Dim sSQL As String = "SELECT MAX(CHIAVE) FROM dt_fatfor_racst"
			Dim cmdMyCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
			' Concatenating with "" turns a Nothing or DBNull result, which MAX returns on an
			' empty table, into "", so the parse below is skipped.
			Dim LetturaChiave As String = cmdMyCommand.ExecuteScalar & ""
			If LetturaChiave <> "" Then
				NuovaChiave = Integer.Parse(LetturaChiave) + 1
			End If

			' The VALUES list is built piece by piece below and must follow this column order
			' exactly. CENTRODICOSTO, VOCEDICOSTO and CONTOSTANDARD are appended in that order,
			' not in the order of the method's parameters.
			sSQL = "INSERT INTO dt_fatfor_racst (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAACCONTO,CHIAVEFATTURAACCONTO,CHIAVEORDINE,TIPOORDINE,CHIAVEFATTURA,VALORE,TIPORIGA,VALOREASSOLUTO,RIFERIMENTICOMMESSE,CENTRODICOSTO,VOCEDICOSTO,CONTOSTANDARD,VALUTA,CAMBIO,VALOREASSOLUTOVA)"
			sSQL &= " VALUES(0,'','',"
			' The two ? placeholders are positional ODBC parameters for PWUTENTE and PWPROGRAMMA,
			' so the two AddWithValue calls further down must keep this order; their names are not
			' used for matching.
			sSQL &= "CURRENT_TIMESTAMP,?,?,"
            ' DITTA comes from the logged-in company, not from a parameter, and STATO is always
            ' written as an empty string.
            sSQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NoApici) & "','',"
			sSQL &= NuovaChiave & ","
            sSQL &= ChiaveRigaAcconto & ","
            sSQL &= ChiaveFatturaAcconto & ","
            sSQL &= ChiaveOrdine & ","
			' The order type is stored as a one-letter code: 'A' for Acquisto, 'C' for
			' ContoLavoro, and an empty string for Nessuno.
			Select Case TipoOrdine
				Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
					sSQL &= "'A',"
				Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
					sSQL &= "'C',"
				Case TelnoVan.TelnoVan.TipoOrdine.Nessuno
					sSQL &= "'',"
			End Select
            sSQL &= ChiaveFattura & ","
            ' Amounts are rounded to six decimals and any comma is replaced by a dot, so the
            ' literal reads as a SQL number whatever the culture's decimal separator. For example,
            ' 12,3456789 becomes 12.345679.
            sSQL &= Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
			' The row type is stored as 'A' for an absolute value and 'P' for a percentage of the
			' total.
			Select Case TipoRiga
				Case TipoRigaFatturaAcconto.ValoreAssoluto
					sSQL &= "'A',"
				Case TipoRigaFatturaAcconto.PercentualeSulTotale
					sSQL &= "'P',"
			End Select
			sSQL &= Math.Round(ValoreAssoluto, 6).ToString.Replace(",", ".") & ","
			sSQL &= "'" & Utility.ValidateString(RiferimentiCommesse, TelnoVan.TelnoVan.MatchType.NoApici) & "',"
            sSQL &= "'" & Utility.ValidateString(CentroDiCosto, TelnoVan.TelnoVan.MatchType.NoApici) & "',"
            sSQL &= "'" & Utility.ValidateString(VoceDiCosto, TelnoVan.TelnoVan.MatchType.NoApici) & "',"
			sSQL &= "'" & Utility.ValidateString(ContoStandard, TelnoVan.TelnoVan.MatchType.NoApici) & "',"
            sSQL &= "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.NoApici) & "',"
            ' Cambio and ValoreAssolutoVA are Decimal, so the Decimal overload of Math.Round
            ' applies. The same comma-to-dot rule applies to them.
            sSQL &= Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(ValoreAssolutoVA, 6).ToString.Replace(",", ".") & ")"
			cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
			cmdMyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
			cmdMyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			' Anything other than exactly one affected row counts as failure. The exception goes
			' to the Catch, which turns it into -1.
			If cmdMyCommand.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_InserisciRigaFatturaAccontoStornata_Dati")
			End If

			Return NuovaChiave
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		End Try
	End Function

	''' <summary>
	''' Deletes a row in its own transaction and passes the three flags to the inner overload. It
	''' returns True only if everything committed.
	''' </summary>
	Public Function EliminaRigaFatturaAccontoStornata(ByVal Chiave As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornareAvanzamentoStornoTestataFatturaAcconto As Boolean, ByVal AggiornareAvanzamentoFatturazioneTestataOrdine As Boolean) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not EliminaRigaFatturaAccontoStornata(DBdata, DBdataTran, Chiave, AggiornaTestataFattura, AggiornareAvanzamentoStornoTestataFatturaAcconto, AggiornareAvanzamentoFatturazioneTestataOrdine) Then
				Throw New Exception("er_EliminaRigaFatturaAccontoStornata")
			End If
			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			' DBdataTran is still Nothing when the connection failed to open, so the rollback is
			' attempted only once a transaction has actually begun.
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Closes the connection on every path that left it open, mainly after an exception.
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Deletes the row and then reverses its effects in a fixed order: progress on the advance
	''' invoice line, then optionally the invoice header, the advance invoice header and the order
	''' header. Any step that fails throws, so the method returns False and the caller can roll back
	''' everything.
	''' </summary>
	Public Function EliminaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornareAvanzamentoStornoTestataFatturaAcconto As Boolean, ByVal AggiornareAvanzamentoFatturazioneTestataOrdine As Boolean) As Boolean
		Try
			' The row is read before it is deleted, because its keys and amounts are needed by the
			' updates that follow.
			Dim Riga As FunzioniFattureFornitore.RigaFatturaAccontoStornata = RecuperaRigaFatturaAccontoStornata(DBdata, DBdataTran, Chiave)

			Dim Condizioni As New System.Collections.Specialized.StringCollection
			Condizioni.Add("CHIAVE=" & Chiave)
			' DeleteRecord's result is treated as a count of deleted rows; zero or less means the
			' key was not found and the delete fails.
			If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_racst", Condizioni, True) <= 0 Then
				Throw New Exception("er_DeleteRecord")
			End If

			' The row's amounts are passed with the opposite sign as the change to apply to the
			' advance invoice line. A row with ValoreAssoluto 150 passes -150, and
			' ValoreAssolutoVA is negated with Decimal.Negate.
			If Not AggiornaAvanzamentoStornoRigaFatturaAcconto(DBdata, DBdataTran, Riga.ChiaveRigaAcconto, -Riga.ValoreAssoluto, Decimal.Negate(Riga.ValoreAssolutoVA)) Then
				Throw New Exception("er_AggiornaAvanzamentoStornoRigaFatturaAcconto")
			End If

			' The invoice header is refreshed with the action "eliminariga" and every refresh flag
			' set to True.
			If AggiornaTestataFattura Then
				If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, Riga.ChiaveFattura, True, "eliminariga", True, True, True, True) Then
					Throw New Exception("er_AggiornaTestataDDTFornitore")
				End If
			End If

			' Recomputes progress on the advance invoice header named by the deleted row, when the
			' caller asks for it.
			If AggiornareAvanzamentoStornoTestataFatturaAcconto Then
				If Not AggiornaAvanzamentoStornoTestataFatturaAcconto(DBdata, DBdataTran, Riga.ChiaveFatturaAcconto) Then
					Throw New Exception("er_AggiornaAvanzamentoStornoTestataFatturaAcconto")
				End If
			End If

			' The order header is refreshed only when an order is linked (ChiaveOrdine > 0).
			' Acquisto and ContoLavoro orders use their own function classes, built with the same
			' Login and given the same transaction, so their changes commit or roll back together
			' with the delete. Any other order type skips this step.
			If AggiornareAvanzamentoFatturazioneTestataOrdine AndAlso Riga.ChiaveOrdine > 0 AndAlso Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
				Dim FunzOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
				If Not FunzOrdiniAcquisto.AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(DBdata, DBdataTran, Riga.ChiaveOrdine) Then
					Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")
				End If
			ElseIf AggiornareAvanzamentoFatturazioneTestataOrdine AndAlso Riga.ChiaveOrdine > 0 AndAlso Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
				Dim FunzOrdiniLavoro As New FunzioniOrdiniContoLavoro(Login)
				If Not FunzOrdiniLavoro.AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(DBdata, DBdataTran, Riga.ChiaveOrdine) Then
					Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Updates a row's accounting fields in its own transaction. On failure it rolls back and
	''' returns False.
	''' </summary>
	Public Function ModificaRigaFatturaAccontoStornataDatiCoge(ByVal ChiaveRiga As Integer, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal AggiornaTestata As Boolean) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not ModificaRigaFatturaAccontoStornataDatiCoge(DBdata, DBdataTran, ChiaveRiga, ContoStandard, CentroDiCosto, VoceDiCosto, AggiornaTestata) Then
				Throw New Exception("er_ModificaRigaFatturaAccontoDatiCoge_" & ChiaveRiga)
			End If

			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try

	End Function

	''' <summary>
	''' Updates CONTOSTANDARD, CENTRODICOSTO and VOCEDICOSTO on one row and can refresh the invoice
	''' header afterwards. The row is read first so its old values can be compared with the new
	''' ones.
	''' </summary>
	Public Function ModificaRigaFatturaAccontoStornataDatiCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal AggiornaTestata As Boolean) As Boolean
		Try
			Dim RigaOriginale As FunzioniFattureFornitore.RigaFatturaAccontoStornata = RecuperaRigaFatturaAccontoStornata(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' A non-positive Chiave on the returned row means the key was not found. The method
			' fails before anything is written.
			If RigaOriginale.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaAccontoStornata_" & ChiaveRiga)

			Dim sSQL As String = "UPDATE dt_fatfor_racst"
			sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
			sSQL &= " PWUTENTE=?,"
			sSQL &= " PWPROGRAMMA=?,"
			' A Nothing argument is stored as an empty string.
			sSQL &= " CONTOSTANDARD='" & Utility.ValidateString(If(ContoStandard, ""), TelnoVan.TelnoVan.MatchType.NoApici) & "',"
			sSQL &= " CENTRODICOSTO='" & Utility.ValidateString(If(CentroDiCosto, ""), TelnoVan.TelnoVan.MatchType.NoApici) & "',"
			sSQL &= " VOCEDICOSTO='" & Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.NoApici) & "'"
			sSQL &= " WHERE CHIAVE=" & ChiaveRiga

			Dim cmdMyCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
			cmdMyCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
			cmdMyCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
			' The update must touch exactly one row, otherwise the method fails.
			If cmdMyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaFatturaAccontoStornataDatiCoge_" & ChiaveRiga)

			If AggiornaTestata Then
				Dim CambioConto As Boolean = False
				Dim CambioCoge As Boolean = False
				' These comparisons use the raw arguments. VB string comparison treats Nothing as
				' equal to "", so a Nothing argument against an empty stored value counts as
				' unchanged.
				If ContoStandard <> RigaOriginale.ContoStandard Then CambioConto = True
				' CambioCoge is set when any of the three fields differs, but CambioConto only
				' when the account does. Changing only CentroDiCosto gives CambioConto False and
				' CambioCoge True.
				If ContoStandard <> RigaOriginale.ContoStandard OrElse CentroDiCosto <> RigaOriginale.CentroDiCosto OrElse VoceDiCosto <> RigaOriginale.VoceDiCosto Then CambioCoge = True

				' The header refresh gets the action "modificariga" and the two change flags, so
				' it can limit its work to what actually changed.
				If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, RigaOriginale.ChiaveFattura, False, "modificariga", True, False, CambioConto, CambioCoge) Then
					Throw New Exception("er_AggiornaTestataFatturaFornitore")
				End If
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Adds a note to a row in its own transaction. On failure it rolls back and returns False.
	''' </summary>
	Public Function InserisciNotaRigaFatturaAccontoStornata(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not InserisciNotaRigaFatturaAccontoStornata(DBdata, DBdataTran, ChiaveRiga, Nota, RiportaSuFattura) Then
				Throw New Exception("er_InserisciNotaRigaFatturaAccontoStornata")
			End If
			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' The note is linked to its row through CHIAVERIGA. RIPORTASUFATTURA is stored as the
	''' lowercase text "true" or "false". A non-positive result from InserisciNuovoCommento counts
	''' as failure.
	''' </summary>
	Public Function InserisciNotaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaSuFattura As Boolean) As Boolean
		Try
			Dim FunzCommenti As New FunzioniCommenti(Login)
			Dim Chiavi As New System.Collections.Hashtable
			Chiavi.Add("CHIAVERIGA", ChiaveRiga)
			Chiavi.Add("RIPORTASUFATTURA", RiportaSuFattura.ToString.ToLower)
			If FunzCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_racst_note", Chiavi, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Changes a note's text and flag in its own transaction. On failure it rolls back and returns
	''' False.
	''' </summary>
	Public Function ModificaNotaRigaFatturaAccontoStornata(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFAttura As Boolean) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not ModificaNotaRigaFatturaAccontoStornata(DBdata, DBdataTran, ChiaveNota, Nota, RiportaSuFAttura) Then
				Throw New Exception("er_ModificaNotaRigaFatturaAccontoStornata")
			End If
			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' The flag is passed as a ready-made SET fragment with the same lowercase "true"/"false" text
	''' used when notes are inserted. The note key is passed as a string.
	''' </summary>
	Public Function ModificaNotaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaSuFAttura As Boolean) As Boolean
		Try
			Dim FunzCommenti As New FunzioniCommenti(Login)
			Dim ColonneDaModificare As New System.Collections.Specialized.StringCollection
			ColonneDaModificare.Add("RIPORTASUFATTURA='" & RiportaSuFAttura.ToString.ToLower & "'")
			If Not FunzCommenti.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_racst_note", CStr(ChiaveNota), Nota, ColonneDaModificare, False, True) Then
				Throw New Exception("er_ModificaCommento")
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes a note in its own transaction. On failure it rolls back and returns False.
	''' </summary>
	Public Function EliminaNotaRigaFatturaAccontoStornata(ByVal ChiaveNota As Integer) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			If Not EliminaNotaRigaFatturaAccontoStornata(DBdata, DBdataTran, ChiaveNota) Then
				Throw New Exception("er_EliminaNotaRigaFatturaAccontoStornata")
			End If
			DBdataTran.Commit()
			DBdata.Close()

			Return True
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Removes exactly the note whose CHIAVE matches; notes of other rows are not touched.
	''' </summary>
	Public Function EliminaNotaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
		Try
			Dim FunzCommenti As New FunzioniCommenti(Login)
			Dim Condizione As New System.Collections.Specialized.StringCollection
			Condizione.Add("CHIAVE=" & ChiaveNota)
			If Not FunzCommenti.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_racst_note", Condizione) Then
				Throw New Exception("er_EliminaCommento")
			End If

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' A read-only lookup, so no transaction is opened and Nothing is passed in its place. Nothing
	''' is returned after an error.
	''' </summary>
	Public Function PrelevaNoteRigaFatturaAccontoStornata(ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			Dim Elenco As System.Collections.ArrayList = PrelevaNoteRigaFatturaAccontoStornata(DBdata, Nothing, ChiaveRiga)
			DBdata.Close()

			Return Elenco
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Reuses a connection the caller has already opened, without a transaction.
	''' </summary>
	Public Function PrelevaNoteRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
		Try
			Return PrelevaNoteRigaFatturaAccontoStornata(DBdata, Nothing, ChiaveRiga)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Fetches every note of a row, selected through CHIAVERIGA, in TextBox mode. The
	''' RIPORTASUFATTURA column is included as extra data alongside each note.
	''' </summary>
	Public Function PrelevaNoteRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As System.Collections.ArrayList
		Try
			Dim FunzCommenti As New FunzioniCommenti(Login)
			Dim Condizione As New System.Collections.Specialized.StringCollection
			Condizione.Add("CHIAVERIGA=" & ChiaveRiga)

			Dim ColonneDatiExtra As New System.Collections.Specialized.StringCollection
			ColonneDatiExtra.Add("RIPORTASUFATTURA")
			Return FunzCommenti.PrelevaNote(DBdata, DBdataTran, "dt_fatfor_racst_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Condizione, ColonneDatiExtra, True, "", "")
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Fetches a single note by its own key, in Html mode unless the caller asks otherwise, on a
	''' connection of its own.
	''' </summary>
	Public Function RecuperaNotaRigaFatturaAccontoStornata(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			Dim Risultato As FunzioniCommenti.Nota = RecuperaNotaRigaFatturaAccontoStornata(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
			DBdata.Close()

			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <summary>
	''' Reuses the caller's connection without a transaction.
	''' </summary>
	Public Function RecuperaNotaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try
			Return RecuperaNotaRigaFatturaAccontoStornata(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Selects the note through CHIAVE and includes RIPORTASUFATTURA as extra data, as the list
	''' query does.
	''' </summary>
	Public Function RecuperaNotaRigaFatturaAccontoStornata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try
			Dim FunzCommenti As New FunzioniCommenti(Login)
			Dim Condizione As New System.Collections.Specialized.StringCollection
			Condizione.Add("CHIAVE=" & ChiaveNota)

			Dim ColonneDatiExtra As New System.Collections.Specialized.StringCollection
			ColonneDatiExtra.Add("RIPORTASUFATTURA")
			Return FunzCommenti.PrelevaNota(DBdata, DBdataTran, "dt_fatfor_racst_note", ModalitaRestituzione, Condizione, ColonneDatiExtra, True, Nothing)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reports whether in-transit advance lines exist for the given invoice number and element. An
	''' error is logged and also returns False, so a failure looks the same as finding no lines.
	''' </summary>
	Public Function CotrollaPresenzaRigheAccontoInTransito(ByVal NumeroFattura As String, ByVal TipoElemento As String, ByVal CodiceElemento As String) As Boolean
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			Dim Risultato As Boolean = CotrollaPresenzaRigheAccontoInTransito(DBdata, NumeroFattura, TipoElemento, CodiceElemento)
			DBdata.Close()

			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	Public Function CotrollaPresenzaRigheAccontoInTransito(ByRef DBdata As OdbcConnection, ByVal NumeroFattura As String, ByVal TipoElemento As String, ByVal CodiceElemento As String) As Boolean
		Try
			' Only the number of lines found matters. If the lookup returns Nothing, reading Count
			' throws and the Catch returns False.
			If RecuperaRigheFatturaAccontoInTransito(DBdata, NumeroFattura, TipoElemento, CodiceElemento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html).Count > 0 Then
				Return True
			Else
				Return False
			End If
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Runs the conversion of in-transit advance lines into an invoice inside one transaction,
	''' forwarding all header data unchanged. It returns the key produced by the inner overload, or
	''' -1 after a rollback.
	''' </summary>
	Public Function TrasformaRigheFatturaAccontoInTransito(ByVal OldNumero As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoElemento As String, ByVal CodiceElemento As String,
														   ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal Causale As String,
														   ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String,
														   ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String),
														   ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer) As Integer
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction
			Dim Chiave As Integer = TrasformaRigheFatturaAccontoInTransito(DBdata, DBdataTran, OldNumero, NumeroFattura, DataFattura, Protocollo, TipoElemento, CodiceElemento,
																		   Valuta, Cambio, DataRegistrazione, ModalitaPagamento, Causale, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, CodCausCont, ListaParametriFatFor,
																		   FattDaRice, Riferimenti, DataFattDaRice)
			' A non-positive key from the inner call is treated as failure, which sends control to
			' the rollback below.
			If Chiave <= 0 Then Throw New Exception("er_TrasformaRigheFatturaAccontoInTransito")
			DBdataTran.Commit()
			DBdata.Close()

			Return Chiave
		Catch ex As Exception
			If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return -1
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

End Class
