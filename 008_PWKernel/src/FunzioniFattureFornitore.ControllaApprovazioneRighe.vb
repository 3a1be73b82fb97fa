' Works out whether a supplier invoice counts as approved, and whether any purchase order behind
' its rows has accruals or deferrals. The approval check runs in three stages. A wrapper opens a
' connection and a transaction. A middle overload loads the header and the row lists that fit the
' invoice type. The last overload applies the rules, and a linked cost-approval ticket overrides
' the rows. Order headers read along the way go into two caller-owned dictionaries, so later calls
' reuse them. The accounting check follows the same wrapper-then-load pattern, and it commits only
' when the check reports success.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Data
Imports Microsoft.VisualBasic.FileIO
Imports PWKernel.FunzioniOrdiniRiordino
Imports PWKernel.FunzioniSpedizioni

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Returns True as soon as any purchase-order row, from any of the three lists, has an order
    ''' with accruals or deferrals. Only DBdata and DBdataTran are used for the lookups. A Nothing
    ''' or empty list is skipped rather than treated as an error.
    ''' </summary>
    Public Function AggiornaControlloRateiRiscontiFatt(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, RigheFatturaFornitore As ArrayList, RigheFatturaAcconto As ArrayList, RigheFatturaAccontoStornate As ArrayList) As Boolean

        Try

            ' One helper instance serves all three scans, so every lookup runs on the same
            ' connection and transaction.
            Dim Funz As New FunzioniOrdiniAcquisto(Login)
            ' Once this flag becomes True, each later scan is skipped and the lookups stop.
            Dim ExistRR As Boolean = False

            ' Rows with another order type, or with ChiaveOrdine of zero or less, are never looked
            ' up.
            If RigheFatturaFornitore IsNot Nothing Then
                If RigheFatturaFornitore.Count > 0 Then
                    For Each Riga As RigaFattura In RigheFatturaFornitore
                        If Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                            If Riga.ChiaveOrdine > 0 Then
                                If Funz.VerificaPresenzaRateiRiscontiDaKOrdine(DBdata, DBdataTran, Riga.ChiaveOrdine) = TelnoVan.TelnoVan.stResult.SI Then
                                    ExistRR = True
                                    Exit For
                                End If
                            End If


                        End If

                    Next
                End If
            End If

            ' Down-payment rows are checked only when the ordinary invoice rows found nothing.
            If Not ExistRR Then
                If RigheFatturaAcconto IsNot Nothing Then
                    If RigheFatturaAcconto.Count > 0 Then
                        For Each Riga As RigaFatturaAcconto In RigheFatturaAcconto
                            If Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                                If Riga.ChiaveOrdine > 0 Then
                                    If Funz.VerificaPresenzaRateiRiscontiDaKOrdine(DBdata, DBdataTran, Riga.ChiaveOrdine) = TelnoVan.TelnoVan.stResult.SI Then
                                        ExistRR = True
                                        Exit For
                                    End If
                                End If

                            End If

                        Next
                    End If
                End If
            End If


            ' Reversed down-payment rows are the last fallback, under the same purchase-order and
            ' positive-key rules.
            If Not ExistRR Then
                If RigheFatturaAccontoStornate IsNot Nothing Then
                    If RigheFatturaAccontoStornate.Count > 0 Then
                        For Each Riga As RigaFatturaAccontoStornata In RigheFatturaAccontoStornate
                            If Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                                If Riga.ChiaveOrdine > 0 Then
                                    If Funz.VerificaPresenzaRateiRiscontiDaKOrdine(DBdata, DBdataTran, Riga.ChiaveOrdine) = TelnoVan.TelnoVan.stResult.SI Then
                                        ExistRR = True
                                        Exit For
                                    End If
                                End If

                            End If

                        Next
                    End If
                End If
            End If


            ' False means that no qualifying row in any list led to an order with accruals or
            ' deferrals.
            Return ExistRR

        Catch ex As Exception
            ' An error is logged and passed on to the caller, so a failed check is not taken
            ' for an invoice with no accruals or deferrals.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Opens its own connection and transaction for the check. HashOrdAcq and HashOrdTer act as
    ''' caches filled by the inner overload, so passing the same dictionaries to several calls
    ''' avoids reading an order header twice.
    ''' </summary>
    Public Function ControllaApprovazioneRigheFattura(ChiaveFattura As Integer, ByRef HashOrdAcq As Dictionary(Of Integer, FunzioniOrdiniAcquisto.TestataOrdineAcquisto), ByRef HashOrdTer As Dictionary(Of Integer, FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)) As TelnoVan.TelnoVan.StatoApprovazioneDoc
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is begun only after Open succeeds, so on a failed open DBdataTran is
            ' still Nothing and the Catch skips the rollback.
            DBdataTran = DBdata.BeginTransaction()

            ' Errors inside the inner overloads are logged there and come back as Errore rather
            ' than as exceptions, so this Catch sees only connection failures.
            Return ControllaApprovazioneRigheFattura(DBdata, DBdataTran, ChiaveFattura, HashOrdAcq, HashOrdTer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Undoes whatever the transaction held before the error is reported as Errore.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.Errore
        Finally
            ' The Finally runs after the Return as well, so the connection is closed on success
            ' and on failure alike.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the invoice header and the row lists that match its type, then hands them to the
    ''' overload that applies the rules.
    ''' </summary>
    Public Function ControllaApprovazioneRigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer, HashOrdAcq As Dictionary(Of Integer, FunzioniOrdiniAcquisto.TestataOrdineAcquisto), HashOrdTer As Dictionary(Of Integer, FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)) As TelnoVan.TelnoVan.StatoApprovazioneDoc

        Try
            Dim ObjFatFor As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A header with Chiave zero or less means it was not found. The throw is caught below,
            ' so the caller receives Errore.
            If ObjFatFor.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            End If

            Dim RigheFatturaFornitore As ArrayList = Nothing
            Dim RigheFatturaAccontoStornate As ArrayList = Nothing

            ' A regular invoice needs both its own rows and its reversed down-payment rows,
            ' because the rule overload sends it to ApprInAttesa when any reversal exists.
            If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                RigheFatturaFornitore = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, ObjFatFor.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                RigheFatturaAccontoStornate = RecuperaRigheFatturaAccontoStornate(DBdata, DBdataTran, ObjFatFor.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                ' For a down-payment invoice, its rows travel in the RigheFatturaFornitore slot
                ' and the reversal list stays Nothing. Any other invoice type leaves both lists
                ' Nothing.
                RigheFatturaFornitore = RecuperaRigheFatturaAcconto(DBdata, DBdataTran, ObjFatFor.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            End If

            ' The rule overload reads these lists only for the two invoice types loaded above, so
            ' other types never touch the Nothing lists.
            Return ControllaApprovazioneRigheFattura(DBdata, DBdataTran, ObjFatFor, RigheFatturaFornitore, RigheFatturaAccontoStornate, HashOrdAcq, HashOrdTer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.Errore
        End Try

    End Function

    ''' <summary>
    ''' Returns ApprInAttesa at the first row that blocks approval, and ApprApprovato only when no
    ''' row blocks it. Example: three rows on orders 10, 10 and 12, where order 10 is ApprApprovato
    ''' and order 12 is NonDefinito, with no reversals. Order 10 is read once and then taken from
    ''' the cache, every test passes, and the result is ApprApprovato. If order 12 were not
    ''' approved, the result would be ApprInAttesa, never ApprNonApprovato.
    ''' </summary>
    Public Function ControllaApprovazioneRigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjFatFor As TestataFatturaFornitore, RigheFatturaFornitore As ArrayList, RigheFatturaAccontoStornate As ArrayList, HashOrdAcq As Dictionary(Of Integer, FunzioniOrdiniAcquisto.TestataOrdineAcquisto), HashOrdTer As Dictionary(Of Integer, FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro)) As TelnoVan.TelnoVan.StatoApprovazioneDoc

        Try

            Dim FunzRA As New FunzioniOrdiniAcquisto(Login)
            Dim FunzRC As New FunzioniOrdiniContoLavoro(Login)
            Dim TestOrdAcq As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim TestOrdTer As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro

            ' A linked cost-approval ticket decides the result on its own, and no row is examined.
            ' A ticket value outside the three cases leaves the Select and reaches the final
            ' ApprApprovato return.
            If ObjFatFor.KTicketCostAppr > 0 Then
                Dim FunzTick As New FunzioniTicket(Login, Nothing)
                Dim objTick As FunzioniTicket.Ticket = FunzTick.RecuperaTicket(DBdata, DBdataTran, ObjFatFor.KTicketCostAppr)
                If objTick.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket_" & ObjFatFor.KTicketCostAppr)
                End If
                Select Case objTick.Approvato
                    Case FunzioniTicket.approvazioneProject.Approvato
                        Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato
                    Case FunzioniTicket.approvazioneProject.inAttesa
                        Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                    Case FunzioniTicket.approvazioneProject.NonApprovvato
                        Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprNonApprovato
                End Select
            Else

                ' A row with ChiaveOrdine zero or less makes the whole invoice pending at once. A
                ' row with a positive key but an order type other than the two handled passes
                ' without a check.
                If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                    For Each Riga As RigaFattura In RigheFatturaFornitore
                        If Riga.ChiaveOrdine > 0 Then
                            If Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                                ' Reads the header from the database only on a cache miss. The
                                ' entry is stored under the header's own Chiave, so it is found
                                ' again when that key equals the row's ChiaveOrdine.
                                If Not HashOrdAcq.ContainsKey(Riga.ChiaveOrdine) Then
                                    TestOrdAcq = FunzRA.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, Riga.ChiaveOrdine)
                                    If TestOrdAcq.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & Riga.ChiaveOrdine)
                                    End If
                                    HashOrdAcq.Add(TestOrdAcq.Chiave, TestOrdAcq)
                                Else
                                    TestOrdAcq = HashOrdAcq.Item(Riga.ChiaveOrdine)
                                End If

                                ' Both NonDefinito and ApprApprovato let the row pass, so an order
                                ' with no approval workflow never blocks the invoice.
                                If TestOrdAcq.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.NonDefinito AndAlso TestOrdAcq.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato Then
                                    Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                                End If

                            ElseIf Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro Then
                                If Not HashOrdTer.ContainsKey(Riga.ChiaveOrdine) Then
                                    TestOrdTer = FunzRC.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, Riga.ChiaveOrdine)
                                    If TestOrdTer.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & Riga.ChiaveOrdine)
                                    End If
                                    HashOrdTer.Add(TestOrdTer.Chiave, TestOrdTer)
                                Else
                                    TestOrdTer = HashOrdTer.Item(Riga.ChiaveOrdine)
                                End If

                                ' Subcontracting orders follow the same rule as purchase orders,
                                ' with their own cache dictionary.
                                If TestOrdTer.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.NonDefinito AndAlso TestOrdTer.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato Then
                                    Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                                End If
                            End If
                        Else
                            'NB: c'è una riga senza ordine quindi la fattura è in attesa di approvazione
                            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                        End If
                    Next

                    'NB: gestione rotture -> in presenza di rotture la fattura è in attesa di approvazione
                    If RigheFatturaAccontoStornate.Count > 0 Then
                        ' This check runs only after every row has passed. The reversal list must
                        ' not be Nothing for a regular invoice, because a null list would fail
                        ' here and be reported as Errore.
                        Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                    End If
                ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                    ' Down-payment rows follow the same per-row rules and caches as regular rows,
                    ' but there is no reversal check afterwards.
                    For Each Riga As RigaFatturaAcconto In RigheFatturaFornitore
                        If Riga.ChiaveOrdine > 0 Then

                            If Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto Then
                                If Not HashOrdAcq.ContainsKey(Riga.ChiaveOrdine) Then
                                    TestOrdAcq = FunzRA.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, Riga.ChiaveOrdine)
                                    If TestOrdAcq.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & Riga.ChiaveOrdine)
                                    End If
                                    HashOrdAcq.Add(TestOrdAcq.Chiave, TestOrdAcq)
                                Else
                                    TestOrdAcq = HashOrdAcq.Item(Riga.ChiaveOrdine)
                                End If

                                If TestOrdAcq.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.NonDefinito AndAlso TestOrdAcq.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato Then
                                    Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                                End If

                            ElseIf Riga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineContoLavoro Then
                                If Not HashOrdTer.ContainsKey(Riga.ChiaveOrdine) Then
                                    TestOrdTer = FunzRC.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, Riga.ChiaveOrdine)
                                    If TestOrdTer.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & Riga.ChiaveOrdine)
                                    End If
                                    HashOrdTer.Add(TestOrdTer.Chiave, TestOrdTer)
                                Else
                                    TestOrdTer = HashOrdTer.Item(Riga.ChiaveOrdine)
                                End If

                                If TestOrdTer.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.NonDefinito AndAlso TestOrdTer.StatoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato Then
                                    Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                                End If
                            End If
                        Else
                            'NB: c'è una riga senza ordine quindi la fattura è in attesa di approvazione
                            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprInAttesa
                        End If
                    Next
                End If

            End If

            'ok
            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.ApprApprovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.StatoApprovazioneDoc.Errore
        End Try

    End Function

    ''' <summary>
    ''' Uses two connections. DBdata serves plain reads, and DBdata1 carries the transaction that
    ''' the inner check writes through. Returns True only after that transaction commits.
    ''' </summary>
    Public Function ControllaErroriContabilita(ChiaveFattura As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdata1 As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdata1.ConnectionString = Login.DBAziendaString
            DBdata1.Open()

            ' The transaction is begun on DBdata1, so only work done through that connection is
            ' committed or rolled back.
            DBdataTran = DBdata1.BeginTransaction()

            ' A False result is turned into an exception, so it reaches the same rollback path as
            ' a real error.
            If Not ControllaErroriContabilita(DBdata, DBdata1, DBdataTran, ChiaveFattura) Then
                Throw New Exception("er_ControllaErroriContabilita_" & ChiaveFattura)
            End If

            ' The commit happens only when the check succeeded. The explicit closes that follow
            ' are repeated safely by the Finally, which checks the state first.
            DBdataTran.Commit()

            DBdata1.Close()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A rollback runs only if the transaction was begun. A failure while opening either
            ' connection skips it.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata1.State <> ConnectionState.Closed Then DBdata1.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header and, if one is linked, the supplementary notification, then passes both to
    ''' the overload that performs the check. Every read here goes through the transactional
    ''' connection.
    ''' </summary>
    Public Function ControllaErroriContabilita(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer) As Boolean

        Try

            Dim objNotificaFatEle As New NotificaFattEleSuppl

            Dim ObjFatFor As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)

            If ObjFatFor.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            End If

            ' Without a linked notification, the freshly created empty NotificaFattEleSuppl is
            ' passed on instead of Nothing.
            If ObjFatFor.ChiaveNotifica > 0 Then
                objNotificaFatEle = RecuperaNotificaSuppl(DBdata, DBdataTran, ObjFatFor.ChiaveNotifica)
                If objNotificaFatEle.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaNotificaSuppl_" & ObjFatFor.ChiaveNotifica)
                End If


            End If

            ' A failure to find the header or the notification never gets here. It is logged below
            ' and returned as False.
            Return ControllaErroriContabilita(DBdataRead, DBdata, DBdataTran, ObjFatFor, objNotificaFatEle)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


End Class
