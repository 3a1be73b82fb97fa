' Records the outcome of a lot quality-control check and, when the check names a destination
' warehouse, moves the checked stock out of the inspection warehouse. The single function first
' loads the control record and the outcome definition. It then rewrites the dt_lotti_co row with
' quantities, texts and state 'F', and for a positive final-production check it updates the lot
' header. Next it walks the warehouse movements stamped with the control key: each unprocessed
' load into the inspection warehouse gets an unload from it and a matching load elsewhere. All
' writes go through DBData inside DBDataTran, some lookups use DBdataRead, and any failure is
' logged and returned as False without commit or rollback here.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.IO
Imports System.Collections.Specialized
Imports System.Math
Imports System.DateTime

Partial Public Class FunzioniControlloQualita


#Region "Public Method"

    ''' <summary>
    ''' Registra un esito positivo o negativo o lascia lo stato pianificato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveControllo"></param>
    ''' <param name="QuantitaControllata"></param>
    ''' <param name="CodiceEsito"></param>
    ''' <param name="Osservazione"></param>
    ''' <param name="NotaOsservazione"></param>
    ''' <param name="QuantitaDifettosa"></param>
    ''' <param name="QuantitaRespinta"></param>
    ''' <returns></returns>
    Public Function SettaEsitoControlloQualitaLotti(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveControllo As Integer, ByVal QuantitaControllata As Decimal, ByVal Laboratorio As String, ByVal CodiceEsito As String, ByVal Osservazione As String, ByVal NotaOsservazione As String, ByVal QuantitaDifettosa As Decimal, ByVal QuantitaRespinta As Decimal, ByVal Azione As String, ByVal UserDipendente As String, ByVal DataEsito As Integer) As Boolean
        ' The result starts as False and is set to True only on the last line of the Try block,
        ' after every step has succeeded.
        SettaEsitoControlloQualitaLotti = False

        ' Every failure path throws an exception carrying a short error code, which the Catch
        ' block logs. Rows already written in DBDataTran stay in that transaction, so the caller
        ' decides whether to roll it back.
        Try

            ' Per-call cache of quality parameters keyed by product code. It is filled lazily
            ' inside the movement loop, so each product is read from the database at most once per
            ' call.
            Dim parametriControlloQualita As New Dictionary(Of String, FunzioniProdotti.ParametriControlloQualita)
            Dim objParametriCQ As FunzioniProdotti.ParametriControlloQualita = Nothing

            ' The control record is read through the transactional connection. A key of zero or
            ' less is treated as "not found" and aborts the whole call.
            Dim ObjControlloQualita As ControlloQualitaLotti = RecuperaControlloQualitaLotti(DBData, DBDataTran, ChiaveControllo)
            If ObjControlloQualita.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti")

            Dim QtaTotControllate As Integer = 0

            Dim Esito As EsitoControlloQualita = Nothing
            ' The outcome is looked up only when a non-blank code is passed; a Nothing or blank
            ' CodiceEsito leaves Esito at Nothing.
            If If(CodiceEsito, "").Trim <> "" Then
                Esito = RecuperaEsitoControlloQualita(DBdataRead, CodiceEsito)
                ' A code that resolves to an outcome with a blank Codice is rejected as unknown.
                If If(Esito.Codice, "").Trim = "" Then Throw New Exception("er_Esito")
            End If

            ' Destination warehouse taken from the action row. It is written into the control row
            ' only when non-empty; otherwise the MAGAZZINODESTINAZIONE column is left as it is.
            Dim CodiceMagazzinoDestinazione As String = ""
            Dim SQLQueryAzioni As String = ""

            ' Only negative outcomes consult the action table. If several rows match the code the
            ' last one read wins, and if none match the warehouse stays empty.
            If Esito.TipoEsito = TipoEsitoControlloQualita.Negativo Then
                SQLQueryAzioni = "SELECT * FROM an_coq_azco WHERE CODICE=?"
                Dim objQuery As New OdbcCommand(SQLQueryAzioni, DBdataRead)
                objQuery.Parameters.AddWithValue("@CODICE", If(Azione, ""))
                Dim objReader As OdbcDataReader = objQuery.ExecuteReader
                While objReader.Read
                    CodiceMagazzinoDestinazione = objReader("MAGAZZINODESTINAZIONE") & ""
                End While
                objReader.Close()
            End If

            ' The UPDATE text mixes literals and positional ODBC placeholders. Quantities are
            ' rounded to 6 decimals, and any comma is replaced with a dot so a decimal-comma
            ' culture still gives a numeric literal: 12,5 becomes 12.5. Text values pass through
            ' Utility.ValidateString with the alphanumeric match type before being placed between
            ' quotes.
            SQLQueryAzioni = "UPDATE dt_lotti_co"
            SQLQueryAzioni &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLQueryAzioni &= " PWUTENTE=?,"
            SQLQueryAzioni &= " PWPROGRAMMA=?,"
            SQLQueryAzioni &= " QUANTITACONTROLLATA=" & Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            SQLQueryAzioni &= " QUANTITADIFETTOSA=" & Round(QuantitaDifettosa, 6).ToString.Replace(",", ".") & ","
            SQLQueryAzioni &= " RESPINTI=" & Round(QuantitaRespinta, 6).ToString.Replace(",", ".") & ","
            SQLQueryAzioni &= " ESITO='" & Utility.ValidateString(If(Esito.Codice, ""), MatchType.AlfaNumerico) & "',"
            SQLQueryAzioni &= " OSSERVAZIONE='" & Utility.ValidateString(Osservazione, MatchType.AlfaNumerico) & "',"
            SQLQueryAzioni &= " NOTAOSSERVAZIONE='" & Utility.ValidateString(NotaOsservazione, MatchType.AlfaNumerico) & "', "
            SQLQueryAzioni &= " AZIONE='" & Utility.ValidateString(Azione, MatchType.AlfaNumerico) & "', "
            ' The state is set to 'F' for every outcome type, positive or negative.
            SQLQueryAzioni &= " STATOCONTROLLO='F',"
            SQLQueryAzioni &= " DIPENDENTE='" & Utility.ValidateString(UserDipendente, MatchType.AlfaNumerico) & "',"
            SQLQueryAzioni &= " LABORATORIO='" & Utility.ValidateString(Laboratorio, MatchType.AlfaNumerico) & "',"
            ' This placeholder is optional. ODBC binds "?" by position, so it must be added here
            ' and at the parameter step below under the same condition, and in the same order.
            If CodiceMagazzinoDestinazione <> "" Then
                SQLQueryAzioni &= " MAGAZZINODESTINAZIONE=?,"
            End If
            ' DATAESITO is the last SET item and has no trailing comma. That is why every clause
            ' above, including the optional one, ends with a comma. The integer date and the key
            ' are appended as plain numbers.
            SQLQueryAzioni &= " DATAESITO=" & DataEsito
            SQLQueryAzioni &= " WHERE CHIAVE=" & ChiaveControllo

            ' Parameters are added in the order user, program, then the optional warehouse,
            ' matching the order of the "?" marks in the text.
            Dim Query As New OdbcCommand(SQLQueryAzioni, DBData, DBDataTran)
            Query.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Query.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If CodiceMagazzinoDestinazione <> "" Then
                Query.Parameters.AddWithValue("@MAGAZZINODESTINAZIONE", CodiceMagazzinoDestinazione)
            End If
            ' Exactly one row must change. Zero rows (an unknown key) or more than one aborts the
            ' call.
            If Query.ExecuteNonQuery <> 1 Then Throw New Exception("er_SettaEsitoControlloQualitaLotti")

            ' Only a positive check of type FinaleProduzione touches the lot header. The header is
            ' rewritten with its current external lot, lot date, expiry and requalified expiry,
            ' together with StatoUtilizzo.Inutilizzo.
            If ObjControlloQualita.TipoControllo = TipoControllo.FinaleProduzione AndAlso Esito.TipoEsito = TipoEsitoControlloQualita.Positivo Then

                Dim TestataLotto As TestataLotto = RecuperaTestataLotto(DBData, DBDataTran, ObjControlloQualita.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & ObjControlloQualita.ChiaveTestataLotto)

                If ModificaTestataLotto(DBData, DBDataTran, TestataLotto.Chiave, TestataLotto.LottoEsterno, TestataLotto.DataLotto, TestataLotto.DataScadenza, TestataLotto.DataScadenzaRiqualificata, StatoUtilizzo.Inutilizzo) = False Then Throw New Exception("Er_ModificaTestataLotto_" & TestataLotto.Chiave)
            End If

            ' Stock movements are handled only when the control record carries a destination
            ' warehouse. Without one, the call ends after the row update, and for final-production
            ' checks after the header update.
            If If(ObjControlloQualita.MagazzinoDestinazione, "").Trim <> "" Then
                Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
                ' The destination warehouse is resolved inside the transaction; a blank Codice in
                ' the result means it was not found.
                Dim objMagaDest As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, DBDataTran, ObjControlloQualita.MagazzinoDestinazione)
                If If(objMagaDest.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & ObjControlloQualita.MagazzinoDestinazione)

                Dim MagazzinoCO As String = ""
                ' The inspection warehouse comes from the destination warehouse's own
                ' magazzinoCollaudo first, then from the company parameter MAGAZZINOCOLLAUDO. If
                ' both are blank the call fails. For example, an empty magazzinoCollaudo and a
                ' parameter value "CQ" give MagazzinoCO = "CQ".
                If If(objMagaDest.magazzinoCollaudo, "").Trim <> "" Then
                    MagazzinoCO = objMagaDest.magazzinoCollaudo
                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                    MagazzinoCO = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                Else
                    Throw New Exception("er_MAGAZZINOCOLLAUDO")
                End If

                ' Resolved through DBdataRead, outside the transaction, to confirm that the
                ' inspection warehouse exists.
                Dim objMagaCO As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, MagazzinoCO)
                If If(objMagaCO.Codice, "").Trim = "" Then Throw New Exception("er_objMagaCO_" & MagazzinoCO)
                ' All movements carrying this control key; the loop filters them further.
                Dim ArrMovimentiMagazzino As ArrayList = FunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveControlloQ(DBData, DBDataTran, ObjControlloQualita.Chiave)
                For Each objMovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino In ArrMovimentiMagazzino

                    Dim oMovimentoMagazzino As FunzioniMagazzino.MovimentoMagazzino = objMovimentoMagazzino
                    ' Only loads (sign "+") into the inspection warehouse are moved; unloads and
                    ' movements in other warehouses are ignored.
                    If oMovimentoMagazzino.Segno = "+" AndAlso oMovimentoMagazzino.Magazzino = MagazzinoCO Then

                        'calcolo movimenti
                        Dim arrMovDerivati As ArrayList = FunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBData, DBDataTran, oMovimentoMagazzino.Chiave)
                        ' A load that already has movements derived from it is skipped. This way,
                        ' only loads with no follow-up movements are unloaded and reloaded by this
                        ' call.
                        If arrMovDerivati.Count = 0 Then
                            'lotto di sorgente -- data ultimo movimento carico
                            Dim oDataMovimentoSorgente As Integer
                            ' Movement date: a FreePass inspection plan keeps the original load
                            ' date, and any other plan uses DataEsito. If the chosen value is 0,
                            ' today's date is used as a yyyyMMdd integer.
                            If ObjControlloQualita.pianoIspezione = PianoIspezione.FreePass Then
                                oDataMovimentoSorgente = oMovimentoMagazzino.Data
                            Else
                                oDataMovimentoSorgente = DataEsito
                            End If
                            If oDataMovimentoSorgente = 0 Then
                                oDataMovimentoSorgente = Integer.Parse(DateTime.Now.ToString("yyyyMMdd"))
                            End If

                            ' Lot stock record of the lot the load refers to; its key and lot
                            ' header key feed the pick below.
                            Dim GiacenzaLotto As GiacenzaLotto = RecuperaGiacenzaLotto(DBData, DBDataTran, oMovimentoMagazzino.ChiaveLotto)
                            If GiacenzaLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzaLotto")

                            ' The unload reason code is found by its QualitaScarico behaviour, not
                            ' by a fixed code, so configuration must contain a reason code with
                            ' that behaviour.
                            Dim CausaliMovimentoMagazzino As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBData, DBDataTran, FunzioniMagazzino.ComportamentoCausale.QualitaScarico)
                            If If(CausaliMovimentoMagazzino.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")

                            ' Receiving location in the inspection warehouse, used for the pick.
                            ' The pick unloads the full quantity of the original load
                            ' (oMovimentoMagazzino.Quantita), not QuantitaControllata, and copies
                            ' the load's document, order, invoice and job references.
                            Dim myUbicazioneRicezioneDefault As String = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaCO.Codice, oMovimentoMagazzino.Prodotto, objMagaCO.UbicazioneDefaultRicezione)
                            ''shippo il materiale per quantità effettivamente controllata
                            Dim ChiavePrelievo As Integer = InserisciPrelievoPerMovimentoManuale(DBData, DBDataTran, False, GiacenzaLotto.Chiave, GiacenzaLotto.ChiaveTestataLotto, MagazzinoCO, oMovimentoMagazzino.Prodotto, CausaliMovimentoMagazzino, oMovimentoMagazzino.UnitaMisura, oMovimentoMagazzino.Quantita, oMovimentoMagazzino.Prezzo, oDataMovimentoSorgente, oMovimentoMagazzino.TipoElemento, oMovimentoMagazzino.CodiceElemento, oMovimentoMagazzino.RiferimentoNumeroMovimentoContabile, oMovimentoMagazzino.RiferimentoChiaveDettaglioCommessa, oMovimentoMagazzino.ChiaveDDT, oMovimentoMagazzino.ChiaveRigaDDT, oMovimentoMagazzino.NumeroDDT, oMovimentoMagazzino.DataDDT, oMovimentoMagazzino.TipoDDT, oMovimentoMagazzino.ChiaveOrdine, oMovimentoMagazzino.ChiaveRigaOrdine, oMovimentoMagazzino.NumeroOrdine, oMovimentoMagazzino.DataOrdine, oMovimentoMagazzino.TipoOrdine, oMovimentoMagazzino.ChiaveFattura, oMovimentoMagazzino.ChiaveRigaFattura, oMovimentoMagazzino.TipoFattura, oMovimentoMagazzino.NumeroFattura, oMovimentoMagazzino.DataFattura, oMovimentoMagazzino.CodiceCommessa, oMovimentoMagazzino.ChiaveDettaglioRigaCommessa, oMovimentoMagazzino.Chiave, oMovimentoMagazzino.VoceDiCosto, oMovimentoMagazzino.ChiaveCollegamentoMovimenti, 0, "", "", myUbicazioneRicezioneDefault)
                            ' A key of zero or less from the pick insert aborts the call.
                            If ChiavePrelievo <= 0 Then Throw New Exception("er_InserisciPrelievoPerMovimentoManuale")

                            ' The movement generated by the pick is read back so that its data,
                            ' not the original load's, feeds the reload that follows.
                            Dim MovimentoMagazzinoScaricoOriginale As FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBData, DBDataTran, ChiavePrelievo)
                            If MovimentoMagazzinoScaricoOriginale.Chiave <= 0 Then Throw New Exception("er_MovimentoScaricoCO")
                            ' The unload movement is stamped with the control key in
                            ' dt_maga_mov.CHIAVECONTROLLOQ; SetFlag must report exactly one
                            ' affected row.
                            Dim myParametri As New System.Collections.Specialized.StringCollection
                            myParametri.Add("CHIAVE=" & MovimentoMagazzinoScaricoOriginale.Chiave)
                            If Utility.SetFlag(DBData, DBDataTran, "dt_maga_mov", ChiaveControllo, "CHIAVECONTROLLOQ", myParametri) <> 1 Then Throw New Exception("er_CHIAVECONTROLLOQ")

                            Dim ChiaveMovimentoMagazzino As Integer = 0
                            ' A positive outcome reloads into the control's destination warehouse.
                            ' Any other outcome type reloads into the warehouse named by the
                            ' action row.
                            If Esito.TipoEsito = TipoEsitoControlloQualita.Positivo Then

                                Dim FunzioniProdotti As New FunzioniProdotti(Login)
                                Dim ChiaveGiacenzaDest As Integer = 0
                                Dim GiacenzaLottoDest As FunzioniControlloQualita.GiacenzaLotto = Nothing
                                objParametriCQ = Nothing
                                ' Quality parameters are cached per product, so a control with
                                ' many loads of the same product reads them once.
                                If parametriControlloQualita.TryGetValue(oMovimentoMagazzino.Prodotto, objParametriCQ) = False Then
                                    objParametriCQ = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, oMovimentoMagazzino.Prodotto)
                                    parametriControlloQualita.Add(oMovimentoMagazzino.Prodotto, objParametriCQ)
                                End If
                                ' Only traceable products get a lot stock record in the
                                ' destination. For other products ChiaveGiacenzaDest stays 0.
                                If objParametriCQ.Tracciabilita Then
                                    GiacenzaLottoDest = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, GiacenzaLotto.ChiaveTestataLotto, ObjControlloQualita.MagazzinoDestinazione)
                                    If GiacenzaLottoDest.Chiave <= 0 Then
                                        ' A missing destination lot stock record is created, then
                                        ' read back to confirm that the insert produced a usable
                                        ' row.
                                        ChiaveGiacenzaDest = InserisciGiacenzaLotto(DBData, DBDataTran, GiacenzaLotto.ChiaveTestataLotto, GiacenzaLotto.TipoLotto, GiacenzaLotto.LottoInterno, GiacenzaLotto.LottoEsterno, GiacenzaLotto.CodiceProdotto, ObjControlloQualita.MagazzinoDestinazione)
                                        If ChiaveGiacenzaDest <= 0 Then Throw New Exception("er_ChiaveGiacenzaLottoFineCO")
                                        GiacenzaLottoDest = RecuperaGiacenzaLotto(DBData, DBDataTran, ChiaveGiacenzaDest)
                                        If GiacenzaLottoDest.Chiave <= 0 Then Throw New Exception("er_ChiaveGiacenzaLottoFineCO")
                                    Else
                                        ChiaveGiacenzaDest = GiacenzaLottoDest.Chiave
                                    End If
                                End If


                                ' The destination warehouse is read again through DBdataRead to
                                ' obtain its default receiving and production locations.
                                Dim objMagaDestinazione As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, ObjControlloQualita.MagazzinoDestinazione)
                                If If(objMagaDestinazione.Codice, "").Trim = "" Then Throw New Exception("er_objMagaDest_" & ObjControlloQualita.MagazzinoDestinazione)

                                Dim ubica As String = ""
                                ' The load behaviour mirrors the reason code of the original load.
                                ' The supplier, purchase, free-goods, customer and subcontractor
                                ' receipt groups map to their quality variants and use the
                                ' computed receiving location. VersamentoDaProduzione uses the
                                ' warehouse's production location, and anything else falls back to
                                ' QualitaCarico with an empty location.
                                Dim ComportamentoQualita As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.QualitaCarico
                                Select Case FunzioniMagazzino.RecuperaComportamentoCausaleDaCausaleMovimento(DBdataRead, oMovimentoMagazzino.Causale)
                                    Case FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoDaFornitore
                                        ubica = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaDestinazione.Codice, oMovimentoMagazzino.Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                                    Case FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine, FunzioniMagazzino.ComportamentoCausale.AcquistoSenzaOrdine, FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdinePerCommessa
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoAcquisto
                                        ubica = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaDestinazione.Codice, oMovimentoMagazzino.Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                                    Case FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoMerceGratuita
                                        ubica = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaDestinazione.Codice, oMovimentoMagazzino.Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                                    Case FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoDaCliente
                                        ubica = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaDestinazione.Codice, oMovimentoMagazzino.Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                                    Case FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzistaNoOrdine, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzistaPerCommessa
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoDaTerzista
                                        ubica = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaDestinazione.Codice, oMovimentoMagazzino.Prodotto, objMagaDestinazione.UbicazioneDefaultRicezione)
                                    Case FunzioniMagazzino.ComportamentoCausale.VersamentoDaProduzione
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCaricoProduzione
                                        ubica = objMagaDestinazione.UbicazioneDefaultProduzione
                                    Case Else
                                        ComportamentoQualita = FunzioniMagazzino.ComportamentoCausale.QualitaCarico
                                End Select

                                ' The reload copies quantity, price and every reference from the
                                ' unload movement, adding the chosen date, destination lot stock,
                                ' lot header and location. A key of zero or less aborts the call.
                                ChiaveMovimentoMagazzino = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(DBdataRead, DBData, DBDataTran, ObjControlloQualita.MagazzinoDestinazione, MovimentoMagazzinoScaricoOriginale.Prodotto, ComportamentoQualita, MovimentoMagazzinoScaricoOriginale.UnitaMisura, MovimentoMagazzinoScaricoOriginale.Quantita, MovimentoMagazzinoScaricoOriginale.Prezzo, oDataMovimentoSorgente, MovimentoMagazzinoScaricoOriginale.TipoElemento, MovimentoMagazzinoScaricoOriginale.CodiceElemento, MovimentoMagazzinoScaricoOriginale.ChiaveDDT, MovimentoMagazzinoScaricoOriginale.ChiaveRigaDDT, MovimentoMagazzinoScaricoOriginale.NumeroDDT, MovimentoMagazzinoScaricoOriginale.DataDDT, MovimentoMagazzinoScaricoOriginale.TipoDDT, MovimentoMagazzinoScaricoOriginale.ChiaveOrdine, MovimentoMagazzinoScaricoOriginale.ChiaveRigaOrdine, MovimentoMagazzinoScaricoOriginale.NumeroOrdine, MovimentoMagazzinoScaricoOriginale.DataOrdine, MovimentoMagazzinoScaricoOriginale.TipoOrdine, MovimentoMagazzinoScaricoOriginale.ChiaveFattura, MovimentoMagazzinoScaricoOriginale.ChiaveRigaFattura, MovimentoMagazzinoScaricoOriginale.TipoFattura, MovimentoMagazzinoScaricoOriginale.NumeroFattura, MovimentoMagazzinoScaricoOriginale.DataFattura, MovimentoMagazzinoScaricoOriginale.CodiceCommessa, MovimentoMagazzinoScaricoOriginale.ChiaveDettaglioRigaCommessa, MovimentoMagazzinoScaricoOriginale.Chiave, MovimentoMagazzinoScaricoOriginale.VoceDiCosto, MovimentoMagazzinoScaricoOriginale.ChiaveCollegamentoMovimenti, ChiaveGiacenzaDest, GiacenzaLottoDest.ChiaveTestataLotto, 0, "", "", ubica, MovimentoMagazzinoScaricoOriginale.RiferimentoChiaveDettaglioCommessa)
                                If ChiaveMovimentoMagazzino <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_" & ObjControlloQualita.MagazzinoDestinazione)
                            Else

                                ' For a non-positive outcome, the action row is read again inside
                                ' the transaction to get its warehouse, reason code and location.
                                ' If several rows match, the last one read wins.
                                Dim CodiceMagazzinoDestinazioneAzioni As String = ""
                                Dim CodiceCausaleMAgazzinoAzioni As String = ""
                                Dim UbicazioneDestinazioneAzioni As String = ""
                                SQLQueryAzioni = "SELECT * FROM an_coq_azco WHERE CODICE=?"
                                Dim objQueryAzioni As New OdbcCommand(SQLQueryAzioni, DBData, DBDataTran)
                                objQueryAzioni.Parameters.AddWithValue("@CODICE", If(Azione, ""))
                                Dim objReaderAzioni As OdbcDataReader = objQueryAzioni.ExecuteReader
                                While objReaderAzioni.Read
                                    CodiceMagazzinoDestinazioneAzioni = objReaderAzioni("MAGAZZINODESTINAZIONE") & ""
                                    CodiceCausaleMAgazzinoAzioni = objReaderAzioni("CAUSALEMAGAZZINO") & ""
                                    UbicazioneDestinazioneAzioni = objReaderAzioni("UBICAZIONEDESTINAZIONE") & ""
                                End While
                                objReaderAzioni.Close()

                                ' The warehouse and reason code are mandatory; a blank location is
                                ' allowed and passed on as the default.
                                If If(CodiceMagazzinoDestinazioneAzioni, "").Trim = "" Then Throw New Exception("er_Azione_MagazzinoCaricoFineCO")
                                If If(CodiceCausaleMAgazzinoAzioni, "").Trim = "" Then Throw New Exception("er_Azione_CodiceCausaleCaricoFinoCO")

                                ' The action's reason code must exist as a warehouse movement
                                ' reason code; it is passed whole to InserisciMovimentoMagazzino.
                                Dim objCausaleMaga As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaInformazioniCausaliMovimentoMagazzino(DBdataRead, CodiceCausaleMAgazzinoAzioni)
                                If If(objCausaleMaga.Codice, "").Trim = "" Then Throw New Exception("er_CausaleCaricoFinoCO")

                                Dim ChiaveGiacenzaDest As Integer = 0
                                ' Unlike the positive branch, the lot stock record in the action
                                ' warehouse is found or created whatever the product's
                                ' traceability, and it is not read back after creation.
                                Dim GiacenzaLottoDest As FunzioniControlloQualita.GiacenzaLotto = RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, GiacenzaLotto.ChiaveTestataLotto, CodiceMagazzinoDestinazioneAzioni)
                                If GiacenzaLottoDest.Chiave <= 0 Then
                                    ChiaveGiacenzaDest = InserisciGiacenzaLotto(DBData, DBDataTran, GiacenzaLotto.ChiaveTestataLotto, GiacenzaLotto.TipoLotto, GiacenzaLotto.LottoInterno, GiacenzaLotto.LottoEsterno, GiacenzaLotto.CodiceProdotto, CodiceMagazzinoDestinazioneAzioni)
                                    If ChiaveGiacenzaDest <= 0 Then Throw New Exception("er_ChiaveGiacenzaLottoFineCO")
                                Else
                                    ChiaveGiacenzaDest = GiacenzaLottoDest.Chiave
                                End If

                                Dim objMagaCaricoDest As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBdataRead, CodiceMagazzinoDestinazioneAzioni)
                                If If(objMagaCaricoDest.Codice, "").Trim = "" Then Throw New Exception("er_objMagaDest_" & CodiceMagazzinoDestinazioneAzioni)

                                ' The action's location is passed as the default for the receiving
                                ' location in the action warehouse.
                                Dim UbicazioneRicezioneDefault As String = FunzioniMagazzino.CalcoloUbiRicezioneDefault(DBData, DBDataTran, objMagaCaricoDest.Codice, oMovimentoMagazzino.Prodotto, UbicazioneDestinazioneAzioni)
                                ' The reload copies quantity, price and references from the unload
                                ' movement. It uses the source lot's header key and the explicit
                                ' reason code instead of a behaviour.
                                ChiaveMovimentoMagazzino = FunzioniMagazzino.InserisciMovimentoMagazzino(DBData, DBDataTran, CodiceMagazzinoDestinazioneAzioni, MovimentoMagazzinoScaricoOriginale.Prodotto, objCausaleMaga, MovimentoMagazzinoScaricoOriginale.UnitaMisura, MovimentoMagazzinoScaricoOriginale.Quantita, MovimentoMagazzinoScaricoOriginale.Prezzo, oDataMovimentoSorgente, MovimentoMagazzinoScaricoOriginale.TipoElemento, MovimentoMagazzinoScaricoOriginale.CodiceElemento, MovimentoMagazzinoScaricoOriginale.RiferimentoNumeroMovimentoContabile, MovimentoMagazzinoScaricoOriginale.RiferimentoChiaveDettaglioCommessa, MovimentoMagazzinoScaricoOriginale.ChiaveDDT, MovimentoMagazzinoScaricoOriginale.ChiaveRigaDDT, MovimentoMagazzinoScaricoOriginale.NumeroDDT, MovimentoMagazzinoScaricoOriginale.DataDDT, MovimentoMagazzinoScaricoOriginale.TipoDDT, MovimentoMagazzinoScaricoOriginale.ChiaveOrdine, MovimentoMagazzinoScaricoOriginale.ChiaveRigaOrdine, MovimentoMagazzinoScaricoOriginale.NumeroOrdine, MovimentoMagazzinoScaricoOriginale.DataOrdine, MovimentoMagazzinoScaricoOriginale.TipoOrdine, MovimentoMagazzinoScaricoOriginale.ChiaveFattura, MovimentoMagazzinoScaricoOriginale.ChiaveRigaFattura, MovimentoMagazzinoScaricoOriginale.TipoFattura, MovimentoMagazzinoScaricoOriginale.NumeroFattura, MovimentoMagazzinoScaricoOriginale.DataFattura, MovimentoMagazzinoScaricoOriginale.CodiceCommessa, MovimentoMagazzinoScaricoOriginale.ChiaveDettaglioRigaCommessa, MovimentoMagazzinoScaricoOriginale.Chiave, MovimentoMagazzinoScaricoOriginale.VoceDiCosto, MovimentoMagazzinoScaricoOriginale.ChiaveCollegamentoMovimenti, ChiaveGiacenzaDest, GiacenzaLotto.ChiaveTestataLotto, 0, "", "", UbicazioneRicezioneDefault, 0)
                                If ChiaveMovimentoMagazzino <= 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
                            End If

                            ' The reload from either branch is stamped with the control key as
                            ' well, so both the unload and the reload can be found from the
                            ' control.
                            Dim myParametriCQ As New System.Collections.Specialized.StringCollection
                            myParametriCQ.Add("CHIAVE=" & ChiaveMovimentoMagazzino)
                            If Utility.SetFlag(DBData, DBDataTran, "dt_maga_mov", ChiaveControllo, "CHIAVECONTROLLOQ", myParametriCQ) <> 1 Then Throw New Exception("er_CHIAVECONTROLLOQ")
                        End If
                    End If
                Next
            End If

            ' Reached only when the update, the optional header change and every processed
            ' movement have all succeeded.
            SettaEsitoControlloQualitaLotti = True
        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown; the caller sees only
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            SettaEsitoControlloQualitaLotti = False
        End Try
    End Function

#End Region


End Class
