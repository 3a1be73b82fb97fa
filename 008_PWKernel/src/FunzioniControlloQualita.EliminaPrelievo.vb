' Deletes a lot pick record from dt_lotti_prel and first undoes whatever that pick caused,
' according to its destination type: stock movements, lot committed and available quantities,
' barcode reservations and twin picks. It also reads barcode-reading-per-pick records into
' RilevazioneBarcodeXPrelievo structures and loads one by key. All database work in
' EliminaPrelievo runs on the caller's connection and transaction. Each failure is thrown inside
' the method, then caught, logged and turned into False or Nothing, so nothing is rolled back here
' and the caller must decide whether to commit. Twin picks are removed by recursive calls to
' EliminaPrelievo in the same transaction.
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniControlloQualita

    ''' <summary>
    ''' Loads the pick, reverses its destination-specific effects, optionally removes its barcode
    ''' readings, deletes the row, and for commitment picks restores the lot quantities afterwards.
    ''' It returns True only when every step succeeded. On False, earlier statements may already
    ''' have run in DBdataTran, so the caller should roll back. dbDataRead is never queried here; it
    ''' is only handed to InserisciPrelievo, to recursive calls and to
    ''' EliminaRilevazioneBarcodeXPrelievo.
    ''' </summary>
    Public Function EliminaPrelievo(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiavePrelievo As Integer, EliminaRilevazioniBarcode As Boolean) As Boolean
        Try
            Dim Prelievo As Prelievo = RecuperaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
            ' A key of zero or below is taken as "pick not found" and aborts before anything is
            ' changed.
            If Prelievo.Chiave <= 0 Then Throw New Exception("er_RecuperaPrelievo")
            Dim StringaSQLPrelievo As String = ""
            ' Destination types with no Case here, such as the in-transit DDT and
            ' subcontractor-discharge variants, and PrelievoDaTerzistaInTransito, whose Case is
            ' empty, skip straight to the barcode cleanup and the row delete.
            Select Case Prelievo.TipoDestinazionePrelievo
                Case TipoDestinazionePrelievo.RigaAllestimento
                    ' Moves the picked quantity from committed back to available on the lot. For
                    ' example, Quantita 5 adds -5 to Impegnata and then +5 to Disponibile. Either
                    ' call failing aborts the whole deletion.
                    If ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Prelievo.ChiaveLottoPrelievo, -Prelievo.Quantita, TipoQuantita.Impegnata) = False Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                    If ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Prelievo.ChiaveLottoPrelievo, Prelievo.Quantita, TipoQuantita.Disponibile) = False Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                ' Picks backed by a stock movement look up the movement generated from this pick
                ' and delete it. A missing movement is an error rather than something silently
                ' skipped.
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    ' The movement key is appended to the error text so the failing movement can
                    ' be found in the log.
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino_" & MovimentoMagazzinoOrigine.Chiave)

                    ' Transport DDT picks also remove every movement whose CHIAVEMOVIMENTOORIGINE
                    ' points at the movement just deleted. The query runs inside DBdataTran, so it
                    ' sees the transaction's own earlier changes.
                    StringaSQLPrelievo = "SELECT CHIAVE FROM dt_maga_mov WHERE CHIAVEMOVIMENTOORIGINE=" & MovimentoMagazzinoOrigine.Chiave
                    Dim cmdMovimenti As OdbcCommand = New OdbcCommand(StringaSQLPrelievo, DBdata, DBdataTran)
                    Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmdMovimenti)
                    Dim dt As DataTable = New DataTable
                    da.Fill(dt)
                    ' Each dependent movement is deleted one by one through FunzioniMagazzino, and
                    ' the first failure stops the loop and the whole deletion.
                    For Each row In dt.Rows
                        If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, row("CHIAVE"), True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                    Next
                ' For a transfer to a production bill, the movement is deleted with the fifth
                ' argument True, unlike the sale and movement cases. Twin picks are then removed
                ' and the bill line's committed quantity is recomputed.
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Dim forders As New FunzioniOrdiniProduzione(Login)
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, True, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                    Dim MagazzinoTransitoProduzione As String = ""
                    ' The company parameter must exist and be non-blank, otherwise the deletion
                    ' fails. Appending "" turns a Nothing value into an empty string, so Trim
                    ' cannot fail on it.
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                        MagazzinoTransitoProduzione = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                    Else
                        Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                    End If
                    ' Twin picks are those whose origin pick is this one. Each is deleted
                    ' recursively with the same EliminaRilevazioniBarcode flag, and a failure in
                    ' any of them fails this call too.
                    Dim listaPrelieviMovimentiGemelli As ArrayList = RecuperaPrelieviDaChiavePrelievoOrigine(DBdata, DBdataTran, Prelievo.Chiave)
                    For Each PrelievoGemello As Prelievo In listaPrelieviMovimentiGemelli
                        If Not EliminaPrelievo(dbDataRead, DBdata, DBdataTran, PrelievoGemello.Chiave, EliminaRilevazioniBarcode) Then Throw New Exception("er_EliminaPrelievo")
                    Next

                    ' Runs after the twins are gone, so the recomputed committed quantity on the
                    ' bill line ChiaveDestinazione no longer counts them.
                    If forders.SettaQtaImpDistintaProdDaPrelLotti(DBdata, DBdataTran, Prelievo.ChiaveDestinazione) = False Then Throw New Exception("er_SettaQtaImpDistintaProdDaPrelLotti_DistintaOrdineProdImpegno_" & Prelievo.ChiaveDestinazione)
                ' Load picks follow the same path as transfers, with the movement deleted, the
                ' parameter check and recursive twin deletion, but they do not recompute the bill
                ' line's committed quantity.
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, True, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")

                    Dim MagazzinoTransitoProduzione As String = ""
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                        MagazzinoTransitoProduzione = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                    Else
                        Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                    End If
                    Dim listaPrelieviMovimentiGemelli As ArrayList = RecuperaPrelieviDaChiavePrelievoOrigine(DBdata, DBdataTran, Prelievo.Chiave)
                    For Each PrelievoGemello As Prelievo In listaPrelieviMovimentiGemelli
                        If Not EliminaPrelievo(dbDataRead, DBdata, DBdataTran, PrelievoGemello.Chiave, EliminaRilevazioniBarcode) Then Throw New Exception("er_EliminaPrelievo")
                    Next
                ' A production pick is turned back into a commitment. The movement is deleted,
                ' then a new DistintaOrdineProdImpegno pick is inserted with the same destination,
                ' lot, product, quantity, warehouse and origin pick.
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                    ' The date argument is today's date formatted as yyyyMMdd and converted to an
                    ' eight-digit integer. A key of zero or less means the insert failed.
                    Dim ChiavePrelievoImpegno As Integer = InserisciPrelievo(dbDataRead, DBdata, DBdataTran, TipoDestinazionePrelievo.DistintaOrdineProdImpegno, Prelievo.ChiaveDestinazione, False, Prelievo.ChiaveLottoPrelievo, Prelievo.CodiceProdotto, Prelievo.Quantita, CInt(Date.Now.ToString("yyyyMMdd")), Prelievo.Magazzino, Prelievo.ChiavePrelievoOrigine, 0, 0)
                    If ChiavePrelievoImpegno <= 0 Then Throw New Exception("er_InserisciPrelievo")
                    Dim forders As New FunzioniOrdiniProduzione(Login)
                    ' Barcode reservations attached to the old pick are reassigned to the new
                    ' commitment pick, so they are not lost when the old row is deleted below.
                    Dim ListaRilevazioniBarcode As List(Of FunzioniOrdiniProduzione.PrenotazioneRilevazione) = forders.RecuperaPrenotazioniRilevazioneDaPrelievo(DBdata, DBdataTran, ChiavePrelievo, FunzioniOrdiniProduzione.TipoPrenotazione.NonImpostato)
                    For Each Prenotazione As FunzioniOrdiniProduzione.PrenotazioneRilevazione In ListaRilevazioniBarcode
                        If forders.ImpostaPrenotazioneUtilizzata(DBdata, DBdataTran, Prenotazione.Chiave, Prenotazione.ChiaveVersamento, ChiavePrelievoImpegno) = False Then Throw New Exception("er_EliminaPrenotazioneRilevazione_" & Prenotazione.Chiave)
                    Next
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")
                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim forderscontolavoro As New FunzioniOrdiniContoLavoro(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")

                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Dim fmagazzino As New FunzioniMagazzino(Login)
                    Dim MovimentoMagazzinoOrigine As FunzioniMagazzino.MovimentoMagazzino = fmagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, ChiavePrelievo)
                    If MovimentoMagazzinoOrigine.Chiave <= 0 Then Throw New Exception("er_MovimentoMagazzinoOrigine")

                    If fmagazzino.EliminaMovimentoMagazzino(DBdata, DBdataTran, MovimentoMagazzinoOrigine.Chiave, True, False, "") = False Then Throw New Exception("er_EliminaMovimentoMagazzino")
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                ' For a commitment pick, its barcode reservations are deleted outright. The lot
                ' quantities are restored only after the pick row itself is removed, further down.
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Dim fControlloQualita As New FunzioniControlloQualita(Login)
                    Dim listaPrelieviMovimentiGemelli As ArrayList = RecuperaPrelieviDaChiavePrelievoOrigine(DBdata, DBdataTran, Prelievo.Chiave)
                    Dim forders As New FunzioniOrdiniProduzione(Login)
                    Dim ListaRilevazioniBarcode As List(Of FunzioniOrdiniProduzione.PrenotazioneRilevazione) = forders.RecuperaPrenotazioniRilevazioneDaPrelievo(DBdata, DBdataTran, ChiavePrelievo, FunzioniOrdiniProduzione.TipoPrenotazione.NonImpostato)
                    For Each Prenotazione As FunzioniOrdiniProduzione.PrenotazioneRilevazione In ListaRilevazioniBarcode
                        If forders.EliminaPrenotazioneRilevazione(DBdata, DBdataTran, Prenotazione.Chiave) = False Then Throw New Exception("er_EliminaPrenotazioneRilevazione_" & Prenotazione.Chiave)
                    Next
            End Select
            ' Barcode readings tied to this pick are removed before the pick row, and only when
            ' the caller asks for it. Each reading is deleted with the final argument True.
            If EliminaRilevazioniBarcode Then
                Dim RilevazioniBarcodeXPrelievo As ArrayList = RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(DBdata, DBdataTran, ChiavePrelievo)
                For Each RilevazioneBarcodeXPrelievo As RilevazioneBarcodeXPrelievo In RilevazioniBarcodeXPrelievo
                    If EliminaRilevazioneBarcodeXPrelievo(dbDataRead, DBdata, DBdataTran, RilevazioneBarcodeXPrelievo.Chiave, True) = False Then Throw New Exception("er_EliminaRilevazioneBarcodeXPrelievo")
                Next
            End If
            ' The key is an Integer, so concatenating it into the SQL yields a plain numeric
            ' literal.
            StringaSQLPrelievo = "DELETE FROM dt_lotti_prel WHERE CHIAVE=" & ChiavePrelievo
            Dim cmd As OdbcCommand = New OdbcCommand(StringaSQLPrelievo, DBdata, DBdataTran)
            ' Exactly one row must be deleted. Zero rows (already gone) or several rows both
            ' abort, leaving the caller to roll back.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_EliminaPrelievo")
            ' Undoes the commitment on the lot. Quantita 3 adds +3 to Disponibile and then -3 to
            ' Impegnata. The bill line's committed quantity is then recomputed, after the pick row
            ' has been deleted, so the recount no longer includes this pick.
            If Prelievo.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdImpegno Then
                Dim forders As New FunzioniOrdiniProduzione(Login)

                If ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Prelievo.ChiaveLottoPrelievo, Prelievo.Quantita, TipoQuantita.Disponibile) = False Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                If ModificaQuantitaGiacenzaLotto(DBdata, DBdataTran, Prelievo.ChiaveLottoPrelievo, -Prelievo.Quantita, TipoQuantita.Impegnata) = False Then Throw New Exception("er_ModificaQuantitaGiacenzaLotto")
                If forders.SettaQtaImpDistintaProdDaPrelLotti(DBdata, DBdataTran, Prelievo.ChiaveDestinazione) = False Then Throw New Exception("er_SettaQtaImpDistintaProdDaPrelLotti_DistintaOrdineProdImpegno_" & Prelievo.ChiaveDestinazione)
            End If
            Return True
        Catch ex As Exception
            ' Only the exception is logged with the user. The transaction is left untouched for
            ' the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a RilevazioneBarcodeXPrelievo from the row at the enumerator's current position, so
    ''' the caller must already have advanced it with MoveNext. Any failure, such as a missing
    ''' column or a DBNull that cannot be converted, is logged and yields Nothing instead of a
    ''' partial structure.
    ''' </summary>
    Private Function RiempiStrutturaRilevazioneBarcodeXPrelievo(ByRef RigheDati As IEnumerator) As RilevazioneBarcodeXPrelievo
        Try
            Dim Risultato As New RilevazioneBarcodeXPrelievo
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            ' Maps the stored code to the enum. A trailing T on a two-letter code (DT, TT, ST, PT)
            ' selects the in-transit variant of the single-letter type. An unknown code leaves
            ' TipoDestinazionePrelievo at its default value without raising an error.
            Select Case RigheDati.Current("TIPODESTINAZIONE")
                Case "DT"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                Case "D"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTVendita
                Case "F"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaFatturaVendita
                Case "TT"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                Case "T"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDDTTrasporto
                Case "A"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaAllestimento
                Case "M"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaDaMovimento
                Case "IT"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                Case "IP"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                Case "II"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                Case "IC"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.DistintaOrdineProdCarico
                Case "PM"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                Case "SC"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                Case "ST"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                Case "P"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.PrelievoDaTerzista
                Case "PT"
                    Risultato.TipoDestinazionePrelievo = TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
            End Select
            ' The remaining columns are assigned directly with implicit conversion, so a null in
            ' any of them makes the whole row fail and return Nothing.
            Risultato.ChiaveDestinazione = RigheDati.Current("CHIAVEDESTINAZIONE")
            Risultato.ChiaveEtichetta = RigheDati.Current("CHIAVEETICHETTA")
            Risultato.ChiaveLottoPrelievo = RigheDati.Current("CHIAVELOTTOPRELIEVO")
            Risultato.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Risultato.QuantitaPrelevata = RigheDati.Current("QUANTITAPRELEVATA")
            Risultato.Stato = RigheDati.Current("STATO")
            Risultato.ChiavePrelievo = RigheDati.Current("CHIAVEPRELIEVO")
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString, delegates to the overload that
    ''' takes a connection and transaction, passing no transaction, and closes the connection. It
    ''' returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievo(Chiave As Integer) As RilevazioneBarcodeXPrelievo
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As RilevazioneBarcodeXPrelievo = RecuperaRilevazioneBarcodeXPrelievo(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Also closes the connection when opening or reading threw before the normal Close was
            ' reached.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses a connection the caller has already opened, without a transaction, and neither opens
    ''' nor closes it. Errors are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievo(ByRef DBdata As OdbcConnection, Chiave As Integer) As RilevazioneBarcodeXPrelievo
        Try
            Dim Risultato As RilevazioneBarcodeXPrelievo = RecuperaRilevazioneBarcodeXPrelievo(DBdata, Nothing, Chiave)
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
