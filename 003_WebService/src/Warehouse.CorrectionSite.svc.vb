' Records a stock correction for one product on one warehouse location. The product is resolved,
' falling back to a barcode lookup when MODALITASECOM is on. For a lot-traced product the lot is
' resolved or created, then the location is checked and the warehouse chosen. The sign of Quantity
' picks a load or unload movement reason, and an optional warehouse movement plus a location
' movement are written. Reads use a plain connection, while writes share one transaction committed
' only at the end, so a failure at any step leaves nothing written and returns an error code
' instead of "".
Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan
Imports PWReport
Imports PWKernel

' NOTA: se si modifica il nome della classe Warehouse qui, aggiornare anche il riferimento a "Warehouse" nel file Web.config.
Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

#Region "Correzione Sito"

    ''' <summary>
    ''' Movimento corrector site
    ''' </summary>
    Public Function CorrectionSite(ByVal IntLotNumber As String, ByVal ProductCode As String, ByVal Quantity As Decimal, ByVal OriginSite As String, ByVal EmployeeCode As String, ByVal WarehouseStockCorrection As Boolean, Warehouse As String) As String Implements TelnoVanWS.Warehouse.IWarehouse.CorrectionSite

        '*************************************
        '' INIZIO ISTRUZIONI COMUNI
        '*************************************

        Dim ConnectionWrite As New OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether BeginTransaction ran before it
        ' tries to roll back.
        Dim TransactionWrite As OdbcTransaction = Nothing

        ' Second connection for plain reads; it is not enlisted in TransactionWrite.
        Dim Connection As New OdbcConnection

        ' Error code handed back to the caller: each check sets it just before throwing, and any
        ' throw that leaves it empty is reported as "er_generico".
        Dim TipoErrore As String = ""

        Try

            ' The write connection and its transaction must exist before any insert below, because
            ' every write helper receives both.
            ConnectionWrite.ConnectionString = Login.DBAziendaString
            ConnectionWrite.Open()
            TransactionWrite = ConnectionWrite.BeginTransaction

            ' Opened on the same company database as the write connection.
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            '*************************************
            '' FINE ISTRUZIONI COMUNI
            '*************************************

            Dim ParametriGestioneMagazzino As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino")

            ' A product that is not found comes back with an empty or Nothing Codice rather than
            ' an error.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Connection, ProductCode)
            If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then
                ' Boolean.Parse throws on any text other than "True" or "False"
                ' (case-insensitive), which ends in the Catch block as er_generico.
                If ParametriGestioneMagazzino.ContainsKey("MODALITASECOM") AndAlso Boolean.Parse(ParametriGestioneMagazzino("MODALITASECOM")) Then

                    ' The additional-parameter configuration of an_prod_pa lists the fields that
                    ' may hold barcodes; an empty list aborts the correction.
                    Dim ListaConfigurazione As ArrayList = FunzioniParametriAggiuntivi.RecuperaListaConfigurazioneParametriAggDiTabella(Connection, "an_prod_pa", True)
                    If Not ListaConfigurazione.Count > 0 Then
                        Throw New Exception("er_RecuperaListaConfigurazioneParametriAggDiTabella an_prod_pa")
                    End If

                    Dim ProductBarcode As String = ""
                    For Each ConfigurazioneParametro As FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In ListaConfigurazione
                        ' Only configured fields whose name starts with BARCODE are tried, in list
                        ' order, and the first one giving a non-blank value wins; for example, if
                        ' the first such field is blank and the second holds a value, the second
                        ' is used.
                        If Not ConfigurazioneParametro.Campo.StartsWith("BARCODE") Then
                            Continue For
                        End If

                        ' Reads that field for the typed ProductCode, trimmed, with "CODICE" as
                        ' the key column.
                        ProductBarcode = Utility.GetCodeValue(Connection, ConfigurazioneParametro.NomeTabella, ProductCode.Trim, ConfigurazioneParametro.Campo, "CODICE", True)

                        If Not (ProductBarcode Is Nothing OrElse ProductBarcode.Trim = "") Then
                            Exit For
                        End If
                    Next

                    ' When no barcode field matched, the lookup runs with an empty code; a failed
                    ' lookup ends in er_codiceprodotto.
                    Prodotto = FunzioniProdotti.PrelevaProdotto(Connection, If(ProductBarcode, "").Trim)
                    If Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "" Then
                        TipoErrore = "er_codiceprodotto"
                        Throw New Exception("er_PrelevaProdotto_" & ProductBarcode)
                    End If
                Else
                    ' Without the barcode mode, an unknown code fails at once.
                    TipoErrore = "er_codiceprodotto"
                    Throw New Exception("er_PrelevaProdotto_" & ProductCode)
                End If
            End If


            ' The quality-control parameters decide whether the product needs a lot
            ' (Tracciabilita).
            Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connection, Prodotto.Codice)

            ' For untraced products this stays at its initial value, and the later steps treat
            ' Chiave <= 0 as "no lot".
            Dim TestataLotto As FunzioniControlloQualita.TestataLotto = Nothing

            If ParametriControlloQualita.Tracciabilita Then
                '' RECUPERO lotto
                If (IntLotNumber Is Nothing OrElse IntLotNumber.Trim = "") Then
                    ' A traced product cannot be corrected without a lot number.
                    TipoErrore = "er_lottorichiesto"
                    Throw New Exception("er_NumeroLotto_MoveSite_" & IntLotNumber & "_" & ProductCode & "_" & Quantity & "_" & OriginSite & "_" & EmployeeCode)
                Else
                    ' A lot number made only of zeros, LunghezzaNumeroLotto long, means "no real
                    ' lot" and routes to the product's fictitious lot; any other value is looked
                    ' up as an internal lot first.
                    If IntLotNumber <> "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(Connection, IntLotNumber, Prodotto.Codice)
                        If TestataLotto.Chiave <= 0 Then

                            ' If the number is not an internal lot, it is retried as an external
                            ' lot of type LottononGestito before giving up.
                            TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Connection, Prodotto.Codice, FunzioniControlloQualita.TipoLotto.LottononGestito, IntLotNumber)
                            If TestataLotto.Chiave <= 0 Then
                                TipoErrore = "er_errorecodicelottointerno"
                                Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & IntLotNumber)
                            End If

                        End If
                    Else
                        ' Reuses the product's existing fictitious lot of type FittizioDaMoveSite
                        ' and creates one only when none exists, so repeated corrections share one
                        ' fictitious lot.
                        TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Connection, Prodotto.Codice, FunzioniControlloQualita.TipoLotto.FittizioDaMoveSite, "")
                        If TestataLotto.Chiave <= 0 Then
                            '' créo il lotto fittizio

                            Dim CHIAVEtestataLottoFittizio As Integer = FunzioniControlloQualita.InserisciTestataLotto(ConnectionWrite, TransactionWrite, FunzioniControlloQualita.TipoLotto.FittizioDaMoveSite, "", "", Prodotto.Codice, "", CInt(DateTime.Now.ToString("yyyyMMdd")), 0, Quantity, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")

                            ' The new lot is created with today's date as a yyyyMMdd integer and
                            ' Quantity as its quantity; a non-positive key means the insert
                            ' failed.
                            If CHIAVEtestataLottoFittizio <= 0 Then
                                TipoErrore = "er_creazionelottofittizio"
                                Throw New Exception("er_InserisciTestataLotto_" & IntLotNumber)
                            Else
                                ' Read back on the write connection inside the transaction,
                                ' because the new lot row is not committed yet.
                                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(ConnectionWrite, TransactionWrite, CHIAVEtestataLottoFittizio)

                                If TestataLotto.Chiave <= 0 Then
                                    TipoErrore = "er_recuperolottofittizio"
                                    Throw New Exception("er_RecuperaTestataLotto_" & TestataLotto.Chiave & "_" & ProductCode & "_" & IntLotNumber & "_fittizio")
                                End If

                            End If
                        End If
                    End If

                End If
            End If

            ' The origin location must exist, whatever the lot outcome.
            Dim UbicazioneOrigine As FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(Connection, OriginSite)
            If UbicazioneOrigine.Codice Is Nothing OrElse UbicazioneOrigine.Codice.Trim = "" Then
                TipoErrore = "er_ubicazioneorigine"
                Throw New Exception("er_RecuperaUbicazione_" & OriginSite)
            End If

            ' A lot found by number must belong to the resolved product, which may be the
            ' barcode-resolved one rather than the typed code.
            If TestataLotto.Chiave > 0 Then
                If TestataLotto.CodiceProdotto.Trim <> Prodotto.Codice.Trim Then
                    TipoErrore = "er_prodottolottononassociati"
                    Throw New Exception("er_lotto_" & TestataLotto.Chiave & "nonAssociatoAProdotto_" & ProductCode)
                End If
                '' ho identificato chiavetestatalotto codiceprodotto
            End If

            '' finisco di identificare l'ubicazione di partenza e il lotto dall'ubicazione

            Dim ListaGiacenzeUbicazione As ArrayList = FunzioniMagazzino.RecuperaListaGiacenzeDaUbicazione(Connection, TestataLotto.Chiave, OriginSite, Prodotto.Codice, Warehouse, False, TelnoVan.TelnoVan.BooleanFilter.Both)
            ' Only a Nothing result is an error; an empty list is accepted, such as a load onto a
            ' location that holds none of this product yet.
            If ListaGiacenzeUbicazione Is Nothing Then
                TipoErrore = "er_giacenza"
                Throw New Exception("er_RecuperaListaGiacenzeDaUbicazione_" & OriginSite)
            End If

            '' leggo codice magazzino
            Dim CodiceMagazzino As String = Warehouse
            ' For this one company the warehouse is forced to "01", whatever the caller sent.
            If Login.Azienda = "0000000001" Then
                CodiceMagazzino = "01"
            End If

            ' Stays 0 when the location has no stock row, which triggers the lot stock lookup
            ' further down.
            Dim ChiaveGiacenzaLotto As Integer = 0
            ' Only the first stock row is used: it supplies the warehouse when none was given and
            ' its lot stock key; later rows are ignored.
            For Each GiacenzaUbicazione As FunzioniMagazzino.GiacenzaUbicazione In ListaGiacenzeUbicazione
                If CodiceMagazzino = "" Then
                    CodiceMagazzino = GiacenzaUbicazione.Magazzino
                End If
                ChiaveGiacenzaLotto = GiacenzaUbicazione.ChiaveLotto
                Exit For
            Next

            ' With no warehouse yet, it comes from the warehouse-group calculation when
            ' GRUPPOXCACOLOMAGA is set, otherwise from the company's MAGAZZINOPRINCIPALE
            ' parameter.
            If (CodiceMagazzino Is Nothing OrElse CodiceMagazzino.Trim = "") Then
                Dim ParametriGestioneDDTFornitore As Dictionary(Of String, String) = Utility.GetFunctions("GestioneDDTFornitore")
                If ParametriGestioneDDTFornitore.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso Not (ParametriGestioneDDTFornitore("GRUPPOXCACOLOMAGA") Is Nothing OrElse ParametriGestioneDDTFornitore("GRUPPOXCACOLOMAGA").Trim = "") Then
                    Dim FunzioniDDTFornitore As New FunzioniDDTFornitore(Login)

                    ' The lot's origin warehouse is the starting point, then the main warehouse;
                    ' without either the call fails with er_magazzino.
                    CodiceMagazzino = If(TestataLotto.MagazzinoOrigine, "").Trim
                    If (CodiceMagazzino Is Nothing OrElse CodiceMagazzino.Trim = "") Then
                        If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali("MAGAZZINOPRINCIPALE") <> "" Then
                            CodiceMagazzino = CStr(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"))
                        Else
                            TipoErrore = "er_magazzino"
                            Throw New Exception("ER_MAGAZZINOPRINCIPALE")
                        End If
                    End If

                    ' Maps the starting warehouse through the configured group inside the write
                    ' transaction, starting from an empty warehouse cache.
                    Dim CodiceUbicazioneXMagazzino As String = FunzioniDDTFornitore.CalcoloMagazzinoDaGruppo(ConnectionWrite, TransactionWrite, CodiceMagazzino, ParametriGestioneDDTFornitore("GRUPPOXCACOLOMAGA").Trim, New Dictionary(Of String, FunzioniMagazzino.Magazzino))
                    If CodiceUbicazioneXMagazzino Is Nothing OrElse CodiceUbicazioneXMagazzino.Trim = "" Then
                        TipoErrore = "er_magazzino"
                        Throw New Exception("er_magazzino_calcolo_" & CodiceMagazzino)
                    End If
                    ' The group result replaces the starting warehouse for every later step.
                    CodiceMagazzino = CodiceUbicazioneXMagazzino

                Else
                    If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso Login.ParametriAziendali("MAGAZZINOPRINCIPALE") <> "" Then
                        CodiceMagazzino = CStr(Login.ParametriAziendali("MAGAZZINOPRINCIPALE"))
                    Else
                        TipoErrore = "er_magazzino"
                        Throw New Exception("ER_MAGAZZINOPRINCIPALE")
                    End If

                End If

            End If

            ' A lot with no stock row on the location (a load onto a new location) takes, or gets,
            ' its lot stock row in the chosen warehouse, so the movements move the lot's stock.
            If TestataLotto.Chiave > 0 AndAlso ChiaveGiacenzaLotto <= 0 Then
                '' tuta la logica di vecchi prestampati è sotto controllo "PRESTAMP ES1"
                Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Connection, TestataLotto.Chiave, CodiceMagazzino)
                ' An existing lot stock row for this warehouse is reused, so only one is created
                ' per lot and warehouse.
                If GiacenzaLotto.Chiave > 0 Then
                    ChiaveGiacenzaLotto = GiacenzaLotto.Chiave
                Else
                    ' A failed insert here has no specific code and is reported as er_generico.
                    ChiaveGiacenzaLotto = FunzioniControlloQualita.InserisciGiacenzaLotto(ConnectionWrite, TransactionWrite, TestataLotto.Chiave, TestataLotto.TipoLotto, TestataLotto.LottoInterno, TestataLotto.LottoEsterno, Prodotto.Codice, CodiceMagazzino)
                    If ChiaveGiacenzaLotto <= 0 Then
                        Throw New Exception("er_InserisciGiacenzaLotto_" & CStr(TestataLotto.Chiave) & "_" & CodiceMagazzino)
                    End If
                End If
            End If

            ' The chosen warehouse must exist in the warehouse registry; a missing one is reported
            ' with the er_giacenza code.
            Dim MagazzinoOrigine As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(Connection, CodiceMagazzino)
            If MagazzinoOrigine.Codice Is Nothing OrElse MagazzinoOrigine.Codice.Trim = "" Then
                TipoErrore = "er_giacenza"
                Throw New Exception("er_RecuperaInformazioniMazzino_" & CodiceMagazzino)
            End If

            '' determino causale in funzione dei dati della picking
            Dim CausaleMovimento As New FunzioniMagazzino.CausaliMovimentoMagazzino

            ' The sign of Quantity chooses the movement reason: positive is a manual load,
            ' negative a manual unload, and asset products (Cespite) use their own variants.
            If Quantity > 0 Then
                Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.CaricoManualeDaCorrezioneGiacenze
                If Prodotto.Cespite Then
                    ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.CaricoManualeDaCorrezioneGiacenze_Cespiti
                End If

                CausaleMovimento = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(Connection, ComportamentoCausale)
                If CausaleMovimento.Codice Is Nothing OrElse CausaleMovimento.Codice.Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & CStr(ComportamentoCausale))
                End If

            ElseIf Quantity < 0 Then
                ' From here Quantity is always positive; for example -5 becomes 5 with an unload
                ' reason, and the direction travels as CausaleMovimento.Segno.
                Quantity = -Quantity
                Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.ScaricoManualeDaCorrezioneGiacenze
                If Prodotto.Cespite Then
                    ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.ScaricoManualeDaCorrezioneGiacenze_Cespiti
                End If

                CausaleMovimento = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(Connection, ComportamentoCausale)
                If CausaleMovimento.Codice Is Nothing OrElse CausaleMovimento.Codice.Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & CStr(ComportamentoCausale))
                End If

            Else
                ' A zero quantity is rejected before anything is written.
                TipoErrore = "er_Quantity0"
                Throw New Exception("er_Quantity0")
            End If

            Dim ChiaveMovimentoMagazzinoCorrezione As Integer = 0
            ' The warehouse movement is written only when the caller asks for it; otherwise only
            ' the location movement below changes stock.
            If WarehouseStockCorrection Then
                Dim NotaMovimentoMagazzino As String = ""
                ' The note is taken only when the parameter holds non-blank text; otherwise the
                ' movement has an empty note.
                If ParametriGestioneMagazzino.ContainsKey("NOTAMOVIMENTOMAGAZZINO") AndAlso Not (ParametriGestioneMagazzino("NOTAMOVIMENTOMAGAZZINO") Is Nothing OrElse ParametriGestioneMagazzino("NOTAMOVIMENTOMAGAZZINO").Trim = "") Then
                    NotaMovimentoMagazzino = ParametriGestioneMagazzino("NOTAMOVIMENTOMAGAZZINO")
                End If

                ChiaveMovimentoMagazzinoCorrezione = FunzioniMagazzino.InserisciMovimentoMagazzino(ConnectionWrite, TransactionWrite, CodiceMagazzino, Prodotto.Codice, CausaleMovimento, Prodotto.UnitaMisura, Quantity, 0, CInt(DateTime.Now.ToString("yyyyMMdd")), "", "", 0, 0, 0, 0, "", 0, TelnoVan.TelnoVan.TipoDDT.Nessuno, 0, 0, "", 0, TelnoVan.TelnoVan.TipoOrdine.Nessuno, 0, 0, TelnoVan.TelnoVan.TipoFattura.Nessuno, "", 0, "", 0, 0, "", 0, ChiaveGiacenzaLotto, TestataLotto.Chiave, 0, NotaMovimentoMagazzino,, OriginSite)

                ' A non-positive key means the movement was not inserted.
                If ChiaveMovimentoMagazzinoCorrezione <= 0 Then
                    Throw New Exception("er_InserisciMovimentoMagazzino_" & Prodotto.Codice)
                End If

                ' Resets MOVUBI on the movement just inserted; the update must touch exactly one
                ' row, or the whole correction rolls back.
                Dim update As String = "UPDATE dt_maga_mov SET MOVUBI=0 WHERE CHIAVE = ?"
                Dim comando As New OdbcCommand(update, ConnectionWrite, TransactionWrite)
                comando.Parameters.AddWithValue("CHIAVE", ChiaveMovimentoMagazzinoCorrezione)
                If comando.ExecuteNonQuery() <> 1 Then
                    Throw New Exception("er_UPDATE_dt_maga_mov CHIAVE=" & ChiaveMovimentoMagazzinoCorrezione)
                End If
            End If

            ' Always written; it is linked to the warehouse movement key, which stays 0 when no
            ' warehouse movement was made.
            Dim ChiaveMovimentoMagazzinoUbicazioni As Integer = FunzioniMagazzino.InserisciMovimentoUbicazioni(ConnectionWrite, TransactionWrite, CodiceMagazzino, OriginSite, Prodotto.Codice, ChiaveGiacenzaLotto, TestataLotto.Chiave, Quantity, CausaleMovimento.Segno, CausaleMovimento.Codice, CInt(DateTime.Now.ToString("yyyyMMdd")), 0, 0, ChiaveMovimentoMagazzinoCorrezione)
            If ChiaveMovimentoMagazzinoUbicazioni <= 0 Then
                Throw New Exception("er_InserisciMovimentoUbicazioni_" & OriginSite & "_" & CausaleMovimento.Segno)
            End If

            ' The lot, lot stock row and movements become visible together here and not before.
            TransactionWrite.Commit()

            ConnectionWrite.Close()
            Connection.Close()

            ' An empty string is the success value the caller checks for.
            CorrectionSite = ""

        Catch ex As Exception
            ' Any failure without a specific code is reported as er_generico.
            If (TipoErrore Is Nothing OrElse TipoErrore.Trim = "") Then
                TipoErrore = "er_generico"
            End If
            Utility.LogRecord(ex, "WebService")

            ' The transaction is Nothing when opening the write connection failed, and then there
            ' is nothing to roll back.
            If TransactionWrite IsNot Nothing Then
                TransactionWrite.Rollback()
            End If

            ' The error code, not the exception, is returned to the caller.
            CorrectionSite = TipoErrore
        Finally
            ' Both connections close here on every path; the state check skips the ones already
            ' closed after a commit.
            If ConnectionWrite.State <> ConnectionState.Closed Then
                ConnectionWrite.Close()
            End If
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
        End Try


    End Function


#End Region

End Class
