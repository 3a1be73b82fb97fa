' Keeps the closed flag and the progress state of purchase order rows in step with delivery notes,
' invoices, linked requests and warehouse stock. SaldaRigaOrdineAcquisto closes a row and
' RiapriRigaOrdineAcquisto reopens it. Both set the SALDARIGAORDINE flag first, then recompute
' delivery progress (aggAvanzBolleRigaOrdAcq), then move the row's undelivered quantity, and
' finish with invoicing progress (aggAvanzFattRigaOrdAcq). The overloads without a connection open
' their own transaction, commit it, and roll it back on any failure. The overloads that take a
' connection run inside the caller's transaction and report failure by logging and returning
' False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniRichieste
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniCommenti
Partial Public Class FunzioniOrdiniAcquisto

#Region "Metodi pubblici"

    ''' <summary>
    ''' Works on the objRigaOrigine values the caller loaded; the row is not reloaded here, so
    ''' Quantita and QuantitaRicevuta must be current. A final call to aggAvanzFattRigaOrdAcq with
    ''' True refreshes the order head's invoicing and delivery status even when
    ''' AggiornaAvanzamentoBollettazioneTesta is False.
    ''' </summary>
    Public Function SaldaRigaOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal objRigaOrigine As RigaOrdineAcquisto, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        Try
            Dim objSwKeys As New Specialized.StringCollection
            objSwKeys.Add("CHIAVE=" & objRigaOrigine.Chiave)
            ' SetFlag must report exactly one affected row; zero or several rows for the key
            ' aborts. The flag is written before the recomputations below because they reload the
            ' row and read SaldaRigaOrdine from the database to force the 'C' status.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", "true", "SALDARIGAORDINE", objSwKeys) <> 1 Then Throw New Exception("er_SaldaRigaOrdineAcquisto")

            ' Rows of any other TipoRiga only get the flag and the invoicing recomputation, with
            ' no delivery, request or stock changes.
            If objRigaOrigine.TipoRiga = TipoRigaCicloAttivo.Normale OrElse objRigaOrigine.TipoRiga = TipoRigaCicloAttivo.AddebitoAccredito Then
                If Not aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, objRigaOrigine.Chiave, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & objRigaOrigine.Chiave)

                If objRigaOrigine.TipoRiga = TipoRigaCicloAttivo.Normale Then
                    ' This is the quantity that will now never arrive. For example, 10 ordered and
                    ' 7 received gives 3, which is released from the linked requests and removed
                    ' from on-order stock.
                    Dim dQtaScarico As Double = objRigaOrigine.Quantita - objRigaOrigine.QuantitaRicevuta
                    Dim objFr As New FunzioniRichieste(Login)
                    Dim ObjColl As ArrayList = objFr.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, objRigaOrigine.Chiave, objRigaOrigine.ChiaveOrdine, TipoOrdine.Acquisto)
                    For Each oZ As RichiestaRigaOrdineLegame In ObjColl
                        ' Each request linked to this order row gets the undelivered quantity with
                        ' the True flag; RiapriRigaOrdineAcquisto reverses this with the negated
                        ' quantity and False.
                        If Not objFr.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, oZ.ChiaveRichiesta, dQtaScarico, 0, TipoOrdine.Acquisto, True, -1, False, False, False) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                    Next
                    '
                    ' scarico della quantita non ricevuta dal conto ordinato magazzino
                    Dim objMg As FunzioniMagazzino = New FunzioniMagazzino(Login)
                    ' The quantity is negated so the warehouse's on-order stock (InOrdineAcquisto)
                    ' drops by what is no longer expected.
                    If Not objMg.AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRigaOrigine.Magazzino, objRigaOrigine.Prodotto, -dQtaScarico, TipologiaGiacenza.InOrdineAcquisto, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            ' Riallineo l'eventuale qta gia fatturata
            If Not aggAvanzFattRigaOrdAcq(DBdata, DBdataTran, objRigaOrigine.Chiave, True) Then Throw New Exception("er_aggAvanzFattRigaOrdAcq_" & objRigaOrigine.Chiave)

            ' Any failure above throws, is logged here, and returns False, so the caller's
            ' transaction can be rolled back.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns the connection and transaction, so the whole reopening commits or rolls back as one
    ''' unit.
    ''' </summary>
    Public Function RiapriRigaOrdineAcquisto(ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        Dim myDB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            myDB.ConnectionString = Login.DBAziendaString
            myDB.Open()
            DBTran = myDB.BeginTransaction
            ' The inner overload returns False instead of throwing, so its result is turned into
            ' an exception to reach the rollback.
            If Not RiapriRigaOrdineAcquisto(myDB, DBTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_RiapriRigaOrdineAcquisto")
            DBTran.Commit()
            myDB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing if opening the connection failed, so there is nothing to
            ' roll back then.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            ' Covers the failure paths; on success the connection is already closed before Return.
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mirror of SaldaRigaOrdineAcquisto, but it loads the row itself by key. The undo is exact
    ''' only if QuantitaRicevuta has not changed since the row was closed.
    ''' </summary>
    Public Function RiapriRigaOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        Try
            Dim objRigaOrd As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRiga, True, ModalitaRestituzioneNota.Html)
            ' A key of zero or less on the loaded row is taken as row not found.
            If objRigaOrd.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")
            Dim objSwKeys As New Specialized.StringCollection
            objSwKeys.Add("CHIAVE=" & ChiaveRiga)
            ' Clearing the flag first lets the following recomputation derive 'P' or 'N' instead
            ' of the forced 'C'.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordacq_rows", "false", "SALDARIGAORDINE", objSwKeys) <> 1 Then Throw New Exception("er_RiapriRigaOrdineAcquistoo")

            If objRigaOrd.TipoRiga = TipoRigaCicloAttivo.Normale OrElse objRigaOrd.TipoRiga = TipoRigaCicloAttivo.AddebitoAccredito Then

                If Not aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & ChiaveRiga)

                If objRigaOrd.TipoRiga = TipoRigaCicloAttivo.Normale Then
                    ' Computed from the values loaded before the recomputation above, the same way
                    ' the closing step computed it. For example, with 10 ordered and 7 received, 3
                    ' goes back on order.
                    Dim dQtaScarico As Double = objRigaOrd.Quantita - objRigaOrd.QuantitaRicevuta
                    Dim objFr As New FunzioniRichieste(Login)
                    Dim ObjColl As ArrayList = objFr.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, objRigaOrd.ChiaveOrdine, TipoOrdine.Acquisto)
                    For Each oZ As RichiestaRigaOrdineLegame In ObjColl
                        ' The negated quantity with False reverses the adjustment made on the
                        ' requests when the row was closed.
                        If Not objFr.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, oZ.ChiaveRichiesta, -dQtaScarico, 0, TipoOrdine.Acquisto, False, -1, False, False, False) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                    Next
                    ' reiscarico della quantita non ricevuta dal conto ordinato magazzino
                    Dim objMg As FunzioniMagazzino = New FunzioniMagazzino(Login)
                    ' A positive quantity here puts the undelivered part back into on-order stock.
                    If Not objMg.AggiornaGiacenzaProdotto(DBdata, DBdataTran, objRigaOrd.Magazzino, objRigaOrd.Prodotto, dQtaScarico, TipologiaGiacenza.InOrdineAcquisto, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If

            End If

            ' Called last because, for service causals, it also writes AVANZAMETOBOLLETTAZIONE, so
            ' its delivery status is the one that remains.
            If Not aggAvanzFattRigaOrdAcq(DBdata, DBdataTran, ChiaveRiga, True) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneRigaOrdineAcquisto_" & objRigaOrd.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------
    Public Function aggAvanzBolleRigaOrdAcq(kRigaOrdAcq As Integer, aggAvanzBolleOrdAcq As Boolean) As Boolean

        ' Stand-alone entry point that wraps the delivery recomputation for one row in its own
        ' transaction.
        Dim myDB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try

            myDB.ConnectionString = Login.DBAziendaString
            myDB.Open()
            DBTran = myDB.BeginTransaction

            If Not aggAvanzBolleRigaOrdAcq(myDB, DBTran, kRigaOrdAcq, aggAvanzBolleOrdAcq) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & kRigaOrdAcq)
            DBTran.Commit()
            myDB.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function
    '-------------------------------------------------------------------------
    Public Function aggAvanzBolleRigaOrdAcq(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, kRigaOrdAcq As Integer, aggAvanzBolleOrdAcq As Boolean) As Boolean

        Try

            ' Loads the row to find its causale; an empty or blank causale code aborts, because
            ' the branch chosen below depends on its type.
            Dim objRigaOrdAcq_Ori As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(dbData, dbDataTran, kRigaOrdAcq, False, ModalitaRestituzioneNota.TextBox)
            If objRigaOrdAcq_Ori.Chiave <= 0 Then Throw New Exception("er_objRigaOrdAcq_Ori_" & kRigaOrdAcq)

            Dim objex As New FunzioniAnagrafiche(Login)
            Dim ObjCausale As CausaleAcquisto = objex.RecuperaCausaleAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.Causale)
            If If(ObjCausale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & objRigaOrdAcq_Ori.Causale)

            If Not aggAvanzBolleRigaOrdAcq(dbData, dbDataTran, objRigaOrdAcq_Ori, aggAvanzBolleOrdAcq, ObjCausale) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & kRigaOrdAcq)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used when the caller already holds the causale; only the row is reloaded, so the stored
    ''' SaldaRigaOrdine and quantities are used.
    ''' </summary>
    Public Function aggAvanzBolleRigaOrdAcq(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, kRigaOrdAcq As Integer, aggAvanzBolleOrdAcq As Boolean, ObjCausale As CausaleAcquisto) As Boolean
        Try

            Dim objRigaOrdAcq_Ori As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(dbData, dbDataTran, kRigaOrdAcq, False, ModalitaRestituzioneNota.TextBox)
            If objRigaOrdAcq_Ori.Chiave <= 0 Then Throw New Exception("er_objRigaOrdAcq_Ori_" & kRigaOrdAcq)

            If Not aggAvanzBolleRigaOrdAcq(dbData, dbDataTran, objRigaOrdAcq_Ori, aggAvanzBolleOrdAcq, ObjCausale) Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & kRigaOrdAcq)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets AVANZAMETOBOLLETTAZIONE on the row to C (complete), P (partial) or N (none) with a rule
    ''' chosen by the causale type. It then optionally refreshes the order head. A computed total
    ''' below zero matches no status branch, so the status columns are left unchanged.
    ''' </summary>
    Public Function aggAvanzBolleRigaOrdAcq(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, objRigaOrdAcq_Ori As RigaOrdineAcquisto, aggAvanzBolleOrdAcq As Boolean, ObjCausale As CausaleAcquisto) As Boolean
        Try
            ' Purchase programme rows are measured by the quantity already placed on the order
            ' rows that point back to them through CHIAVERIGAPRGORI.
            If ObjCausale.TipoCausale = TipoCausaleAcquisto.ProgrammaAcquisti Then
                '   Aggiornamento tramite lo stato riga ordine di cliente 
                '   Lo stato sarà completo solo quando tutti i residui saranno stati ordinati
                '   Parziale se e' residuo
                Dim QtaConfermataRighePrg As Decimal = 0
                Dim sSql As String
                ' Because of GROUP BY, no child rows means no result row. ExecuteScalar then gives
                ' Nothing, and the confirmed quantity stays 0.
                sSql = "SELECT COALESCE(SUM(QUANTITA), 0) AS QUANTITA FROM dt_ordacq_rows WHERE CHIAVERIGAPRGORI=" & objRigaOrdAcq_Ori.Chiave & " GROUP BY CHIAVERIGAPRGORI"
                Dim cmd As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)
                Dim objTmp As Object = cmd.ExecuteScalar
                If objTmp IsNot DBNull.Value AndAlso objTmp IsNot Nothing Then QtaConfermataRighePrg = Decimal.Parse(objTmp)


                sSql = "UPDATE dt_ordacq_rows"
                sSql += " SET"
                ' For example, a programme row of 100 with children summing 40 gets 'P' on both
                ' statuses and AVANQTACONFPRG=40.
                If QtaConfermataRighePrg >= objRigaOrdAcq_Ori.Quantita Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C'," ' Da confermare in funzione di evasione righe prg
                    sSql += " AVANZAMETOFATTURAZIONE='C'," ' Gestito in aggAvanzFattRigaOrdAcq
                ElseIf objRigaOrdAcq_Ori.AvanQtaConfPrg = QtaConfermataRighePrg AndAlso objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C'," ' Da confermare in funzione di evasione righe prg
                    sSql += " AVANZAMETOFATTURAZIONE='C'," ' Gestito in aggAvanzFattRigaOrdAcq
                ElseIf QtaConfermataRighePrg > 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='P',"
                    sSql += " AVANZAMETOFATTURAZIONE='P',"
                ElseIf QtaConfermataRighePrg = 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='N',"
                    sSql += " AVANZAMETOFATTURAZIONE='N',"
                End If
                ' Values are rounded and any comma is turned into a dot, so the SQL literal uses a
                ' dot decimal separator whatever the current culture.
                sSql += " AVANQTACONFPRG=" & Math.Round(QtaConfermataRighePrg, 6).ToString.Replace(",", ".")
                sSql += " WHERE CHIAVE=" & objRigaOrdAcq_Ori.Chiave
                cmd = New Odbc.OdbcCommand(sSql, dbData, dbDataTran)
                If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & objRigaOrdAcq_Ori.Chiave)

            ElseIf ObjCausale.TipoCausale = TipoCausaleAcquisto.FornitoreServizi Then
                ' For service causals, receipt mirrors invoicing: the status follows
                ' QuantitaEvasa, and QUANTITAEVASA and VALOREFATTURATO are copied into the
                ' received fields. These values are the ones stored by the last
                ' aggAvanzFattRigaOrdAcq run.
                Dim sSql As String
                sSql = "UPDATE dt_ordacq_rows"
                sSql += " SET"
                '
                ' Aggiornamento tramite causale ricezione roght nb non dobbiamo togliere ,
                '
                If objRigaOrdAcq_Ori.QuantitaEvasa >= CDbl(objRigaOrdAcq_Ori.Quantita) OrElse objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C',"
                ElseIf objRigaOrdAcq_Ori.QuantitaEvasa > 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='P',"
                ElseIf objRigaOrdAcq_Ori.QuantitaEvasa = 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='N',"
                End If
                sSql += " QUANTITARICEVUTA=" & Math.Round(objRigaOrdAcq_Ori.QuantitaEvasa, 6).ToString.Replace(",", ".") & ","
                sSql += " VALOREBOLLETTATO=" & Math.Round(objRigaOrdAcq_Ori.ValoreFatturato, 4).ToString.Replace(",", ".")

                sSql += " WHERE CHIAVE=" & objRigaOrdAcq_Ori.Chiave
                Dim cmd As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)

                If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & objRigaOrdAcq_Ori.Chiave)

            Else
                ' da DDTFornitore altrimenti
                Dim dQtaTot As Decimal = 0
                Dim dVaTot As Decimal = 0
                Dim dMaxData As Integer = 0
                ' A Prebolla order counts only delivery notes with Prebolla causals; any other
                ' order counts only notes whose causal is not Prebolla.
                Dim bPreBolla As Boolean = ObjCausale.TipoCausale = TipoCausaleAcquisto.Prebolla
                Dim sSql As String
                ' The aggregate query always returns one row, with zeros when no delivery note
                ' matches. MAXDATA is the latest DATADDT and is read as an Integer.
                sSql = "SELECT COALESCE(SUM(QUANTITA), 0) AS QTATOT,COALESCE(SUM(PREZZOINVALUTA*QUANTITA), 0) AS VATOT,COALESCE(MAX(DATADDT), 0) AS MAXDATA FROM dt_ddtfor_rows WHERE TIPOORDINE='A' AND CHIAVERIGAORDINE=" & objRigaOrdAcq_Ori.Chiave & " AND CAUSALE IN (" &
                       "       SELECT CODICE FROM an_causaliacq" &
                       "       WHERE TIPOCAUSALE " & If(bPreBolla, "=", "<>") & "'" & TIPI_CAUSALI_ACQUISTO(TipoCausaleAcquisto.Prebolla) & "' )"
                Dim cmd1 As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)
                Dim reader As Odbc.OdbcDataReader = cmd1.ExecuteReader
                While reader.Read
                    dQtaTot = reader("QTATOT")
                    dVaTot = reader("VATOT")
                    dMaxData = reader("MAXDATA")
                End While
                reader.Close()

                sSql = "UPDATE dt_ordacq_rows"
                sSql += " SET"
                ' Reaching the ordered quantity or having the row closed both give 'C'. For
                ' example, with 10 ordered, delivered totals of 0, 4 and 10 give N, P and C.
                If dQtaTot >= objRigaOrdAcq_Ori.Quantita OrElse objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C',"
                ElseIf objRigaOrdAcq_Ori.QuantitaRicevuta = CDbl(dQtaTot) AndAlso objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C',"
                ElseIf dQtaTot > 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='P',"
                ElseIf dQtaTot = 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='N',"
                End If
                ' The received quantity, delivered value (price times quantity) and latest note
                ' date are all rewritten from the totals, so repeated runs give the same result.
                sSql += " QUANTITARICEVUTA=" & Math.Round(dQtaTot, 6).ToString.Replace(",", ".") & ","
                sSql += " VALOREBOLLETTATO=" & Math.Round(dVaTot, 4).ToString.Replace(",", ".") & ","
                sSql += " DATAARRIVOEFFETTIVO=" & dMaxData

                sSql += " WHERE CHIAVE=" & objRigaOrdAcq_Ori.Chiave
                Dim cmd As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)

                If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_aggAvanzBolleRigaOrdAcq_" & objRigaOrdAcq_Ori.Chiave)

            End If

            ' aggiorno il Flag di Bollettaizone su tester
            If aggAvanzBolleOrdAcq Then
                ' Only the head's delivery status is refreshed, unless the causale is a purchase
                ' programme.
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto_" & objRigaOrdAcq_Ori.ChiaveOrdine)
                ' E anche fatturazione in quanto causale = ProgrammaAcquisti
                If ObjCausale.TipoCausale = TipoCausaleAcquisto.ProgrammaAcquisti Then
                    ' The programme branch also wrote the row's invoicing status, so the head's
                    ' invoicing status is refreshed as well.
                    If Not AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto_" & objRigaOrdAcq_Ori.ChiaveOrdine)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------
    Public Function aggAvanzFattRigaOrdAcq(kRigaOrdAcq As Integer, aggAvanzFattOrdAcq As Boolean) As Boolean
        ' Stand-alone entry point that wraps the invoicing recomputation for one row in its own
        ' transaction.
        Dim myDB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try

            myDB.ConnectionString = Login.DBAziendaString
            myDB.Open()
            DBTran = myDB.BeginTransaction

            If Not aggAvanzFattRigaOrdAcq(myDB, DBTran, kRigaOrdAcq, aggAvanzFattOrdAcq) Then Throw New Exception("er_aggAvanzFattRigaOrdAcq_" & kRigaOrdAcq)
            DBTran.Commit()
            myDB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If myDB.State <> ConnectionState.Closed Then myDB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sums the supplier invoice lines bound to this order row and stores QUANTITAEVASA,
    ''' VALOREFATTURATO and the invoicing status. For service causals it also sets the delivery
    ''' status. With aggAvanzFattOrdAcq it then refreshes both head statuses.
    ''' </summary>
    Public Function aggAvanzFattRigaOrdAcq(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, kRigaOrdAcq As Integer, aggAvanzFattOrdAcq As Boolean) As Boolean
        Try

            Dim objRigaOrdAcq_Ori As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(dbData, dbDataTran, kRigaOrdAcq, False, ModalitaRestituzioneNota.Html)
            If objRigaOrdAcq_Ori.Chiave <= 0 Then Throw New Exception("er_objRigaOrdAcq_Ori_" & kRigaOrdAcq)

            Dim objex As New FunzioniAnagrafiche(Login)
            Dim ObjCausale As CausaleAcquisto = objex.RecuperaCausaleAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.Causale)
            ' Unlike the delivery path, the code is not trimmed, so a code of only spaces passes
            ' this check.
            If If(ObjCausale.Codice, "") = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & objRigaOrdAcq_Ori.Causale)
            Dim dQtaTot As Decimal = 0
            Dim dVaTot As Decimal = 0
            ' Only invoice lines of purchase orders (TIPOORDINE='A') count. The value is invoice
            ' price times quantity, and both sums are 0 when no line exists.
            Dim sSql As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QTATOT,COALESCE(SUM(PREZZOINVALUTAFATTURA*QUANTITA),0) AS VATOT FROM dt_fatfor_rows where TIPOORDINE='A' AND CHIAVERIGAORDINE=" & objRigaOrdAcq_Ori.Chiave
            Dim cmd1 As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)
            Dim reader As Odbc.OdbcDataReader = cmd1.ExecuteReader
            While reader.Read
                dQtaTot = reader("QTATOT")
                dVaTot = reader("VATOT")
            End While
            reader.Close()
            sSql = "UPDATE dt_ordacq_rows"
            sSql += " SET"
            If ObjCausale.TipoCausale = TipoCausaleAcquisto.FornitoreServizi OrElse ObjCausale.TipoCausale = TipoCausaleAcquisto.NotaCredFornitoreServizi Then
                ' Service rows compare invoiced value with the discounted line value. For example,
                ' a discounted price of 10 with quantity 5 sets a target of 50, so 30 invoiced
                ' gives invoicing 'P' and delivery 'N', and 50 gives 'C' on both.
                If CDbl(dVaTot) >= CalcolaPrezzoScontatoRigaOrdine(objRigaOrdAcq_Ori) * CDbl(objRigaOrdAcq_Ori.Quantita) OrElse objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='C',"
                    sSql += " AVANZAMETOFATTURAZIONE='C',"
                ElseIf dVaTot > 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='N',"
                    sSql += " AVANZAMETOFATTURAZIONE='P',"
                ElseIf dVaTot = 0 Then
                    sSql += " AVANZAMETOBOLLETTAZIONE='N',"
                    sSql += " AVANZAMETOFATTURAZIONE='N',"
                End If
            Else
                ' For other causals only the invoicing status is set, and it is based on quantity.
                If dQtaTot >= objRigaOrdAcq_Ori.Quantita Then
                    sSql += " AVANZAMETOFATTURAZIONE='C',"
                Else
                    ' A closed row whose invoiced quantity equals what was received counts as
                    ' fully invoiced even below the ordered quantity.
                    If objRigaOrdAcq_Ori.QuantitaRicevuta = CDbl(dQtaTot) AndAlso objRigaOrdAcq_Ori.SaldaRigaOrdine Then
                        sSql += " AVANZAMETOFATTURAZIONE='C',"
                    Else
                        If dQtaTot > 0 Then
                            sSql += " AVANZAMETOFATTURAZIONE='P',"
                        ElseIf dQtaTot = 0 Then
                            sSql += " AVANZAMETOFATTURAZIONE='N',"
                        End If
                    End If
                End If
            End If

            ' QUANTITAEVASA written here is the value the service branch of
            ' aggAvanzBolleRigaOrdAcq later copies into the received quantity.
            sSql += " QUANTITAEVASA=" & Math.Round(dQtaTot, 6).ToString.Replace(",", ".") & ","
            sSql += " VALOREFATTURATO=" & Math.Round(dVaTot, 4).ToString.Replace(",", ".")

            sSql += " WHERE CHIAVE=" & objRigaOrdAcq_Ori.Chiave
            Dim cmd As New Odbc.OdbcCommand(sSql, dbData, dbDataTran)
            If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_aggAvanzFattRigaOrdAcq_" & objRigaOrdAcq_Ori.Chiave)

            If aggAvanzFattOrdAcq Then
                ' Invoicing is refreshed on the head before delivery, and each must succeed, or
                ' the whole call returns False.
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto_" & objRigaOrdAcq_Ori.ChiaveOrdine)

                If Not AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(dbData, dbDataTran, objRigaOrdAcq_Ori.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto_" & objRigaOrdAcq_Ori.ChiaveOrdine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
