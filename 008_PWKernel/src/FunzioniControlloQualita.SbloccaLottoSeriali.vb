' Moves a quantity of a lot out of a blocking warehouse and back into a normal one, reads a
' product's active serial-number row, and defines small value types for quality control.
' SbloccaLotto does all its reads and writes on the caller's connection and transaction, except
' the reason-code lookup, which uses DBdataRead. It first checks the blocked stock, then records
' the unload as a withdrawal. Next it makes sure a destination stock row exists, and then it loads
' the quantity with a link back to the withdrawal. Finally it resets the header's usage state. Any
' failure is logged and returned as False, and commit or rollback is left to the caller.
Partial Public Class FunzioniControlloQualita

    ' Reverse of BloccaLotto: moves Quantita of the batch from MagazzinoBlocco back to Magazzino
    ' (unload with BloccoLottoScarico, load with BloccoLottoCarico) and sets the header back to Inutilizzo.
    Public Function SbloccaLotto(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal Magazzino As String, ByVal MagazzinoBlocco As String) As Boolean
        Try
            Dim FunMagaz As New FunzioniMagazzino(Login)
            ' Today's date as a yyyyMMdd integer, used as the date of both the unload and the
            ' load.
            Dim Oggi As Integer = CInt(Date.Now.ToString("yyyyMMdd"))
            Dim GiacenzaIn As GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, ChiaveTestataLotto, MagazzinoBlocco)
            If GiacenzaIn.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzeLotto_" & ChiaveTestataLotto & "_" & MagazzinoBlocco)
            ' The quantity must be positive and no larger than what is available in the blocking
            ' warehouse. For example, with 10 available, 10 passes and 10.5 throws.
            If Quantita <= 0 OrElse Quantita > GiacenzaIn.QuantitaDisponibile Then Throw New Exception("er_SbloccaLotto_Quantita_" & Quantita)
            Dim Prodotto As FunzioniProdotti.Prodotto = New FunzioniProdotti(Login).PrelevaProdotto(DBData, DBDataTran, GiacenzaIn.CodiceProdotto, False, False)
            If Prodotto.Codice = "" Then Throw New Exception("Er_PRelevaProdotto_" & GiacenzaIn.CodiceProdotto)
            Dim Causale As FunzioniMagazzino.CausaliMovimentoMagazzino = FunMagaz.RecuperaCausaleMovimentoDaComportamentoCausale(DBdataRead, FunzioniMagazzino.ComportamentoCausale.BloccoLottoScarico)
            If Causale.Codice = "" Then Throw New Exception("Er_RecuperaCausaleMovimentoDaComportamentoCausale")
            ' The unload is stored as a withdrawal against the blocked stock row. Its key is
            ' needed later to tie the load to it.
            Dim ChiavePrelievo As Integer = InserisciPrelievoPerMovimentoManuale(DBData, DBDataTran, False, GiacenzaIn.Chiave, ChiaveTestataLotto, MagazzinoBlocco, Prodotto.Codice, Causale, Prodotto.UnitaMisura,
                                                                                 Quantita, 0, Oggi, "", "", 0, 0, 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, 0, "", 0, 0, "", "", "")
            If Not ChiavePrelievo > 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_Scarico")
            Dim GiacenzaOut As GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, ChiaveTestataLotto, Magazzino)
            ' The destination warehouse may not have a stock row for this lot yet. One is then
            ' created from the blocked row's lot type, lot numbers and product, and read back by
            ' its new key.
            If GiacenzaOut.Chiave <= 0 Then
                Dim ChiaveGiacenza As Integer = InserisciGiacenzaLotto(DBData, DBDataTran, ChiaveTestataLotto, GiacenzaIn.TipoLotto, GiacenzaIn.LottoInterno, GiacenzaIn.LottoEsterno, GiacenzaIn.CodiceProdotto, Magazzino)
                If Not ChiaveGiacenza > 0 Then Throw New Exception("er_InserisciGiacenzaLotto")
                GiacenzaOut = RecuperaGiacenzaLotto(DBData, DBDataTran, ChiaveGiacenza)
                If Not GiacenzaOut.Chiave > 0 Then Throw New Exception("er_RecuperaGiacenzaLotto_" & ChiaveGiacenza)
            End If
            ' The argument list is positional. ChiavePrelievo links this load to the unload above,
            ' and the stock and header keys place it on the lot.
            Dim ChiaveMovCarico As Integer = FunMagaz.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBData, DBDataTran, Magazzino, GiacenzaOut.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.BloccoLottoCarico,
                                                Prodotto.UnitaMisura, Quantita, 0, Oggi, "", "", 0, 0, "", 0, Nothing, 0, 0, "", 0, Nothing, 0, 0, Nothing, "", 0, "", 0, ChiavePrelievo, "", 0, GiacenzaOut.Chiave, GiacenzaOut.ChiaveTestataLotto, 0, "", "", "", 0)
            If Not ChiaveMovCarico > 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_Carico")
            ' The header is read again so that its external lot and dates are written back
            ' unchanged. Only StatoUtilizzo changes.
            Dim Testata As TestataLotto = RecuperaTestataLotto(DBData, DBDataTran, ChiaveTestataLotto)
            If Not Testata.Chiave > 0 Then Throw New Exception("er_RecuperaTestataLotto_" & ChiaveTestataLotto)
            If Not ModificaTestataLotto(DBData, DBDataTran, ChiaveTestataLotto, Testata.LottoEsterno, Testata.DataLotto, Testata.DataScadenza, Testata.DataScadenzaRiqualificata, StatoUtilizzo.Inutilizzo) Then Throw New Exception("er_ModificaTestataLotto_" & ChiaveTestataLotto)
            Return True
        Catch ex As Exception
            ' Earlier steps may already have written rows, so after False the caller must roll
            ' back its transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Outcome of the pick-completion check: OK when every pick is complete.
    Public Enum EsitoControlloPartite
        OK = ResultContrComplPrelievi.PrelieviCompletati
    End Enum

    ' The serial number row (dt_lotti_sn) of a product; empty (Chiave 0) when missing or on error.
    Public Function RecuperaTestataSerialeLottoDaProdottoSeriale(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal Seriale As String) As TestataSerialeLotto
        Dim Testata As New TestataSerialeLotto
        Try
            ' ORDER BY CHIAVE DESC makes the newest matching row win when a product and serial
            ' appear more than once.
            Dim Cmd As New OdbcCommand("SELECT * FROM dt_lotti_sn WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEPRODOTTO=? AND SERIALE=? ORDER BY CHIAVE DESC", DBdata)
            ' The ? placeholders are filled by position, so the values must stay in the order
            ' company, product, serial.
            For Each V As Object In New Object() {Login.Azienda & "", CodiceProdotto & "", Seriale & ""} : Cmd.Parameters.AddWithValue("@P", V) : Next
            Dim Tab As New DataTable
            Call New OdbcDataAdapter(Cmd).Fill(Tab)
            If Tab.Rows.Count = 0 Then Return Testata
            Dim R As DataRow = Tab.Rows(0)
            ' Val followed by CInt turns an empty or null numeric column into 0 instead of
            ' throwing.
            Testata.Chiave = R("CHIAVE") : Testata.Seriale = R("SERIALE") & "" : Testata.DataSeriale = CInt(Val(R("DATASERIALE") & ""))
            Testata.TipoOrigine = CInt(Val(R("TIPOORIGINE") & "")) : Testata.ChiaveOrigine = CInt(Val(R("CHIAVEORIGINE") & "")) : Testata.CodiceProdotto = R("CODICEPRODOTTO") & ""
            Testata.ChiaveTestataLotto = CInt(Val(R("CHIAVETESTATALOTTO") & "")) : Testata.StatoSeriale = CInt(Val(R("STATOSERIALE") & ""))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The empty instance is returned again so that a partly filled row never reaches the
            ' caller.
            Testata = New TestataSerialeLotto
        End Try
        Return Testata
    End Function

    ' Whether a quality control applies; compared with the PianoIspezione of the product parameters.
    Public Enum TipoControlloAbilitato
        NonAbilitato = PianoIspezione.NoControllo
        Abilitato = PianoIspezione.Normale
    End Enum

    ' Corrective action of a lot control: stored as text (AZIONE), converts to and from String.
    Public Structure TipoAzioneCorrettiva
        Public Valore As String
        ''' <summary>
        ''' The conversions are widening in both directions, so a String and a TipoAzioneCorrettiva
        ''' can be assigned to each other without a cast.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal Testo As String) As TipoAzioneCorrettiva
            Return New TipoAzioneCorrettiva With {.Valore = Testo}
        End Operator
        Public Shared Widening Operator CType(ByVal Azione As TipoAzioneCorrettiva) As String
            Return Azione.Valore
        End Operator
        Public Overrides Function ToString() As String
            ' Appending "" returns an empty string when Valore is Nothing.
            Return Valore & ""
        End Function
    End Structure

End Class
