' Moves sales-offer lines out of the transit tables and into a definitive offer, with every
' command running inside the caller's ODBC transaction. DaRigheInTranstitoARigheOfferta loads the
' offer holder once and then works through three key lists in order: ordinary and kit lines,
' bill-of-materials lines, then promotion lines. For each line it inserts a definitive line and
' gets back its new key. It attaches notes, optional extra parameters and references to that new
' key, then deletes the transit line. After all lines are moved, it fills in missing forecast
' delivery data for the offer's lines, may refresh the offer header, and recomputes automatic
' additional charges. A failing step throws; the exception is logged and returned as False, and
' committing or rolling back is left to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Type
Imports System.Xml.Serialization
Imports System.IO
Imports Siberix.ReportWriter

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Returns True only when every step below has succeeded, and False after logging otherwise.
    ''' The three key-list strings go unchanged to the matching Recupera...InTransitoDaChiavi...
    ''' loaders, so their format is whatever those loaders accept.
    ''' InserisciDistintaBaseInTabellaDistinta is passed to every insert and to the kit-header
    ''' rewrite, but the final delivery-date pass always passes False in that position.
    ''' AggiornaTestataOfferta controls only the header refresh near the end; additional charges are
    ''' recomputed in every case. Offerta provides the offer key, number, revision, date, holder,
    ''' billing customer and warehouse for every inserted line; each line supplies its own values.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOfferta(ByRef DBdata As OdbcConnection, _
                                                 ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal Offerta As TestataOffertaVendita, _
                                                 ByVal ListaChiaviRigheOffertaInTransito As String, _
                                                 ByVal ListaChiaviRigheDistintaInTransito As String, _
                                                 ByVal ListaChiaviRighePromozioniInTransito As String, _
                                                 ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, _
                                                 ByVal AggiornaTestataOfferta As Boolean _
                                                 ) As Boolean

        ' Every failure below ends in the single Catch: a helper that returns False, a key of zero
        ' or less, or a cast that cannot convert. This method never commits or rolls back
        ' DBdataTran. Rows already written before a failure stay pending in the caller's
        ' transaction, and the caller decides their fate from the False result.
        Try


            'INSERISCO LE RIGHE IN TRANSITO NELLA STESSA OFFERTA, USO LE TRANTO PER INSERIRE 
            ' LE RIGHE IN OFFERTA STESSA CHIAVE OFFERTA E STESSA TESTATA
            Dim UtilityEle As New FunzioniElementi(Login)
            ' Used only in the final pass, where its CalcolaDataCons call supplies the value
            ' stored on lines that have no forecast delivery date yet.
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)
            ' Reads the extra parameters kept in dt_offven_tran_pa for a transit line; it is only
            ' used in the two company-specific blocks that copy those parameters onto the
            ' definitive line.
            Dim FunzioniParamAgg As New FunzioniParametriAggiuntivi(Login)
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim Raccordo As New System.Collections.Hashtable
            'PER FORZARE IL PRENDI ANAGRAFICA CON INDIRIZZI 
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = UtilityEle.PrelevaAnagraficaElementi(DBdata, DBdataTran, Offerta.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            'VERIFICO SE IL CODICE DI RITORNO DA PRENDI ANAGRAFICA E' VALIDA
            If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_objCliente_" & Offerta.IntestatarioOriginale)

            'RECUPERO LE RIGHE IN TRANSITO NELLA STESSA OFFERTA
            Dim ListaRigheInTransito As ArrayList = RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOffertaInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            Dim FunzRichiesta As New FunzioniRichieste(Login)

            For Each RigaOffertaInTransito As RigaOffertaInTransito In ListaRigheInTransito

                'FILTRO LE RIGHE MAI COLLEGATE AD UN KIT O AL KIT STESSO
                If RigaOffertaInTransito.KKit = 0 Then

                    'INSERISCO LA RIGA 
                    Dim ChiaveLegame As Integer = InserisciRigaOffertaVendita _
                                  (DBdata, DBdataTran, Offerta.Chiave, Offerta.NumeroOfferta, _
                                  Offerta.RevisioneOfferta, Offerta.DataOfferta, _
                                  Offerta.IntestatarioOriginale, Offerta.ClienteFatturazione, _
                                  RigaOffertaInTransito.DataConsegnaRichiesta, RigaOffertaInTransito.CausaleVendita, _
                                  Offerta.Magazzino, RigaOffertaInTransito.Valuta, RigaOffertaInTransito.TipoProdotto, _
                                  RigaOffertaInTransito.TipoRiga, RigaOffertaInTransito.Prodotto, _
                                  RigaOffertaInTransito.UnitaMisura, RigaOffertaInTransito.Quantita, _
                                  RigaOffertaInTransito.Prezzo, RigaOffertaInTransito.Sconto1, _
                                  RigaOffertaInTransito.Sconto2, RigaOffertaInTransito.Sconto3, _
                                  RigaOffertaInTransito.Sconto4, RigaOffertaInTransito.Sconto5, _
                                  RigaOffertaInTransito.Sconto6, RigaOffertaInTransito.Sconto7, _
                                  RigaOffertaInTransito.Sconto8, RigaOffertaInTransito.Sconto9, _
                                  RigaOffertaInTransito.ScontoNC, RigaOffertaInTransito.Riferimenti, _
                                  RigaOffertaInTransito.DataRiferimenti, "", False, _
                                  RigaOffertaInTransito.CodiceIva, RigaOffertaInTransito.Capozona, _
                                  RigaOffertaInTransito.ProvvigioneCapozona, RigaOffertaInTransito.Agente, _
                                  RigaOffertaInTransito.ProvvigioneAgente, RigaOffertaInTransito.Negozio, _
                                  RigaOffertaInTransito.ProvvigioneNegozio, RigaOffertaInTransito.Promozione, _
                                  RigaOffertaInTransito.DistintaBase, RigaOffertaInTransito.Omaggio, _
                                  InserisciDistintaBaseInTabellaDistinta, False, RigaOffertaInTransito.DescrizioneProdotto, _
                                  Intestatario.Consorzio, Intestatario.Associazione, Intestatario.AreaManager, _
                                                                RigaOffertaInTransito.dimensLun, RigaOffertaInTransito.dimensLar, RigaOffertaInTransito.dimensAlt, _
                                  RigaOffertaInTransito.dimensioni, RigaOffertaInTransito.volume, 0, RigaOffertaInTransito.UMVendita, _
                                  RigaOffertaInTransito.QuantitaVendita, RigaOffertaInTransito.PrezzoVendita, False, RigaOffertaInTransito.Commessa, RigaOffertaInTransito.DataConsegnaPrevista, Decimal.Zero, False, _
                                  RigaOffertaInTransito.PrezzoNettoListino)

                    ' InserisciRigaOffertaVendita returns the key of the new definitive line; zero
                    ' or a negative value is taken as a failed insert and aborts the transfer with
                    ' the transit key in the message. The argument after volume is 0 for a plain
                    ' line, while kit components receive their header's new key in that same
                    ' position. From here on, notes, parameters and references are written under
                    ' ChiaveLegame, while lookups that still need the transit data use
                    ' RigaOffertaInTransito.Chiave.
                    If ChiaveLegame <= 0 Then
                        Throw New Exception("er_InserisciRigheOfferta_" & RigaOffertaInTransito.Chiave)
                    End If

                    'preparo la tabella raccordo
                    Raccordo.Add(RigaOffertaInTransito.Chiave, ChiaveLegame)

                    'prendo le note 
                    For Each Nota As FunzioniCommenti.Nota In RigaOffertaInTransito.ListaNote

                        ' A plain line copies every note whatever its type. The kit,
                        ' bill-of-materials and promotion paths keep only user and reference
                        ' notes. The text comes from Nota.pa and the settings come from the
                        ' CampiCodice entries. A value that CInt or CBool cannot convert raises an
                        ' exception, and that ends the whole transfer with False.
                        Dim testo As String = Nota.pa
                        ' The TIPONOTA value is converted with CInt and then assigned to the
                        ' TipoNota enum, so any integer passes through to InserisciNotaRigaOfferta
                        ' even if it matches no named member.
                        Dim TipoNota As FunzioniCommenti.TipoNota = CInt(Nota.CampiCodice("TIPONOTA"))
                        ' The six RIPORTASU flags are read into locals in the same order that
                        ' InserisciNotaRigaOfferta takes them after the note type. Reordering
                        ' these reads or the call arguments would silently move a flag onto the
                        ' wrong setting of the copied note.
                        Dim RiportasuOff As Boolean = CBool(Nota.CampiCodice("RIPORTASUOFFERTA"))
                        Dim RiportasuOdA As Boolean = CBool(Nota.CampiCodice("RIPORTASUORDINE"))
                        Dim RiportasuAll As Boolean = CBool(Nota.CampiCodice("RIPORTASUALLESTIMENTO"))
                        Dim RiportasuDDT As Boolean = CBool(Nota.CampiCodice("RIPORTASUDDT"))
                        Dim RiportasuFT As Boolean = CBool(Nota.CampiCodice("RIPORTASUFATTURA"))
                        Dim RiportasuOP As Boolean = CBool(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE"))

                        'inserisco la nota nella offerta definitiva 
                        If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, ChiaveLegame, Offerta.Chiave, testo, TipoNota, RiportasuOff, RiportasuOdA, RiportasuAll, RiportasuDDT, RiportasuFT, RiportasuOP, False) Then
                            Throw New Exception("er_InserisciRigaNotaOfferta")
                        End If
                    Next

                    'RECUPERO I PARAMETRI AGGIUNTIVI
                    If Login.Azienda = "JALNENEX" Then
                        ' The extra-parameter copy runs only for one hard-coded value of
                        ' Login.Azienda, and only when PresenzaParametriAgg finds parameters for
                        ' this transit line. The lookup uses the transit key because the new line
                        ' has no parameters yet. The values are then written under ChiaveLegame in
                        ' dt_offven_rows_pa and removed from dt_offven_tran_pa, so they move
                        ' rather than being copied.
                        If FunzioniParamAgg.PresenzaParametriAgg(DBdata, DBdataTran, "dt_offven_tran_pa", FunzioniParametriAggiuntivi.keyType.chiave, RigaOffertaInTransito.Chiave, True) Then

                            'PARAMETRI JALNENEX
                            Dim appoString As String = ""
                            ' Holds the result of each of the fourteen lookups below. Every lookup
                            ' overwrites it before it is tested, so an absent parameter cannot
                            ' inherit the value read for the previous one.
                            Dim xParamValue As Object = Nothing
                            ' These locals are the values written when a parameter is absent:
                            ' empty department and subject, empty descriptions, zero amounts and
                            ' the Nessuno cost type. The INSERT below always writes all fourteen
                            ' columns, whether or not a parameter was found.
                            Dim xReparto As String = ""
                            Dim xSoggetto As String = ""
                            ' An absent VALCOSTOAGGCATE value stays at Decimal.Zero and is written
                            ' to the SQL text as 0.
                            Dim xValoreCostoAggCate1 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate2 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate3 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate4 As Decimal = Decimal.Zero
                            ' Each cost type starts as Nessuno. A category with no CODCOSTOAGGCATE
                            ' entry is still written, carrying Nessuno rather than being left out
                            ' of the row.
                            Dim xTipoCostoAggCate1 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate2 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate3 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate4 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            ' Absent descriptions stay empty and are bound as empty strings rather
                            ' than nulls.
                            Dim xDescCostoAggCate1 As String = ""
                            Dim xDescCostoAggCate2 As String = ""
                            Dim xDescCostoAggCate3 As String = ""
                            Dim xDescCostoAggCate4 As String = ""

                            'parametro aggiuntivo REPARTO
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "REPARTO", 1)
                            ' Every lookup asks recuperaValoreParametro for value row 1. That is
                            ' the same NUMRIGAVALORE the INSERT writes and the DELETE removes.
                            ' Both Nothing and DBNull count as "not set" and leave the default in
                            ' place; any other value is cast to String here.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xReparto = CType(xParamValue, String)

                            End If

                            'parametro aggiuntivo SOGGETTO
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "SOGGETTO", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                ' The subject is kept as read; trimming happens only when it is
                                ' bound to the INSERT below.
                                xSoggetto = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE1", 1)
                            ' The four description lookups follow the same pattern. Their texts
                            ' are later bound as ? parameters after Utility.ValidateString, not
                            ' spliced into the SQL text, and unlike department and subject they
                            ' are not trimmed.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate1 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate2 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate3 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate4 = CType(xParamValue, String)

                            End If

                            'COSTI AGGIUNTIVI - TIPO CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE1", 1)
                            ' CODCOSTOAGGCATE values are cast to Integer and stored in an
                            ' enum-typed local. A stored value that cannot convert to Integer
                            ' throws and aborts the transfer.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate1 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TIPO  CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate2 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TPO CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate3 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TIPO CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate4 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE1", 1)
                            ' CDec converts the stored amount to Decimal. A non-numeric value
                            ' throws, and the whole transfer returns False instead of writing a
                            ' partial row.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate1 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate2 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate3 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate4 = CDec(xParamValue)

                            End If

                            'qui faco un insert con sql statement dei paramentri aggiuntivi del JALNENEX
                            appoString = "INSERT INTO dt_offven_rows_pa " & _
                                         "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO," &
                                         "DITTA,UTENTECREAZIONE,DATACREAZIONE,CHIAVE,NUMRIGAVALORE,REPARTO,SOGGETTO," &
                                         " CODCOSTOAGGCATE1,VALCOSTOAGGCATE1,DESCCOSTOAGGCATE1," &
                                         "CODCOSTOAGGCATE2,VALCOSTOAGGCATE2,DESCCOSTOAGGCATE2," &
                                         "CODCOSTOAGGCATE3,VALCOSTOAGGCATE3,DESCCOSTOAGGCATE3," &
                                         "CODCOSTOAGGCATE4,VALCOSTOAGGCATE4,DESCCOSTOAGGCATE4)" &
                                         " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',?,?," & _
                                         DateTime.Now.ToString("yyyyMMdd")

                            ' The date literal just appended for DATACREAZIONE comes from the
                            ' application clock as an eight-digit yyyyMMdd number, while PWDATA
                            ' uses the database's CURRENT_TIMESTAMP. CHIAVE receives ChiaveLegame,
                            ' the new definitive line key, not the transit key, and NUMRIGAVALORE
                            ' is fixed at 1.
                            appoString = appoString & "," & ChiaveLegame & ",1,?,?,"

                            ' The cost types and amounts are concatenated into the SQL text, while
                            ' all text fields use ? placeholders. The column list names 26
                            ' columns, so the VALUES clause must keep exactly 26 entries in the
                            ' same order: ten fixed or literal entries, four type codes, four
                            ' amounts, and the remaining placeholders.
                            appoString = appoString & xTipoCostoAggCate1 & ","

                            ' Rounding to 6 decimals and then replacing comma with dot keeps the
                            ' literal valid SQL under any thread culture. Under a culture with a
                            ' comma decimal separator, such as it-IT, 3.14159265 rounds to
                            ' 3.141593, prints as "3,141593" and is written as 3.141593. Without
                            ' the Replace, the comma would act as a value separator and break the
                            ' 26-column match.
                            appoString = appoString & Math.Round(xValoreCostoAggCate1, 6).ToString.Replace(",", ".") & ","

                            ' This placeholder is DESCCOSTOAGGCATE1; each category contributes
                            ' type, amount and description in that order.
                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate2 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate2, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate3 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate3, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate4 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate4, 6).ToString.Replace(",", ".") & ","

                            ' The closing placeholder is DESCCOSTOAGGCATE4. This leaves ten ?
                            ' markers in the statement, matched one-to-one by the ten parameters
                            ' added next.
                            appoString = appoString & "?)"

                            ' OdbcCommand binds ? markers by position, so the @ names below are
                            ' only labels. The AddWithValue calls must stay in placeholder order:
                            ' PWUTENTE, PWPROGRAMMA, DITTA, UTENTECREAZIONE, REPARTO, SOGGETTO,
                            ' then DESCCOSTOAGGCATE1 to 4. Inserting or reordering one call shifts
                            ' every later value into the wrong column.
                            Dim sqlScritturaParamAgg As New OdbcCommand(appoString, DBdata, DBdataTran)
                            sqlScritturaParamAgg.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                            ' Appending "" turns a Nothing into an empty string, so no parameter
                            ' is bound as a null reference. The company code also passes through
                            ' Utility.ValidateString in AlfaNumerico mode before binding.
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@UTENTECREAZIONE", Login.Utente & "")
                            ' Department and subject are trimmed before validation, so leading or
                            ' trailing blanks read from the transit parameters are not stored.
                            sqlScritturaParamAgg.Parameters.AddWithValue("@REPARTO", Utility.ValidateString((xReparto & "").Trim, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@SOGGETTO", Utility.ValidateString((xSoggetto & "").Trim, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE1", Utility.ValidateString(xDescCostoAggCate1, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE2", Utility.ValidateString(xDescCostoAggCate2, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE3", Utility.ValidateString(xDescCostoAggCate3, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE4", Utility.ValidateString(xDescCostoAggCate4, MatchType.AlfaNumerico) & "")

                            ' The insert must affect exactly one row; any other count aborts the
                            ' transfer before the transit parameters are deleted.
                            If sqlScritturaParamAgg.ExecuteNonQuery <> 1 Then
                                Throw New Exception("er_insert_dt_offven_rows_pa")
                            End If

                            'cancellazione dei parametri dopo che sono stati salvati
                            appoString = "DELETE FROM dt_offven_tran_pa  "
                            ' The delete accepts rows whose DITTA is null, empty or equal to the
                            ' login company. The company is bound as the single ? parameter, while
                            ' the transit key is concatenated into the text as a number.
                            appoString += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                            appoString += " AND CHIAVE = " & RigaOffertaInTransito.Chiave
                            ' Only value row 1 is removed, the same index read by every lookup and
                            ' written by the INSERT above.
                            appoString += " AND NUMRIGAVALORE = 1"

                            Dim sqlCancellaParamAgg As New OdbcCommand(appoString, DBdata, DBdataTran)
                            sqlCancellaParamAgg.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                            ' Exactly one transit parameter row must be deleted; zero or several
                            ' matching rows abort the transfer.
                            If sqlCancellaParamAgg.ExecuteNonQuery <> 1 Then
                                Throw New Exception("Er_EliminaParametriAgg_ dt_offven_tran_pa _" & RigaOffertaInTransito.Chiave)
                            End If

                        End If

                    End If

                    'calcolo le referenze nella distinta base caricata
                    If RigaOffertaInTransito.TipoRiga = TipoRigaCicloAttivo.Merce Then
                        ' References are copied only for goods lines (TipoRigaCicloAttivo.Merce).
                        ' They are read by transit key and written under the offer key plus the
                        ' new line key. A returned Chiave of zero or less means the transit line
                        ' has no reference, and that is not treated as an error.
                        Dim RefRigaIntarnsitoKit As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaOffertaInTransito.Chiave)
                        If RefRigaIntarnsitoKit.Chiave > 0 Then

                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, Offerta.Chiave, ChiaveLegame, _
                                                          RefRigaIntarnsitoKit.CodiceReferenza, RefRigaIntarnsitoKit.DescrizioneReferenza, _
                                                          RefRigaIntarnsitoKit.Etichette, RefRigaIntarnsitoKit.DescrizioneAggiuntiva) Then
                                Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveLegame)

                            End If
                        End If
                    End If

                    'cancello la riga in transito trasferita
                    If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, RigaOffertaInTransito) Then
                        ' The transit line is deleted only after every step that reads from it by
                        ' transit key. Deleting it earlier would leave the parameter and reference
                        ' lookups with nothing to find.
                        Throw New Exception("er_EliminaRigaOffertaVenditaInTransito_" & RigaOffertaInTransito.Chiave)
                    End If

                ElseIf RigaOffertaInTransito.KKit = RigaOffertaInTransito.Chiave Then
                    'inserisco il KIT già connesso a chiave=kkit

                    Dim ChiaveLegame As Integer = InserisciRigaOffertaVendita _
                                       (DBdata, DBdataTran, Offerta.Chiave, Offerta.NumeroOfferta, _
                                       Offerta.RevisioneOfferta, Offerta.DataOfferta, _
                                       Offerta.IntestatarioOriginale, Offerta.ClienteFatturazione, _
                                       RigaOffertaInTransito.DataConsegnaRichiesta, RigaOffertaInTransito.CausaleVendita, _
                                       Offerta.Magazzino, RigaOffertaInTransito.Valuta, RigaOffertaInTransito.TipoProdotto, _
                                       RigaOffertaInTransito.TipoRiga, RigaOffertaInTransito.Prodotto, _
                                       RigaOffertaInTransito.UnitaMisura, RigaOffertaInTransito.Quantita, _
                                       RigaOffertaInTransito.Prezzo, RigaOffertaInTransito.Sconto1, _
                                       RigaOffertaInTransito.Sconto2, RigaOffertaInTransito.Sconto3, _
                                       RigaOffertaInTransito.Sconto4, RigaOffertaInTransito.Sconto5, _
                                       RigaOffertaInTransito.Sconto6, RigaOffertaInTransito.Sconto7, _
                                       RigaOffertaInTransito.Sconto8, RigaOffertaInTransito.Sconto9, _
                                       RigaOffertaInTransito.ScontoNC, RigaOffertaInTransito.Riferimenti, _
                                       RigaOffertaInTransito.DataRiferimenti, "", False, _
                                       RigaOffertaInTransito.CodiceIva, RigaOffertaInTransito.Capozona, _
                                       RigaOffertaInTransito.ProvvigioneCapozona, RigaOffertaInTransito.Agente, _
                                       RigaOffertaInTransito.ProvvigioneAgente, RigaOffertaInTransito.Negozio, _
                                       RigaOffertaInTransito.ProvvigioneNegozio, RigaOffertaInTransito.Promozione, _
                                       RigaOffertaInTransito.DistintaBase, RigaOffertaInTransito.Omaggio, _
                                       InserisciDistintaBaseInTabellaDistinta, False, RigaOffertaInTransito.DescrizioneProdotto, _
                                       Intestatario.Consorzio, Intestatario.Associazione, Intestatario.AreaManager, _
                                       RigaOffertaInTransito.dimensLun, RigaOffertaInTransito.dimensLar, RigaOffertaInTransito.dimensAlt, _
                                       RigaOffertaInTransito.dimensioni, RigaOffertaInTransito.volume, 0, RigaOffertaInTransito.UMVendita, _
                                       RigaOffertaInTransito.QuantitaVendita, RigaOffertaInTransito.PrezzoVendita, False, RigaOffertaInTransito.Commessa, RigaOffertaInTransito.DataConsegnaPrevista, Decimal.Zero, False, _
                                       RigaOffertaInTransito.PrezzoNettoListino)

                    ' The kit header is first inserted like a plain line, with 0 in the kit
                    ' argument, because its own definitive key only exists once this insert
                    ' returns it.
                    If ChiaveLegame <= 0 Then Throw New Exception("er_InserisciRigheOfferta_" & RigaOffertaInTransito.Chiave)

                    'carico la riga kit inserita
                    Dim RigaKitInserita As RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveLegame, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' The new header is read back so that ModificaRigaOffertaVendita can be called
                    ' with all of its stored values and only the kit argument changed. Example: if
                    ' the insert returned 812, the header is rewritten with 812 in the kit
                    ' position after Promozione, and each component below is inserted with 812 as
                    ' its kit key.
                    If RigaKitInserita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita_" & ChiaveLegame)

                    'Modifico la riga appena inserita e assegno KKIT=CHIAVE
                    If Not ModificaRigaOffertaVendita(DBdata, DBdataTran, RigaKitInserita.Chiave, RigaKitInserita.CodiceCliente, RigaKitInserita.ClienteFatturazione, _
                                        RigaKitInserita.Prodotto, RigaKitInserita.DataConsegnaRichiesta, _
                                        RigaKitInserita.UnitaMisura, RigaKitInserita.Quantita, _
                                        RigaKitInserita.Prezzo, RigaKitInserita.Sconto1, _
                                        RigaKitInserita.Sconto2, RigaKitInserita.Sconto3, _
                                        RigaKitInserita.Sconto4, RigaKitInserita.Sconto5, _
                                        RigaKitInserita.Sconto6, RigaKitInserita.Sconto7, _
                                        RigaKitInserita.Sconto8, RigaKitInserita.Sconto9, _
                                        RigaKitInserita.ScontoNC, RigaKitInserita.CodiceIva, _
                                        RigaKitInserita.Riferimenti, RigaKitInserita.DataRiferimenti, _
                                        RigaKitInserita.Capozona, RigaKitInserita.ProvvigioneCapozona, _
                                        RigaKitInserita.Agente, RigaKitInserita.ProvvigioneAgente, RigaKitInserita.Negozio, _
                                        RigaKitInserita.ProvvigioneNegozio, RigaKitInserita.Magazzino, RigaKitInserita.Omaggio, _
                                        InserisciDistintaBaseInTabellaDistinta, False, RigaKitInserita.DescrizioneProdotto, False, RigaKitInserita.Promozione, _
                                        RigaKitInserita.Chiave, RigaKitInserita.dimensLun, RigaKitInserita.dimensLar, RigaKitInserita.dimensAlt, RigaKitInserita.dimensioni, _
                                        RigaKitInserita.volume, RigaKitInserita.Valuta, RigaKitInserita.UMVendita, RigaKitInserita.QuantitaVendita, _
                                        RigaKitInserita.PrezzoVendita, RigaKitInserita.DataConsegnaPrevista, RigaKitInserita.Commessa, RigaKitInserita.PrezzoNettoListino) Then
                        ' A failed rewrite aborts here, before any of the header's notes,
                        ' components, parameters or reference are written.
                        Throw New Exception("er_ModificaRigaOfferta_" & RigaKitInserita.Chiave)
                    End If

                    'preparo la tabella raccordo
                    Raccordo.Add(RigaOffertaInTransito.Chiave, ChiaveLegame)

                    'prendo le note 
                    For Each Nota As FunzioniCommenti.Nota In RigaOffertaInTransito.ListaNote

                        ' A kit header carries over only notes whose TIPONOTA equals Utente or
                        ' Referenza; notes of any other type are dropped. Flags and type are
                        ' converted inline in the same order InserisciNotaRigaOfferta expects.
                        If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                             Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then

                            'inserisco la nota nella offerta definitiva 
                            If Not InserisciNotaRigaOfferta(DBdata, DBdataTran, ChiaveLegame, Offerta.Chiave, Nota.pa, CInt(Nota.CampiCodice("TIPONOTA")),
                                                            CBool(Nota.CampiCodice("RIPORTASUOFFERTA")), CBool(Nota.CampiCodice("RIPORTASUORDINE")),
                                                            CBool(Nota.CampiCodice("RIPORTASUALLESTIMENTO")), CBool(Nota.CampiCodice("RIPORTASUDDT")),
                                                            CBool(Nota.CampiCodice("RIPORTASUFATTURA")), CBool(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False) Then

                                Throw New Exception("er_InserisciRigaNotaOfferta")

                            End If

                        End If

                    Next

                    'prendo i componenti del KIT e mi faccio dare il kkit originale
                    Dim RigheInTransitoCollegateAlKit As ArrayList = RecuperaRigheInTransitoCollegateDaKKit(DBdata, DBdataTran, RigaOffertaInTransito.Chiave)
                    ' Nothing from the loader is treated as an error. An empty list is accepted
                    ' and simply means a kit with no components, so only the header is written.
                    If RigheInTransitoCollegateAlKit Is Nothing Then Throw New Exception("er_RecuperaRigheInTransitoCollegateDaKKit_" & RigaOffertaInTransito.Chiave)
                    If RigheInTransitoCollegateAlKit.Count > 0 Then

                        'INSERISCO I COMPONENTI DEL KIT IN OFFERTA QUALI RIGHE MERCE
                        For Each RigaKitComponenteInTransito As RigaOffertaInTransito In RigheInTransitoCollegateAlKit

                            ' Each component is inserted into the same offer with ChiaveLegame,
                            ' the header's new definitive key, in the kit argument after volume,
                            ' which links it to the header. The component's own transit values are
                            ' used for everything else, while the offer data and the holder's
                            ' groupings come from Offerta and Intestatario.
                            Dim ChiaveLegame2 As Integer = InserisciRigaOffertaVendita _
                           (DBdata, DBdataTran, Offerta.Chiave, Offerta.NumeroOfferta, _
                           Offerta.RevisioneOfferta, Offerta.DataOfferta, _
                           Offerta.IntestatarioOriginale, Offerta.ClienteFatturazione, _
                           RigaKitComponenteInTransito.DataConsegnaRichiesta, RigaKitComponenteInTransito.CausaleVendita, _
                           Offerta.Magazzino, RigaKitComponenteInTransito.Valuta, RigaKitComponenteInTransito.TipoProdotto, _
                           RigaKitComponenteInTransito.TipoRiga, RigaKitComponenteInTransito.Prodotto, _
                           RigaKitComponenteInTransito.UnitaMisura, RigaKitComponenteInTransito.Quantita, _
                           RigaKitComponenteInTransito.Prezzo, RigaKitComponenteInTransito.Sconto1, _
                           RigaKitComponenteInTransito.Sconto2, RigaKitComponenteInTransito.Sconto3, _
                           RigaKitComponenteInTransito.Sconto4, RigaKitComponenteInTransito.Sconto5, _
                           RigaKitComponenteInTransito.Sconto6, RigaKitComponenteInTransito.Sconto7, _
                           RigaKitComponenteInTransito.Sconto8, RigaKitComponenteInTransito.Sconto9, _
                           RigaKitComponenteInTransito.ScontoNC, RigaKitComponenteInTransito.Riferimenti, _
                           RigaKitComponenteInTransito.DataRiferimenti, "", False, _
                           RigaKitComponenteInTransito.CodiceIva, RigaKitComponenteInTransito.Capozona, _
                           RigaKitComponenteInTransito.ProvvigioneCapozona, RigaKitComponenteInTransito.Agente, _
                           RigaKitComponenteInTransito.ProvvigioneAgente, RigaKitComponenteInTransito.Negozio, _
                           RigaKitComponenteInTransito.ProvvigioneNegozio, RigaKitComponenteInTransito.Promozione, _
                           RigaKitComponenteInTransito.DistintaBase, RigaKitComponenteInTransito.Omaggio, _
                           InserisciDistintaBaseInTabellaDistinta, False, RigaKitComponenteInTransito.DescrizioneProdotto, _
                           Intestatario.Consorzio, Intestatario.Associazione, Intestatario.AreaManager, _
                           RigaKitComponenteInTransito.dimensLun, RigaKitComponenteInTransito.dimensLar, RigaKitComponenteInTransito.dimensAlt, _
                           RigaKitComponenteInTransito.dimensioni, RigaKitComponenteInTransito.volume, ChiaveLegame, _
                           RigaKitComponenteInTransito.UMVendita, RigaKitComponenteInTransito.QuantitaVendita, RigaKitComponenteInTransito.PrezzoVendita, _
                           False, RigaKitComponenteInTransito.Commessa, RigaKitComponenteInTransito.DataConsegnaPrevista, Decimal.Zero, False, _
                           RigaKitComponenteInTransito.PrezzoNettoListino)

                            ' The message carries the component's transit key, so the log
                            ' identifies which component failed.
                            If ChiaveLegame2 <= 0 Then Throw New Exception("er_InserisciRigaOffertaVendita_" & RigaKitComponenteInTransito.Chiave)

                            'preparo la tabella raccordo
                            Raccordo.Add(RigaKitComponenteInTransito.Chiave, ChiaveLegame2)

                        Next

                    End If

                    'recupero i parametri agg del kit
                    'RECUPERO I PARAMETRI AGGIUNTIVI
                    If Login.Azienda = "JALNENEX" Then
                        ' This is the same parameter move as for plain lines. Here ChiaveLegame is
                        ' the kit header's key, so the parameters are written for the header line.
                        ' The lookups and the delete still use the header's transit key.
                        If FunzioniParamAgg.PresenzaParametriAgg(DBdata, DBdataTran, "dt_offven_tran_pa", FunzioniParametriAggiuntivi.keyType.chiave, RigaOffertaInTransito.Chiave, True) Then

                            'PARAMETRI JALNENEX
                            Dim appoString As String = ""
                            Dim xParamValue As Object = Nothing
                            Dim xReparto As String = ""
                            Dim xSoggetto As String = ""
                            Dim xValoreCostoAggCate1 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate2 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate3 As Decimal = Decimal.Zero
                            Dim xValoreCostoAggCate4 As Decimal = Decimal.Zero
                            Dim xTipoCostoAggCate1 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate2 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate3 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xTipoCostoAggCate4 As JALNENEX_CostoAggiuntivo = JALNENEX_CostoAggiuntivo.Nessuno
                            Dim xDescCostoAggCate1 As String = ""
                            Dim xDescCostoAggCate2 As String = ""
                            Dim xDescCostoAggCate3 As String = ""
                            Dim xDescCostoAggCate4 As String = ""

                            'parametro aggiuntivo REPARTO
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "REPARTO", 1)
                            ' Same absent-value rule as above: Nothing or DBNull keeps the empty
                            ' default.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xReparto = CType(xParamValue, String)

                            End If

                            'parametro aggiuntivo SOGGETTO
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "SOGGETTO", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xSoggetto = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE1", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate1 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate2 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate3 = CType(xParamValue, String)

                            End If

                            'DESCRIZIONE COSTO AGGIUNTIVO CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "DESCCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xDescCostoAggCate4 = CType(xParamValue, String)

                            End If

                            'COSTI AGGIUNTIVI - TIPO CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE1", 1)
                            ' Cost-type values are cast to Integer; a non-integer stored value
                            ' throws and ends the transfer.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate1 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TIPO  CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate2 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TPO CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate3 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - TIPO CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "CODCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xTipoCostoAggCate4 = CType(xParamValue, Integer)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 1
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE1", 1)
                            ' Amounts are converted with CDec and later rounded to 6 decimals when
                            ' written into the SQL text.
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate1 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 2
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE2", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate2 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 3
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE3", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate3 = CDec(xParamValue)

                            End If

                            'COSTI AGGIUNTIVI - VALORE CATEGORIA 4
                            xParamValue = FunzioniParamAgg.recuperaValoreParametro(DBdata, DBdataTran, "dt_offven_tran_pa", _
                                                                                    FunzioniParametriAggiuntivi.keyType.chiave, _
                                                                                    RigaOffertaInTransito.Chiave, "VALCOSTOAGGCATE4", 1)
                            If xParamValue IsNot System.DBNull.Value AndAlso xParamValue IsNot Nothing Then
                                xValoreCostoAggCate4 = CDec(xParamValue)

                            End If

                            'qui faco un insert con sql statement dei paramentri aggiuntivi del JALNENEX
                            appoString = "INSERT INTO dt_offven_rows_pa " & _
                                         "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO," &
                                         "DITTA,UTENTECREAZIONE,DATACREAZIONE,CHIAVE,NUMRIGAVALORE,REPARTO,SOGGETTO," &
                                         " CODCOSTOAGGCATE1,VALCOSTOAGGCATE1,DESCCOSTOAGGCATE1," &
                                         "CODCOSTOAGGCATE2,VALCOSTOAGGCATE2,DESCCOSTOAGGCATE2," &
                                         "CODCOSTOAGGCATE3,VALCOSTOAGGCATE3,DESCCOSTOAGGCATE3," &
                                         "CODCOSTOAGGCATE4,VALCOSTOAGGCATE4,DESCCOSTOAGGCATE4)" &
                                         " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,'',?,?," & _
                                         DateTime.Now.ToString("yyyyMMdd")

                            ' CHIAVE receives the kit header's new key. The components inserted
                            ' above receive no row in dt_offven_rows_pa from this block.
                            appoString = appoString & "," & ChiaveLegame & ",1,?,?,"

                            appoString = appoString & xTipoCostoAggCate1 & ","

                            ' The same rounding and comma-to-dot rule keeps the amount a valid SQL
                            ' literal under any culture.
                            appoString = appoString & Math.Round(xValoreCostoAggCate1, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate2 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate2, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate3 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate3, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?,"

                            appoString = appoString & xTipoCostoAggCate4 & ","

                            appoString = appoString & Math.Round(xValoreCostoAggCate4, 6).ToString.Replace(",", ".") & ","

                            appoString = appoString & "?)"

                            ' The same positional binding applies: ten ? markers, ten parameters,
                            ' added in the order the markers appear.
                            Dim sqlScritturaParamAgg As New OdbcCommand(appoString, DBdata, DBdataTran)
                            sqlScritturaParamAgg.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@UTENTECREAZIONE", Login.Utente & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@REPARTO", Utility.ValidateString((xReparto & "").Trim, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@SOGGETTO", Utility.ValidateString((xSoggetto & "").Trim, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE1", Utility.ValidateString(xDescCostoAggCate1, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE2", Utility.ValidateString(xDescCostoAggCate2, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE3", Utility.ValidateString(xDescCostoAggCate3, MatchType.AlfaNumerico) & "")
                            sqlScritturaParamAgg.Parameters.AddWithValue("@DESCCOSTOAGGCATE4", Utility.ValidateString(xDescCostoAggCate4, MatchType.AlfaNumerico) & "")

                            ' The insert must affect exactly one row before the transit parameters
                            ' may be removed.
                            If sqlScritturaParamAgg.ExecuteNonQuery <> 1 Then
                                Throw New Exception("er_insert_dt_offven_rows_pa")
                            End If

                            'cancellazione dei parametri dopo che sono stati salvati
                            appoString = "DELETE FROM dt_offven_tran_pa  "
                            appoString += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                            appoString += " AND CHIAVE = " & RigaOffertaInTransito.Chiave
                            appoString += " AND NUMRIGAVALORE = 1"

                            Dim sqlCancellaParamAgg As New OdbcCommand(appoString, DBdata, DBdataTran)
                            sqlCancellaParamAgg.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                            ' As with plain lines, exactly one transit parameter row must be
                            ' deleted for the header.
                            If sqlCancellaParamAgg.ExecuteNonQuery <> 1 Then
                                Throw New Exception("Er_EliminaParametriAgg_ dt_offven_tran_pa _" & RigaOffertaInTransito.Chiave)
                            End If

                        End If

                    End If

                    'calcolo le referenze nella distinta base caricata
                    If RigaOffertaInTransito.TipoRiga = TipoRigaCicloAttivo.Merce Then
                        ' A kit header that is a goods line also gets its transit reference copied
                        ' onto its new definitive key.
                        Dim RefRigaIntarnsitoKit As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaOffertaInTransito.Chiave)
                        If RefRigaIntarnsitoKit.Chiave > 0 Then

                            If Not InserisciReferenzaRiga(DBdata, DBdataTran, Offerta.Chiave, ChiaveLegame, _
                                                          RefRigaIntarnsitoKit.CodiceReferenza, RefRigaIntarnsitoKit.DescrizioneReferenza, _
                                                          RefRigaIntarnsitoKit.Etichette, RefRigaIntarnsitoKit.DescrizioneAggiuntiva) Then
                                Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveLegame)
                            End If
                        End If
                    End If

                    'cancello la riga in transito trasferita
                    If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, RigaOffertaInTransito) Then
                        ' The header's transit row is deleted only after its notes, components,
                        ' parameters and reference have been written.
                        Throw New Exception("er_EliminaRigaOffertaVenditaInTransito_" & RigaOffertaInTransito.Chiave)
                    End If

                End If
            Next

            'prendo le righe relative alla distinta base separate
            Dim ListaRigheInTransitoDistinta As ArrayList = RecuperaRigheOffertaVenditaInTransitoDaChiaviDistintaBase _
                                        (DBdata, DBdataTran, ListaChiaviRigheDistintaInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' Bill-of-materials lines come from their own key list and are inserted as independent
            ' lines. Each gets 0 in the kit argument, no extra-parameter copy, and only user or
            ' reference notes. If the loader returned Nothing instead of a list, For Each would
            ' throw and the Catch would return False.
            For Each RigaInTransitoDistinta As RigaOffertaInTransito In ListaRigheInTransitoDistinta

                'inserisco la riga in offerta 
                Dim ChiaveLegame As Integer = InserisciRigaOffertaVendita _
                                       (DBdata, DBdataTran, Offerta.Chiave, Offerta.NumeroOfferta, _
                                       Offerta.RevisioneOfferta, Offerta.DataOfferta, _
                                       Offerta.IntestatarioOriginale, Offerta.ClienteFatturazione, _
                                       RigaInTransitoDistinta.DataConsegnaRichiesta, RigaInTransitoDistinta.CausaleVendita, _
                                       Offerta.Magazzino, RigaInTransitoDistinta.Valuta, RigaInTransitoDistinta.TipoProdotto, _
                                       RigaInTransitoDistinta.TipoRiga, RigaInTransitoDistinta.Prodotto, _
                                       RigaInTransitoDistinta.UnitaMisura, RigaInTransitoDistinta.Quantita, _
                                       RigaInTransitoDistinta.Prezzo, RigaInTransitoDistinta.Sconto1, _
                                       RigaInTransitoDistinta.Sconto2, RigaInTransitoDistinta.Sconto3, _
                                       RigaInTransitoDistinta.Sconto4, RigaInTransitoDistinta.Sconto5, _
                                       RigaInTransitoDistinta.Sconto6, RigaInTransitoDistinta.Sconto7, _
                                       RigaInTransitoDistinta.Sconto8, RigaInTransitoDistinta.Sconto9, _
                                       RigaInTransitoDistinta.ScontoNC, RigaInTransitoDistinta.Riferimenti, _
                                       RigaInTransitoDistinta.DataRiferimenti, "", False, _
                                       RigaInTransitoDistinta.CodiceIva, RigaInTransitoDistinta.Capozona, _
                                       RigaInTransitoDistinta.ProvvigioneCapozona, RigaInTransitoDistinta.Agente, _
                                       RigaInTransitoDistinta.ProvvigioneAgente, RigaInTransitoDistinta.Negozio, _
                                       RigaInTransitoDistinta.ProvvigioneNegozio, RigaInTransitoDistinta.Promozione, _
                                       RigaInTransitoDistinta.DistintaBase, RigaInTransitoDistinta.Omaggio, _
                                       InserisciDistintaBaseInTabellaDistinta, False, RigaInTransitoDistinta.DescrizioneProdotto, _
                                       Intestatario.Consorzio, Intestatario.Associazione, Intestatario.AreaManager, _
                                       RigaInTransitoDistinta.dimensLun, RigaInTransitoDistinta.dimensLar, RigaInTransitoDistinta.dimensAlt, _
                                       RigaInTransitoDistinta.dimensioni, RigaInTransitoDistinta.volume, 0, RigaInTransitoDistinta.UMVendita, _
                                       RigaInTransitoDistinta.QuantitaVendita, RigaInTransitoDistinta.PrezzoVendita, False, RigaInTransitoDistinta.Commessa, RigaInTransitoDistinta.DataConsegnaPrevista, Decimal.Zero, False, _
                                       RigaInTransitoDistinta.PrezzoNettoListino)

                ' A non-positive key stops the transfer at this line. Neither the rest of this
                ' list nor the promotion list is processed.
                If ChiaveLegame <= 0 Then Throw New Exception("er_InserisciRigheOfferta")

                'preparo la tabella raccordo
                Raccordo.Add(RigaInTransitoDistinta.Chiave, ChiaveLegame)

                'prendo le note 
                For Each Nota As FunzioniCommenti.Nota In RigaInTransitoDistinta.ListaNote

                    ' As for kit headers, only Utente and Referenza notes are carried over; other
                    ' note types stay behind with the transit line.
                    If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                         Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then

                        'inserisco la nota nella offerta definitiva 
                        If Not InserisciNotaRigaOfferta(
                            DBdata, DBdataTran, ChiaveLegame, Offerta.Chiave, Nota.pa, CInt(Nota.CampiCodice("TIPONOTA")),
                            CBool(Nota.CampiCodice("RIPORTASUOFFERTA")), CBool(Nota.CampiCodice("RIPORTASUORDINE")),
                            CBool(Nota.CampiCodice("RIPORTASUALLESTIMENTO")), CBool(Nota.CampiCodice("RIPORTASUDDT")),
                            CBool(Nota.CampiCodice("RIPORTASUFATTURA")), CBool(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False
                            ) Then

                            Throw New Exception("er_InserisciRigaNotaOfferta")

                        End If

                    End If

                Next

                'calcolo le referenze nella distinta base caricata
                If RigaInTransitoDistinta.TipoRiga = TipoRigaCicloAttivo.Merce Then
                    ' References are again looked up by transit key and attached to the new line,
                    ' and only for goods lines.
                    Dim RefRigaIntarnsitoKit As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaInTransitoDistinta.Chiave)
                    If RefRigaIntarnsitoKit.Chiave > 0 Then

                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, Offerta.Chiave, ChiaveLegame, _
                                                      RefRigaIntarnsitoKit.CodiceReferenza, RefRigaIntarnsitoKit.DescrizioneReferenza, _
                                                      RefRigaIntarnsitoKit.Etichette, RefRigaIntarnsitoKit.DescrizioneAggiuntiva) Then
                            Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveLegame)

                        End If

                    End If
                End If

                'cancello la riga in transito trasferita
                If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, RigaInTransitoDistinta) Then
                    ' The transit line is removed last, once its notes and reference are in the
                    ' definitive offer.
                    Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")

                End If

            Next

            'prendo le righe relative alle PROMOZIONI
            Dim ListaRigheInTransitoPromozioni As ArrayList = RecuperaRigheOffertaVenditaInTransitoDaChiaviPromozioni _
                                        (DBdata, DBdataTran, ListaChiaviRighePromozioniInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' Promotion lines follow exactly the same steps as bill-of-materials lines, taken from
            ' the third key list. An empty list just skips the loop.
            For Each RigaInTransitoPromozione As RigaOffertaInTransito In ListaRigheInTransitoPromozioni

                'inserisco la riga in offerta 
                Dim ChiaveLegame As Integer = InserisciRigaOffertaVendita _
                                       (DBdata, DBdataTran, Offerta.Chiave, Offerta.NumeroOfferta, _
                                       Offerta.RevisioneOfferta, Offerta.DataOfferta, _
                                       Offerta.IntestatarioOriginale, Offerta.ClienteFatturazione, _
                                       RigaInTransitoPromozione.DataConsegnaRichiesta, RigaInTransitoPromozione.CausaleVendita, _
                                       Offerta.Magazzino, RigaInTransitoPromozione.Valuta, RigaInTransitoPromozione.TipoProdotto, _
                                       RigaInTransitoPromozione.TipoRiga, RigaInTransitoPromozione.Prodotto, _
                                       RigaInTransitoPromozione.UnitaMisura, RigaInTransitoPromozione.Quantita, _
                                       RigaInTransitoPromozione.Prezzo, RigaInTransitoPromozione.Sconto1, _
                                       RigaInTransitoPromozione.Sconto2, RigaInTransitoPromozione.Sconto3, _
                                       RigaInTransitoPromozione.Sconto4, RigaInTransitoPromozione.Sconto5, _
                                       RigaInTransitoPromozione.Sconto6, RigaInTransitoPromozione.Sconto7, _
                                       RigaInTransitoPromozione.Sconto8, RigaInTransitoPromozione.Sconto9, _
                                       RigaInTransitoPromozione.ScontoNC, RigaInTransitoPromozione.Riferimenti, _
                                       RigaInTransitoPromozione.DataRiferimenti, "", False, _
                                       RigaInTransitoPromozione.CodiceIva, RigaInTransitoPromozione.Capozona, _
                                       RigaInTransitoPromozione.ProvvigioneCapozona, RigaInTransitoPromozione.Agente, _
                                       RigaInTransitoPromozione.ProvvigioneAgente, RigaInTransitoPromozione.Negozio, _
                                       RigaInTransitoPromozione.ProvvigioneNegozio, RigaInTransitoPromozione.Promozione, _
                                       RigaInTransitoPromozione.DistintaBase, RigaInTransitoPromozione.Omaggio, _
                                       InserisciDistintaBaseInTabellaDistinta, False, RigaInTransitoPromozione.DescrizioneProdotto, _
                                       Intestatario.Consorzio, Intestatario.Associazione, Intestatario.AreaManager, _
                                       RigaInTransitoPromozione.dimensLun, RigaInTransitoPromozione.dimensLar, RigaInTransitoPromozione.dimensAlt, _
                                       RigaInTransitoPromozione.dimensioni, RigaInTransitoPromozione.volume, 0, RigaInTransitoPromozione.UMVendita, _
                                       RigaInTransitoPromozione.QuantitaVendita, RigaInTransitoPromozione.PrezzoVendita, False, RigaInTransitoPromozione.Commessa, RigaInTransitoPromozione.DataConsegnaPrevista, Decimal.Zero, False, _
                                       RigaInTransitoPromozione.PrezzoNettoListino)

                ' A non-positive key means the insert failed and ends the transfer.
                If ChiaveLegame <= 0 Then Throw New Exception("er_InserisciRigheOfferta")

                'preparo la tabella raccordo
                Raccordo.Add(RigaInTransitoPromozione.Chiave, ChiaveLegame)

                'prendo le note 
                For Each Nota As FunzioniCommenti.Nota In RigaInTransitoPromozione.ListaNote

                    ' Only user and reference notes are copied for promotion lines.
                    If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente OrElse _
                         Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Referenza Then

                        'inserisco la nota nella offerta definitiva 
                        If Not InserisciNotaRigaOfferta(
                            DBdata, DBdataTran, ChiaveLegame, Offerta.Chiave, Nota.pa, CInt(Nota.CampiCodice("TIPONOTA")),
                            CBool(Nota.CampiCodice("RIPORTASUOFFERTA")), CBool(Nota.CampiCodice("RIPORTASUORDINE")),
                            CBool(Nota.CampiCodice("RIPORTASUALLESTIMENTO")), CBool(Nota.CampiCodice("RIPORTASUDDT")),
                            CBool(Nota.CampiCodice("RIPORTASUFATTURA")), CBool(Nota.CampiCodice("RIPORTASUORDINEPRODUZIONE")), False
                            ) Then

                            Throw New Exception("er_InserisciRigaNotaOfferta")

                        End If

                    End If

                Next

                'calcolo le referenze nella distinta base caricata
                If RigaInTransitoPromozione.TipoRiga = TipoRigaCicloAttivo.Merce Then
                    ' A goods promotion line gets its transit reference copied under its new key
                    ' when one exists.
                    Dim RefRigaIntarnsitoKit As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaInTransitoPromozione.Chiave)
                    If RefRigaIntarnsitoKit.Chiave > 0 Then

                        If Not InserisciReferenzaRiga(DBdata, DBdataTran, Offerta.Chiave, ChiaveLegame, _
                                                      RefRigaIntarnsitoKit.CodiceReferenza, RefRigaIntarnsitoKit.DescrizioneReferenza, _
                                                      RefRigaIntarnsitoKit.Etichette, RefRigaIntarnsitoKit.DescrizioneAggiuntiva) Then
                            Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveLegame)

                        End If

                    End If
                End If

                'cancello la riga in transito trasferita
                If Not EliminaRigaOffertaVenditaInTransito(DBdata, DBdataTran, RigaInTransitoPromozione) Then
                    ' The promotion transit line is deleted after its notes and reference have
                    ' been copied.
                    Throw New Exception("er_EliminaRigaOffertaVenditaInTransito")

                End If

            Next

            ' IsDataDocOrig is passed as True to every CalcolaDataCons call below. NumGGOfferta is
            ' reassigned before each use, so no value carries over from one line to the next.
            Dim IsDataDocOrig As Boolean = True
            Dim NumGGOfferta As Integer = 0

            'ripeto il calcolo della data consegna prevista perchè potrebbe essere già presente in offerta a prescindere
            Dim QueryStringRows = CStr(1) & "," & CStr(5)
            ' This reloads lines of the whole offer, not only the ones just moved. Lines that were
            ' already in the offer without a forecast date are therefore filled in too.
            Dim ListaRigheOfferta As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, Offerta.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, QueryStringRows)
            For Each Riga As RigaOfferta In ListaRigheOfferta

                ' A line is rewritten only when its forecast date does not parse as a date and its
                ' requested date does. Example: requested date set and forecast empty gives a
                ' recomputation; both set, or neither set, leaves the line unchanged.
                If Not Utility.IsDate(CStr(Riga.DataConsegnaPrevista)) Then

                    If Utility.IsDate(CStr(Riga.DataConsegnaRichiesta)) Then

                        ' carica i giorni dalla my riga_prodotti per passare il codice prodotto, sei il giorno di consegna prevista cade in sabato o domenica la anticipo al venerdi precedente.
                        NumGGOfferta = FunzionePegasoWeb.CalcolaDataCons(DBdata, DBdataTran, "dt_offven_rows", Riga.DataCreazioneRiga, Riga.DataConsegnaRichiesta, Riga.Magazzino, Riga.Prodotto, Riga.Quantita, IsDataDocOrig, 0, 0D, 0)
                        ' The line is rewritten with all of its current values, with NumGGOfferta
                        ' in the argument after PrezzoVendita. That is the same position the
                        ' kit-header rewrite fills with DataConsegnaPrevista. KKit is passed back
                        ' unchanged so kit links survive, and False is passed for the
                        ' bill-of-materials flag whatever the caller requested.
                        If Not ModificaRigaOffertaVendita(DBdata, DBdataTran, Riga.Chiave, Riga.CodiceCliente, Riga.ClienteFatturazione, Riga.Prodotto, Riga.DataConsegnaRichiesta,
                                                 Riga.UnitaMisura, Riga.Quantita, Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3,
                                                 Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7,
                                                 Riga.Sconto8, Riga.Sconto9, Riga.ScontoNC, Riga.CodiceIva, Riga.Riferimenti, Riga.DataRiferimenti,
                                                 Riga.Capozona, Riga.ProvvigioneCapozona, Riga.Agente, Riga.ProvvigioneAgente, Riga.Negozio, Riga.ProvvigioneNegozio,
                                                 Riga.Magazzino, Riga.Omaggio, False, False, Riga.DescrizioneProdotto, False, Riga.Promozione, Riga.KKit,
                                                 Riga.dimensLun, Riga.dimensLar, Riga.dimensAlt, Riga.dimensioni, Riga.volume, Riga.Valuta, Riga.UMVendita, Riga.QuantitaVendita, Riga.PrezzoVendita, NumGGOfferta, Riga.Commessa,
                                                 Riga.PrezzoNettoListino) Then
                            ' The failing line's definitive key goes into the logged message.
                            Throw New Exception("er_ModificaRigaOffertaVendita_" & Riga.Chiave)

                        End If

                    End If

                End If
            Next

            ' The header refresh runs only when the caller asks for it, and only after every line
            ' is final, so it sees the moved lines and the recomputed forecast data.
            If AggiornaTestataOfferta Then
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, Offerta.Chiave) Then
                    Throw New Exception("er_AggiornaTestataOffertaVendita")
                End If
            End If

            ' Additional charges are recomputed on every transfer that reaches this point. A
            ' negative result counts as failure, while zero or any positive value lets the method
            ' return True.
            If CalcolaSpeseAggAuto(DBdata, DBdataTran, Offerta.Chiave) < 0 Then Throw New Exception("er_CalcolaSpeseAggAuto_" & Offerta.Chiave)

            ' Reached only when no step above threw.
            Return True

        Catch ex As Exception

            ' The er_ codes and keys built into the exception messages appear only in the log
            ' written by Utility.LogRecord for the current user; the caller receives just False.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

End Class
