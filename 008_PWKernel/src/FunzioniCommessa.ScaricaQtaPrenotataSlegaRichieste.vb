' Releases reserved quantities on job-order (commessa) detail rows and detaches detail rows from
' the requests linked to them. ScaricaQtaPrenotataDettagli zeroes each detail's reserved quantity
' and, while the warehouse has not yet worked the related load-on-commessa movement list, shrinks
' or deletes the matching list rows, then deletes the list if it is left empty. The unbinding
' methods come in pairs: one opens its own connection and transaction, commits or rolls back, and
' calls a twin that works inside a caller-supplied connection and transaction. The twins only log
' and return False on failure, so the caller that owns the transaction must roll back.
Imports TelnoVan.TelnoVan
Imports TelnoVan.FunzioniFile
Imports TelnoVan.FunzioniGenerali
Imports TelnoVan.FunzioneDB
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.Mail
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions.Regex
Imports PWKernel.FunzioniAnagrafica
Imports PWKernel.FunzioniRichieste
Imports PWKernel.FunzioniDDT
Imports PWKernel.FunzioniOrdini
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniStampe
Imports PWKernel.FunzioniDispositivo
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniListino
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniVociRaggruppamenti
Imports System.Net.Mail

Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Runs inside the caller's transaction and never commits or rolls back; any failure is logged
    ''' and turned into False, leaving earlier writes for the caller to undo.
    ''' ListaDettagliNonScaricati returns the details whose reservation was kept because the
    ''' warehouse had already started on their movement.
    ''' </summary>
    Public Function ScaricaQtaPrenotataDettagli(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal ListaChiaviDettagli As List(Of Integer), ByRef ListaDettagliNonScaricati As List(Of DettaglioRigaCommessa)) As Boolean
        Try
            Dim FunzioniMagazzino As New FunzioniMagazzino(Me.Login)
            ' The output list is recreated on every call, so stale entries never survive, but
            ' after a False return it may hold a partial set.
            ListaDettagliNonScaricati = New List(Of DettaglioRigaCommessa)
            ' An empty key list succeeds at once, with no database access.
            If ListaChiaviDettagli.Count = 0 Then
                Return True
            End If
            ' A default instance stands in when the commessa has no movement list, and the
            ' per-detail block below runs only when Chiave > 0.
            Dim ListaMovimentazione As New FunzioniMagazzino.ListaMovimentazione
            ' Loads the load-on-commessa movement lists whose origin is this commessa, and only
            ' the first one returned is used.
            Dim Liste As ArrayList = FunzioniMagazzino.RecuperaListeMovimentazioneDaOrigine( _
            DBData, _
            DBDataTran, _
            FunzioniMagazzino.TipoListaMovimentazione.CaricoSuCommessa, _
             CodiceCommessa, _
             FunzioniMagazzino.TipoListaChiaviOrigine.Commessa, False, True, _
             "CHIAVE")
            ' Nothing signals a read failure, while an empty list just means no movement list
            ' exists.
            If Liste Is Nothing Then
                Throw New Exception("er_RecuperaListeMovimentazioneDaOrigine_CaricoSuCommessa{" & CodiceCommessa & "}")
            End If
            If Liste.Count > 0 Then
                ListaMovimentazione = Liste(0)
            End If
            Dim ListaWhereMov As New StringCollection
            ' The origin keys are stored as a comma-separated string. Wrapping both sides in
            ' commas makes the LIKE match whole keys only: for detail 1, ",12,5," does not contain
            ' ",1,", but ",1,5," does. The number 11 is a fixed filter on the origin-key type.
            Dim StringaWhereMov As String = "TIPOLISTACHIAVIORIGINE=" & 11 & " AND " & _
             "CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE '%,{0},%'"
            Dim ListaRigheMov As ArrayList = Nothing
            Dim RigaListaMovimentazione As RigaListaMovimentazione = Nothing
            Dim RigaDettaglio As New DettaglioRigaCommessa
            Dim Modificato As Boolean = False
            ' Keys of zero or below are skipped silently. Each remaining key must load a real
            ' detail, or the whole call fails.
            For Each ChiaveDettaglio As Integer In ListaChiaviDettagli.Where(Function(x) x > 0)
                RigaDettaglio = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
                If Not RigaDettaglio.Chiave > 0 Then
                    Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
                End If
                ' Details with nothing reserved need neither a movement update nor a quantity
                ' change.
                If RigaDettaglio.QtaPrenotata <= 0 Then
                    Continue For
                End If
                ' Movement rows are touched only when a list was found. Without one, the
                ' reservation is still cleared below.
                If ListaMovimentazione.Chiave > 0 Then
                    ListaWhereMov.Clear()
                    ' The filter is rebuilt for each detail so that only rows citing this detail's
                    ' key are returned.
                    ListaWhereMov.Add(String.Format(StringaWhereMov, RigaDettaglio.Chiave))
                    ListaRigheMov = FunzioniMagazzino.RecuperaRigheListaMovimentazione( _
                     DBData, _
                     DBDataTran, _
                     ListaMovimentazione.Chiave, _
                     False, _
                     "CHIAVE", _
                     ListaWhereMov _
                    )
                    If ListaRigheMov Is Nothing Then
                        Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ListaMovimentazione.Chiave & "_Dettaglio_" & RigaDettaglio.Chiave)
                    End If
                    ' Only the first matching row is adjusted. If no row cites the detail, its
                    ' reservation is still released below.
                    If ListaRigheMov.Count > 0 Then
                        RigaListaMovimentazione = ListaRigheMov(0)
                        ' Once the list has left the not-started state, or this row already has
                        ' completed quantity, the stock has physically moved. The detail is
                        ' reported back and its reservation left untouched.
                        If ListaMovimentazione.StatoLista <> FunzioniMagazzino.StatoListaMovimentazione.NonIniziato OrElse _
                         RigaListaMovimentazione.QuantitaCompletata > 0 Then
                            ListaDettagliNonScaricati.Add(RigaDettaglio)
                            Continue For '//LISTA GIA MOVIMENTATA DAL MAGAZZINO. NON SCARICO LA QTA PRENOTATA DAL DETTAGLIO
                        End If
                        ' The row carries the reserved quantity of this detail, possibly together
                        ' with others. If removing this detail's share leaves nothing (row 3,
                        ' reserved 4 → -1), the whole row is deleted.
                        If RigaListaMovimentazione.Quantita - RigaDettaglio.QtaPrenotata <= 0 Then
                            If Not FunzioniMagazzino.EliminaRigaListaMovimentazione( _
                             DBData, _
                             DBDataTran, _
                             RigaListaMovimentazione.Chiave _
                             ) Then
                                Throw New Exception("er_EliminaRigaListaMovimentazione_" & RigaListaMovimentazione.Chiave)
                            End If
                            Modificato = True
                        Else
                            ' Strips this detail's key from the origin list. For "5,12,7" and
                            ' detail 12, ",5,12,7," becomes ",5,7," and then "5,7" after trimming.
                            Dim NewListaChiaveDettaglio As String = ("," & RigaListaMovimentazione.ListaChiaviRigheOrigine & ",").Replace("," & RigaDettaglio.Chiave & ",", ",").Trim(","c)
                            ' Rewrites the row with the reduced quantity and the pruned origin
                            ' keys. For a row of 10 with 4 reserved, the new quantity is 6.
                            If Not FunzioniMagazzino.ModificaQtaOrigineRigaListaMovimentazione( _
                            DBData, _
                            DBDataTran, _
                            RigaListaMovimentazione.Chiave, _
                            RigaListaMovimentazione.UM, _
                            RigaListaMovimentazione.Quantita - RigaDettaglio.QtaPrenotata, _
                            RigaListaMovimentazione.TipoListaChiaviOrigine, _
                            NewListaChiaveDettaglio, _
                            False) Then
                                Throw New Exception("erModificaQtaOrigineRigaListaMovimentazione_" & RigaListaMovimentazione.Chiave)
                            End If
                            Modificato = True
                        End If
                    End If
                End If
                ' Releases the detail's entire reserved quantity by applying its negative as a
                ' delta to the Prenotata quantity type.
                If Not AggiornaQuantitaDettaglioRigaCommessa( _
                 DBData, _
                 DBDataTran, _
                 RigaDettaglio, _
                 FunzioniCommessa.TipoQuantitaInCommessa.Prenotata, _
                 -RigaDettaglio.QtaPrenotata) Then
                    Throw New Exception("er_ScaricaQtaPrenotataDettaglio_" & RigaDettaglio.Chiave)
                End If
            Next
            ' Modificato is set only after a row was deleted or changed, so this cleanup runs only
            ' when a real movement list exists.
            If Modificato Then
                ' Rereads every remaining row of the list, with no filter, to decide whether the
                ' list still has any content.
                Dim ListaRighe As ArrayList = FunzioniMagazzino.RecuperaRigheListaMovimentazione( _
                   DBData, _
                   DBDataTran, _
                   ListaMovimentazione.Chiave, _
                   False, _
                   "CHIAVE", _
                   Nothing)
                If ListaRighe Is Nothing Then
                    Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ListaMovimentazione.Chiave)
                End If
                ' A list left with no rows after the deletions is removed entirely.
                If ListaRighe.Count = 0 Then
                    'Elimina
                    If Not FunzioniMagazzino.EliminaListaMovimentazione( _
                     DBData, _
                     DBDataTran, _
                     ListaMovimentazione.Chiave _
                     ) Then
                        Throw New Exception("er_EliminaListaMovimentazione_" & ListaMovimentazione.Chiave)
                    End If
                Else
                    ' A list that still has rows gets its update timestamp refreshed to mark the
                    ' change.
                    If Not FunzioniMagazzino.AggiornaDataAggiornamentoListaMovimentazione( _
                     DBData, _
                     DBDataTran, _
                     ListaMovimentazione.Chiave, _
                     DateTime.Now) Then
                        Throw New Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ListaMovimentazione.Chiave)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' No rollback here, because the transaction belongs to the caller.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper that owns its connection and transaction. Success commits everything at once, and
    ''' any failure rolls back all requests unbound so far. The optional filters are passed through
    ''' unchanged.
    ''' </summary>
    Public Function SlegaDettaglioDaRichieste(ByVal ChiaveDettaglio As Integer, ByVal SoloOrdiniAperti As Boolean, _
                                              Optional ByVal FiltroTipoOrdini As String = "", _
                                              Optional ByVal DaEliminaComponente As Boolean = False, _
                                              Optional ByVal AbilitaDDT As TelnoVan.TelnoVan.BooleanFilter = -1, _
                                          Optional ByVal AbilitaFatture As TelnoVan.TelnoVan.BooleanFilter = -1) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            ' The connection string comes from the logged-in company database of the current
            ' Login.
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            ' Every write made by the transactional overload shares this transaction, so the
            ' unbinding of a detail from all its requests is all-or-nothing.
            DBDataTran = DBData.BeginTransaction
            If Not SlegaDettaglioDaRichieste(DBData, DBDataTran,
                                             ChiaveDettaglio, _
                                             SoloOrdiniAperti, _
                                             FiltroTipoOrdini, _
                                             DaEliminaComponente, _
                                             AbilitaDDT, _
                                             AbilitaFatture) Then
                Throw New Exception("er_SlegaDettaglioDaRichieste_" & ChiaveDettaglio & "_SOLO APERTI " & SoloOrdiniAperti)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' If Open or BeginTransaction failed, there is no transaction to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally
            ' Finally closes the connection on both the failure and the success path. Close is
            ' harmless if the success path already closed it.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Transactional overload. It loads the detail, finds every request tied to it within its
    ''' commessa, and unbinds each one. It stops at the first failure and returns False without
    ''' rolling back.
    ''' </summary>
    Public Function SlegaDettaglioDaRichieste(ByRef DBData As OdbcConnection, _
                                         ByRef DBDataTran As OdbcTransaction, _
                                         ByVal ChiaveDettaglio As Integer, _
                                         ByVal SoloOrdiniAperti As Boolean, _
                                        Optional ByVal FiltroTipoOrdini As String = "", _
                                        Optional ByVal DaEliminaComponente As Boolean = False, _
                                              Optional ByVal AbilitaDDT As TelnoVan.TelnoVan.BooleanFilter = -1, _
                                          Optional ByVal AbilitaFatture As TelnoVan.TelnoVan.BooleanFilter = -1) As Boolean
        Try
            Dim FunzioniRichieste As New FunzioniRichieste(Me.Login)
            ' A detail with Chiave 0 or below is treated as not found.
            Dim RigaDettaglio As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            If Not RigaDettaglio.Chiave > 0 Then
                Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            End If
            ' Requests are looked up by the detail's own commessa code and key, so the caller only
            ' supplies the detail key.
            Dim ListaRichieste As ArrayList = FunzioniRichieste.RecuperaRichiesteDaChiaveDettaglioRigaCommessa(DBData, _
                                                                                                               DBDataTran, _
                                                                                                               RigaDettaglio.CodiceCommessa, _
                                                                                                               RigaDettaglio.Chiave, _
                                                                                                               False, _
                                                                                                               FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ListaRichieste Is Nothing Then
                Throw New Exception("er_RecuperaRichiesteDaChiaveDettaglioRigaCommessa_" & RigaDettaglio.Chiave)
            End If
            ' An empty result means nothing is linked, and the loop ends with True. A single
            ' failing request aborts the rest.
            For Each Richiesta As Richiesta In ListaRichieste
                If Not SlegaDettaglioDaRichiesta(DBData, _
                                                 DBDataTran, _
                                                 RigaDettaglio, _
                                                 Richiesta, _
                                                 SoloOrdiniAperti, _
                                                 FiltroTipoOrdini, _
                                                 DaEliminaComponente, _
                                                 AbilitaDDT, _
                                                 AbilitaFatture) Then
                    Throw New Exception("er_SlegaDettaglioDaRichiesta_" & RigaDettaglio.Chiave & "_" & Richiesta.Chiave & "_SOLO APERTI " & SoloOrdiniAperti)
                End If
            Next
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wrapper for a single detail and request pair. It opens the company database, runs the keyed
    ''' transactional overload in a new transaction, and commits on success or rolls back and
    ''' returns False.
    ''' </summary>
    Public Function SlegaDettaglioDaRichiesta(ByVal ChiaveDettaglio As Integer, _
                                              ByVal ChiaveRichiesta As Integer, _
                                              ByVal SoloOrdiniAperti As Boolean, _
                                              Optional ByVal FiltroTipoOrdini As String = "", _
                                              Optional ByVal DaEliminaComponente As Boolean = False, _
                                            Optional ByVal AbilitaDDT As TelnoVan.TelnoVan.BooleanFilter = -1, _
                                        Optional ByVal AbilitaFatture As TelnoVan.TelnoVan.BooleanFilter = -1) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not SlegaDettaglioDaRichiesta(DBData, DBDataTran,
                        ChiaveDettaglio, _
                        ChiaveRichiesta, _
                        SoloOrdiniAperti, _
                        FiltroTipoOrdini, _
                        DaEliminaComponente, _
                        AbilitaDDT, _
                        AbilitaFatture) Then
                Throw New Exception("er_SlegaDettaglioDaRichiesta_" & ChiaveDettaglio & "_" & ChiaveRichiesta & "_SOLO APERTI " & SoloOrdiniAperti)
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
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
    ''' <summary>
    ''' Keyed transactional overload. It turns both keys into loaded objects, failing if either is
    ''' not found, then delegates to the overload that takes the detail and request objects. It
    ''' never commits or rolls back itself.
    ''' </summary>
    Public Function SlegaDettaglioDaRichiesta(ByRef DBData As OdbcConnection, _
                                         ByRef DBDataTran As OdbcTransaction, _
                                         ByVal ChiaveDettaglio As Integer, _
                                         ByVal ChiaveRichiesta As Integer, _
                                         ByVal SoloOrdiniAperti As Boolean, _
                                         Optional ByVal FiltroTipoOrdini As String = "", _
                                         Optional ByVal DaEliminaComponente As Boolean = False, _
                                          Optional ByVal AbilitaDDT As TelnoVan.TelnoVan.BooleanFilter = -1, _
                                          Optional ByVal AbilitaFatture As TelnoVan.TelnoVan.BooleanFilter = -1) As Boolean
        Try
            Dim FunzioniRichieste As New FunzioniRichieste(Me.Login)
            Dim RigaDettaglio As DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglio)
            If Not RigaDettaglio.Chiave > 0 Then
                Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglio)
            End If

            ' Notes are requested in HTML form, the same mode used when loading the request list
            ' for a detail.
            Dim Richiesta As Richiesta = FunzioniRichieste.RecuperaRichiesta(DBData, DBDataTran, ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not Richiesta.Chiave > 0 Then
                Throw New Exception("er_RecuperaRichiesta_" & ChiaveRichiesta)
            End If
            ' The same options are forwarded unchanged, so both entry points unbind a detail from
            ' a request by the same rules.
            If Not SlegaDettaglioDaRichiesta(DBData, _
                                             DBDataTran, _
                                             RigaDettaglio, _
                                             Richiesta, _
                                             SoloOrdiniAperti, _
                                             FiltroTipoOrdini, _
                                             DaEliminaComponente, _
                                                AbilitaDDT, _
                                                AbilitaFatture) Then
                Throw New Exception("er_SlegaDettaglioDaRichiesta_" & ChiaveDettaglio & "_" & ChiaveRichiesta & "_SOLO APERTI " & SoloOrdiniAperti)
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function


End Class
