' Closes ("salda") and reopens ("riapri") rows of subcontracting (conto lavoro) orders and the
' components of their bills of material, keeping request progress, stock buckets and job
' (commessa) quantities in step with the row's state. Each operation has an overload that works on
' a caller-supplied connection and transaction, and a wrapper that opens its own connection,
' begins a transaction, calls that overload and then commits or rolls back. Closing a row sets its
' flag and updates delivery progress; for article rows it then moves the unreceived quantity out
' of the linked requests, stock, components and job details, and it finishes by updating billing
' progress. Reopening repeats the same steps with every sign reversed, so the two paths must be
' changed together. The file also keeps a running count of printed labels per row and wraps the
' delivery-progress update in its own transaction.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Data.OleDb
Imports System.Net.Mail
Imports TelnoVan.PWConstant
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniMagazzino.TipologiaGiacenza
Imports PWKernel.FunzioniCommessa
Imports TelnoVan.SendMail


Partial Public Class FunzioniOrdiniContoLavoro

#Region "Gestione RigheOrdineContoLavoro"


    ''' <summary>
    ''' Setta a true il Flagsaldato della riga dell'ordine di Conto Lavoro
    ''' se riga è di tipo 1 or 5 aggiorna lo stato di avanzamento fatturazione della riga
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        ' Runs inside the caller's transaction. Any failure is logged and returned as False
        ' without a rollback, so the caller that owns the transaction must check the result and
        ' discard the partial writes.
        Try

            Dim ParametriRigaOrdCl As RigaOrdineContoLavoro

            ' The row is loaded first because its type, quantities, warehouse, product, order key
            ' and order type decide every later step.
            ParametriRigaOrdCl = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, True, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of zero or less is how a missing row comes back, and it aborts before anything
            ' is written.
            If ParametriRigaOrdCl.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")

            Dim Parametri As System.Collections.Specialized.StringCollection
            Parametri = New System.Collections.Specialized.StringCollection

            ' The only filter handed to SetFlag is the row key, as a "CHIAVE=value" entry.
            Parametri.Add("CHIAVE=" & ChiaveRiga)

            ' The update must touch exactly one record. Zero affected rows (unknown key) or more
            ' than one both count as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordter_rows", "true", "SALDARIGAORDINE", Parametri) <> 1 Then
                Throw New Exception("er_SALDARIGAORDINE_dt_righeordinecontolavoro")
            End If

            ' Only article and conformity rows carry delivery progress. Every other row type skips
            ' straight to the billing-progress update at the end.
            If ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaArticolo OrElse ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaConformità Then

                ' Delivery progress is recomputed after the flag change so that it sees the row as
                ' closed. The caller's flag is passed through and decides whether the order header
                ' is refreshed too.
                If Not aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then
                    Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & ChiaveRiga)
                End If

                ' Only article rows move stock, requests and job quantities.
                If ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaArticolo Then
                    ' The remainder is the part that will no longer arrive: ordered minus
                    ' received. For example, Quantita 10 and QuantitaRicevuta 4 give result 6. If
                    ' more was received than ordered, result is negative and every movement below
                    ' runs the other way.
                    Dim result As Double = (Convert.ToDouble(ParametriRigaOrdCl.Quantita) - ParametriRigaOrdCl.QuantitaRicevuta)

                    'movimentta la quantita di ancora da inviare in conto lavoro verso la giacenza disponibile


                    'inoltre decrementa la quantità impegnata in commessa tanto quanto è prevista nei consumi
                    Dim KRichiestaLegameList As ArrayList

                    Dim FunzioniRichiesta As New FunzioniRichieste(Login)

                    ' Gets the request-to-order-row links for this row, so that each linked
                    ' request has the remainder taken off its progress.
                    KRichiestaLegameList = FunzioniRichiesta.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ParametriRigaOrdCl.ChiaveOrdine, TipoOrdine.OrdineDiContoLavoro)
                    For Each RichLeg As FunzioniRichieste.RichiestaRigaOrdineLegame In KRichiestaLegameList
                        ' The close path passes +result with True in the seventh argument. The
                        ' reopen path passes -result with False, so these two calls have to stay
                        ' mirror images.
                        If Not FunzioniRichiesta.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, RichLeg.ChiaveRichiesta, result, 0, TipoOrdine.OrdineDiContoLavoro, True, -1D, False, False, False) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                    Next

                    Dim g As New FunzioniMagazzino(Login)

                    ' Removes the remainder from the in-subcontracting-order stock of the row's
                    ' product in the row's warehouse. With the example above, 6 units leave that
                    ' bucket.
                    If Not g.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ParametriRigaOrdCl.Magazzino, ParametriRigaOrdCl.Prodotto, -result, FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    'e movimenta la commessa così da diminuite l'impegnato 
                    Dim f As New FunzioniCommessa(Login)
                    ' Loads every bill-of-material component of the row, with an empty filter
                    ' string.
                    Dim DistinteAlRigaOrd As ArrayList = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ParametriRigaOrdCl.Chiave, "")
                    For Each lDistintaEle As DistintaRigaOrdineContoLavoro In DistinteAlRigaOrd
                        ' Each component is closed in the same transaction, which also releases
                        ' its still-committed stock unless it is a recovery component.
                        If Not SaldaComponenteRigaOrdineContoLavoro(DBdata, DBdataTran, lDistintaEle) Then Throw New Exception("er_SaldaComponenteRigaOrdineContoLavoro_" & lDistintaEle.Chiave)
                        ' Maintenance orders close their components but leave job quantities
                        ' untouched.
                        If ParametriRigaOrdCl.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
                            ' Components with no job detail key (zero or less) have no job
                            ' quantities to move.
                            If lDistintaEle.ChiaveDettaglioRigaCommessa > 0 Then
                                ' The job detail's quantity moves from
                                ' committed-for-subcontracting to used, scaled by the component
                                ' coefficient. With coefficient 2 and result 6, committed drops by
                                ' 12 and used rises by 12. Both calls must succeed, or the
                                ' transaction is left half-moved.
                                If Not f.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, lDistintaEle.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.ImpegnataPerContoLavoro, -lDistintaEle.Coefficiente * (result)) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & lDistintaEle.ChiaveDettaglioRigaCommessa)
                                End If
                                If Not f.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, lDistintaEle.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.Utilizzata, lDistintaEle.Coefficiente * (result)) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & lDistintaEle.ChiaveDettaglioRigaCommessa)
                                End If
                            End If
                        End If
                    Next
                End If
            End If


            ' Billing progress is updated for every row type, as the last step after all quantity
            ' movements.
            If Not aggAvanzFattRigaOrdTer(DBdata, DBdataTran, ParametriRigaOrdCl.Chiave, True) Then
                Throw New Exception("er_aggAvanzFattRigaOrdTer_" & ParametriRigaOrdCl.Chiave)
            End If

            Return True

        Catch ex As Exception
            ' Errors are logged with the current user, and only the False result reaches the
            ' caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imposta come saldata una riga componente della distinta dell'ordine di Conto Lavoro
    ''' </summary>
    ''' <param name="ChiaveComponente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaComponenteRigaOrdineContoLavoro(ByVal ChiaveComponente As Integer) As Boolean
        ' This overload owns its connection and transaction, built from the login's company
        ' connection string.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' One transaction covers every write made by the inner overload, so the component
            ' close is all-or-nothing.
            DBDataTran = DBData.BeginTransaction

            If Not SaldaComponenteRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveComponente) Then Throw New Exception("er_SaldaComponenteRigaOrdineContoLavoro")

            ' Commits only after the inner overload reported success; its False is turned into an
            ' exception so that the Catch rolls back.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' If Open or BeginTransaction failed, the transaction is still Nothing and there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths too. The success path has already closed
            ' it.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta come saldata una riga componente della distinta dell'ordine di Conto Lavoro
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveComponente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaComponenteRigaOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveComponente As Integer) As Boolean
        Try
            Dim componenteOrigine As DistintaRigaOrdineContoLavoro
            ' Loads the component by key and hands the object to the overload that does the actual
            ' work.
            componenteOrigine = RecuperaDistintaRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveComponente)

            If Not SaldaComponenteRigaOrdineContoLavoro(DBData, DBDataTran, componenteOrigine) Then Throw New Exception("er_SaldaComponenteRigaOrdineContoLavoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imposta il flag di Saldato a true e decrementa la Giacenza impegnata conto Lavoro 
    ''' </summary>
    ''' <param name="ComponenteOrigine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaComponenteRigaOrdineContoLavoro(ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro) As Boolean
        ' Same transaction wrapper as the key-based overload, for a component object the caller
        ' already holds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SaldaComponenteRigaOrdineContoLavoro(DBData, DBDataTran, ComponenteOrigine) Then Throw New Exception("er_SaldaComponenteRigaOrdineContoLavoro")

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

    ''' <summary>
    ''' Imposta il flag di Saldato a true e decrementa la Giacenza impegnata conto Lavoro 
    ''' </summary>
    ''' <param name="ComponenteOrigine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaldaComponenteRigaOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro) As Boolean
        Try
            ' Component close: sets the component's flag and releases the stock still committed
            ' for it.
            Dim Parametri As New System.Collections.Specialized.StringCollection

            Parametri.Add("CHIAVE=" & ComponenteOrigine.Chiave)

            ' The flag is set on the component table, and exactly one record must change.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows_dis", "true", "SALDARIGADISTINTA", Parametri) <> 1 Then
                Throw New Exception("er_SALDARIGADISTINTA")
            End If

            ' Recovery components never committed stock, so they only get the flag.
            If Not ComponenteOrigine.Recupero Then 'e non è un recupero

                'alla luce dell'impegno del materiale nella riga d'ordine conto lavoro la giacenza 
                'impegnata da sgravare è la differenza tra giacenza conto lavoro e giacenza inviata per
                'coprire il conto lavoro
                Dim QtaDaScaricare As Decimal
                ' Material already sent has left the committed bucket, so only the unsent part is
                ' still committed. For example, QuantitaNecessaria 8 and QuantitaInviata 5 leave
                ' 3.
                QtaDaScaricare = ComponenteOrigine.QuantitaNecessaria - ComponenteOrigine.QuantitaInviata

                Dim g As New FunzioniMagazzino(Login)
                ' That amount is subtracted from the stock committed for subcontracting; with the
                ' example, 3 units are released.
                If Not g.AggiornaGiacenzaProdotto(DBData, DBDataTran, ComponenteOrigine.Magazzino, ComponenteOrigine.Prodotto, -QtaDaScaricare, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imposta come riapeterta una riga dell'ordine di Conto Lavoro
    ''' se riga è di tipo 1 or 5 aggiorna lo stato di avanzamento fatturazione della riga
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriRigaOrdineContoLavoro(ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean
        ' Wraps the connection-based reopen in its own transaction, so that an error in any
        ' movement rolls back the flag change too.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RiapriRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then
                Throw New Exception("er_RiapriRigaOrdineAcquisto")
            End If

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

    ''' <summary>
    ''' Imposta come riapeterta una riga di un ordine
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriRigaOrdineContoLavoro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaAvanzamentoBollettazioneTesta As Boolean) As Boolean

        ' Mirror of the close path: the same steps in the same order with every quantity sign
        ' reversed, so a close followed by a reopen nets to zero.
        Try

            Dim ParametriRigaOrdCl As RigaOrdineContoLavoro

            ' The row is loaded with the second flag False, whereas the close path passes True.
            ParametriRigaOrdCl = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, True, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If ParametriRigaOrdCl.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRiga)

            Dim Parametri As System.Collections.Specialized.StringCollection
            Parametri = New System.Collections.Specialized.StringCollection

            Parametri.Add("CHIAVE=" & ChiaveRiga)

            ' Clears the same flag that the close path sets, with the same one-record rule.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordter_rows", "false", "SALDARIGAORDINE", Parametri) <> 1 Then Throw New Exception("er_RiapriRigaOrdineContoLavoro_" & ChiaveRiga)

            ' Uses the same row-type gate as the close path, so exactly the rows that moved
            ' quantities on close move them back.
            If ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaArticolo OrElse ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaConformità Then

                If Not aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, ChiaveRiga, AggiornaAvanzamentoBollettazioneTesta) Then Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & ChiaveRiga)

                If ParametriRigaOrdCl.TipoRiga = TipoRigaCicloAttivo.RigaArticolo Then
                    ' The remainder is recomputed from the current quantities. It equals the
                    ' amount removed on close only if nothing was received while the row was
                    ' closed.
                    Dim result As Double = (Convert.ToDouble(ParametriRigaOrdCl.Quantita) - ParametriRigaOrdCl.QuantitaRicevuta)

                    'rimette la giacenza impegnata all'interno della disponibile 

                    'inoltre incrementa la quantità impegnata in commessa tanto quanto è prevista nei consumi
                    Dim KRichiestaLegameList As ArrayList

                    Dim FunzioniRichiesta As New FunzioniRichieste(Login)

                    ' Gets the same request links that were reduced on close.
                    KRichiestaLegameList = FunzioniRichiesta.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRiga, ParametriRigaOrdCl.ChiaveOrdine, TipoOrdine.OrdineDiContoLavoro)
                    For Each RichLeg As FunzioniRichieste.RichiestaRigaOrdineLegame In KRichiestaLegameList
                        ' Adds the remainder back to each linked request, using -result and False
                        ' as the counterpart of the close call.
                        If Not FunzioniRichiesta.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, RichLeg.ChiaveRichiesta, -result, 0, TipoOrdine.OrdineDiContoLavoro, False, -1D, False, False, False) Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                    Next

                    ' Puts the remainder back into the in-subcontracting-order stock bucket that
                    ' the close path emptied.
                    Dim g As New FunzioniMagazzino(Login)
                    'libera il materiale 
                    If Not g.AggiornaGiacenzaProdotto(DBdata, DBdataTran, ParametriRigaOrdCl.Magazzino, ParametriRigaOrdCl.Prodotto, result, FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    Dim f As New FunzioniCommessa(Login)
                    ' Reloads the components so that each one is reopened and its job quantities
                    ' restored.
                    Dim DistinteAlRigaOrd As ArrayList = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ParametriRigaOrdCl.Chiave, "")
                    For Each lDistintaEle As DistintaRigaOrdineContoLavoro In DistinteAlRigaOrd
                        ' Reopening a component restores its committed stock unless it is a
                        ' recovery component.
                        If Not RiapriComponenteRigaOrdineContoLavoro(DBdata, DBdataTran, lDistintaEle) Then Throw New Exception("er_RiapriComponenteRigaOrdineContoLavoro_" & lDistintaEle.Chiave)
                        ' Maintenance orders again skip job quantities, as they did on close.
                        If ParametriRigaOrdCl.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
                            If lDistintaEle.ChiaveDettaglioRigaCommessa > 0 Then
                                ' The reverse of the close movement. With coefficient 2 and result
                                ' 6, committed rises by 12 and used falls by 12.
                                If Not f.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, lDistintaEle.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.ImpegnataPerContoLavoro, lDistintaEle.Coefficiente * (result)) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & lDistintaEle.ChiaveDettaglioRigaCommessa)
                                End If
                                If Not f.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, lDistintaEle.ChiaveDettaglioRigaCommessa, TipoQuantitaInCommessa.Utilizzata, -lDistintaEle.Coefficiente * (result)) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & lDistintaEle.ChiaveDettaglioRigaCommessa)
                                End If
                            End If
                        End If
                    Next
                End If
            End If


            ' Billing progress is refreshed last, now seeing the row as open.
            If Not aggAvanzFattRigaOrdTer(DBdata, DBdataTran, ParametriRigaOrdCl.Chiave, True) Then Throw New Exception("er_aggAvanzFattRigaOrdTer_" & ParametriRigaOrdCl.Chiave)


            Return True

        Catch ex As Exception
            ' Logs and returns False, leaving the rollback to whoever owns the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imposta come riaperta una riga componente della distinta dell'ordine di Conto Lavoro
    ''' </summary>
    ''' <param name="ChiaveComponente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriComponenteRigaOrdineContoLavoro(ByVal ChiaveComponente As Integer) As Boolean
        ' Opens its own connection and transaction around the key-based component reopen.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False result from the inner overload becomes an exception, so the Catch rolls
            ' back.
            If Not RiapriComponenteRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveComponente) Then Throw New Exception("er_RiapriComponenteRigaOrdineContoLavoro")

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

    ''' <summary>
    ''' Imposta come riaperta una riga componente della distinta dell'ordine di Conto Lavoro
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveComponente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriComponenteRigaOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveComponente As Integer) As Boolean
        Try
            Dim componenteOrigine As DistintaRigaOrdineContoLavoro
            ' Loads the component by key and delegates to the overload that takes the component
            ' object.
            componenteOrigine = RecuperaDistintaRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveComponente)

            If Not RiapriComponenteRigaOrdineContoLavoro(DBData, DBDataTran, componenteOrigine) Then Throw New Exception("er_RiapriComponenteRigaOrdineContoLavoro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Imposta come riaperta una riga componente della distinta dell'ordine di Conto Lavoro
    '''  se non sta ricevendo un recupero da una commessa, 
    ''' riporta la giacenza impegnata
    ''' </summary>
    ''' <param name="ComponenteOrigine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriComponenteRigaOrdineContoLavoro(ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro) As Boolean
        ' Transaction wrapper for reopening a component object the caller already holds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not RiapriComponenteRigaOrdineContoLavoro(DBData, DBDataTran, ComponenteOrigine) Then Throw New Exception("er_RiapriRigaOrdineAcquisto")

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

    ''' <summary>
    ''' Imposta come riaperta una riga componente della distinta dell'ordine di Conto Lavoro
    ''' Se non sta ricevendo un recupero da una commessa, 
    ''' riporta la giacenza impegnata
    ''' </summary>
    ''' <param name="ComponenteOrigine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RiapriComponenteRigaOrdineContoLavoro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ComponenteOrigine As DistintaRigaOrdineContoLavoro) As Boolean
        Try
            ' Component reopen: clears the flag and commits the unsent quantity again.
            Dim Parametri As New System.Collections.Specialized.StringCollection

            Parametri.Add("CHIAVE=" & ComponenteOrigine.Chiave)

            ' Clears the component flag; exactly one record must change.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordter_rows_dis", "false", "SALDARIGADISTINTA", Parametri) <> 1 Then
                Throw New Exception("er_RiapriRIGADISTINTA")
            End If


            ' Recovery components never committed stock, so only the flag is cleared.
            If Not ComponenteOrigine.Recupero Then 'e non è un recupero

                'storna le giacenze impegnate conto lavoro
                Dim QtaDaScaricare As Decimal
                ' Same difference as on close (necessary minus sent), but here it is added back.
                ' For example, 8 needed and 5 sent commit 3 units again.
                QtaDaScaricare = ComponenteOrigine.QuantitaNecessaria - ComponenteOrigine.QuantitaInviata

                Dim g As New FunzioniMagazzino(Login)
                ' A positive amount raises the stock committed for subcontracting, undoing the
                ' release made on close.
                If Not g.AggiornaGiacenzaProdotto(DBData, DBDataTran, ComponenteOrigine.Magazzino, ComponenteOrigine.Prodotto, QtaDaScaricare, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imposta le etichette stampate per la righe considerate sull'ordine di conto lavoro
    ''' </summary>
    ''' <param name="NumeroEtichette"></param>
    ''' <param name="KRigaOrdTer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaEtichetteStampateRigheOrdTer(ByVal NumeroEtichette As Integer, ByVal KRigaOrdTer As Integer) As Boolean
        ' Runs the label-count update in its own transaction.
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' Turns a failed update into an exception, so the Catch rolls back and logs.
            If Not SettaEtichetteStampateRigheOrdTer(DBdata, DBdataTran, NumeroEtichette, KRigaOrdTer) Then
                Throw New Exception("er_SettaEtichetteStampateRigheOrdTer")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Imposta le etichette stampate per la righe considerate sull'ordine di conto lavoro
    ''' </summary>
    ''' <param name="NumeroEtichette"></param>
    ''' <param name="KRigaOrdTer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaEtichetteStampateRigheOrdTer(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroEtichette As Integer, ByVal KRigaOrdTer As Integer) As Boolean
        Try
            ' conta receives the number of records changed by the update.
            Dim conta As Integer
            Dim sql As String
            Dim Cmd As OdbcCommand

            ' The count is incremented rather than overwritten, so repeated prints add up. For
            ' example, 3 already stored plus 2 new gives 5. Zero or a negative number is added as
            ' given.
            sql = "UPDATE dt_ordter_rows SET ETICHETTESTAMPATE = ETICHETTESTAMPATE + " & NumeroEtichette & " WHERE CHIAVE = " & KRigaOrdTer

            Cmd = New OdbcCommand(sql, DBdata, DBdataTran)
            conta = Cmd.ExecuteNonQuery()

            ' No affected record means the row key does not exist, which is reported as failure.
            If conta <= 0 Then
                Throw New Exception("er_SettaEtichetteStampateRigheOrdTer_" & KRigaOrdTer)
            End If

            Return True
        Catch ex As Exception
            ' Logs and returns False without a rollback, leaving that to the transaction owner.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna lo stato di avanzamento della bollettazione della riga di un ordine di Conto Lavoro, proagando al testata se richiesto
    ''' Tiene conto delle quantità necessarie per non considerare troppo materiale in conto lavoro
    ''' </summary>
    ''' <param name="kRigaOrdTer"></param>
    ''' <param name="aggAvanzBolleOrdTer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function aggAvanzBolleRigaOrdTer(ByVal kRigaOrdTer As Integer, ByVal aggAvanzBolleOrdTer As Boolean) As Boolean
        ' Opens a connection and transaction around the connection-based delivery-progress update,
        ' passing the header-propagation flag straight through.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner update is raised as an exception, so the Catch rolls
            ' the transaction back and logs it.
            If Not aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, kRigaOrdTer, aggAvanzBolleOrdTer) Then Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & kRigaOrdTer)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


#End Region

End Class
