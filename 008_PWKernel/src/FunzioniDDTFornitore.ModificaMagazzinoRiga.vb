' Changes a supplier delivery-note row's destination warehouse and carries its stock movements,
' lot stock records and location movements over to the new warehouse and its inspection warehouse.
' It also updates a row's quantity or product description and wraps row deletion. Methods that
' take a connection and transaction work inside the caller's transaction: on error they log and
' return False, and the caller must commit or roll back. The overloads without a connection open
' their own connection and transaction, delegate to the connection-taking version, and commit on
' success or roll back on failure.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

#Region " Proprieta' "
#End Region

#Region " Metodi "

#Region " Modifica "

    ''' <summary>
    ''' Moves row ChiaveRiga from its current warehouse to CodiceMagazzino. It resolves the old and
    ''' new inspection warehouses, ensures lot stock records exist in both new warehouses, and
    ''' rewrites the row. It then moves each matching stock movement along with its location
    ''' movement, and finally recalculates product, lot and location stock. Any failure throws
    ''' internally and returns False after logging.
    ''' </summary>
    Public Function ModificaMagazzinoRigaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceMagazzino As String, ByVal AggiornaTestataDDT As Boolean) As Boolean

        ' A second connection, used only to read the lot header; it is closed before returning and
        ' again in Finally if still open.
        Dim DBData1 As New Odbc.OdbcConnection
        Try
            'Apro connessione DB
            DBData1.ConnectionString = Login.DBAziendaString
            DBData1.Open()
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            Dim Magazzini As New FunzioniMagazzino(Login)
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim ControllodiQualita As New FunzioniControlloQualita(Login)
            Dim OrdiniContolavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzioniCommessa As New FunzioniCommessa(Login)

            Dim RigaDDT As New RigaDDT
            Dim TestataDDT As New TestataDDTFornitore
            Dim Causale As New FunzioniAnagrafiche.CausaleAcquisto
            Dim TestataLotto As New FunzioniControlloQualita.TestataLotto
            Dim Magazzino As New FunzioniMagazzino.Magazzino
            Dim LottoStr As New FunzioniControlloQualita.GiacenzaLotto
            Dim LottoDDT As New FunzioniControlloQualita.GiacenzaLotto
            Dim MagazzinoImpegno As New FunzioniMagazzino.Magazzino
            Dim UbiImmagazzinaFromDDT As New FunzioniMagazzino.MovimentoUbicazioni
            Dim MagazzinoCollaudo As New FunzioniMagazzino.Magazzino
            Dim MagazzinoDestinazione As New FunzioniMagazzino.Magazzino

            Dim UbicazioniImpegno As Boolean = False
            Dim UbicazioniDDT As Boolean = False

            '------------------------------------------------------------
            'Totale riga ddt
            '------------------------------------------------------------
            RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A non-positive key means the row was not found, so nothing is changed.
            If RigaDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitore")
            End If
            TestataDDT = RecuperaTestataDDTFornitore(DBdata, DBDataTran, RigaDDT.ChiaveDDT)
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore_" & RigaDDT.ChiaveDDT)
            End If

            Causale = Anagrafiche.RecuperaCausaleAcquisto(DBdata, DBDataTran, RigaDDT.Causale)

            If Causale.Codice = "" Then
                Throw New Exception("ER_RecuperaCausaleAcquisto_" & RigaDDT.Causale)
            End If


            ' Magazzino is the row's current warehouse, read before the row is rewritten, and
            ' MagazzinoDestinazione is the new one; both must exist or the call aborts.
            Magazzino = Magazzini.RecuperaInformazioniMazzino(DBdata, DBDataTran, RigaDDT.MagazzinoDestinazione)
            If (Magazzino.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & RigaDDT.MagazzinoDestinazione)
            End If
            MagazzinoDestinazione = Magazzini.RecuperaInformazioniMazzino(DBdata, DBDataTran, CodiceMagazzino)
            If (MagazzinoDestinazione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & CodiceMagazzino)
            End If

            ' The inspection warehouse comes from the warehouse record, else from the company
            ' parameter MAGAZZINOCOLLAUDO, else the call fails. For example, an old warehouse with
            ' no inspection code and the parameter set to "C1" gives MGCollaudo = "C1".
            Dim MGCollaudo As String = ""
            If (Magazzino.magazzinoCollaudo & "").Trim <> "" Then
                MGCollaudo = Magazzino.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso ((Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "") Then
                MGCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            Else
                Throw New Exception("er_MAGAZZINOCOLLAUDO")
            End If
            Dim MGCollaudo1 As String = ""
            If (MagazzinoDestinazione.magazzinoCollaudo & "").Trim <> "" Then
                MGCollaudo1 = MagazzinoDestinazione.magazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso
                ((Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "") Then
                MGCollaudo1 = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            Else
                Throw New Exception("er_MAGAZZINOCOLLAUDO")
            End If

            ' MagazzinoCollaudo describes the new side's inspection warehouse (MGCollaudo1), and
            ' MagazzinoImpegno describes the old side's (MGCollaudo).
            MagazzinoCollaudo = Magazzini.RecuperaInformazioniMazzino(DBdata, DBDataTran, MGCollaudo1)
            If (MagazzinoCollaudo.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & MGCollaudo1)
            End If
            MagazzinoImpegno = Magazzini.RecuperaInformazioniMazzino(DBdata, DBDataTran, MGCollaudo)
            If (MagazzinoImpegno.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & MGCollaudo)
            End If
            ' Lot handling runs only for rows linked to a lot header; otherwise LottoStr and
            ' LottoDDT stay as freshly constructed objects.
            If RigaDDT.ChiaveTestataLotto > 0 Then
                ' Read through DBData1, which is not enlisted in the caller's transaction, so this
                ' read does not see that transaction's uncommitted changes.
                TestataLotto = ControllodiQualita.RecuperaTestataLotto(DBData1, RigaDDT.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataLotto_" & RigaDDT.ChiaveTestataLotto)
                End If
                ' Finds the lot's stock record in the new destination warehouse and creates it
                ' when missing, so the row and its movements always get a valid lot key.
                LottoStr = ControllodiQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBDataTran, TestataLotto.Chiave, MagazzinoDestinazione.Codice)
                If LottoStr.Chiave = 0 Then
                    Dim ChiaveLotto As Integer = ControllodiQualita.InserisciGiacenzaLotto(DBdata, DBDataTran, TestataLotto.Chiave, TestataLotto.TipoLotto, TestataLotto.LottoInterno, TestataLotto.LottoEsterno, TestataLotto.CodiceProdotto, MagazzinoDestinazione.Codice)
                    If ChiaveLotto <= 0 Then
                        Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                    End If
                    LottoStr = ControllodiQualita.RecuperaGiacenzaLotto(DBdata, DBDataTran, ChiaveLotto)
                End If

                ' Same find-or-create step for the new inspection warehouse; its key is used for
                ' movements that were in the old inspection warehouse.
                LottoDDT = ControllodiQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBDataTran, TestataLotto.Chiave, MGCollaudo1)
                If LottoDDT.Chiave = 0 Then
                    Dim ChiaveLotto As Integer = ControllodiQualita.InserisciGiacenzaLotto(DBdata, DBDataTran, TestataLotto.Chiave, TestataLotto.TipoLotto, TestataLotto.LottoInterno, TestataLotto.LottoEsterno, TestataLotto.CodiceProdotto, MGCollaudo1)
                    If ChiaveLotto <= 0 Then
                        Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                    End If
                    LottoDDT = ControllodiQualita.RecuperaGiacenzaLotto(DBdata, DBDataTran, ChiaveLotto)
                End If

            End If

            'Aggiorniamo dt_ddtfor_rows
            Dim ListaUpdate As New System.Collections.Specialized.StringCollection
            ' ListaUpdate holds the WHERE conditions passed to SetFlag and is cleared and reused
            ' for each later update.
            ListaUpdate.Add("CHIAVE = " & RigaDDT.Chiave)
            If Utility.SetFlag(DBdata, DBDataTran, "dt_ddtfor_rows", MagazzinoDestinazione.Codice, "MAGAZZINODESTINAZIONE", ListaUpdate) <= 0 Then
                Throw New Exception("er_UPDATE_dt_ddtfor_rows_MAGAZZINODESINAZIONE_" & MagazzinoDestinazione.Codice)
            End If
            ' Without a lot header, the key written is the default one of the unused LottoStr
            ' object.
            If Utility.SetFlag(DBdata, DBDataTran, "dt_ddtfor_rows", LottoStr.Chiave, "CHIAVELOTTO", ListaUpdate) <= 0 Then
                Throw New Exception("er_UPDATE_dt_ddtfor_rows_CHIAVELOTTO_" & LottoStr.Chiave)
            End If
            Dim CollectionRigheImpegniCollegate As New Hashtable
            Dim RicalcolaUbi As Boolean = False
            'Elaboriamo la lista dei movimenti emportato
            Dim ListaMovimenti As ArrayList = Magazzini.RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBDataTran, RigaDDT.ChiaveDDT, TipoDDT.DDT, RigaDDT.Chiave)
            For Each Movimento As FunzioniMagazzino.MovimentoMagazzino In ListaMovimenti
                ' Only movements in the old destination or old inspection warehouse are moved; any
                ' others stay as they are.
                If (Movimento.Magazzino = RigaDDT.MagazzinoDestinazione) OrElse (Movimento.Magazzino = MGCollaudo) Then
                    Dim CodiceMg As String = ""
                    Dim UbiMG As String = ""
                    Dim ChiaveLotto As Integer = 0
                    UbicazioniImpegno = False
                    UbicazioniDDT = False

                    ' Select Case takes the first matching branch. If the old destination and old
                    ' inspection warehouse share a code, every matching movement goes to the new
                    ' destination, not to inspection.
                    Select Case Movimento.Magazzino
                        Case RigaDDT.MagazzinoDestinazione
                            CodiceMg = MagazzinoDestinazione.Codice
                            UbiMG = MagazzinoDestinazione.UbicazioneDefaultRicezione
                            ChiaveLotto = LottoStr.Chiave
                            ' UbicazioniImpegno is whether the old side manages locations and
                            ' UbicazioniDDT whether the new side does; together they choose which
                            ' location branch runs below.
                            UbicazioniImpegno = Magazzino.Ubicazioni
                            UbicazioniDDT = MagazzinoDestinazione.Ubicazioni

                        Case MGCollaudo
                            CodiceMg = MGCollaudo1
                            ChiaveLotto = LottoDDT.Chiave
                            UbiMG = MagazzinoCollaudo.UbicazioneDefaultRicezione
                            UbicazioniImpegno = MagazzinoImpegno.Ubicazioni
                            UbicazioniDDT = MagazzinoCollaudo.Ubicazioni

                    End Select
                    If (CodiceMg & "").Trim <> "" Then
                        If UbicazioniImpegno OrElse UbicazioniDDT Then RicalcolaUbi = True
                        'MODIFICHIAMO IL MOVIMENTO MAGAZZINO
                        If Not Magazzini.ModificaMovimentoMagazzino(DBdata, DBDataTran, Movimento.Chiave, Movimento.Quantita, Movimento.Prezzo, Movimento.Data, Movimento.CodiceElemento, ChiaveLotto, False, CodiceMg) Then
                            Throw New Exception("er_ModificaMovimentoMagazzino")
                        End If
                        ' The movement's location is overwritten only when the new warehouse has a
                        ' default receiving location; otherwise its existing UBIXMOV value stays.
                        If (UbiMG & "").Trim <> "" Then
                            ListaUpdate.Clear()
                            ListaUpdate.Add("CHIAVE = " & Movimento.Chiave)
                            If Utility.SetFlag(DBdata, DBDataTran, "dt_maga_mov", UbiMG, "UBIXMOV", ListaUpdate) <= 0 Then
                                Throw New Exception("er_UPDATE_dt_maga_mov_UBIXMOV_" & Movimento.Chiave)
                            End If

                        End If
                        'SE GESTISCE LE UBICAZIONI
                        If UbicazioniImpegno Then
                            UbiImmagazzinaFromDDT = Magazzini.RecuperaMovimentoUbicazioniDaMovMaga(DBdata, DBDataTran, Movimento.Chiave)
                            ' A missing location movement (key not positive) is skipped without
                            ' error.
                            If UbiImmagazzinaFromDDT.Chiave > 0 Then
                                If UbicazioniDDT Then
                                    'SE GESTISCE UBIC MODIFICO TUTTO 
                                    ListaUpdate.Clear()
                                    ListaUpdate.Add("CHIAVE = " & UbiImmagazzinaFromDDT.Chiave)
                                    If Utility.SetFlag(DBdata, DBDataTran, "dt_maga_ubi_mov", CodiceMg, "MAGAZZINO", ListaUpdate) <= 0 Then
                                        Throw New Exception("er_UPDATE_dt_maga_mov_ubi_MAGAZZINO_" & UbiImmagazzinaFromDDT.Chiave)
                                    End If
                                    If Utility.SetFlag(DBdata, DBDataTran, "dt_maga_ubi_mov", ChiaveLotto, "CHIAVELOTTO", ListaUpdate) <= 0 Then
                                        Throw New Exception("er_UPDATE_dt_maga_mov_ubi_CHIAVELOTTO_" & UbiImmagazzinaFromDDT.Chiave)
                                    End If
                                    ' The location movement takes the same UbiMG value used for
                                    ' the stock movement, even when that value is empty.
                                    If Utility.SetFlag(DBdata, DBDataTran, "dt_maga_ubi_mov", UbiMG, "UBICAZIONE", ListaUpdate) <= 0 Then
                                        Throw New Exception("er_UPDATE_dt_maga_mov_ubi_CHIAVELOTTO_" & UbiImmagazzinaFromDDT.Chiave)
                                    End If

                                Else
                                    'Elimino 
                                    If Not Magazzini.EliminaMovimentoUbicazioni(DBdata, DBDataTran, UbiImmagazzinaFromDDT.Chiave, False, 0) Then
                                        Throw New Exception("er_EliminaMovimentoUbicazioni_" & UbiImmagazzinaFromDDT.Chiave)

                                    End If

                                End If
                            End If

                        ElseIf UbicazioniDDT Then
                            'Aggiorno Movubi =1
                            ListaUpdate.Clear()
                            ListaUpdate.Add("CHIAVE = " & Movimento.Chiave)
                            ' No location movement is created here; only the flag on the stock
                            ' movement is set.
                            If Utility.SetFlag(DBdata, DBDataTran, "dt_maga_mov", 1, "MOVUBI", ListaUpdate) <= 0 Then
                                Throw New Exception("er_UPDATE_dt_maga_mov_MOVUBI_" & Movimento.Chiave)
                            End If

                        End If
                        'recupero le righe figlie collegate a commessa
                        Dim RigaIMPagini As FunzioniMagazzino.MovimentoMagazzino
                        ' Child movements of this one that carry a job order code and detail key
                        ' are collected by detail key. Hashtable.Add throws on a duplicate key,
                        ' which lands in Catch and makes the whole call return False.
                        For Each RigaIMPagini In Magazzini.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBDataTran, Movimento.Chiave)
                            If ((RigaIMPagini.CodiceCommessa & "").Trim <> "") AndAlso (RigaIMPagini.ChiaveDettaglioRigaCommessa > 0) Then
                                CollectionRigheImpegniCollegate.Add(RigaIMPagini.ChiaveDettaglioRigaCommessa, RigaIMPagini)
                            End If
                        Next
                    End If
                End If
            Next
            ' Recalculation runs once after all movements are moved, so stock totals reflect both
            ' the old and new warehouses.
            If Not Magazzini.RicalcolaGiacenze(DBdata, DBDataTran, RigaDDT.Prodotto) Then
                Throw New Exception("er_RicalcolaGiacenze_" & RigaDDT.Prodotto)
            End If
            ' Lot stock is recalculated only when the row had a lot header.
            If TestataLotto.Chiave > 0 Then
                If Not ControllodiQualita.ricalcolaGiacenzeLotto(DBdata, DBDataTran, TestataLotto.Chiave) Then
                    Throw New Exception("er_ricalcolaGiacenzeLotto_" & TestataLotto.Chiave)
                End If
            End If
            ' Set when any moved movement involved a location-managed warehouse. With no such
            ' movement it is False and location stock is not recalculated.
            If RicalcolaUbi Then
                If Not Magazzini.RicalcolaGiacenzeUbi(DBdata, DBDataTran, RigaDDT.Prodotto, "", "") Then
                    Throw New Exception("er_RicalcolaGiacenzeUbi_" & RigaDDT.Prodotto)
                End If
            End If
            ' The header update is optional, so a caller changing several rows can run it once at
            ' the end.
            If AggiornaTestataDDT Then
                If Not AggiornaTestataDDTFornitore(DBdata, DBDataTran, RigaDDT.ChiaveDDT) Then
                    Throw New Exception("er_AggiornaTestataDDTFornitore")
                End If
            End If
            ' Closes the separate connection on success; the Finally block covers the error path.
            DBData1.Close()
            Return True
        Catch ex As Exception
            ' No rollback here: the caller's transaction may already hold some of the updates
            ' above, and the caller must roll back when False is returned.
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData1.State <> ConnectionState.Closed Then
                DBData1.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a new quantity for a row inside the caller's transaction and stamps the user and
    ''' program.
    ''' </summary>
    Private Function ModificaQuantitaRigaDDTFornitore_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal) As Boolean
        'Se si tratta di righe trasporto si forza la quantita a UNO
        Try

            ' Rows of type CommentoAGenerazione or Variazione always get quantity 1, whatever was
            ' passed.
            If TipoRiga = TipoRigaCicloAttivo.CommentoAGenerazione OrElse TipoRiga = TipoRigaCicloAttivo.Variazione Then
                Quantita = 1
            End If
            Dim strSQL As String
            strSQL = "UPDATE dt_ddtfor_rows"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' The quantity is inlined as a literal. Rounding keeps 6 decimals and the comma is
            ' swapped for a dot so comma-decimal cultures produce valid SQL; for example,
            ' 2.1234567 becomes "2.123457".
            strSQL = strSQL & " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC placeholders are positional, so these must be added in the order of the
            ' question marks: user first, then program.
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one updated row, including a missing key, counts as
            ' failure.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaQuantitaRigaDDTFornitore_Dati")
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version: owns its connection and transaction and commits only when the inner
    ''' update succeeds.
    ''' </summary>
    Public Function ModificaDescProdottoRigaDDTFornitore(ByVal Chiave As Integer, ByVal DescProdotto As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is started only after Open succeeds, so DBDataTran stays Nothing if
            ' opening fails.
            DBDataTran = DBData.BeginTransaction
            If Not ModificaDescProdottoRigaDDTFornitore(DBData, DBDataTran, Chiave, DescProdotto) Then
                Throw New Exception("er_ModificaDescProdottoRigaDDTFornitore_" & Chiave)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Rollback is attempted only when a transaction was actually begun.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates only the product description of an existing row within the caller's transaction.
    ''' </summary>
    Public Function ModificaDescProdottoRigaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal DescProdotto As String) As Boolean
        Try
            ' Checks that the row exists first, so a missing key fails with a specific error
            ' before any update is tried.
            If RecuperaRigaDDTFornitore(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html).Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitore")
            End If
            Dim strSQL As String
            strSQL = "UPDATE dt_ddtfor_rows"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' The description is inlined in quotes after ValidateString with StringaSQL; the user
            ' and program still go through positional parameters.
            strSQL = strSQL & " DESCPRODOTTO='" & Utility.ValidateString(DescProdotto, MatchType.StringaSQL) & "'"
            strSQL = strSQL & " WHERE CHIAVE=" & Chiave
            Dim DBCommand As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("?", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            ' Exactly one row must be updated, or the call fails.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaDescProdottoRigaDDTFornitore")
            End If
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Elimina "

    ''' <summary>
    ''' Standalone delete: opens its own connection and transaction, delegates to the overload that
    ''' takes them with the same flags, and commits only on success.
    ''' </summary>
    Public Function EliminaRigaDDTFornitore_CYVINOR(ByVal Chiave As Integer, ByVal AggiornaTestataDDT As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaRigaDDTFornitore_CYVINOR(DBData, DBDataTran, Chiave, AggiornaTestataDDT, AggiornaAvanzamentoTestataOrdine) Then
                Throw New Exception("er_EliminaRigaDDTFornitore")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Logs before rolling back; a failure before BeginTransaction leaves DBDataTran
            ' Nothing, so no rollback is attempted.
            Call Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

#End Region


#End Region

End Class
