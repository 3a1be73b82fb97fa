' Runs block checks on sales pickings and the order rows behind them, and reads the notes of
' picking headers. Both checks pull the info, warning and error Hashtables out of the caller's
' HashControlli, keyed by TipoBloccoMov. They add cloned ResultBlk entries under prefixed string
' keys (CR_, CO_, OD_), and the level the customer or order is configured for decides which table
' each entry joins. Any exception during a check replaces the caller's HashControlli with one
' holding only a nessun_blocco entry carrying er_controllablocchi. The note readers either open
' their own connection or use the caller's, then delegate to the overload that takes a
' transaction; they return Nothing after logging on failure.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniAllestimentiVendita

#Region "Controlli"


	''' <summary>
	''' Flags partial deliveries for one picking, using the financial parameters of the header's
	''' Intestatario. BlkCnsParRow governs rows picked for less than they still owe, and
	''' BlkCnsParOrd governs orders that have rows left out of the picking. Each result goes into
	''' the info, warning or error table according to the configured level. An empty Intestatario,
	''' or both levels at blocco_nocheck, adds nothing.
	''' </summary>
	Public Sub ControllaBlocchi_ConsegneParziali(ByRef DBData As OdbcConnection,
												 ByRef DBDataTran As OdbcTransaction,
												 ByRef HashControlli As Hashtable,
												 ByVal ChiaveAllestimento As Integer)
		Try

			Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Me.Login)
			Dim FunzioniOrdiniVend As New FunzioniOrdiniVendita(Me.Login)
			Dim FunzioniElementi As New FunzioniElementi(Me.Login)
			Dim HashInfo As Hashtable
			Dim HashError As Hashtable
			Dim HashWarning As Hashtable

			' HashControlli must already hold a Hashtable under each of these three keys. A
			' missing one yields Nothing, the first ContainsKey below then raises, and control
			' goes to the Catch branch.
			HashInfo = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_info), Hashtable)
			HashError = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_error), Hashtable)
			HashWarning = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_warning), Hashtable)


			Dim TestataAllestimento As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento)

			' A Chiave of zero or less is treated as a header that was not found.
			If TestataAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & ChiaveAllestimento)

			' One ResOrd is reused for every entry and its fields are overwritten each time, so
			' every Add below stores ResOrd.Clone rather than ResOrd itself.
			Dim ResOrd As New TelnoVan.TelnoVan.ResultBlk
			Dim Intestatario As String = TestataAllestimento.Intestatario

			If Intestatario <> "" Then
				Dim ParFin As FunzioniElementi.ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Intestatario)
				' Entered when either check is active. If only BlkCnsParOrd is active, the row
				' loop still runs; BlkCnsParRow is then neither error nor warning, so partial rows
				' land in HashInfo.
				If ParFin.BlkCnsParRow <> TelnoVan.TelnoVan.TipoBloccoMov.blocco_nocheck OrElse ParFin.BlkCnsParOrd <> TelnoVan.TelnoVan.TipoBloccoMov.blocco_nocheck Then
					' ListaOrdini starts and ends with a comma so a key can be matched as ",key,".
					' With ",12," the order 1 is not taken as present, and adding 15 gives
					' ",12,15,".
					Dim ListaOrdini As String = ","
					Dim ListaChiaveRigaDaControllare As New ArrayList

					'creo la lista di chiave ordine
					Dim ListaRows As ArrayList = RecuperaRigheAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, "", False)
					' Set only when a row-level error is recorded; it ends the row loop and
					' suppresses the order-level check.
					Dim BlkCnsParRow As Boolean = False
					For Each RigaAlles As RigaAllestimento In ListaRows
						Dim Riga As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVend.RecuperaRigaOrdineVendita(DBData, DBDataTran, RigaAlles.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
						' Every picking row must resolve to an order row; otherwise the whole
						' check fails into the Catch branch.
						If Riga.Chiave <= 0 Then Throw New Exception("Er_RecuperaRIgaOrdineVendita_" & RigaAlles.ChiaveRigaOrdine)

						If Not ListaOrdini.Contains("," & Riga.ChiaveOrdine & ",") Then ListaOrdini = ListaOrdini & Riga.ChiaveOrdine & ","

						' These are the rows present in the picking; the order-level query skips
						' them, so only rows left out of the picking count.
						If Not ListaChiaveRigaDaControllare.Contains(Riga.Chiave) Then ListaChiaveRigaDaControllare.Add(Riga.Chiave)

						' controllo se la riga allestimento è tutta bollettata
						If (RigaAlles.Quantita < Riga.Quantita - Riga.QuantitaBollettazione) Then
							' A row is partial when the picked quantity is below what is still
							' open on the order row. Quantita 10 with QuantitaBollettazione 4
							' leaves 6, so picking 5 is flagged and picking 6 is not. Each order
							' row is recorded at most once across the three tables, under CR_ plus
							' its key.
							If Not HashInfo.ContainsKey("CR_" & Riga.Chiave) AndAlso Not HashWarning.ContainsKey("CR_" & Riga.Chiave) AndAlso Not HashError.ContainsKey("CR_" & Riga.Chiave) Then
								ResOrd.Parametri = Riga.NumeroOrdine
								ResOrd.Parametri2 = Riga.Ordinamento
								ResOrd.Nota = ParFin.NotaBlk
								ResOrd.Messaggi = ""

								' The level decides the table. Error stops the scan at the first
								' partial row, while warning and any other level, info or nocheck,
								' keep scanning.
								If ParFin.BlkCnsParRow = TelnoVan.TelnoVan.TipoBloccoMov.blocco_error Then
									ResOrd.Messaggi = "be_cnsparrow"

									HashError.Add("CR_" & Riga.Chiave, ResOrd.Clone)

									BlkCnsParRow = True

									Exit For
								ElseIf ParFin.BlkCnsParRow = TelnoVan.TelnoVan.TipoBloccoMov.blocco_warning Then
									ResOrd.Messaggi = "ba_cnsparrow"
									HashWarning.Add("CR_" & Riga.Chiave, ResOrd.Clone)
								Else
									HashInfo.Add("CR_" & Riga.Chiave, ResOrd.Clone)
								End If
							End If
						End If
					Next
					'blocco consegna parziale
					If Not BlkCnsParRow AndAlso ParFin.BlkCnsParOrd <> TelnoVan.TelnoVan.TipoBloccoMov.blocco_nocheck AndAlso ListaOrdini <> "," Then
						' Runs only when no row-level error was recorded, the order check is
						' active and at least one order was collected. Any row of those orders
						' with TIPORIGA 1 or 5 that is not in the picking marks its order as
						' partially delivered, under CO_ plus the order key.
						Dim cmd As OdbcCommand
						' The outer delimiters are stripped for the IN list: ",12,15," becomes
						' "12,15".
						Dim qOrd As String = "SELECT CHIAVEORDINE,CHIAVE,NUMEROORDINE,ORDINAMENTO FROM dt_ordven_rows WHERE CHIAVEORDINE IN (" & ListaOrdini.TrimStart(",").TrimEnd(",") & ") AND TIPORIGA IN (" & 1 & "," & 5 & ")"
						cmd = New OdbcCommand(qOrd, DBData, DBDataTran)
						Dim rsRowOrd As OdbcDataReader = cmd.ExecuteReader
						While rsRowOrd.Read
							If Not HashInfo.ContainsKey("CO_" & rsRowOrd("CHIAVEORDINE")) AndAlso Not HashWarning.ContainsKey("CO_" & rsRowOrd("CHIAVEORDINE")) AndAlso Not HashError.ContainsKey("CO_" & rsRowOrd("CHIAVEORDINE")) Then
								If Not ListaChiaveRigaDaControllare.Contains(rsRowOrd("CHIAVE")) Then
									ResOrd.Parametri = rsRowOrd("NUMEROORDINE")
									ResOrd.Nota = ParFin.NotaBlk
									ResOrd.Messaggi = ""
									' An error entry ends the read at the first such order.
									' Warning and info entries continue, and the CO_ check above
									' stops later rows of an already recorded order from adding it
									' again.
									If ParFin.BlkCnsParOrd = TelnoVan.TelnoVan.TipoBloccoMov.blocco_error Then
										ResOrd.Messaggi = "be_cnsparord"
										HashError.Add("CO_" & rsRowOrd("CHIAVEORDINE"), ResOrd.Clone)
										Exit While
									ElseIf ParFin.BlkCnsParOrd = TelnoVan.TelnoVan.TipoBloccoMov.blocco_warning Then
										ResOrd.Messaggi = "ba_cnsparord"
										HashWarning.Add("CO_" & rsRowOrd("CHIAVEORDINE"), ResOrd.Clone)
									Else
										HashInfo.Add("CO_" & rsRowOrd("CHIAVEORDINE"), ResOrd.Clone)
									End If
								End If
							End If
						End While
						rsRowOrd.Close()
						cmd.Dispose()
					End If
				End If
			End If


			' Stores the three tables back under their keys; they are the same objects taken out
			' above.
			HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.blocco_info) = HashInfo
			HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.blocco_warning) = HashWarning
			HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.blocco_error) = HashError

		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			' HashControlli is ByRef, so the caller's table is replaced. All entries gathered so
			' far are dropped, and only the nessun_blocco entry remains: an ArrayList holding one
			' ResultBlk with er_controllablocchi.
			HashControlli = New Hashtable
			Dim ListaModuliStornati As New ArrayList
			Dim ResultBlocco As New TelnoVan.TelnoVan.ResultBlk With {
				.Messaggi = "er_controllablocchi"
			}
			ListaModuliStornati.Add(ResultBlocco)
			HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.nessun_blocco) = ListaModuliStornati
		End Try

	End Sub
	''' <summary>
	''' Checks whether the orders behind a set of pickings and order rows carry a block from
	''' ControllaBloccoMov, and reports a block only when the set spans more than one distinct
	''' order. Orders come from three optional sources: a comma list of picking headers, a single
	''' picking header, and a comma list of order-row keys. For listed pickings a blocked order
	''' marks the picking; for the single header and the order rows it marks the order itself.
	''' </summary>
	Public Sub ControllaBlocchi_OrdInDDT(ByRef DBData As OdbcConnection,
										 ByRef DBDataTran As OdbcTransaction,
										 ByRef HashControlli As Hashtable,
										 ByVal ListaTestateAllestimenti As String,
										 ByVal ChiaviRigheOrdini As String,
										 ByVal ChiaveTestataAllestimento As Integer)
		Try

			Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Me.Login)
			Dim FunzioniOrdiniVend As New FunzioniOrdiniVendita(Me.Login)
			Dim HashInfo As Hashtable
			Dim HashError As Hashtable
			Dim HashWarning As Hashtable

			' The three inner tables are modified in place; unlike the partial-delivery check,
			' nothing is written back into HashControlli.
			HashInfo = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_info), Hashtable)
			HashError = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_error), Hashtable)
			HashWarning = DirectCast(HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.blocco_warning), Hashtable)

			' The Info sets hold every listed picking and every distinct order seen. The Error and
			' Warning sets hold only the pickings or orders whose order returned a be_ or ba_
			' result.
			Dim ListaAllestimentiInfo As New Generic.HashSet(Of Integer)
			Dim ListaAllestimentiError As New Generic.HashSet(Of Integer)
			Dim ListaAllestimentiWarning As New Generic.HashSet(Of Integer)

			' ListaOrdiniInfo also serves as the seen set. Each order goes to ControllaBloccoMov
			' once, whichever source it first comes from, and the set's Count decides below
			' whether anything is blocked.
			Dim ListaOrdiniInfo As New Generic.HashSet(Of Integer)
			Dim ListaOrdiniError As New Generic.HashSet(Of Integer)
			Dim ListaOrdiniWarning As New Generic.HashSet(Of Integer)

			If ListaTestateAllestimenti.IsNotEmpty Then
				Dim vListaTestateAllestimenti() As String = ListaTestateAllestimenti.Split(",")
				For t As Integer = 0 To vListaTestateAllestimenti.Length - 1
					Dim ChiaveAllestimento As String = vListaTestateAllestimenti(t)
					Dim ChiaveAllestimentoInt As Integer = 0
					' Any segment that isn't an integer aborts the whole check, including an empty
					' one from a doubled or trailing comma.
					If Not Integer.TryParse(ChiaveAllestimento, ChiaveAllestimentoInt) Then Throw New Exception("er_ChiaveAllestimento " & ChiaveAllestimento)
					Dim ListaRows As ArrayList = RecuperaRigheAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimentoInt, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
					If ListaRows Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita " & ChiaveAllestimentoInt)
					If Not ListaAllestimentiInfo.Contains(ChiaveAllestimentoInt) Then ListaAllestimentiInfo.Add(ChiaveAllestimentoInt)
					For Each RigaAll As RigaAllestimento In ListaRows
						'blocco ordine in ddt
						If (RigaAll.ChiaveOrdine <= 0 OrElse ListaOrdiniInfo.Contains(RigaAll.ChiaveOrdine)) Then Continue For
						ListaOrdiniInfo.Add(RigaAll.ChiaveOrdine)
						' A result containing be_ counts as an error and ba_ as a warning;
						' anything else leaves the order unflagged. An error removes the picking
						' from the warning set, but a later ba_ for another order of the same
						' picking can add it back there. The error set still takes precedence
						' below.
						Dim retBloccoPeg As String = FunzionePegasoWeb.ControllaBloccoMov(DBData, DBDataTran, 3, 13, RigaAll.ChiaveOrdine, "")
						If retBloccoPeg.Contains("be_") Then
							If Not ListaAllestimentiError.Contains(RigaAll.ChiaveAllestimento) Then ListaAllestimentiError.Add(RigaAll.ChiaveAllestimento)
							If ListaAllestimentiWarning.Contains(RigaAll.ChiaveAllestimento) Then ListaAllestimentiWarning.Remove(RigaAll.ChiaveAllestimento)
						ElseIf retBloccoPeg.Contains("ba_") Then
							If Not ListaAllestimentiWarning.Contains(RigaAll.ChiaveAllestimento) Then ListaAllestimentiWarning.Add(RigaAll.ChiaveAllestimento)
						End If
					Next
				Next
			End If
			' The single header is handled like the listed pickings, except that blocked orders go
			' into the order sets and its own key is not added to ListaAllestimentiInfo.
			If ChiaveTestataAllestimento > 0 Then
				Dim ListaRows As ArrayList = RecuperaRigheAllestimentoVendita(DBData, DBDataTran, ChiaveTestataAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", False)
				If ListaRows Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita " & ChiaveTestataAllestimento)
				For Each RigaAll As RigaAllestimento In ListaRows
					'blocco ordine in ddt
					If (RigaAll.ChiaveOrdine <= 0 OrElse ListaOrdiniInfo.Contains(RigaAll.ChiaveOrdine)) Then Continue For
					ListaOrdiniInfo.Add(RigaAll.ChiaveOrdine)
					Dim retBloccoPeg As String = FunzionePegasoWeb.ControllaBloccoMov(DBData, DBDataTran, 3, 13, RigaAll.ChiaveOrdine, "")
					If retBloccoPeg.Contains("be_") Then
						If Not ListaOrdiniError.Contains(RigaAll.ChiaveOrdine) Then ListaOrdiniError.Add(RigaAll.ChiaveOrdine)
						If ListaOrdiniWarning.Contains(RigaAll.ChiaveOrdine) Then ListaOrdiniWarning.Remove(RigaAll.ChiaveOrdine)
					ElseIf retBloccoPeg.Contains("ba_") Then
						If Not ListaOrdiniWarning.Contains(RigaAll.ChiaveOrdine) Then ListaOrdiniWarning.Add(RigaAll.ChiaveOrdine)
					End If
				Next
			End If

			' Each key here is an order-row key, resolved to its order. Unlike picking rows, these
			' have no test for a ChiaveOrdine of zero or less.
			If ChiaviRigheOrdini.IsNotEmpty Then
				Dim vListaOrdini() As String = ChiaviRigheOrdini.Split(",")
				For k As Integer = 0 To vListaOrdini.Length - 1
					Dim ChiaveOrdine As String = vListaOrdini(k)
					Dim ChiaveOrdineInt As Integer = 0
					If Not Integer.TryParse(ChiaveOrdine, ChiaveOrdineInt) Then Throw New Exception("er_ChiaveOrdine " & ChiaveOrdine)
					Dim Riga As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVend.RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveOrdineInt, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
					If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita " & ChiaveOrdineInt)
					'blocco ordine in ddt
					If ListaOrdiniInfo.Contains(Riga.ChiaveOrdine) Then Continue For
					ListaOrdiniInfo.Add(Riga.ChiaveOrdine)
					Dim retBloccoPeg As String = FunzionePegasoWeb.ControllaBloccoMov(DBData, DBDataTran, 3, 13, Riga.ChiaveOrdine, "")
					If retBloccoPeg.Contains("be_") Then
						If Not ListaOrdiniError.Contains(Riga.ChiaveOrdine) Then ListaOrdiniError.Add(Riga.ChiaveOrdine)
						If ListaOrdiniWarning.Contains(Riga.ChiaveOrdine) Then ListaOrdiniWarning.Remove(Riga.ChiaveOrdine)
					ElseIf retBloccoPeg.Contains("ba_") Then
						If Not ListaOrdiniWarning.Contains(Riga.ChiaveOrdine) Then ListaOrdiniWarning.Add(Riga.ChiaveOrdine)
					End If
				Next
			End If
			Dim ListaAllestimenti As String = ""
			Dim TipoBlocco As String = ""
			Dim ListaOrdini As String = ""
			Dim ListaDaControllare As Generic.HashSet(Of Integer)
			Dim ListaOggetti As Generic.HashSet(Of Integer)
			Dim HashControllo As Hashtable
			' With one distinct order or none, no block applies and everything falls to the info
			' branch. For example, two orders with one returning a be_ result gives be_ordinddt.
			' That same order alone gives info entries with an empty TipoBlocco, so the messages
			' are just _all and _ord.
			If (ListaAllestimentiError.Count > 0 OrElse ListaOrdiniError.Count > 0) AndAlso ListaOrdiniInfo.Count > 1 Then
				ListaDaControllare = ListaAllestimentiError
				ListaOggetti = ListaOrdiniError
				HashControllo = HashError
				TipoBlocco = "be_ordinddt"
			ElseIf (ListaAllestimentiWarning.Count > 0 OrElse ListaOrdiniWarning.Count > 0) AndAlso ListaOrdiniInfo.Count > 1 Then
				ListaDaControllare = ListaAllestimentiWarning
				ListaOggetti = ListaOrdiniWarning
				HashControllo = HashWarning
				TipoBlocco = "ba_ordinddt"
			Else
				' The info branch reports every listed picking and every distinct order, not only
				' flagged ones.
				ListaDaControllare = ListaAllestimentiInfo
				ListaOggetti = ListaOrdiniInfo
				HashControllo = HashInfo
			End If
			If ListaDaControllare.Count > 0 Then
				Dim ResOrd As New TelnoVan.TelnoVan.ResultBlk
				ResOrd.Messaggi = TipoBlocco & "_all"

				' Each picking key is turned into its NumeroAllestimento; a header that can't be
				' found aborts the check.
				For Each ChiaveAllestimento As Integer In ListaDaControllare
					Dim ta As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveAllestimento)
					If (ta.Chiave <= 0) Then
						Throw New Exception("er_RecuperaTestataAllestimentoVendita " & ChiaveAllestimento)
					End If
					ListaAllestimenti &= ta.NumeroAllestimento & ","
				Next
				' Numbers are joined for display, so "101,102," becomes "101, 102". The same text
				' forms the key, and Hashtable.Add raises if that key is already present, which
				' sends control to the Catch branch.
				ResOrd.Parametri = ListaAllestimenti.TrimEnd(",").Replace(",", ", ")
				HashControllo.Add("OD_" & ResOrd.Parametri, ResOrd.Clone)
			End If
			' Orders follow the same pattern, using NumeroOrdine from each order header.
			If ListaOggetti.Count > 0 Then
				Dim ResOrd As New TelnoVan.TelnoVan.ResultBlk
				ResOrd.Messaggi = TipoBlocco & "_ord"
				For Each ChiaveOrdine As Integer In ListaOggetti
					Dim [to] As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVend.RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveOrdine)
					If ([to].Chiave <= 0) Then
						Throw New Exception("er_RecuperaTestataOrdineVendita " & ChiaveOrdine)
					End If
					ListaOrdini &= [to].NumeroOrdine & ","
				Next
				ResOrd.Parametri = ListaOrdini.TrimEnd(",").Replace(",", ", ")
				' Both entries share the "OD_" prefix; the order entry adds "ord_" after it, so
				' its key differs from the picking entry's.
				HashControllo.Add("OD_ord_" & ResOrd.Parametri, ResOrd.Clone)
			End If
		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			' As in the partial-delivery check, the caller's table is replaced by one holding only
			' the nessun_blocco error entry.
			HashControlli = New Hashtable
			Dim ListaModuliStornati As New ArrayList
			Dim ResultBlocco As New TelnoVan.TelnoVan.ResultBlk With {
				.Messaggi = "er_controllablocchi"
			}
			ListaModuliStornati.Add(ResultBlocco)
			HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.nessun_blocco) = ListaModuliStornati
		End Try

	End Sub

