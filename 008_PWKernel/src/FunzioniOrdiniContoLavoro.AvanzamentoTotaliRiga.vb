' Keeps the progress status and running totals of outsourced-work order lines in dt_ordter_rows in
' step with the documents that reference them, and prices those lines with cascading percentage
' discounts. Most operations come in pairs: a wrapper that opens its own ODBC connection, and
' usually a transaction, and an overload that works inside a connection and transaction supplied
' by the caller, so several updates can be committed together. The progress functions load the
' line and sum the linked rows of another table. They then pick a status letter (C, P or N), write
' the totals with an UPDATE that must touch exactly one row, and can then recompute the order
' header. Failures are logged and returned as False, zero or Nothing instead of being thrown, so
' callers must check the return value.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel.FunzioniSys.TipoAzienda
Imports TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Avanzamento bollettazione e fatturazione"

#Region "Righe"

    ''' <summary>
    ''' Recomputes the delivery progress of one line inside the caller's transaction, and the path
    ''' depends on the line's purchase causal. For ProgrammaAcquisti causals, the confirmed quantity
    ''' is the sum of order lines pointing back through CHIAVERIGAPRGORI, and both delivery and
    ''' invoice status are set. For other causals, quantity, value and latest date come from
    ''' supplier delivery-note rows. Returns False after logging, leaving rollback to the caller.
    ''' </summary>
    Function aggAvanzBolleRigaOrdTer(ByRef dbData As OdbcConnection, ByRef dbDataTran As System.Data.Odbc.OdbcTransaction, ByVal kRigaOrdTer As Integer, Optional ByVal aggAvanzBolleOrdTer As Boolean = True) As Boolean

        Try
            Dim objRigaOrdTer As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(dbData, dbDataTran, kRigaOrdTer, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the line was not found, and the message carries the
            ' requested key for the log.
            If objRigaOrdTer.Chiave <= 0 Then Throw New Exception("er_objRigaOrdTer_Ori_" & kRigaOrdTer)

            Dim myFunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
            Dim myFunzioniAnagrafiche As FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            Dim objCausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = myFunzioniAnagrafiche.RecuperaCausaleAcquisto(dbData, dbDataTran, objRigaOrdTer.Causale)
            ' An empty causal code means the lookup failed, and every later branch depends on
            ' TipoCausale, so processing stops here.
            If objCausaleAcquisto.Codice.Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & objRigaOrdTer.Causale)

            If objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then

                Dim QtaConf As Decimal = 0
                ' Sums the quantities of order lines generated from this program line. COALESCE
                ' turns "no such lines" into 0, which leads to status N below.
                Dim Query As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QUANTITA FROM dt_ordter_rows " & _
                                      "WHERE CHIAVERIGAPRGORI=" & kRigaOrdTer
                Dim dbCmd As OdbcCommand = New OdbcCommand(Query, dbData, dbDataTran)
                Dim dbReadObj As Object = dbCmd.ExecuteScalar()
                ' The guard keeps QtaConf at 0 if the driver returns no value instead of the
                ' coalesced zero.
                If dbReadObj IsNot DBNull.Value AndAlso dbReadObj IsNot Nothing Then QtaConf = Decimal.Parse(dbReadObj)

                Query = "UPDATE dt_ordter_rows SET"
                ' Example with Quantita 100: QtaConf 100 gives C. QtaConf 40 gives C if the stored
                ' AvanQtaConfPrg is also 40 and SaldaRigaOrdine is set, meaning the confirmed
                ' quantity is unchanged since the line was closed by hand; otherwise it gives P.
                ' QtaConf 0 gives N. A negative sum matches no branch, so only AVANQTACONFPRG is
                ' written.
                If QtaConf >= objRigaOrdTer.Quantita Then
                    'saldo automatico
                    Query &= " AVANZAMETOBOLLETTAZIONE='C',"
                    Query &= " AVANZAMETOFATTURAZIONE='C',"
                ElseIf objRigaOrdTer.AvanQtaConfPrg = QtaConf AndAlso objRigaOrdTer.SaldaRigaOrdine Then
                    'saldo manuale
                    Query &= " AVANZAMETOBOLLETTAZIONE='C',"
                    Query &= " AVANZAMETOFATTURAZIONE='C',"
                ElseIf QtaConf > 0 Then
                    'parziale
                    Query &= " AVANZAMETOBOLLETTAZIONE='P',"
                    Query &= " AVANZAMETOFATTURAZIONE='P',"
                ElseIf QtaConf = 0 Then
                    'non iniziata
                    Query &= " AVANZAMETOBOLLETTAZIONE='N',"
                    Query &= " AVANZAMETOFATTURAZIONE='N',"
                End If
                ' Each status branch ends with a comma, so this column must always follow.
                ' Rounding to 6 places and replacing a decimal comma with a dot keeps the literal
                ' valid SQL whatever the thread culture.
                Query &= " AVANQTACONFPRG=" & Math.Round(QtaConf, 6).ToString.Replace(",", ".")
                Query &= " WHERE CHIAVE=" & objRigaOrdTer.Chiave

                dbCmd = New OdbcCommand(Query, dbData, dbDataTran)
                ' Exactly one row must change, and zero means the key no longer exists.
                If dbCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_aggAvanzFattRigaOrdTer_" & objRigaOrdTer.Chiave)


                ' For each component row, the difference between what the confirmed quantity needs
                ' and what was already sent is passed on. Example: QtaConf 40, Coefficiente 2.5
                ' and QuantitaInviata 60 give +40 to the component update. The same amount with
                ' opposite sign, −100+60 = −40, goes to stock committed for outsourced work, but
                ' only when the component is not marked Recupero.
                For Each objDistintaRigaOrdTer As DistintaRigaOrdineContoLavoro In objRigaOrdTer.DistinteRiga

                    If Not AggiornaQuantitaDistintaRigaOrdineContoLavoro(dbData, dbDataTran, objDistintaRigaOrdTer.Chiave, QtaConf * objDistintaRigaOrdTer.Coefficiente - objDistintaRigaOrdTer.QuantitaInviata, 0, 0, False) Then Throw New Exception("er_AggiornaQuantitaDistintaRigaOrdineContoLavoro_" & objDistintaRigaOrdTer.Chiave)
                    If Not objDistintaRigaOrdTer.Recupero Then

                        If Not myFunzioniMagazzino.AggiornaGiacenzaProdotto(dbData, dbDataTran, objDistintaRigaOrdTer.Magazzino, objDistintaRigaOrdTer.Prodotto, -QtaConf * objDistintaRigaOrdTer.Coefficiente + objDistintaRigaOrdTer.QuantitaInviata, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    End If

                Next

            Else

                Dim QtaBoll As Decimal = 0
                Dim ValoreBollettato As Decimal = 0
                Dim PrimaBolla As Integer = 0
                ' When the line's own causal is of prebolla type, only delivery rows whose causal
                ' has that type are counted; otherwise those rows are excluded. The two kinds of
                ' document therefore never add up into one total.
                Dim HaPrebolla As Boolean = (objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla)
                ' Reads the total quantity, the total of quantity times currency price, and the
                ' latest DATADDT over rows tied to this 'C' line. With no rows, each aggregate
                ' falls back to 0.
                Dim Query As String = "SELECT COALESCE(SUM(QUANTITA),0) AS QTATOT," & _
                                      "COALESCE(SUM(PREZZOINVALUTA*QUANTITA),0) AS VATOT," & _
                                      "COALESCE(MAX(DATADDT),0) AS MAXDATA " & _
                                      "FROM dt_ddtfor_rows " & _
                                      "WHERE TIPOORDINE='C' AND CHIAVERIGAORDINE=" & objRigaOrdTer.Chiave & " " & _
                                      "AND CAUSALE IN ( " & _
                                      "       SELECT CODICE FROM an_causaliacq " & _
                                      "       WHERE TIPOCAUSALE " & If(HaPrebolla, "=", "<>") & "'" & FunzioniAnagrafiche.TIPI_CAUSALI_ACQUISTO(FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla) & "' " & _
                                      ")"
                Dim dbCmd As OdbcCommand = New OdbcCommand(Query, dbData, dbDataTran)
                Dim dbRead As OdbcDataReader = dbCmd.ExecuteReader()
                ' The aggregate query yields a single row, so the loop body runs once.
                While dbRead.Read
                    QtaBoll = dbRead("QTATOT")
                    ValoreBollettato = dbRead("VATOT")
                    PrimaBolla = dbRead("MAXDATA")
                End While
                dbRead.Close()

                Query = "UPDATE dt_ordter_rows SET"
                ' SaldaRigaOrdine alone is enough to close the delivery status here. Example with
                ' Quantita 100 and QtaBoll 30: the status is P when the flag is off and C when it
                ' is on.
                If QtaBoll >= objRigaOrdTer.Quantita OrElse objRigaOrdTer.SaldaRigaOrdine Then
                    'saldo automatico
                    Query &= " AVANZAMETOBOLLETTAZIONE='C',"
                ElseIf objRigaOrdTer.QuantitaRicevuta = QtaBoll AndAlso objRigaOrdTer.SaldaRigaOrdine Then
                    'saldo manuale
                    Query &= " AVANZAMETOBOLLETTAZIONE='C',"
                ElseIf QtaBoll > 0 Then
                    'parziale
                    Query &= " AVANZAMETOBOLLETTAZIONE='P',"
                ElseIf QtaBoll = 0 Then
                    'non iniziata
                    Query &= " AVANZAMETOBOLLETTAZIONE='N',"
                End If
                Query &= " QUANTITARICEVUTA=" & Math.Round(QtaBoll, 6).ToString.Replace(",", ".") & ","
                Query &= " VALOREBOLLETTATO=" & Math.Round(ValoreBollettato, 4).ToString.Replace(",", ".") & ","
                ' PrimaBolla holds the MAX of DATADDT, so the latest delivery-note date is
                ' written, or 0 when there are none.
                Query &= " DATAARRIVOEFFETTIVO=" & PrimaBolla
                Query &= " WHERE CHIAVE=" & objRigaOrdTer.Chiave

                dbCmd = New OdbcCommand(Query, dbData, dbDataTran)
                If dbCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_aggAvanzFattRigaOrdTer_" & objRigaOrdTer.Chiave)

            End If

            ' Passing False lets a caller that updates many lines recompute the header once at the
            ' end. Only the program branch changed invoice status, so only that branch refreshes
            ' the invoice header.
            If aggAvanzBolleOrdTer Then
                If Not AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(dbData, dbDataTran, objRigaOrdTer.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro_" & objRigaOrdTer.ChiaveOrdine)
                If objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then
                    If Not AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(dbData, dbDataTran, objRigaOrdTer.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro_" & objRigaOrdTer.ChiaveOrdine)
                End If
            End If

            Return True
        Catch ex As Exception
            ' The transaction is not touched here: the caller that owns it decides whether to roll
            ' back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'funzione che aggiorna avanzamento fatturazione riga ordine - parametro aggiuntivo aggAvanzFattOrdTer
    Function aggAvanzFattRigaOrdTer(ByVal kRigaOrdTer As Integer, ByVal aggAvanzFattOrdTer As Boolean) As Boolean

        ' Runs the invoice-progress overload in its own connection and transaction. It commits
        ' only when the overload returns True, and the Finally closes the connection on every
        ' path.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not aggAvanzFattRigaOrdTer(DBData, DBDataTran, kRigaOrdTer, aggAvanzFattOrdTer) Then Throw New Exception("er_aggAvanzFattRigaOrdAcq_" & kRigaOrdTer)

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recomputes the invoice progress of one line within the caller's transaction. It sums
    ''' quantity and quantity times invoice price over supplier invoice rows tied to this 'C' line,
    ''' then writes AVANZAMETOFATTURAZIONE, QUANTITAEVASA and VALOREFATTURATO.
    ''' </summary>
    Function aggAvanzFattRigaOrdTer(ByRef dbData As OdbcConnection, ByRef dbDataTran As System.Data.Odbc.OdbcTransaction, ByVal kRigaOrdTer As Integer, ByVal aggAvanzFattOrdTer As Boolean) As Boolean
        Try

            Dim objRigaOrdTer As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(dbData, dbDataTran, kRigaOrdTer, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)


            If objRigaOrdTer.Chiave <= 0 Then Throw New Exception("er_objRigaOrdTer_Ori_" & kRigaOrdTer)

            Dim Query As String
            Dim dbCmd As OdbcCommand
            Dim dbRead As OdbcDataReader

            Dim QtaFatt As Decimal = 0
            Dim ValoreFatturato As Decimal = 0
            Query = "SELECT COALESCE(SUM(QUANTITA),0) AS QTATOT," & _
                                  "COALESCE(SUM(PREZZOINVALUTAFATTURA*QUANTITA),0) AS VATOT " & _
                                  "FROM dt_fatfor_rows where TIPOORDINE='C' AND CHIAVERIGAORDINE=" & objRigaOrdTer.Chiave
            dbCmd = New OdbcCommand(Query, dbData, dbDataTran)
            dbRead = dbCmd.ExecuteReader
            While dbRead.Read
                QtaFatt = dbRead("QTATOT")
                ValoreFatturato = dbRead("VATOT")
            End While
            dbRead.Close()

            Query = "UPDATE dt_ordter_rows"
            Query &= " SET"
            ' Example with Quantita 50 and QtaFatt 20: the status is C when QuantitaRicevuta is 20
            ' and SaldaRigaOrdine is set, and P otherwise. A negative sum matches no branch, so
            ' only the totals are written.
            If QtaFatt >= objRigaOrdTer.Quantita Then
                'saldo automatico
                Query &= " AVANZAMETOFATTURAZIONE='C',"
            ElseIf objRigaOrdTer.QuantitaRicevuta = QtaFatt AndAlso objRigaOrdTer.SaldaRigaOrdine Then
                'saldo manuale
                Query &= " AVANZAMETOFATTURAZIONE='C',"
            ElseIf QtaFatt > 0 Then
                'parziale
                Query &= " AVANZAMETOFATTURAZIONE='P',"
            ElseIf QtaFatt = 0 Then
                'non iniziata
                Query &= " AVANZAMETOFATTURAZIONE='N',"
            End If
            Query &= " QUANTITAEVASA=" & Math.Round(QtaFatt, 6).ToString.Replace(",", ".") & ","
            Query &= " VALOREFATTURATO=" & Math.Round(ValoreFatturato, 4).ToString.Replace(",", ".")
            Query &= " WHERE CHIAVE=" & objRigaOrdTer.Chiave

            dbCmd = New OdbcCommand(Query, dbData, dbDataTran)
            If dbCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_aggAvanzFattRigaOrdTer_" & objRigaOrdTer.Chiave)

            ' The header is recomputed only on request, as in the delivery variant.
            If aggAvanzFattOrdTer Then
                If Not AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro(dbData, dbDataTran, objRigaOrdTer.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineContoLavoro" & objRigaOrdTer.ChiaveOrdine)
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Valore righe bollettato"

    'Questa funzione aggiorna il valore bollettato di una riga ordine con il valore del DDT di acquisto
    Function AggiornaValoreBollettatoRigaOrdineContoLavoro(ByVal ChiaveRigaOrdine As Integer, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean
        ' Wrapper that gives the value update its own transaction, committing on success and
        ' rolling back on failure.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaValoreBollettatoRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveRigaOrdine, QuantitaDDT, PrezzoDDT, PrezzoVecchioDDT) Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineContoLavoro")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'Questa funzione aggiorna il valore bollettato di una riga ordine fornitore con il valore del DDT di acquisto
    Function AggiornaValoreBollettatoRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean
        Try
            ' Loads the line by key and hands the object to the overload that does the arithmetic.
            Dim RigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")

            If Not AggiornaValoreBollettatoRigaOrdineContoLavoro(DBdata, DBdataTran, RigaOrdine, QuantitaDDT, PrezzoDDT, PrezzoVecchioDDT) Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineContoLavoro")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'Questa funzione aggiorna il valore bollettato di una riga ordine fornitore con il valore del DDT di acquisto
    Function AggiornaValoreBollettatoRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrdine As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean
        Try

            ' The stored value is adjusted incrementally rather than re-summed: the delivery-note
            ' row's old contribution is removed and the new one added at the same quantity.
            ' Example: 1000 − 10×5 + 10×6 = 1010. The caller must pass the price that was counted
            ' before, or the total drifts.
            Dim ValoreBollettato As Double = RigaOrdine.ValoreBollettato

            ValoreBollettato -= QuantitaDDT * PrezzoVecchioDDT
            ValoreBollettato += QuantitaDDT * PrezzoDDT

            Dim Query As String
            Query = "UPDATE dt_ordter_rows"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds ? placeholders by position, so the two AddWithValue calls below must stay
            ' in the same order as these placeholders; the parameter names are not used for
            ' matching.
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " VALOREBOLLETTATO=" & Math.Round(ValoreBollettato, 4).ToString.Replace(",", ".")
            Query &= " WHERE CHIAVE=" & RigaOrdine.Chiave

            Dim dbCmd As New OdbcCommand(Query, DBdata, DBdataTran)
            dbCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            dbCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            If dbCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineContoLavoro")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Calcolo totale ordine"

    ' Questa funzione calcola il totale dell'ordine fornitore , ed è utilizzata nel controllo fido
    Function CalcolaTotaleRigheOrdineContoLavoro(ByVal ChiaveOrdine As Integer) As Double

        ' Opens a connection without a transaction. A return of 0 can mean either an error or an
        ' order with no priced lines.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As Double = CalcolaTotaleRigheOrdineContoLavoro(DBData, Nothing, ChiaveOrdine)

            DBData.Close()

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ' Questa funzione calcola il totale dell'ordine fornitore , ed è utilizzata nel controllo fido
    Function CalcolaTotaleRigheOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Double
        Try

            ' Convenience overload that runs without a transaction by passing Nothing.
            Return CalcolaTotaleRigheOrdineContoLavoro(DBdata, Nothing, ChiaveOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ' Questa funzione calcola il totale dell'ordine fornitore , ed è utilizzata nel controllo fido
    Function CalcolaTotaleRigheOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Double

        Try

            ' Order total is the sum of Quantita times the discounted unit price over all lines
            ' whose TipoRiga is not 4. Example: quantity 10, price 20 and Sconto1 10 give 10 × 18
            ' = 180.
            Dim ImportoTotale As Double = 0
            Dim ElencoRighe As ArrayList = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

            For Each ObjRiga As RigaOrdineContoLavoro In ElencoRighe
                If ObjRiga.TipoRiga <> 4 Then ImportoTotale += (ObjRiga.Quantita * CalcolaPrezzoScontatoRigaOrdine(ObjRiga))
            Next

            Return ImportoTotale

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

#End Region

#Region "Calcolo prezzo scontato"

    'Funzione che calcola il prezzo scontato della riga ordine
    Function CalcolaPrezzoScontatoRigaOrdine(ByVal ChiaveRigaOrdine As Integer) As Double

        ' On an exception no value is assigned, so the function returns the Double default of 0.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ImportoScontato As Double = CalcolaPrezzoScontatoRigaOrdine(DBData, Nothing, ChiaveRigaOrdine)

            DBData.Close()

            Return ImportoScontato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    'Funzione che calcola il prezzo scontato della riga ordine
    Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Double

        Try

            ' The discounted price is read from the stored line's price and discount fields, not
            ' from any linked document.
            Dim RigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Dim ImportoScontato As Double = CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

            Return ImportoScontato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Function

    'Funzione che calcola il prezzo scontato della riga ordine
    Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Double

        Try

            ' Same as the transactional overload but without a transaction, and it also returns 0
            ' after logging a failure.
            Dim RigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, Nothing, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Function

    'Funzione che calcola il prezzo scontato della riga ordine
    Function CalcolaPrezzoScontatoRigaOrdine(ByVal RigaOrdine As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro) As Double

        Try

            ' Passes the line's price and its nine discount percentages to the numeric overload.
            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine.Prezzo,
                                                   RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5,
                                                   RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    'Funzione che calcola il prezzo scontato della riga ordine
    Function CalcolaPrezzoScontatoRigaOrdine(ByVal Prezzo As Decimal,
                                             ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal,
                                             ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal) As Double

        Try

            ' Discounts cascade: each percentage applies to the already-reduced value, not to the
            ' original price. Example: price 100 with discounts 10 and 5 gives 90, then 85.5, not
            ' 85. A zero price or zero discount is skipped, and a negative percentage raises the
            ' price.
            Dim valoreTemp As Double = Prezzo

            'Calcolo prezzo netto (scontato)
            If valoreTemp <> 0 Then
                If Sconto1 <> 0 Then valoreTemp -= (valoreTemp * Sconto1) / 100
                If Sconto2 <> 0 Then valoreTemp -= (valoreTemp * Sconto2) / 100
                If Sconto3 <> 0 Then valoreTemp -= (valoreTemp * Sconto3) / 100
                If Sconto4 <> 0 Then valoreTemp -= (valoreTemp * Sconto4) / 100
                If Sconto5 <> 0 Then valoreTemp -= (valoreTemp * Sconto5) / 100
                If Sconto6 <> 0 Then valoreTemp -= (valoreTemp * Sconto6) / 100
                If Sconto7 <> 0 Then valoreTemp -= (valoreTemp * Sconto7) / 100
                If Sconto8 <> 0 Then valoreTemp -= (valoreTemp * Sconto8) / 100
                If Sconto9 <> 0 Then valoreTemp -= (valoreTemp * Sconto9) / 100
            End If

            Return valoreTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

#End Region

    Function SlegaRigaOrdineContoLavoroAFaseProduzione(ByVal ChiaveRiga As Integer) As Boolean

        ' Wrapper that runs the unlink in its own transaction and commits when the overload
        ' succeeds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not SlegaRigaOrdineContoLavoroAFaseProduzione(DBData, DBDataTran, ChiaveRiga) Then Throw New Exception("er_SlegaRigaOrdineContoLavoroAFaseProduzione")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Function SlegaRigaOrdineContoLavoroAFaseProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean

        Try

            ' Clears both the production order key and the production phase key on the line, and
            ' stamps user, program and timestamp.
            Dim Query As String = "UPDATE dt_ordter_rows"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " CHIAVEORDINEPRODUZIONE=0,"
            Query &= " CHIAVEFASEPRODUZIONE=0"
            Query &= " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCmdUpdate As New OdbcCommand(Query, DBdata, DBdataTran)
            DBCmdUpdate.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            DBCmdUpdate.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            ' Only more than one affected row counts as an error. A missing key affects zero rows
            ' and still returns True.
            If DBCmdUpdate.ExecuteNonQuery > 1 Then Throw New Exception("er_SlegaRigaOrdineContoLavoroAFaseProduzione")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    Function RecuperaNoteRigaOrdine(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        ' Opens a connection without a transaction and returns the notes from the connection-based
        ' overload, or Nothing after logging a failure.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim ElencoNote As ArrayList = RecuperaNoteRigaOrdine(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)

            DBData.Close()

            Return ElencoNote

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

#End Region

End Class
