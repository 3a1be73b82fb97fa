' Builds a zip archive of the attachments of a ticket or of a ticket template, and reads ticket
' activity rows into AttivitaTicket objects. GeneraZipAllegatiTicket first loads the ticket, or
' the template when no ticket key is given. It then fetches the attachment list and asks
' GeneraUrlFile for a local path for each document. Each file is copied into the generic data
' folder under a name that cannot clash with the others, and added to the archive. The activity
' readers either open their own connection or reuse the caller's, and all of them end in the
' overload that takes a transaction. That overload builds the SQL and maps each row with
' RiempiStrutturaAttivitaTicket. Failures are logged and returned as an empty string or Nothing;
' callers get no exception.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports System.IO
Imports Ionic.Zip
Partial Public Class FunzioniTicket

	''' <summary>
	''' Turns a document's storage kind into a local file path. An empty string means the file could
	''' not be found or extracted.
	''' </summary>
	Private Function GeneraUrlFile(ByRef DBData As OdbcConnection, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
		Try
			Dim FunzDoc As New FunzioniDocumentale(Login)
			Dim UrlFile As String = ""
			Select Case Doc.TipoPercorso
				Case FunzioniDocumentale.TipoPercorso.Assoluto
					' The absolute path is used only when the file already exists; otherwise the
					' result stays empty.
					If Doc.File <> "" AndAlso System.IO.File.Exists(Doc.File) Then UrlFile += Doc.File.ToString().Trim()
				Case FunzioniDocumentale.TipoPercorso.Relativo
					' A relative path is joined to Login.RootPath with "/" and must point to an
					' existing file.
					If Doc.File <> "" AndAlso System.IO.File.Exists(Login.RootPath & "/" & Doc.File) Then UrlFile = Login.RootPath & "/" & Doc.File.ToString().Trim()
				Case FunzioniDocumentale.TipoPercorso.Database
					Dim FileNameReady As String = Doc.File
					' A document stored in the database is written into the generic data folder
					' under its own file name.
					Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DIR_GENERIC_DATA, "GENERIC", "", "", 0, "") & FileNameReady
					' Any earlier copy is deleted first, so a failed extraction cannot leave an
					' old file that looks like a success.
					If System.IO.File.Exists(PathFile) Then System.IO.File.Delete(PathFile)
					If Not FunzDoc.RecuperaFileFromDatabase(Doc.Codice, PathFile) Then Throw New Exception("er_RecuperaFileFromDatabase")
					UrlFile = PathFile
				Case FunzioniDocumentale.TipoPercorso.PWArchivio
					' The archive lookup returns a path; a blank or Nothing result is treated as a
					' failure.
					Dim PathFile As String = FunzDoc.RecuperaFileFromPWArchivio(DBData, Doc.Codice)
					If If(PathFile, "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
					UrlFile = PathFile
			End Select
			' A TipoPercorso value not listed above falls through and gives an empty string.
			Return UrlFile
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		End Try
	End Function

	''' <summary>
	''' The ticket key wins over the template key. When both are 0 or negative, no attachments are
	''' read and an archive with no entries is saved. Any failed document lookup, path resolution or
	''' copy aborts the whole archive and returns "".
	''' </summary>
	Public Function GeneraZipAllegatiTicket(ByRef DBData As OdbcConnection, ChiaveTicket As Integer, ChiaveModelloTicket As Integer) As String
		Try
			Dim WrkTicket As New Ticket
			Dim WrkModelloTicket As New TicketSave
			Dim TitoloZip As String = ""
			If ChiaveTicket > 0 Then
				WrkTicket = RecuperaTicket(DBData, ChiaveTicket)
				If WrkTicket.Chiave <= 0 Then
					Throw New Exception("er_RecuperaModelloTicket_" & ChiaveTicket)
				End If
				TitoloZip = WrkTicket.Numero
			ElseIf ChiaveModelloTicket > 0 Then
				WrkModelloTicket = RecuperaModelloTicket(DBData, ChiaveModelloTicket, False)
				If WrkModelloTicket.Chiave <= 0 Then
					Throw New Exception("er_RecuperaModelloTicket_" & ChiaveModelloTicket)
				End If
				TitoloZip = WrkModelloTicket.Numero
			End If
			Dim WrkDoc As New FunzioniDocumentale.DocumentProperty
			Dim Doc As New FunzioniDocumentale(Login)
			Dim PathFileZip As String = ""
			Dim PathFileCopiato As String = ""

			Using wrkZip As New ZipFile()
				Dim PrefissoZip As String = "Attachments_"
				PrefissoZip += Utility.ValidateString(TitoloZip, TelnoVan.TelnoVan.MatchType.Nome)
				' The archive is named from the sanitised ticket or template number and placed in
				' the generic data folder.
				PathFileZip = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DIR_GENERIC_DATA, "GENERIC", "", "", 0, "") & "\" & PrefissoZip & ".zip"
				' Any archive already at this path is removed before the new one is built.
				If IO.File.Exists(If(PathFileZip, "").Trim) Then IO.File.Delete(If(PathFileZip, "").Trim)
				wrkZip.CompressionLevel = Ionic.Zlib.CompressionLevel.Level9

				Dim ListaAllegati As New ArrayList
				Dim ListaAllegatiModello As New ArrayList
				If WrkTicket.Chiave > 0 Then
					ListaAllegati = RecuperaAllegatiTicket(DBData, WrkTicket.Chiave, Nothing, FunzioniDocumentale.Pubblicazione.NonSpecificata)
					If ListaAllegati Is Nothing Then
						Throw New Exception("er_RecuperaAllegatiTicket_" & WrkTicket.Chiave)
					End If
				ElseIf WrkModelloTicket.Chiave > 0 Then
					ListaAllegatiModello = RecuperaAllegatiModelloTicket(DBData, WrkModelloTicket.Chiave, Nothing)
					If ListaAllegatiModello Is Nothing Then
						Throw New Exception("er_RecuperaAllegatiModelloTicket_" & WrkModelloTicket.Chiave)
					End If
				End If
				' Counts how often each file name has been used, so that later files with the same
				' name get a numbered suffix.
				Dim hash As New Hashtable
				Dim FInfo As FileInfo = Nothing
				Dim NomeFile As String = ""
				Dim NomeFileConEstensione As String = ""
				Dim Estensione As String = ""
				Dim NomeFileFinale As String = ""

				If ListaAllegati.Count > 0 OrElse ListaAllegatiModello.Count > 0 Then
					Dim PathAllegato As String = ""
					Dim WrkAllegato As New AllegatoTicket
					Dim WrkAllegatoModello As New AllegatoTicketSave
					Dim CountAll As Integer = 0
					Dim CodiceDocumento As Integer = 0
					' Only one of the two lists can hold items, because the ticket and template
					' branches above exclude each other.
					If ListaAllegati.Count > 0 Then
						CountAll = ListaAllegati.Count
					ElseIf ListaAllegatiModello.Count > 0 Then
						CountAll = ListaAllegatiModello.Count
					End If
					For i As Integer = 0 To CountAll - 1
						CodiceDocumento = 0
						PathAllegato = ""
						If ListaAllegati.Count > 0 Then
							WrkAllegato = ListaAllegati(i)
							' An attachment whose CodiceDocumento is 0 or less leaves PathAllegato
							' empty and is skipped without error by the check below.
							If WrkAllegato.CodiceDocumento > 0 Then
								CodiceDocumento = WrkAllegato.CodiceDocumento
							End If
						ElseIf ListaAllegatiModello.Count > 0 Then
							WrkAllegatoModello = ListaAllegatiModello(i)
							If WrkAllegatoModello.CodiceDocumento > 0 Then
								CodiceDocumento = WrkAllegatoModello.CodiceDocumento
							End If
						End If

						If CodiceDocumento > 0 Then
							WrkDoc = Doc.ProprietaDocumento(DBData, CodiceDocumento)
							' A missing document, or a document with no path, stops the whole
							' archive through the outer Catch.
							If WrkDoc.Codice <= 0 Then
								Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)
							End If
							PathAllegato = GeneraUrlFile(DBData, WrkDoc)
							If If(PathAllegato, "").Trim = "" Then
								Throw New Exception("er_GeneraUrlFile_" & WrkDoc.Codice)
							End If
						End If
						If If(PathAllegato, "").Trim <> "" AndAlso IO.File.Exists(If(PathAllegato, "").Trim) Then
							Dim ValidateZip As Boolean = False
							Try
								FInfo = New FileInfo(PathAllegato)
								NomeFile = FInfo.Name
								Estensione = FInfo.Extension
								NomeFileConEstensione = NomeFile

								' Worked example: three files named report.pdf. The first is not
								' in the table, so it keeps its name and its count becomes 1. The
								' second gets report(1).pdf and the count becomes 2. The third
								' gets report(2).pdf.
								If hash.ContainsKey(NomeFile) AndAlso hash(NomeFile) > 0 Then
									NomeFileFinale = NomeFile.Substring(0, NomeFile.Length - Estensione.Length) & "(" & hash(NomeFile) & ")" & Estensione
									hash(NomeFile) += 1
								Else
									NomeFileFinale = NomeFile
									hash.Add(NomeFile, 1)
								End If
								' The file is copied under its final name, so the zip entry
								' carries that name. Copy overwrites a file left over from an
								' earlier run.
								PathFileCopiato = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DIR_GENERIC_DATA, "GENERIC", "", "", 0, "") & "\" & NomeFileFinale
								IO.File.Copy(PathAllegato, PathFileCopiato, True)

								' The empty directory argument puts the entry at the root of the
								' archive.
								wrkZip.AddFile(If(PathFileCopiato, "").Trim, "")
								' The archive is saved after each added file. Any error in this
								' block is logged and turned into the ValidateZip flag.
								wrkZip.Save(If(PathFileZip, "").Trim)
								ValidateZip = True
							Catch ex As Exception
								Utility.LogRecord(ex, Login.Utente)
								ValidateZip = False
							End Try
							' The failure is raised again with the source path and the ticket or
							' template key, which sends it to the outer Catch.
							If Not ValidateZip Then
								Throw New Exception("er_zip.AddFile " & If(PathAllegato, "").Trim & " KTICKET: " & CStr(If(WrkTicket.Chiave > 0, WrkTicket.Chiave, WrkModelloTicket.Chiave)))
							End If
						End If
					Next
				End If
				' This final save also writes the archive when the loop added nothing.
				wrkZip.Save(If(PathFileZip, "").Trim)
				wrkZip.Dispose()
			End Using
			Return If(PathFileZip, "").Trim
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return ""
		Finally
		End Try
	End Function

	''' <summary>
	''' Maps the row currently under the enumerator, so the caller must already have called
	''' MoveNext. A failure on any column returns Nothing, and the caller adds that Nothing to its
	''' list as a normal entry.
	''' </summary>
	Public Function RiempiStrutturaAttivitaTicket(RigheDati As System.Collections.IEnumerator) As AttivitaTicket
		Try
			Dim Curr As New AttivitaTicket
			Curr.Chiave = RigheDati.Current("CHIAVE")
			Curr.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
			Curr.Utente = RigheDati.Current("UTENTE")
			' A null DATA column leaves Data at its default value.
			If RigheDati.Current("DATA") IsNot DBNull.Value Then
				Curr.Data = RigheDati.Current("DATA")
			End If
			Curr.Nota = RigheDati.Current("NOTA")
			Curr.Tipo = CInt(RigheDati.Current("TIPO"))
			Curr.UtenteAssegnatoOrigine = RigheDati.Current("UTENTEASSEGNATOORIGINE")
			Curr.UtenteAssegnato = RigheDati.Current("UTENTEASSEGNATO")
			Curr.GruppoAssegnato = RigheDati.Current("GRUPPOASSEGNATO")
			' A state code missing from StatiTicket leaves the field at its default value; no
			' error is raised.
			StatiTicket.TryGetValue(RigheDati.Current("STATOTICKETORIGINE"), Curr.StatoTicketOrigine)
			StatiTicket.TryGetValue(RigheDati.Current("STATOTICKET"), Curr.StatoTicket)
			Curr.Avanzamento = RigheDati.Current("AVANZAMENTO")
			Curr.ChiaveAllegato = RigheDati.Current("CHIAVEALLEGATO")
			Curr.Esito = CInt(RigheDati.Current("ESITO"))
			' The optional reference columns are copied only when they are non-blank and positive.
			' For example, "" and "0" are skipped and "15" gives 15. Text that is not a number
			' makes Integer.Parse throw, which fails the whole row.
			If (RigheDati.Current("TIPORIFERIMENTO") & "").Trim <> "" AndAlso Integer.Parse(RigheDati.Current("TIPORIFERIMENTO")) > 0 Then
				Curr.TipoRiferimento = Integer.Parse(RigheDati.Current("TIPORIFERIMENTO"))
			End If
			If (RigheDati.Current("CHIAVETESTATARIFERIMENTO") & "").Trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVETESTATARIFERIMENTO")) > 0 Then
				Curr.ChiaveTestataRiferimento = Integer.Parse(RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
			End If
			If (RigheDati.Current("CHIAVERIGARIFERIMENTO") & "").Trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVERIGARIFERIMENTO")) > 0 Then
				Curr.ChiaveRigaRiferimento = Integer.Parse(RigheDati.Current("CHIAVERIGARIFERIMENTO"))
			End If
			If (RigheDati.Current("CHIAVEATTIVITAPADRE") & "").Trim <> "" AndAlso Integer.Parse(RigheDati.Current("CHIAVEATTIVITAPADRE")) > 0 Then
				Curr.ChiaveAttivitaPadre = Integer.Parse(RigheDati.Current("CHIAVEATTIVITAPADRE"))
			End If
			Curr.DittaOrigine = RigheDati.Current("DITTAORIGINE")
			Curr.PrioritaOrigine = CInt(RigheDati.Current("PRIORITAORIGINE"))
			Curr.Priorita = CInt(RigheDati.Current("PRIORITA"))
			Return Curr
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Returns a fixed list of the activity types shown on the portal, in the order they are
	''' written here.
	''' </summary>
	Public Function RecuperaListaTipiAttivitaPortale() As List(Of TipoAttivita)
		Try
			Dim ListaAttivita As New List(Of TipoAttivita) From {
				TipoAttivita.Commento,
				TipoAttivita.Assegnazione,
				TipoAttivita.CambioStato,
				TipoAttivita.Chiusura,
				TipoAttivita.Coinvolgimento,
				TipoAttivita.Inserimento,
				TipoAttivita.CambioPriorita
			}
			Return ListaAttivita
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Opens its own connection from Login.DBAziendaString and delegates with no transaction. The
	''' Finally closes the connection if an exception left it open.
	''' </summary>
	Public Function RecuperaListaAttivitaTicket(ChiaveTicket As Integer,
												SoloAttivitaPadre As Boolean,
												RecuperaObsolete As Boolean,
												Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html,
												Optional VersoOrdimentoDataIns As String = "",
												Optional FiltroTipoAttivita As List(Of FunzioniTicket.TipoAttivita) = Nothing,
												Optional DataDa As Date = Nothing) As ArrayList
		Dim DBData As New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Dim Risultato As ArrayList
			Risultato = RecuperaListaAttivitaTicket(DBData, Nothing, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns, FiltroTipoAttivita, DataDa)
			DBData.Close()
			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Reuses the caller's open connection, with no transaction.
	''' </summary>
	Public Function RecuperaListaAttivitaTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer,
												Optional SoloAttivitaPadre As Boolean = False,
												Optional RecuperaObsolete As Boolean = False,
												Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html,
												Optional VersoOrdimentoDataIns As String = "",
												Optional FiltroTipoAttivita As List(Of FunzioniTicket.TipoAttivita) = Nothing,
												Optional DataDa As Date = Nothing) As ArrayList
		Try
			Return RecuperaListaAttivitaTicket(DBdata, Nothing, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns, FiltroTipoAttivita, DataDa)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Builds the query from the filters and maps every returned row through
	''' RiempiStrutturaAttivitaTicket. Rows keep the order set by the ORDER BY clause.
	''' </summary>
	Public Function RecuperaListaAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicket As Integer,
												Optional SoloAttivitaPadre As Boolean = False,
												Optional RecuperaObsolete As Boolean = False,
												Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html,
												Optional VersoOrdimentoDataIns As String = "",
												Optional FiltroTipoAttivita As List(Of FunzioniTicket.TipoAttivita) = Nothing,
												Optional DataDa As Date = Nothing) As ArrayList
		Try
			Dim Sql As String = "SELECT * FROM dt_ticket_att WHERE CHIAVETICKET=" & ChiaveTicket
			If SoloAttivitaPadre Then
				Sql = Sql & " AND CHIAVEATTIVITAPADRE = 0 "
			End If
			If Not RecuperaObsolete Then
				' Rows with any non-blank STATO count as obsolete and are left out unless
				' RecuperaObsolete is True.
				Sql = Sql & " AND (STATO='' OR STATO IS NULL)"
			End If
			If UsaDittaNuovo Then
				' The company filter also keeps rows that have no company set. Single quotes in
				' the company name are doubled so they fit inside the SQL literal.
				Sql += " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
			End If
			If FiltroTipoAttivita IsNot Nothing Then
				' The enum values are written into the IN list as their integer codes.
				Sql += " AND TIPO IN (" & String.Join(",", FiltroTipoAttivita.Cast(Of Integer)()) & ")"
			End If
			If DataDa.IsValidDate Then
				' Only activities strictly later than DataDa are returned.
				Sql += " AND DATA > '" & DataDa.ToSQLDateTime() & "'"
			End If
			' Only the exact strings "ASC" or "DESC" are put into the ORDER BY clause. Any other
			' text, in any letter case, falls back to ordering by CHIAVE ascending.
			If VersoOrdimentoDataIns Is Nothing OrElse If(VersoOrdimentoDataIns, "").Trim = "" OrElse (VersoOrdimentoDataIns <> "DESC" AndAlso VersoOrdimentoDataIns <> "ASC") Then
				Sql = Sql & " ORDER BY CHIAVE ASC"
			Else
				Sql = Sql & " ORDER BY DATA " & VersoOrdimentoDataIns & ",CHIAVE " & VersoOrdimentoDataIns
			End If
			Dim Righe As System.Collections.IEnumerator
			Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
			Dim WrkAttivita As New AttivitaTicket
			Dim ListaAttivita As New ArrayList
			Do While Righe.MoveNext
				' - Riempie la struttura
				WrkAttivita = RiempiStrutturaAttivitaTicket(Righe)
				ListaAttivita.Add(WrkAttivita)
			Loop
			Return ListaAttivita
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Opens its own connection and delegates with no transaction. The Finally closes the
	''' connection after a failure.
	''' </summary>
	Public Function RecuperaListaCambiStatoTicket(ChiaveTicket As Integer) As List(Of AttivitaTicket)
		Dim DBData As New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Dim Risultato As List(Of AttivitaTicket)
			Risultato = RecuperaListaCambiStatoTicket(DBData, Nothing, ChiaveTicket)
			DBData.Close()
			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Reuses the caller's connection and passes Nothing as the transaction.
	''' </summary>
	Public Function RecuperaListaCambiStatoTicket(ByRef DBdata As OdbcConnection, ChiaveTicket As Integer) As List(Of AttivitaTicket)
		Try
			Return RecuperaListaCambiStatoTicket(DBdata, Nothing, ChiaveTicket)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

End Class
