' Copies header notes onto a sales invoice from three sources: the sales orders and delivery notes
' it is built from, and the element's own notes. A shared helper turns a comma-separated key list
' into positional ODBC parameters. The public method first reads order notes and then
' delivery-note notes, inserting each row through InserisciNotaTestataFatturaVendita. It then adds
' commercial notes when configured, and finally the element's normal notes meant only for
' invoices. Every query and insert uses the caller's connection and optional transaction, and any
' failed insert throws, is logged, and becomes a False result.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan
Imports System.IO

Imports PWKernel.FunzioniCommenti
Imports GarnoTec.FunzioniVendita
Imports GarnoTec.FunzioniDocumentoBase
Namespace Global.PWKernel
Partial Public Class FunzioniFattureVendita
    ''' <summary>
    ''' Adds one Long parameter per non-blank key and returns the matching "?" list. For example, "
    ''' 12, ,-3" adds 12 and -3 and returns "?,?". A non-numeric part makes Long.Parse throw, which
    ''' the caller's Catch turns into False. It must be called after any parameter whose "?" comes
    ''' earlier in the SQL, because ODBC binds by position.
    ''' </summary>
    Private Shared Function SegnapostiChiavi(ByVal Cmd As OdbcCommand, ByVal StrChiavi As String) As String
        Dim Segnaposti As New List(Of String)
        For Each Parte As String In StrChiavi.Split(","c)
            Dim Valore As String = Parte.Trim()
            If Valore = "" Then Continue For
            Cmd.Parameters.AddWithValue("@CHIAVE" & Segnaposti.Count, Long.Parse(Valore, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture))
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function
    ''' <summary>
    ''' Returns True when every selected note was inserted for ChiaveFattura, otherwise False.
    ''' DBDataTran may be Nothing when no transaction is open.
    ''' </summary>
    Public Function InserisciNoteTestataVenditaDaElemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal Elemento As String, ByVal StrChiaviDDTVen As String, ByVal StrChiaviOrdVen As String) As Boolean
		Dim Cmd As OdbcCommand = Nothing
		Dim Dr As OdbcDataReader = Nothing
		Try
			Dim FunzioniElementi As New FunzioniElementi(Login)
			Dim dictConfigurazione As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
			Dim Sql As String = ""
			Dim OldKeyNoteList As String = ""
			If StrChiaviOrdVen <> "" Then
				Sql = "SELECT DISTINCT KNOTAORIGINE,NOTA,POSIZIONE,TIPONOTA,RIPORTAFATVEN,CHIAVEORDINE FROM dt_ordven_head_note WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
				' Enlists the command in the caller's transaction when one is given, so reads run
				' in the same unit of work as the inserts.
				If DBDataTran Is Nothing Then Cmd = New OdbcCommand("", DBData) Else Cmd = New OdbcCommand("", DBData, DBDataTran)
				' Added before the key parameters because the DITTA "?" is the first placeholder
				' in the statement.
				Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
				' The two excluded note types are not copied from orders here; AngolareRientrata
				' notes can instead come from the commercial-notes step below.
				Sql &= " AND CHIAVEORDINE IN (" & SegnapostiChiavi(Cmd, StrChiaviOrdVen) & ") AND RIPORTAFATVEN=1 AND TIPONOTA NOT IN(" & TipoNota.AngolareRientrata & "," & TipoNota.FinoAlQuinto & ")" '' Ordine presentazione dati
				Sql = Sql & " ORDER BY CHIAVEORDINE ASC "
				Cmd.CommandText = Sql
				Dr = Cmd.ExecuteReader
				Do While Dr.Read
					Dim CopiaRiportaFatVen As Boolean = False
					' The SQL already requires RIPORTAFATVEN=1, so this flag is true for every
					' returned row.
					If CBool(Dr("RIPORTAFATVEN")) = True Then
						CopiaRiportaFatVen = True
					End If
					If CopiaRiportaFatVen Then
						Dim strNota As String = Utility.ValidateString(Dr("NOTA") & "", TelnoVan.TelnoVan.MatchType.VerbatimString)
						If Not InserisciNotaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura, strNota, Dr("POSIZIONE"), CopiaRiportaFatVen, "", 0, Dr("TIPONOTA"), Dr("KNOTAORIGINE"), Login.Utente) Then
							Throw New Exception("er_InserisciNotaTestataDDTVendita")
						Else
							' The leading comma makes the match whole-key. With the list "5,12,",
							' searching ",2," in ",5,12," finds nothing, so key 2 is appended.
							If Not ("," & OldKeyNoteList).ToString.Contains("," & Dr("KNOTAORIGINE") & ",") Then
								OldKeyNoteList &= Dr("KNOTAORIGINE") & ","
							End If
						End If
					End If
				Loop
				' Releases the order reader and command before the variables are reused for the
				' delivery-note query; Finally only sees the last objects assigned.
				Dr.Close()
				Cmd.Dispose()
			End If
			If StrChiaviDDTVen <> "" Then
				Sql = "SELECT DISTINCT KNOTAORIGINE,NOTA,POSIZIONE,TIPONOTA,RIPORTAFATVEN,CHIAVEDDT FROM dt_ddtven_head_note WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
				If DBDataTran Is Nothing Then Cmd = New OdbcCommand("", DBData) Else Cmd = New OdbcCommand("", DBData, DBDataTran)
				Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
				Sql &= " AND CHIAVEDDT IN (" & SegnapostiChiavi(Cmd, StrChiaviDDTVen) & ") AND RIPORTAFATVEN=1 AND TIPONOTA NOT IN(" & TipoNota.AngolareRientrata & "," & TipoNota.FinoAlQuinto & ")" '' Ordine presentazione dati
				Sql = Sql & " ORDER BY CHIAVEDDT ASC "
				Cmd.CommandText = Sql
				Dr = Cmd.ExecuteReader
				Do While Dr.Read
					Dim CopiaRiportaFatVen As Boolean = False
					If CBool(Dr("RIPORTAFATVEN")) = True Then
						CopiaRiportaFatVen = True
					End If
					If CopiaRiportaFatVen Then
						Dim strNota As String = Utility.ValidateString(Dr("NOTA") & "", TelnoVan.TelnoVan.MatchType.VerbatimString)
						' Same insertion as for orders. This reader is left open here and is
						' closed by Finally.
						If Not InserisciNotaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura, strNota, Dr("POSIZIONE"), CopiaRiportaFatVen, "", 0, Dr("TIPONOTA"), Dr("KNOTAORIGINE"), Login.Utente) Then
							Throw New Exception("er_InserisciNotaTestataDDTVendita")
						Else
							If Not ("," & OldKeyNoteList).ToString.Contains("," & Dr("KNOTAORIGINE") & ",") Then
								OldKeyNoteList &= Dr("KNOTAORIGINE") & ","
							End If
						End If
					End If
				Loop
			End If
			'' Correggo il risultato della catena
			If OldKeyNoteList.Length > 0 AndAlso OldKeyNoteList.EndsWith(",") Then
				' Drops the trailing separator, for example "5,12," becomes "5,12".
				OldKeyNoteList = OldKeyNoteList.TrimEnd(","c)
			End If

			' Note del documento 
			Dim Where As New System.Collections.Specialized.StringCollection
			Dim Note As ArrayList
			'' Note commerciali
			If dictConfigurazione.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(dictConfigurazione.Item("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(dictConfigurazione.Item("RIPORTONOTECOMMERCIALI")) Then
				Where.Clear()
				Where.Add("ARGOMENTONOTA IN ('','SO')")
				Where.Add("TIPONOTA = " & TipoNota.AngolareRientrata)
				' Retrieves all of the element's notes that match both filters; each one is
				' inserted at position "FONDO".
				Note = FunzioniElementi.RecuperaNote(DBData, DBDataTran, Elemento, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Where)
				If Note.Count > 0 Then
					For Each Nota As FunzioniCommenti.Nota In Note
						If Not InserisciNotaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura, Nota.pa, "FONDO", True, (Nota.CampiCodice("ARGOMENTONOTA") & "").trim, Nota.CampiCodice("DATASCADENZA"), Nota.CampiCodice("TIPONOTA"), Nota.Chiave, Login.Utente) Then
							Throw New Exception("er_InserisciNotaTestataOrdineVendita_Commerciale")
						End If
					Next
				End If
			End If
			Where.Clear()
			Where.Add("ARGOMENTONOTA IN ('','SO')")
			' Second pass, over the element's normal notes only, again restricted to the blank or
			' 'SO' topic.
			Note = FunzioniElementi.RecuperaNote(DBData, DBDataTran, Elemento, FunzioniCommenti.NoteDaRecuperare.Normali, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Where)

			If Note.Count > 0 Then
				For Each Nota As FunzioniCommenti.Nota In Note
					' Substring tests on TIPIDOCUMENTO keep only notes aimed at invoices alone.
					' For example, "FATTURAVENDITA;DDTVENDITA" is skipped because it also names
					' delivery notes.
					If Nota.CampiCodice("TIPIDOCUMENTO").indexof("FATTURAVENDITA") <> -1 AndAlso _
					Nota.CampiCodice("TIPIDOCUMENTO").indexof("ORDINEVENDITA") = -1 AndAlso _
					Nota.CampiCodice("TIPIDOCUMENTO").indexof("ALLESTIMENTOVENDITA") = -1 AndAlso _
					Nota.CampiCodice("TIPIDOCUMENTO").indexof("DDTVENDITA") = -1 Then
						Dim tipoton As TipoNota = TipoNota.RiportataDaElemento
						If Not InserisciNotaTestataFatturaVendita(DBData, DBDataTran, ChiaveFattura, Nota.pa, "FONDO", True, (Nota.CampiCodice("ARGOMENTONOTA") & "").trim, Nota.CampiCodice("DATASCADENZA"), Nota.CampiCodice("TIPONOTA"), Nota.Chiave, Login.Utente) Then
							Throw New Exception("er_InserisciNotaTestataFatturaVendita_Normale")
						End If
					End If
				Next
			End If
			Return True
		Catch ex As Exception
			' Any exception, from parsing, a query or an insert marked as failed, is logged with
			' the current user instead of being rethrown.
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Runs on success and on failure, closing whichever reader and command were created
			' last.
			If Dr IsNot Nothing Then Dr.Close()
			If Cmd IsNot Nothing Then Cmd.Dispose()
		End Try
	End Function
End Class
End Namespace
