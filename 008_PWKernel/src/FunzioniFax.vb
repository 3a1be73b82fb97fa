' Writes a plain-text batch of fax jobs and returns its path. For each requested document it
' resolves the stored file path and the recipient contact, then writes a %%[MESSAGE] header
' followed by a %%[FILE] block naming the document. The constructor stores the login and builds
' the Utility helper used for paths, lookups and logging.
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Text

Public Class FunzioniFax

#Region " Strutture"

	Public Structure Fax
		Dim Contatto As String
		Dim CodiceDocumento As String
	End Structure

#End Region
	Private Utility As TelnoVan.TelnoVan
	Private Login As TelnoVan.TelnoVan.StrutturaLogin

	Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
		Login = LoginValue
		Utility = New TelnoVan.TelnoVan(Login)
	End Sub

#Region " Generazione file per ZSubmit"

	''' <summary>
	''' DBGlobal must already be open, since it serves the document and contact lookups; a separate
	''' connection on Login.DBString supplies the sender and company names. Errors are logged and
	''' give an empty string.
	''' </summary>
	Public Function GeneraFileZSubmit(ByRef DBGlobal As Odbc.OdbcConnection, ByVal ArrayFax As ArrayList) As String
		Dim DBData As New Odbc.OdbcConnection
		Dim FileFax As FileStream = Nothing
		Dim FileFaxWrite As StreamWriter = Nothing
		Try
			'Apre il dataBase elementi
			DBData.ConnectionString = Login.DBString
			DBData.Open()

			'crea il file
			Dim NomeFile As String = Utility.CreatePath(TypePath.Relativo, "GENERIC", "", "", 0, "") & "InvioFax_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".txt"
			FileFax = New FileStream(NomeFile, FileMode.Create, FileAccess.Write)
			FileFaxWrite = New StreamWriter(FileFax, Encoding.ASCII)

			Dim FAppDocumento As New FunzioniDocumentale(Login)
			Dim FAppElementi As New FunzioniElementi(Login)

			Dim Mittente As String = Utility.GetCodeValue(DBData,
															"an_utenti",
															Login.Utente,
															"CODICE",
															"NOME",
															False,
															Nothing,
															"",
															-1) & ""

			Dim Ditta As String = Utility.GetCodeValue(DBData,
														"an_aziende",
														Login.Azienda,
														"CODICE",
														"DESCRIZIONE",
														False,
														Nothing,
														"",
														-1) & ""

			Dim ProprietaDocumenti As New FunzioniDocumentale.DocumentProperty
			Dim AnagraficaContatto As New FunzioniElementi.AnagraficaContatti
			Dim Link As FileInfo = Nothing

			' Every ArrayList entry must be a Fax; any other type fails the cast and aborts the
			' whole batch.
			For Each Fax As Fax In ArrayFax
				ProprietaDocumenti = FAppDocumento.ProprietaDocumento(DBGlobal, Fax.CodiceDocumento)
				Dim NomeFileLink As String = ""
				' An unlisted TipoPercorso leaves NomeFileLink empty, and FileInfo rejects an
				' empty path with an exception.
				Select Case ProprietaDocumenti.TipoPercorso
					Case FunzioniDocumentale.TipoPercorso.Relativo
						NomeFileLink = Login.RootPath & "\" & ProprietaDocumenti.File
					Case FunzioniDocumentale.TipoPercorso.Assoluto
						NomeFileLink = ProprietaDocumenti.File
					Case FunzioniDocumentale.TipoPercorso.Arxivar
						NomeFileLink = ProprietaDocumenti.File
				End Select
				Link = New FileInfo(NomeFileLink)
				AnagraficaContatto = FAppElementi.PrelevaContatto(DBGlobal, Fax.Contatto)
				' Entries lacking a fax number or an existing file are skipped silently.
				If AnagraficaContatto.Fax <> "" AndAlso Link.Exists Then
					FileFaxWrite.WriteLine("%%[MESSAGE]")
					FileFaxWrite.WriteLine("User: " & (Login.UtenteZetaFax & "").ToString())
					FileFaxWrite.WriteLine("From: " & Mittente)
					FileFaxWrite.WriteLine("To: " & AnagraficaContatto.Descrizione)
					FileFaxWrite.WriteLine("Organisation: " & Ditta)
					FileFaxWrite.WriteLine("Fax: " & AnagraficaContatto.Fax)
					FileFaxWrite.WriteLine("%%[FILE]")
					FileFaxWrite.WriteLine(NomeFileLink)
					FileFaxWrite.WriteLine("")
				End If
			Next

			FileFaxWrite.Close()
			DBData.Close()

			Return NomeFile
		Catch Ex As Exception
			Utility.LogRecord(Ex, Login.Utente)
			Return ""
		Finally
			' Closing the writer also closes FileFax, so the stream is closed directly only when
			' no writer was created.
			If FileFaxWrite IsNot Nothing Then
				FileFaxWrite.Close()
			ElseIf FileFax IsNot Nothing Then
				FileFax.Close()
			End If
			If DBData.State = ConnectionState.Open Then DBData.Close()
		End Try
	End Function

#End Region

End Class