#End Region ' "Controlli"

#Region "Note"

	''' <summary>
	''' Opens its own connection from Login.DBAziendaString and reads without a transaction. The
	''' Finally block closes the connection if the read failed before Close, and the method returns
	''' Nothing after logging on failure.
	''' </summary>
	Public Function RecuperaNoteTestataAllestimentoVendita(ByVal ChiaveAllestimento As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Me.Login.DBAziendaString
			DBdata.Open()
			Dim DBDataTran As OdbcTransaction = Nothing
			Dim Result As ArrayList = RecuperaNoteTestataAllestimentoVendita(DBdata, DBDataTran, ChiaveAllestimento, ModalitaRestituzione, NoteDaRecuperare)
			DBdata.Close()
			Return Result
		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function
	''' <summary>
	''' Reads on the caller's connection with no transaction; the caller keeps ownership of the
	''' connection.
	''' </summary>
	Public Function RecuperaNoteTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveAllestimento As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Try
			Return RecuperaNoteTestataAllestimentoVendita(DBdata, Nothing, ChiaveAllestimento, ModalitaRestituzione, NoteDaRecuperare)
		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Reads the notes of one picking header from dt_allven_head_note through
	''' FunzioniCommenti.PrelevaNote, returning Nothing after logging if anything fails.
	''' </summary>
	Public Function RecuperaNoteTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Try
			Dim FunzioneCmt As New FunzioniCommenti(Login)
			Dim Filtro As New Specialized.StringCollection
			Filtro.Add("CHIAVEALLESTIMENTO=" & ChiaveAllestimento)
			' Tutte adds no TIPONOTA filter; Normali excludes TIPONOTA 4, and Commerciali keeps
			' only TIPONOTA 4.
			Select Case NoteDaRecuperare
				Case FunzioniCommenti.NoteDaRecuperare.Normali
					Filtro.Add("TIPONOTA<>" & 4)
				Case FunzioniCommenti.NoteDaRecuperare.Commerciali
					Filtro.Add("TIPONOTA=" & 4)
			End Select
			Dim CampiChiave As New Specialized.StringCollection

			CampiChiave.Add("CHIAVEALLESTIMENTO")
			CampiChiave.Add("POSIZIONE")
			CampiChiave.Add("ALLESTIMENTO")
			CampiChiave.Add("TIPONOTA")
			CampiChiave.Add("ARGOMENTONOTA")
			CampiChiave.Add("DATACREAZIONE")
			CampiChiave.Add("UTENTECREAZIONE")
			CampiChiave.Add("DATASCADENZA")
			CampiChiave.Add("KNOTAORIGINE")
			CampiChiave.Add("RIPORTADDTVEN")
			CampiChiave.Add("RIPORTAPKLIST")
			CampiChiave.Add("RIPORTAFATVEN")
			CampiChiave.Add("RIPORTADOCTRA")
			Dim Result As ArrayList = FunzioneCmt.PrelevaNote(DBdata, DBdataTran, "dt_allven_head_note", ModalitaRestituzione, Filtro, CampiChiave, True, "", "")

			Return Result

		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads one note by its key on a connection of its own, delegating to the overload that takes
	''' a transaction. The connection is closed in Finally, and the method returns Nothing after
	''' logging on failure.
	''' </summary>
	Public Function RecuperaNotaTestataAllestimentoVendita(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Dim DBdata As New OdbcConnection
		Try
			DBdata.ConnectionString = Me.Login.DBAziendaString
			DBdata.Open()
			Dim DBDataTran As OdbcTransaction = Nothing
			Dim Result As FunzioniCommenti.Nota = RecuperaNotaTestataAllestimentoVendita(DBdata, DBDataTran, ChiaveNota, ModalitaRestituzione)
			DBdata.Close()
			Return Result
		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function
	''' <summary>
	''' Delegates on the caller's connection with no transaction.
	''' </summary>
	Public Function RecuperaNotaTestataAllestimentoVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try
			Return RecuperaNotaTestataAllestimentoVendita(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
		Catch ex As Exception
			Me.Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function


#End Region
End Class
