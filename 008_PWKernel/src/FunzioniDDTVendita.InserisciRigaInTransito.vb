' Creates sales DDT transit rows, either from an existing sales order line or from explicit
' values, over an ODBC connection to the company database named by Login.DBAziendaString. Each
' entry point has two forms. One opens its own connection and transaction, calls the transactional
' overload, and commits only on a positive result. The other works inside a connection and
' transaction the caller already holds. The order-based path reads the order line and header,
' multiplies the quantity by the sales-unit factor when the UTILIZZAUMVENDITA parameter is true,
' and inserts the row. It then either copies the order line's packaging details or recalculates
' the packaging group. Failures are logged with Utility.LogRecord and reported as -1 instead of
' being thrown.
Partial Public Class FunzioniDDTVendita

#Region " Variabili Private "

#End Region

#Region " Righe DDT "

    ''' <summary>
    ''' Self-contained entry point: everything the inner overload writes is committed together, or
    ''' rolled back when it returns zero or less.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransitoDaOrdine(ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal) As Integer

        Dim DBData As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch block can tell whether a transaction was ever begun, for
        ' example when Open fails.
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try

            ' ****************************************************************
            ' *** Connessione al DB.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' ****************************************************************
            ' *** Apertura della transazione.
            DBDataTran = DBData.BeginTransaction

            ' A positive result is the value the inner overload uses to attach packaging to the
            ' new transit row; -1 signals that it already logged a failure.
            Dim Esito As Integer = InserisciRigaDDTVenditaInTransitoDaOrdine(DBData, DBDataTran, ChiaveRigaOrdine, Quantita)

            ' Turning a non-positive result into an exception routes it through the rollback in
            ' the Catch block.
            If Esito <= 0 Then Throw New Exception("er_InserisciRigaDDTVenditaInTransitoDaOrdine")

            ' ****************************************************************
            ' *** Terminazione della transazione.
            DBDataTran.Commit()

            ' ****************************************************************
            ' *** Disconnessione dal db.
            DBData.Close()

            Return Esito

        Catch ex As Exception
            ' Undoes every insert made by the inner overload, so no partial row or packaging data
            ' survives.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Runs after both success and failure, closing the connection only if an exception
            ' left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Needs an open connection and an active transaction from the caller, and every query below
    ''' runs on them. This overload never commits or rolls back, so a -1 result leaves that decision
    ''' to the caller.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransitoDaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal Quantita As Decimal) As Integer

        Try

            Dim FunctionOrdVend As New FunzioniOrdiniVendita(Login)
            Dim FunctionProdotti As New FunzioniProdotti(Login)

            Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = FunctionOrdVend.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A non-positive key on the returned line is how a failed lookup is detected here.
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita")

            ' Defaults to the requested date, and the check below swaps in the confirmed date only
            ' when it is set, valid and different.
            Dim DataConsegna As Integer = RigaOrdine.DataConsegnaRichiesta

            ' Se l'ordine di vendita include la data di consegna confermata e diversa dalla data di consegna richiesta
            ' gli articoli vengono raggruppati ed evasi in base alla data confermata e non in base a quella richiesta.
            If RigaOrdine.DataConsegnaConfermata > 0 AndAlso Utility.IsDate(RigaOrdine.DataConsegnaConfermata) AndAlso RigaOrdine.DataConsegnaConfermata <> RigaOrdine.DataConsegnaRichiesta Then
                DataConsegna = RigaOrdine.DataConsegnaConfermata
            End If

            ' Recupera la testata dell'ordine per consocere il cliente di fatturazione.
            Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = FunctionOrdVend.RecuperaTestataOrdineVendita(DBdata, DBdataTran, RigaOrdine.ChiaveOrdine)
            ' The header supplies the alternative address and is checked the same way as the line.
            If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")

            ' *****************************************************************
            ' *** Vado a determinare la quantità movimentata in UM magazzino. ***
            ' *****************************************************************
            Dim QtaTmp As Decimal = Quantita

            ' The parameter must be present, non-blank and parse as a Boolean. A value such as
            ' "yes" makes Boolean.Parse throw, so the method ends in the Catch and returns -1.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")) Then
                ' Only product lines are converted, so other line types keep QtaTmp equal to
                ' Quantita.
                If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' Vado a leggere quale fattore di conversione tra UM prodotto e UM vendita.
                    Dim UMProdotto As FunzioniProdotti.UMProdotto = FunctionProdotti.RecuperaUMProdottoDaProdUM(RigaOrdine.Prodotto, RigaOrdine.UMVendita, True, 0)
                    ' A blank UM means no conversion exists for this product and sales unit. The
                    ' exception text carries both codes to identify the pair.
                    If (UMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaOrdine.Prodotto & "_" & RigaOrdine.UMVendita)

                    ' Example: Quantita 3 with a factor of 12 gives QtaTmp 36. Quantita stays in
                    ' the Quantita argument and QtaTmp fills the sales-quantity argument.
                    QtaTmp = QtaTmp * UMProdotto.Valore
                End If
            End If

            ' ****************************************************************
            ' *** Inserimento della riga in transito del DDT di vendita.
            Dim Esito As Integer = InserisciRigaDDTVenditaInTransito(DBdata, DBdataTran,
                                                                     TestataOrdine.Chiave,
                                                                     RigaOrdine.Chiave, 0, 0,
                                                                     RigaOrdine.TipoRiga, RigaOrdine.CausaleVendita, RigaOrdine.Magazzino,
                                                                     RigaOrdine.CodiceCliente, RigaOrdine.ClienteFatturazione, TestataOrdine.IndirizzoAlternativo,
                                                                     RigaOrdine.Valuta, DataConsegna,
                                                                     RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, Quantita,
                                                                     RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6,
                                                                     RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ScontoNC,
                                                                     RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceIva,
                                                                     RigaOrdine.Capozona, RigaOrdine.ProvvigioneCapozona,
                                                                     RigaOrdine.Agente, RigaOrdine.ProvvigioneAgente,
                                                                     RigaOrdine.Negozio, RigaOrdine.ProvvigioneNegozio,
                                                                     "", False, RigaOrdine.Promozione, RigaOrdine.DistintaBase,
                                                                     RigaOrdine.Coupon, RigaOrdine.Omaggio, False,
                                                                     RigaOrdine.DescrizioneProdotto, RigaOrdine.Commessa,
                                                                     RigaOrdine.UMVendita, QtaTmp, RigaOrdine.PrezzoVendita)

            ' Esito is kept as the new row's reference for the packaging steps below.
            If Esito <= 0 Then Throw New Exception("er_InserisciRigaDDTVenditaInTransito")

            ' Stays True unless at least one order packaging row is copied, which decides between
            ' copying and recalculating at the end.
            Dim RicalcolaGruppoImballi As Boolean = True

            ' ***********************************************************************
            ' *** Se la quantità movimenta interamente la riga                    ***
            ' *** valorizzo anche la tabella dettaglio imballi della riga di DDT  ***
            ' *** con quelle della tabella dettaglio imballi della riga d'ordine. ***
            If RigaOrdine.Chiave > 0 AndAlso RigaOrdine.Quantita = Quantita Then
                Dim QtaCompTotImb As Decimal = 0
                ' The packaging rows of the order line are read in the same transaction. Their
                ' order matters for the key assignment loop below.
                Dim ListaImballiOrd As ArrayList = FunctionOrdVend.RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaOrdine.Chiave)
                For Each DatoImballo As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballiOrd
                    ' Totalizzo la quantità assegnata degli imballi senza componenti.
                    If (DatoImballo.CodiceComponente & "").Trim = "" Then QtaCompTotImb += DatoImballo.QuantitaAssegnata
                Next
                ' Copying happens only when those rows cover exactly the moved quantity. With the
                ' 6 + 4 example, Quantita 10 copies them, while Quantita 7 falls through to the
                ' recalculation.
                If QtaCompTotImb = Quantita Then
                    ' LCV holds the ChiaveImballo of the previous order row, and LCVDDT the key
                    ' given to the transit packaging rows.
                    Dim LCV As Integer = 0 : Dim LCVDDT As Integer = 1
                    For Each DatoImballo As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballiOrd
                        ' Order rows with the same ChiaveImballo in a row share one LCVDDT. For
                        ' keys 5, 5 and 8, the query runs for the first and third rows only. A
                        ' first key of 0 skips the query and uses 1.
                        If LCV <> DatoImballo.ChiaveImballo Then
                            Dim SQLString As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ddtven_tran_imb"
                            Dim MyRSData As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                            ' The query runs inside the transaction, so it sees rows written
                            ' earlier in it. An empty result leaves LCVDDT at its current value.
                            Dim MaxID As String = MyRSData.ExecuteScalar & ""
                            If MaxID.Trim <> "" Then LCVDDT = Integer.Parse(MaxID) + 1
                        End If
                        Dim EsitoImballo As Integer = InserisciImballoRigaDDTInTransito_Dati(DBdata, DBdataTran, Esito, LCVDDT, DatoImballo.CodiceGruppoImballi,
                                                                                             DatoImballo.CodiceComponente, DatoImballo.Magazzino,
                                                                                             DatoImballo.UM, DatoImballo.QuantitaImballi,
                                                                                             DatoImballo.CapacitaImballo, DatoImballo.QuantitaAssegnata,
                                                                                             DatoImballo.ScaricoComponente, DatoImballo.MultiploArrotondamento,
                                                                                             DatoImballo.TipoComponente)
                        ' Any failed packaging insert aborts the whole method, leaving the caller
                        ' to discard the rows already written.
                        If EsitoImballo <= 0 Then Throw New Exception("er_InserisciImballoRigaDDTInTransito_Dati")

                        ' Once a row is copied, the later recalculation of the packaging group is
                        ' skipped.
                        RicalcolaGruppoImballi = False

                        LCV = DatoImballo.ChiaveImballo
                    Next

                    ' *** Aggiornamento de colli nella riga DDT in transito.
                    Dim EsitoColliInTransito As Boolean = AggiornaColliRigaDDTVenditaInTransito(DBdata, DBdataTran, Esito)
                    If Not EsitoColliInTransito Then Throw New Exception("er_AggiornaColliRigaDDTVenditaInTransito")
                End If
            End If

            ' ****************************************************************
            ' *** Se la quanità non movimenta totalmente la riga d'ordine
            ' *** Ricalcolo il gruppo imballi per le righe in transito del ddt.
            If RicalcolaGruppoImballi Then
                ' Runs for partial quantities, for packaging totals that don't match, and when no
                ' order packaging rows were copied.
                Dim EsitoRicalcGruppoImb As Boolean = RicalcolaGruppoImballiRigaDDTInTransito(DBdata, DBdataTran, Esito, True)
                If Not EsitoRicalcGruppoImb Then Throw New Exception("er_RicalcolaGruppoImballiRigaDDTInTransito")
            End If

            ' Returns the same value the row insert produced, so callers get the new row's
            ' reference.
            Return Esito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Does not roll back here, because the transaction belongs to the caller.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Self-contained form of the explicit-value insert: every field is supplied by the caller
    ''' instead of being read from an order line.
    ''' </summary>
    Public Function InserisciRigaDDTVenditaInTransito(ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer, ByVal ChiaveAllestimento As Integer, ByVal ChiaveRigaAllestimento As Integer,
                                                      ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CausaleVendita As String, ByVal Magazzino As String,
                                                      ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal IndirizzoAlternativo As String,
                                                      ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal CodiceProdotto As String, ByVal UnitaMisura As String,
                                                      ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal,
                                                      ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                                      ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal,
                                                      ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceIva As String, ByVal Capozona As String,
                                                      ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
                                                      ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Nota As String, ByVal RiportaNotaSuDDT As Boolean,
                                                      ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean,
                                                      ByVal RicalcolaImballoProdotto As Boolean, ByVal DescProdotto As String, ByVal Commessa As String,
                                                      ByVal UMVendita As String, ByVal QuantitaVEndita As Decimal, ByVal PrezzoVendita As Decimal)

        ' Vai Documentazione Metodo/Funzione.

        Dim DBData As New Odbc.OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds.
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            ' ****************************************************************
            ' *** Connessione al DB.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' ****************************************************************
            ' *** Apertura della transazione.
            DBDataTran = DBData.BeginTransaction

            ' All arguments are passed on unchanged, in the same order, to the overload that takes
            ' the connection and transaction.
            Dim Esito As Integer = InserisciRigaDDTVenditaInTransito(DBData, DBDataTran,
                                                                     ChiaveOrdineVendita, ChiaveRigaOrdineVendita, ChiaveAllestimento, ChiaveRigaAllestimento,
                                                                     TipoRiga, CausaleVendita, Magazzino, Intestatario, ClienteFatturazione, IndirizzoAlternativo,
                                                                     Valuta, DataConsegnaRichiesta, CodiceProdotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2,
                                                                     Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti,
                                                                     CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio,
                                                                     Nota, RiportaNotaSuDDT, Promozione, DistintaBase, Coupon, Omaggio, RicalcolaImballoProdotto,
                                                                     DescProdotto, Commessa, UMVendita, QuantitaVEndita, PrezzoVendita)

            ' A non-positive result becomes an exception, so the commit is skipped.
            If Esito <= 0 Then Throw New Exception("er_InserisciRigaDDTVenditaInTransito")

            ' ****************************************************************
            ' *** Terminazione della transazione.
            DBDataTran.Commit()

            ' ****************************************************************
            ' *** Disconnessione dal db.
            DBData.Close()

            Return Esito

        Catch ex As Exception
            ' The failure is logged and reported as -1, the same convention as the other entry
            ' points.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection whenever an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

#End Region

End Class
