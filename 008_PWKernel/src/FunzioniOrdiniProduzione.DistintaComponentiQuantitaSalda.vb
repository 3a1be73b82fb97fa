' Removes, settles, reopens and updates the quantities of component rows of production order bills
' of material, stored in dt_ordprz_dis, along with their stock, job-order and lot-pick side
' effects. Key-only public entry points open their own connection and transaction, call an
' overload that takes the connection and transaction, and then commit or roll back. That overload
' loads the row with RecuperaDistinta, treats a key of zero or less as not found, and passes the
' loaded DistintaOrdine to the overload that does the work. Every method logs any exception and
' returns False, and inner steps throw on each failed call so that the outermost caller can roll
' back the shared transaction. Traceable products also need the MAGAZZINOTRANSITOPRODUZIONE
' company parameter to locate their commitment picks.
Partial Public Class FunzioniOrdiniProduzione


    ''' <summary>
    ''' Deletes one component row and undoes its side effects in a fixed order: committed stock,
    ''' then job-order quantities, then traceability picks, then extra parameters, and the row
    ''' itself last. All writes use DBdata and DBdataTran, and this method never commits or rolls
    ''' back. On failure, writes already made stay in the caller's transaction until the caller
    ''' rolls it back.
    ''' </summary>
    Public Function EliminaComponenteDistitaOrdineProduzione(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ComponenteDistinta As FunzioniOrdiniProduzione.DistintaOrdine) As Boolean
        Try

            Dim _magazzino As New FunzioniMagazzino(Login)
            Dim _Commessa As New FunzioniCommessa(Login)

            ' Subtracts the whole Quantita, not only the part still unpicked, from the
            ' ImpegnataPerProduzione stock of the component's warehouse, dated today as yyyyMMdd.
            ' For example, a Quantita of 10 lowers committed stock by 10.
            If Not _magazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ComponenteDistinta.Magazzino, ComponenteDistinta.CodiceProdotto, -ComponenteDistinta.Quantita, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, Date.Now.ToString("yyyyMMdd")) Then
                Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' Only components linked to a job-order detail row (key above zero) change job-order
            ' quantities, and picks are reloaded before the committed quantity is lowered.
            If ComponenteDistinta.ChiaveDettaglioRigaCommessa > 0 Then
                'qui è possibile: per prima cosa ricarico la quantità prelevata tutta in MP
                If Not _magazzino.RicaricaQtaInCommessaDaPrelieviOrdineProduzione(DBdata, DBdataTran, New ArrayList(New Integer() {ComponenteDistinta.Chiave}), 0) Then
                    Throw New Exception("er_RicaricaQtaInCommessaDaPrelieviOrdineProduzione_COMPONENTE_" & ComponenteDistinta.Chiave)
                End If
                'e poi scarico quella impegnata
                If Not _Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, ComponenteDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerProduzione, -ComponenteDistinta.Quantita) Then
                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ComponenteDistinta.ChiaveDettaglioRigaCommessa)
                End If
            End If

            'elimino eventuali componenti tracciabilità
            Dim colPrel As Specialized.StringCollection = Nothing
            Dim fProd As New FunzioniProdotti(Login)
            ' Quality parameters are read through dbDataRead, outside the transaction, and only
            ' products with Tracciabilita go through the pick clean-up below.
            Dim fContQual As FunzioniProdotti.ParametriControlloQualita = fProd.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, ComponenteDistinta.CodiceProdotto)
            If fContQual.Tracciabilita Then
                Dim magazzinoTransito As String = ""
                ' Concatenating with an empty string turns a Nothing value into text before Trim,
                ' so a parameter that is absent and one that is blank both end in the exception.
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                    magazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                Else
                    Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                End If

                Dim fContrQual As New FunzioniControlloQualita(Login)
                'elimino i prelievi di impegno su prodotti (devo eliminare xk li ho inseriti al salvataggio)
                Dim listaPrel As ArrayList
                ' Commitment picks for this component are looked up in the transit warehouse taken
                ' from the company parameter.
                listaPrel = fContrQual.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno, ComponenteDistinta.Chiave, magazzinoTransito, 0)
                For Each prelievoRow As FunzioniControlloQualita.Prelievo In listaPrel
                    'e su mov mag quelli che c'erano prima
                    If Not fContrQual.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, prelievoRow.Chiave, True) Then
                        Throw New Exception("er_EliminaPrelievo")
                    End If
                Next

                'mi sembra improbabile che possano esserci più trasferimenti, ma in fase di salvataggio ne metto comunque uno per confermato à quindi faccio una list
                listaPrel = fContrQual.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento, ComponenteDistinta.Chiave, ComponenteDistinta.Magazzino, 0)
                For Each prelievoRow As FunzioniControlloQualita.Prelievo In listaPrel
                    Dim movimentoMag As FunzioniMagazzino.MovimentoMagazzino = _magazzino.RecuperaMovimentoMagazzinoDaPrelievo(DBdata, DBdataTran, prelievoRow.Chiave)
                    ' A transfer pick with no warehouse movement (movement key zero or less)
                    ' aborts the whole deletion.
                    If movimentoMag.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaMovimentoMagazzinoDaPrelievo")
                    Else
                        'se esiste annullo il movimento, eliminare il movimento sporca la giacenza
                        Dim updateMovCom As String
                        ' Only the order and pick references of the movement are cleared and the
                        ' audit columns stamped, so its quantity still counts in stock.
                        updateMovCom = "UPDATE dt_maga_mov"
                        updateMovCom = updateMovCom & " SET PWDATA=CURRENT_TIMESTAMP,"
                        updateMovCom = updateMovCom & " PWUTENTE=?,"
                        updateMovCom = updateMovCom & " PWPROGRAMMA=?,"
                        updateMovCom = updateMovCom & " CHIAVEORDINE=0,"
                        updateMovCom = updateMovCom & " CHIAVERIGAORDINE=0,"
                        updateMovCom = updateMovCom & " NUMEROORDINE='',"
                        updateMovCom = updateMovCom & " DATAORDINE=0,"
                        updateMovCom = updateMovCom & " TIPOORDINE='',"
                        updateMovCom = updateMovCom & " CHIAVEPRELIEVO=0"
                        ' The movement key is concatenated into the text, while user and program
                        ' are bound as ODBC parameters. ODBC binds by position, so the
                        ' AddWithValue calls must follow the order of the ? marks.
                        updateMovCom = updateMovCom & " WHERE CHIAVE=" & movimentoMag.Chiave
                        Dim dbCommand As New Odbc.OdbcCommand(updateMovCom, DBdata, DBdataTran)
                        dbCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                        dbCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                        ' Exactly one movement row must change, otherwise the deletion fails.
                        If dbCommand.ExecuteNonQuery <> 1 Then
                            Throw New Exception("er_CancellaRiferimeniPrelievoMovMaga")
                        End If

                    End If

                    ' Barcode readings attached to the pick are deleted before the pick row
                    ' itself.
                    Dim rilevazioneXPrel As ArrayList = fContrQual.RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(DBdata, DBdataTran, prelievoRow.Chiave)
                    For Each rilevazioneBarcodeRow As FunzioniControlloQualita.RilevazioneBarcodeXPrelievo In rilevazioneXPrel
                        If Not fContrQual.EliminaRilevazioneBarcodeXPrelievo(dbDataRead, DBdata, DBdataTran, rilevazioneBarcodeRow.Chiave, True) Then
                            Throw New Exception("er_EliminaRilevazioneBarcodeXPrelievo")
                        End If
                    Next

                    'eliminare i record in dt_lotti_prel
                    colPrel = New Specialized.StringCollection
                    colPrel.Add("CHIAVE=" & prelievoRow.Chiave)

                    ' The transfer pick row is removed directly from dt_lotti_prel, not through
                    ' EliminaPrelievo as the commitment picks were, and exactly one row must be
                    ' deleted.
                    If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_prel", colPrel, True) <> 1) Then
                        Throw New Exception("er_Elimina_dt_lotti_prelievi")
                    End If
                Next
            End If

            Dim fParam = New FunzioniParametriAggiuntivi(Login)
            ' The component's extra parameters in dt_ordprz_dis_pa, matched by table key, are
            ' removed before the component row so that none are left pointing at a missing row.
            If Not fParam.EliminaParametriAgg(DBdata, DBdataTran, "dt_ordprz_dis_pa", FunzioniParametriAggiuntivi.keyType.ChiaveTabella, ComponenteDistinta.Chiave, 1) Then
                Throw New Exception("er_EliminaParametriAgg_dt_ordprz_dis_pa_" & ComponenteDistinta.Chiave)
            End If

            ' colPrel is replaced, not appended to, so any pick key left from the loop does not
            ' join the component's delete condition.
            colPrel = New Specialized.StringCollection
            colPrel.Add("CHIAVE=" & ComponenteDistinta.Chiave)

            ' The component row is deleted last, once all records that depend on it are gone, and
            ' exactly one row must be removed.
            If (Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_dis", colPrel, True) <> 1) Then
                Throw New Exception("er_EliminaDistitaOrdineProduzione")
            End If


            Return True

        Catch ex As Exception
            ' No rollback happens here, and the caller owning DBdataTran decides whether the
            ' partial writes are kept.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Quantita Distinta Ordine"


    ''' <summary>
    ''' Standalone version that opens a connection from Login.DBAziendaString, runs the
    ''' transactional overload inside its own transaction, and commits only if it succeeds.
    ''' </summary>
    Public Function AggiornaQuantitaPrelevataDistintaOrdnieProduzione(ByVal ChiaveDistinta As Integer, _
                                                                     ByVal QuantitaPrelevataDaSommare As Decimal) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, ChiaveDistinta, QuantitaPrelevataDaSommare) = False Then
                Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The rollback runs only if BeginTransaction was reached, and the Finally block closes
            ' the connection on every path.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reloads the row so that the increment is applied to the values stored now, not to values the
    ''' caller may hold.
    ''' </summary>
    Public Function AggiornaQuantitaPrelevataDistintaOrdnieProduzione(ByRef DBdata As Odbc.OdbcConnection, _
                                                                     ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                     ByVal ChiaveDistinta As Integer, _
                                                                     ByVal QuantitaPrelevataDaSommare As Decimal) As Boolean

        Try

            Dim DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveDistinta)
            If DistintaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinteOrdine")
            End If

            If Not AggiornaQuantitaPrelevataDistintaOrdnieProduzione(DBdata, DBdataTran, DistintaOrdine, QuantitaPrelevataDaSommare) Then
                Throw New Exception("er_AggiornaQuantitaPrelevataDistintaOrdnieProduzione_" & ChiaveDistinta)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Moves a quantity from committed to picked, using the values carried in Componente. For
    ''' example, with 3 picked and 7 committed, adding 5 gives 8 picked and 2 committed, while
    ''' adding 9 gives 12 picked and a committed quantity held at 0.
    ''' </summary>
    Public Function AggiornaQuantitaPrelevataDistintaOrdnieProduzione(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                      ByVal Componente As FunzioniOrdiniProduzione.DistintaOrdine, _
                                                                      ByVal QuantitaPrelevataDaSommare As Decimal) As Boolean

        Try

            Dim QuantitaFinale As Decimal = Componente.QuantitaPrelevata + QuantitaPrelevataDaSommare
            Dim QuantitaImpegnataFinale As Decimal = Componente.QuantitaImpegnata - QuantitaPrelevataDaSommare

            If QuantitaImpegnataFinale < 0 Then QuantitaImpegnataFinale = 0

            Dim colVal As New Specialized.StringCollection
            colVal.Add("CHIAVE=" & Componente.Chiave)

            ' The two columns are written by separate SetFlag calls, each of which must touch
            ' exactly one row. If the second fails, the first write remains in the transaction
            ' until the caller rolls it back.
            If (Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", QuantitaFinale, "QUANTITAPRELEVATA", colVal) <> 1) Then
                Throw New Exception("er_SetFlag_QUANTITAPRELEVATA_" & Componente.Chiave)
            End If

            If (Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", QuantitaImpegnataFinale, "QUANTITAIMPEGNATA", colVal) <> 1) Then
                Throw New Exception("er_SetFlag_QUANTITAIMPEGNATA_" & Componente.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same reload-then-delegate pattern as the picked-quantity update, so the delta is added to
    ''' the stored committed quantity.
    ''' </summary>
    Public Function AggiornaQuantitaImpegnataDistintaOrdnieProduzione(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                      ByVal ChiaveDistinta As Integer, _
                                                                      ByVal QuantitaImpegnataDaSommare As Decimal) As Boolean

        Try

            Dim DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveDistinta)
            If DistintaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinteOrdine")
            End If

            If Not AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBdata, DBdataTran, DistintaOrdine, QuantitaImpegnataDaSommare) Then
                Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & ChiaveDistinta)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds the delta to QuantitaImpegnata with no lower bound, unlike the picked update, so 4 plus
    ''' -6 writes -2.
    ''' </summary>
    Public Function AggiornaQuantitaImpegnataDistintaOrdnieProduzione(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                      ByVal Componente As FunzioniOrdiniProduzione.DistintaOrdine, _
                                                                      ByVal QuantitaImpegnataDaSommare As Decimal) As Boolean

        Try

            Dim QuantitaImpegnataFinale As Decimal = Componente.QuantitaImpegnata + QuantitaImpegnataDaSommare


            Dim colVal As New Specialized.StringCollection
            colVal.Add("CHIAVE=" & Componente.Chiave)


            If (Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", QuantitaImpegnataFinale, "QUANTITAIMPEGNATA", colVal) <> 1) Then
                Throw New Exception("er_SetFlag_QUANTITAIMPEGNATA_" & Componente.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row and has the committed quantity recomputed from lot picks, not incremented.
    ''' </summary>
    Public Function SettaQtaImpDistintaProdDaPrelLotti(ByRef DBdata As Odbc.OdbcConnection, _
                                                          ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                          ByVal ChiaveDistinta As Integer) As Boolean

        Try

            Dim DistintaOrdine As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveDistinta)
            If DistintaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinteOrdine")
            End If

            If Not SettaQtaImpDistintaProdDaPrelLotti(DBdata, DBdataTran, DistintaOrdine) Then
                Throw New Exception("er_SettaQtaImpDistintaProdDaPrelLotti_" & ChiaveDistinta)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces QUANTITAIMPEGNATA with the total of open lot picks for this component in the
    ''' transit warehouse. For example, open picks of 2 and 3 give 5, and with no matching picks
    ''' COALESCE yields 0.
    ''' </summary>
    Public Function SettaQtaImpDistintaProdDaPrelLotti(ByRef DBdata As Odbc.OdbcConnection, _
                                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                                      ByVal Componente As FunzioniOrdiniProduzione.DistintaOrdine) As Boolean

        Try

            Dim MagazzinoTransito As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                MagazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If

            ' A pick counts when its company is the current one or is null or empty, and when its
            ' STATO is null or empty.
            Dim sql As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_lotti_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            sql &= " AND MAGAZZINO=? AND CHIAVEDESTINAZIONE=" & Componente.Chiave
            sql &= " AND TIPODESTINAZIONE='II' "

            Dim dbCMD As Odbc.OdbcCommand
            ' A Nothing transaction is accepted here, and the command is then built on the
            ' connection alone.
            If DBdataTran Is Nothing Then
                dbCMD = New Odbc.OdbcCommand(sql, DBdata)
            Else
                dbCMD = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' Parameters are added in the order of the ? marks, company first and warehouse
            ' second.
            dbCMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            dbCMD.Parameters.AddWithValue("MAGAZZINO", MagazzinoTransito & "")
            ' The scalar is converted implicitly to Decimal, and COALESCE ensures a number comes
            ' back even when no rows match.
            Dim QtaImpegnataDaPrelLotti As Decimal = dbCMD.ExecuteScalar

            Dim colVal As New Specialized.StringCollection
            colVal.Add("CHIAVE=" & Componente.Chiave)


            If (Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", QtaImpegnataDaPrelLotti, "QUANTITAIMPEGNATA", colVal) <> 1) Then
                Throw New Exception("er_SetFlag_QUANTITAIMPEGNATA_" & Componente.Chiave)
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Standalone settle that opens two connections on the same connection string: DBdata carries
    ''' the transaction for writes and dbDataRead has none. Both are closed in Finally.
    ''' </summary>
    Public Function SaldaComponenteDistintaOrdineProduzione(ByVal ChiaveComponente As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            If SaldaComponenteDistintaOrdineProduzione(dbDataRead, DBdata, DBdataTran, ChiaveComponente) = False Then
                Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True


        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads the component row by key, and a key of zero or less counts as not found before the
    ''' settle is delegated.
    ''' </summary>
    Public Function SaldaComponenteDistintaOrdineProduzione(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponente As Integer) As Boolean
        Try
            'recupero la riga della distinta di produzione

            Dim Componente As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveComponente)
            If Componente.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta")
            End If

            If Not SaldaComponenteDistintaOrdineProduzione(dbDataRead, DBdata, DBdataTran, Componente) Then
                Throw New Exception("er_SaldaComponenteDistintaOrdineProduzione")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Settles a component: it releases the committed stock not yet picked, removes commitment
    ''' picks for traceable products, and marks the row with SALDARIGADISTINTA. For example, with a
    ''' Quantita of 10 and 6 picked it releases 4, while a fully picked or over-picked row releases
    ''' nothing.
    ''' </summary>
    Public Function SaldaComponenteDistintaOrdineProduzione(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Componente As FunzioniOrdiniProduzione.DistintaOrdine) As Boolean

        Try


            If Componente.Quantita > Componente.QuantitaPrelevata Then
                'scarico la giacenetta impegnata
                Dim _magazzino As New FunzioniMagazzino(Login)
                Dim qtaResidua As Decimal = Componente.Quantita - Componente.QuantitaPrelevata
                ' Only the unpicked remainder is released here, unlike deletion, which releases
                ' the whole Quantita.
                If Not _magazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Componente.Magazzino, Componente.CodiceProdotto, -qtaResidua, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerProduzione, False, 0) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            'elimino eventuali prelievi fatti nell'impegno al salvataggio
            Dim fProd As New FunzioniProdotti(Login)
            'verifichiamo se è tracciabile. Si perchè se il conto lavoro avviene scaricando dalla commessa non inseriamo prelievi in ordini prod ma solo movimenti di report e poi scarichi
            Dim fContQual As FunzioniProdotti.ParametriControlloQualita = fProd.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, Componente.CodiceProdotto)
            If fContQual.Tracciabilita Then
                Dim magazzinoTransito As String = ""
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").TRIM <> "" Then
                    magazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
                Else
                    Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                End If

                Dim fContrQual As New FunzioniControlloQualita(Login)
                'elimino i prelievi di impegno su prodotti (devo eliminare xk li ho inseriti al salvataggio)
                Dim listaPrel As ArrayList
                ' Only commitment picks in the transit warehouse are removed, while transfer picks
                ' and their movements stay in place.
                listaPrel = fContrQual.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno, Componente.Chiave, magazzinoTransito, 0)
                For Each prelievoRow As FunzioniControlloQualita.Prelievo In listaPrel
                    'e su mov mag quelli che c'erano prima
                    If Not fContrQual.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, prelievoRow.Chiave, True) Then
                        Throw New Exception("er_EliminaPrelievo")
                    End If
                Next
            End If

            Dim stringCollection As Specialized.StringCollection = New Specialized.StringCollection()
            stringCollection.Add("CHIAVE=" & Componente.Chiave)
            ' Writes the text "true" into SALDARIGADISTINTA, and exactly one row must be updated.
            If (Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz_dis", "true", "SALDARIGADISTINTA", stringCollection) <> 1) Then
                Throw New Exception("er_dt_ordiniproduzione_distinte")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Standalone reopen that uses a single transactional connection, commits on success, and rolls
    ''' back and closes on failure.
    ''' </summary>
    Public Function RiapriComponenteDistintaOrdineProduzione(ByVal ChiaveComponente As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If RiapriComponenteDistintaOrdineProduzione(DBdata, DBdataTran, ChiaveComponente) = False Then
                Throw New Exception("er_RiapriComponenteDistintaOrdineProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the component row and hands the loaded DistintaOrdine to the overload of the same name
    ''' that takes it.
    ''' </summary>
    Public Function RiapriComponenteDistintaOrdineProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveComponente As Integer) As Boolean
        Try

            Dim Componente As FunzioniOrdiniProduzione.DistintaOrdine = RecuperaDistinta(DBdata, DBdataTran, ChiaveComponente)
            If Componente.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta")
            End If

            If Not RiapriComponenteDistintaOrdineProduzione(DBdata, DBdataTran, Componente) Then
                Throw New Exception("er_RiapriComponenteDistintaOrdineProduzione")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

End Class
