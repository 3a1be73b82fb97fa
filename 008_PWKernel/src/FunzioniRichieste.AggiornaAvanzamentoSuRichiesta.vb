' Maintains the progress state of purchase requests (rows of dt_rich) as ordering, in-transit,
' receiving and invoicing quantities change, and pushes matching quantity changes to a linked
' job-order detail row or sales order row. Each operation has two overloads: one opens its own
' ODBC connection and transaction, calls the other, commits on success and rolls back on any
' failure. The other overload works inside the caller's connection and transaction, so several
' updates can be combined into one unit of work. The overloads that take a request key first load
' it with RecuperaRichiesta, add the incoming quantity to the stored total, and derive a
' one-letter status ('C', 'P', 'N' or 'T'). They then write that status and total together with
' the audit columns PWDATA, PWUTENTE and PWPROGRAMMA.
Imports System.Data.Odbc
Imports System.Math

Partial Public Class FunzioniRichieste

#Region "Gestione Ordini Di Approvvigionamento"

    ''' <summary>
    ''' Standalone entry point for recording an ordered quantity against a request. The whole
    ''' update, including any job-order or sales-order propagation done by the transactional
    ''' overload, is committed or rolled back as one unit. Returns False rather than throwing, after
    ''' the error has been logged.
    ''' </summary>
    Public Function AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(ByVal ChiaveRichiesta As Integer, _
                                                                           ByVal QuantitaDaSommare As Double, _
                                                                           ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                                           ByVal ChiaveOrdine As Integer, _
                                                                           ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is started before any work so that the request row and the
            ' propagated rows are written atomically.
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(DBData, DBDataTran, _
                             ChiaveRichiesta, QuantitaDaSommare, _
                             TipoOrdine, ChiaveOrdine, ChiaveRigaOrdine) Then
                ' A False from the inner overload is turned into an exception so that control
                ' reaches the shared rollback path below.
                Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths; after a successful commit it is already
            ' closed and this does nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker for ordered quantities; it never commits or rolls back, so the caller
    ''' owns the transaction. The order fields default to Nessuno and 0 for callers that only adjust
    ''' the request. With those defaults no job-order quantity bucket is touched, but the
    ''' descriptive-field update further down still runs for commessa requests.
    ''' </summary>
    Public Function AggiornaAvanzamentoOrdineApprovvigionamentoSuRichiesta(ByRef DBData As OdbcConnection, _
                                                                           ByRef DBDataTran As OdbcTransaction, _
                                                                           ByVal ChiaveRichiesta As Integer, _
                                                                           ByVal QuantitaDaSommare As Double, _
                                                                           Optional ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno, _
                                                                           Optional ByVal ChiaveOrdine As Integer = 0, _
                                                                           Optional ByVal ChiaveRigaOrdine As Integer = 0) As Boolean
        Try
            Dim RichiestaOrigine As FunzioniRichieste.Richiesta
            RichiestaOrigine = RecuperaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A non-positive key on the returned request is treated as "request not found" and
            ' aborts before anything is written.
            If RichiestaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")

            ' QuantitaDaSommare is a delta against the stored QuantitaInOrdine, so a negative
            ' value lowers the ordered total.
            Dim QuantitaInOrdineTot As Double = RichiestaOrigine.QuantitaInOrdine + QuantitaDaSommare
            Dim StatoAvanzamento As FunzioniRichieste.AvanzamentoOrdine

            StatoAvanzamento = Nothing

            ' For example, with Quantita 10 and 4 already ordered, adding 3 gives 7 and 'P',
            ' adding 6 gives 10 and 'C', and adding -4 gives 0 and 'N'. Ordering more than
            ' requested (a total of 12) still counts as complete because the test is <=.
            If RichiestaOrigine.Quantita <= QuantitaInOrdineTot Then
                StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.Completata
            ElseIf QuantitaInOrdineTot = 0 Then
                StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.NonIniziata
            Else
                StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.Parziale
            End If

            'query
            Dim sSQL As String
            sSQL = "UPDATE dt_rich"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            ' The status enum is stored as a single letter; the trailing comma in each branch
            ' makes the column list continue into QUANTITAINORDINE.
            Select Case StatoAvanzamento
                Case FunzioniRichieste.AvanzamentoOrdine.Completata
                    sSQL += "AVANZAMENTOORDINE='C',"
                Case FunzioniRichieste.AvanzamentoOrdine.Parziale
                    sSQL += "AVANZAMENTOORDINE='P',"
                Case FunzioniRichieste.AvanzamentoOrdine.NonIniziata
                    sSQL += "AVANZAMENTOORDINE='N',"
                Case FunzioniRichieste.AvanzamentoOrdine.RigheInTransito
                    sSQL += "AVANZAMENTOORDINE='T',"
            End Select
            ' Rounded to four decimals, and any comma is replaced by a dot because ToString
            ' follows the current culture. For example, 7.5 formatted as "7,5" would otherwise
            ' break the SQL literal.
            sSQL += " QUANTITAINORDINE=" & Round(QuantitaInOrdineTot, 4).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveRichiesta

            ' ODBC binds ? markers by position, so the two AddWithValue calls must stay in the
            ' same order as PWUTENTE and PWPROGRAMMA in the SQL text. The parameter names
            ' themselves do not drive the binding.
            Dim cmdRighe As New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' The key identifies a single row; zero affected rows means the request vanished, and
            ' any count other than 1 aborts the whole operation.
            If cmdRighe.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaDDTTrasporto")

            ' Only commessa requests linked to a detail row (key > 0) propagate to the job order;
            ' other request types skip this block.
            If RichiestaOrigine.TipoRichiesta = TipoRichiesta.PerCommessa Then
                If RichiestaOrigine.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim Commessa As New FunzioniCommessa(Login)
                    ' The order type picks which job-order bucket receives the same delta: A goes
                    ' to purchase, C to subcontracting and L to in-process quantity. Any other
                    ' type leaves the buckets unchanged.
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.A
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InOrdineAcquisto, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                        Case TelnoVan.TelnoVan.TipoOrdine.C
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InOrdineContoLavoro, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                        Case TelnoVan.TelnoVan.TipoOrdine.L
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InLavorazione, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                    End Select
                    ' The descriptive fields of the job-order detail are refreshed with the order
                    ' references. The boolean is True only when quantity is being added, so a zero
                    ' or negative delta takes the False branch.
                    If QuantitaDaSommare > 0 Then
                        If Not Commessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBData, DBDataTran, _
                                                                                      True, _
                                                                                      RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                                                      ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) _
                        Then
                            Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                        End If
                    Else
                        If Not Commessa.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBData, DBDataTran, _
                                                                                      False, _
                                                                                      RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                                                      ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine) _
                        Then
                            Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")
                        End If
                    End If


                End If
            ElseIf RichiestaOrigine.TipoRichiesta = TipoRichiesta.PerVendita Then
                ' Sales requests propagate only when they carry a sales order row key greater than
                ' 0.
                If RichiestaOrigine.ChiaveRigaOrdine > 0 Then
                    Dim Vendite As New FunzioniOrdiniVendita(Login)

                    ' The sales row gets only Parziale or NonIniziata from here, depending on
                    ' whether any quantity remains on order; this path never sets a completed
                    ' state on the sales row.
                    If QuantitaInOrdineTot > 0 Then
                        If Not Vendite.AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita(DBData, DBDataTran, _
                                                                                             RichiestaOrigine.ChiaveRigaOrdine, _
                                                                                             0D, 0, _
                                                                                             FunzioniOrdiniVendita.Avanzamento.Parziale, True) _
                        Then
                            Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita")
                        End If
                    Else
                        If Not Vendite.AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita(DBData, DBDataTran, _
                                                                                             RichiestaOrigine.ChiaveRigaOrdine, _
                                                                                             0D, 0, _
                                                                                             FunzioniOrdiniVendita.Avanzamento.NonIniziata, True) _
                        Then
                            Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita")
                        End If
                    End If


                End If
            End If

            ' Reached only when the request row and every applicable propagation succeeded.
            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False; the caller must roll back its own
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point for in-transit ordered quantities, run in its own transaction. The
    ''' inner overload receives the request key, in-transit row key, delta and order type.
    ''' </summary>
    Public Function AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta(ByVal ChiaveRichiesta As Integer, _
                                                                           ByVal RigheInTransito As Boolean, _
                                                                           ByVal ChiaveRigaOrdineInTransito As Integer, _
                                                                           ByVal QuantitaDaSommare As Double, _
                                                                           ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta(DBData, DBDataTran, _
                                                                           ChiaveRichiesta, _
                                                                           ChiaveRigaOrdineInTransito, _
                                                                           QuantitaDaSommare, _
                                                                           TipoOrdine) _
            Then
                Throw New Exception("er_AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker for in-transit quantities. It adjusts QUANTITAINORDINEINTRANSITO and
    ''' the job-order in-transit buckets, and uses 'T' as the request status while anything is in
    ''' transit.
    ''' </summary>
    Public Function AggiornaAvanzamentoOrdineApprovvigionamentoInTransitoSuRichiesta(ByRef DBData As OdbcConnection, _
                                                                                     ByRef DBDataTran As OdbcTransaction, _
                                                                                     ByVal ChiaveRichiesta As Integer, _
                                                                                     ByVal ChiaveRigaOrdineInTransito As Integer, _
                                                                                     ByVal QuantitaDaSommare As Double, _
                                                                                     ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As Boolean
        Try
            Dim RichiestaOrigine As FunzioniRichieste.Richiesta
            RichiestaOrigine = RecuperaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A non-positive key on the loaded request means no request was found.
            If RichiestaOrigine.Chiave <= 0 Then Throw New Exception("er_RichiestaOrigine")

            Dim StatoAvanzamento As FunzioniRichieste.AvanzamentoOrdine
            StatoAvanzamento = Nothing

            ' Any positive in-transit total overrides the normal ordering status with 'T'. For
            ' example, 5 in transit plus a delta of -2 leaves 3, so the status stays 'T'.
            If RichiestaOrigine.QuantitaInOrdineInTransito + QuantitaDaSommare > 0 Then
                StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.RigheInTransito
            Else
                ' With nothing left in transit, the status is recomputed from the stored ordered
                ' quantity alone, because the delta here applies only to the in-transit total. For
                ' example, 5 in transit plus a delta of -5 with Quantita 10 and 10 ordered gives
                ' 'C'.
                If RichiestaOrigine.Quantita <= RichiestaOrigine.QuantitaInOrdine Then
                    StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.Completata
                ElseIf RichiestaOrigine.QuantitaInOrdine = 0 Then
                    StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.NonIniziata
                Else
                    StatoAvanzamento = FunzioniRichieste.AvanzamentoOrdine.Parziale
                End If
            End If

            ' Unlike the ordering worker, the job-order buckets are updated before the request
            ' row. Both writes share the transaction, so a later failure still undoes them when
            ' the caller rolls back.
            If RichiestaOrigine.TipoRichiesta = TipoRichiesta.PerCommessa Then
                If RichiestaOrigine.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim Commessa As New FunzioniCommessa(Login)
                    ' A and C use the in-transit variants of the purchase and subcontracting
                    ' buckets. L uses the same in-process bucket as the non-transit path.
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.A
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InOrdineAcquistoInTransito, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                        Case TelnoVan.TelnoVan.TipoOrdine.C
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InOrdineContoLavoroInTransito, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                        Case TelnoVan.TelnoVan.TipoOrdine.L
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                    RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                    FunzioniCommessa.TipoQuantitaInCommessa.InLavorazione, _
                                                    QuantitaDaSommare) _
                            Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            End If
                    End Select
                End If
            End If

            'query
            Dim sSQL As String
            sSQL = "UPDATE dt_rich"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            Select Case StatoAvanzamento
                Case FunzioniRichieste.AvanzamentoOrdine.Completata
                    sSQL += "AVANZAMENTOORDINE='C',"
                Case FunzioniRichieste.AvanzamentoOrdine.Parziale
                    sSQL += "AVANZAMENTOORDINE='P',"
                Case FunzioniRichieste.AvanzamentoOrdine.NonIniziata
                    sSQL += "AVANZAMENTOORDINE='N',"
                Case FunzioniRichieste.AvanzamentoOrdine.RigheInTransito
                    sSQL += "AVANZAMENTOORDINE='T',"
            End Select
            ' The stored in-transit total plus the delta is rounded to four decimals, and the
            ' culture comma is swapped for a dot.
            sSQL += " QUANTITAINORDINEINTRANSITO=" & Round(RichiestaOrigine.QuantitaInOrdineInTransito + QuantitaDaSommare, 4).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveRichiesta

            Dim cmdRighe As New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one request row must be updated, otherwise the operation fails.
            If cmdRighe.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaDDTTrasporto")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point for receiving goods against a request. The ByRef arguments are passed
    ''' straight through to the inner overload, so the effective quantity and booking flags it sets
    ''' reach this method's caller.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollattezioneSuRichiesta(ByVal ChiaveRichiesta As Integer, _
                                                          ByVal QuantitaDaSommare As Double, _
                                                          ByVal DataArrivoEffettivo As Integer, _
                                                          ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                          ByVal ChiudiOrdineNonCompletato As Boolean, _
                                                          Optional ByRef QtaEffMov As Decimal = -1D, _
                                                          Optional ByVal DaTrasferimentoAnticipo As Boolean = False, _
                                                          Optional ByRef PrenotaQtaCommessa As Boolean = False, _
                                                          Optional ByRef ForzaCaricamentoCommessa As Boolean = False) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()


            ' All optional arguments are forwarded explicitly, so the defaults of the inner
            ' overload do not apply here.
            If Not AggiornaAvanzamentoBollattezioneSuRichiesta(DBData, DBDataTran, _
                                                               ChiaveRichiesta, _
                                                               QuantitaDaSommare, _
                                                               DataArrivoEffettivo, _
                                                               TipoOrdine, _
                                                               ChiudiOrdineNonCompletato, _
                                                               QtaEffMov, _
                                                               DaTrasferimentoAnticipo, _
                                                               PrenotaQtaCommessa, _
                                                               ForzaCaricamentoCommessa) _
            Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker for receipts. It updates the received quantity, the receipt status and
    ''' the arrival date, then moves quantity in the job order out of the "on order" bucket and into
    ''' the loaded or booked bucket. QtaEffMov is written back only on the commessa path when the
    ''' order is not being closed; otherwise it keeps whatever the caller passed, -1 by default.
    ''' </summary>
    Public Function AggiornaAvanzamentoBollattezioneSuRichiesta(ByRef DBData As OdbcConnection, _
                                                                ByRef DBDataTran As OdbcTransaction, _
                                                                ByVal ChiaveRichiesta As Integer, _
                                                                ByVal QuantitaDaSommare As Double, _
                                                                Optional ByVal DataArrivoEffettivo As Integer = -1, _
                                                                Optional ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno, _
                                                                Optional ByVal ChiudiOrdineNonCompletato As Boolean = False, _
                                                                Optional ByRef QtaEffMov As Decimal = -1D, _
                                                                Optional ByVal DaTrasferimentoAnticipo As Boolean = False, _
                                                                Optional ByRef PrenotaQtaCommessa As Boolean = False, _
                                                                Optional ByRef ForzaCaricamentoCommessa As Boolean = False) As Boolean
        Try

            Dim RichiestaOrigine As FunzioniRichieste.Richiesta
            RichiestaOrigine = RecuperaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If RichiestaOrigine.Chiave <= 0 Then Throw New Exception("er_RichiestaOrigine_" & ChiaveRichiesta)
            ' A negative arrival date, the default of -1, means "keep the value already stored on
            ' the request".
            If DataArrivoEffettivo < 0 Then DataArrivoEffettivo = RichiestaOrigine.DataArrivoEffettivo


            Dim QuantitaRicevuta As Double = RichiestaOrigine.QuantitaRicevuta

            ' When an incomplete order is being closed, the received total is not increased. Only
            ' the job-order "on order" bucket is reduced below, and the status is recomputed on
            ' the unchanged total.
            If ChiudiOrdineNonCompletato = False Then
                QuantitaRicevuta += QuantitaDaSommare
            End If

            Dim StatoAvanzamento As FunzioniDDTFornitore.AvanzamentoDDTFornitore

            StatoAvanzamento = Nothing

            ' Completion here needs exact equality, unlike the <= rule for ordering. For example,
            ' receiving 12 against a Quantita of 10 is neither equal nor zero and yields 'P'.
            If RichiestaOrigine.Quantita = QuantitaRicevuta Then
                StatoAvanzamento = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Completata
            ElseIf QuantitaRicevuta = 0 Then
                StatoAvanzamento = FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
            Else
                StatoAvanzamento = FunzioniDDTFornitore.AvanzamentoDDTFornitore.Parziale
            End If

            'query
            Dim sSQL As String
            sSQL = "UPDATE dt_rich"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"

            ' Any unexpected status value falls back to 'N', so the column is always written.
            Select Case StatoAvanzamento
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.Completata
                    sSQL += "AVANZAMENTOBOLLETTAZIONE='C',"
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.Parziale
                    sSQL += "AVANZAMENTOBOLLETTAZIONE='P',"
                Case FunzioniDDTFornitore.AvanzamentoDDTFornitore.NonIniziata
                    sSQL += "AVANZAMENTOBOLLETTAZIONE='N',"
                Case Else
                    sSQL += "AVANZAMENTOBOLLETTAZIONE='N',"
            End Select
            ' The received total is rounded and comma-fixed like the other quantities; the arrival
            ' date is written as a plain integer.
            sSQL += " QUANTITARICEVUTA=" & Round(QuantitaRicevuta, 4).ToString.Replace(",", ".") & ","
            sSQL += " DATAARRIVOEFFETTIVO=" & DataArrivoEffettivo
            sSQL += " WHERE CHIAVE=" & ChiaveRichiesta

            Dim cmdRighe As New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If cmdRighe.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaDDTTrasporto")

            If RichiestaOrigine.TipoRichiesta = TipoRichiesta.PerCommessa Then
                If RichiestaOrigine.ChiaveDettaglioRigaCommessa > 0 Then
                    Dim Commessa As New FunzioniCommessa(Login)
                    ' The received quantity leaves the job-order "on order" bucket for the order
                    ' type, hence the negated delta. With ChiudiOrdineNonCompletato this is the
                    ' only job-order change made.
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.A
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                FunzioniCommessa.TipoQuantitaInCommessa.InOrdineAcquisto, _
                                                -QuantitaDaSommare) _
                            Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                        Case TelnoVan.TelnoVan.TipoOrdine.C
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                FunzioniCommessa.TipoQuantitaInCommessa.InOrdineContoLavoro, _
                                                -QuantitaDaSommare) _
                            Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                        Case TelnoVan.TelnoVan.TipoOrdine.L
                            If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                FunzioniCommessa.TipoQuantitaInCommessa.InLavorazione, _
                                                -QuantitaDaSommare) _
                            Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                    End Select

                    If ChiudiOrdineNonCompletato = False Then


                        ' The flag is reset so that a True left by the caller cannot carry into
                        ' this receipt. On the advance-transfer branch it stays False, and the
                        ' quantity then goes to InCommessa.
                        PrenotaQtaCommessa = False
                        If DaTrasferimentoAnticipo Then
                            ' For an advance transfer, the whole received quantity is loaded into
                            ' the job order without further calculation.
                            QtaEffMov = CDec(QuantitaDaSommare)
                        Else
                            'qta effettiva da caricare in commessa
                            QtaEffMov = Commessa.CalcolaQtaDaCaricareInCommessa(DBData, DBDataTran, RichiestaOrigine.ChiaveDettaglioRigaCommessa, CDec(QuantitaDaSommare), TipoOrdine, PrenotaQtaCommessa, ForzaCaricamentoCommessa)
                            ' -1 is the failure signal from the calculation. The message carries
                            ' the detail key, quantity and order type for the log.
                            If QtaEffMov = -1 Then
                                Throw New Exception("er_CalcolaQtaDaCaricareInCommessa_" & RichiestaOrigine.ChiaveDettaglioRigaCommessa & "_" & QuantitaDaSommare & "_" & TipoOrdine)
                            End If
                        End If

                        ' Quantity is loaded as InCommessa unless booking was requested, in which
                        ' case it goes to Prenotata.
                        Dim TipoQuantita As FunzioniCommessa.TipoQuantitaInCommessa = FunzioniCommessa.TipoQuantitaInCommessa.InCommessa
                        If PrenotaQtaCommessa Then TipoQuantita = FunzioniCommessa.TipoQuantitaInCommessa.Prenotata

                        Dim QuantitaCaricataCommessa As Double = CDbl(QtaEffMov)

                        ' The effective quantity, not the raw received quantity, is what gets
                        ' added to the chosen job-order bucket.
                        If Not Commessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, _
                                                RichiestaOrigine.ChiaveDettaglioRigaCommessa, _
                                                TipoQuantita, _
                                                QuantitaCaricataCommessa) _
                        Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")

                    End If

                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone entry point for invoiced quantities, run in its own transaction. Here the error
    ''' is logged before the rollback, and the connection is closed in Finally.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneSuRichiesta(ByVal ChiaveRichiesta As Integer, ByVal QuantitaDaSommare As Double) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AggiornaAvanzamentoFatturazioneSuRichiesta(DBData, DBDataTran, _
                             ChiaveRichiesta, QuantitaDaSommare) Then
                Throw New Exception("er_AggiornaAvanzamentoFatturazioneSuRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker for invoicing. It adds the delta to QUANTITAEVASA and sets
    ''' AVANZAMENTOFATTURAZIONE, with no propagation to other documents.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneSuRichiesta(ByRef DBData As OdbcConnection, _
                                                               ByRef DBDataTran As OdbcTransaction, _
                                                               ByVal ChiaveRichiesta As Integer, _
                                                               ByVal QuantitaDaSommare As Double) As Boolean
        Try
            Dim RichiestaOrigine As FunzioniRichieste.Richiesta
            RichiestaOrigine = RecuperaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If RichiestaOrigine.Chiave <= 0 Then Throw New Exception("er_RichiestaOrigine_" & ChiaveRichiesta)

            ' The delta is added to the stored invoiced quantity and may be negative to reverse an
            ' invoice.
            Dim QuantitaEvasaTot As Double = RichiestaOrigine.QuantitaEvasa + QuantitaDaSommare

            Dim StatoAvanzamento As FunzioniFattureFornitore.AvanzamentoFatturaFornitore

            StatoAvanzamento = Nothing

            ' Exact equality is required for 'C'. For example, with Quantita 10, a total of 10
            ' gives 'C', 0 gives 'N', and 4 or 11 gives 'P'.
            If RichiestaOrigine.Quantita = QuantitaEvasaTot Then
                StatoAvanzamento = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Completata
            ElseIf QuantitaEvasaTot = 0 Then
                StatoAvanzamento = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata
            Else
                StatoAvanzamento = FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Parziale
            End If

            'query
            Dim sSQL As String
            sSQL = "UPDATE dt_rich"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            Select Case StatoAvanzamento
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Completata
                    sSQL += "AVANZAMENTOFATTURAZIONE='C',"
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.Parziale
                    sSQL += "AVANZAMENTOFATTURAZIONE='P',"
                Case FunzioniFattureFornitore.AvanzamentoFatturaFornitore.NonIniziata
                    sSQL += "AVANZAMENTOFATTURAZIONE='N',"
            End Select
            ' The invoiced total is rounded to four decimals and written with a dot separator.
            sSQL += " QUANTITAEVASA=" & Round(QuantitaEvasaTot, 4).ToString.Replace(",", ".")
            sSQL += " WHERE CHIAVE=" & ChiaveRichiesta

            Dim cmdRighe As New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Fails unless exactly one request row was updated.
            If cmdRighe.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_update_dt_rich")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for changing the production line and due date of one request inside
    ''' its own transaction.
    ''' </summary>
    Public Function ModificaLineaApprovvigionamentoSuRichiesta(ByVal ChiaveRichiesta As Integer, ByVal LineaProduzione As String, _
                                                        ByVal DataEvasione As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaLineaApprovvigionamentoSuRichiesta(DBData, DBDataTran, _
                             ChiaveRichiesta, LineaProduzione, DataEvasione) Then
                Throw New Exception("er_ModificaLineaApprovvigionamentoSuRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional worker that overwrites the production line and due date of one request, and
    ''' derives the year and week columns from the same date integer. No quantities or statuses are
    ''' touched.
    ''' </summary>
    Public Function ModificaLineaApprovvigionamentoSuRichiesta(ByRef DBData As OdbcConnection, _
                                                               ByRef DBDataTran As OdbcTransaction, _
                                                               ByVal ChiaveRichiesta As Integer, _
                                                               ByVal LineaProduzione As String, _
                                                        ByVal DataEvasione As Integer) As Boolean
        Try
            'query update riga richiesta
            Dim sSQL As String
            sSQL = "UPDATE dt_rich"
            sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE=?,"
            sSQL += " PWPROGRAMMA=?,"
            sSQL += " LINEAPRODUZIONE=?,"
            ' The date is written as an integer literal; the same value feeds the two derived
            ' columns below.
            sSQL += " DATAEVASIONE=" & DataEvasione & ","
            ' The year column takes the first four characters of the integer's decimal text, for
            ' example 12345678 gives 1234. A value with fewer than four characters makes Substring
            ' throw, which is caught and reported as False.
            sSQL += " ANNOEVASIONE=" & DataEvasione.ToString.Substring(0, 4) & ","
            ' The week number comes from Utility.WeekOfYear applied to the same integer.
            sSQL += " SETTIMANAEVASIONE=" & Utility.WeekOfYear(DataEvasione)
            sSQL += " WHERE CHIAVE=" & ChiaveRichiesta

            Dim cmdRighe As New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Third positional parameter, matching the order of PWUTENTE, PWPROGRAMMA and
            ' LINEAPRODUZIONE in the SQL. A Nothing line is stored as an empty string.
            cmdRighe.Parameters.AddWithValue("@LINEAPRODUZIONE", If(LineaProduzione, ""))
            If cmdRighe.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaLineaApprovvigionamentoSuRichiesta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that applies a production line and due date starting from an order
    ''' row key and request type rather than a request key. It runs the transactional overload in
    ''' its own transaction.
    ''' </summary>
    Public Function ModificaLineaApprovvigionamentoSuRichiestaDaOrd(ByVal ChiaveRgaOrd As Integer, _
                                                                    ByVal TipoRichiesta As TipoRichiesta, _
                                                                    ByVal LineaProduzione As String, _
                                                                    ByVal DataEvasione As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaLineaApprovvigionamentoSuRichiestaDaOrd(DBData, DBDataTran, _
                             ChiaveRgaOrd, TipoRichiesta, LineaProduzione, DataEvasione) _
            Then
                ' The failing order row key is appended to the message so the log identifies which
                ' row could not be processed.
                Throw New Exception("er_ModificaLineaApprovvigionamentoSuRichiestaDaOrd_" & ChiaveRgaOrd)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region


End Class
