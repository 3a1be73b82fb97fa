' Confirms a stock movement list inside the caller's ODBC transaction and reports success as a
' Boolean. It first checks the list header, checks that every derived child list is already closed
' and loads the list's rows. It then runs the confirmation step for the list type, sets the list
' to InChiusura and, for a child list, may copy the child's unmoved rows back to the parent before
' checking the parent. Any failure raises an exception coded with an "er_" prefix and the keys
' involved, which the Catch logs before returning False. Nothing here commits or rolls back
' DBdataTran.
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino

#Region "Conferma Lista"


    Public Function ConfermaListaMovimentazione(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ObjLista As ListaMovimentazione, ByVal ObjCausaleScarico As CausaliMovimentoMagazzino, ByVal ObjCausaleCarico As CausaliMovimentoMagazzino, _
                                                ByRef HashObjUbi As Hashtable, ByRef HashObjProd As Hashtable, ByRef HashObjCoQu As Hashtable, ByRef HashGiacLotMag As Hashtable, _
                                                ByRef HashMagazzini As Hashtable, ByRef HashTestataLotti As Hashtable) As Boolean
        Try
            Dim FunzLogistica As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzQualita As New FunzioniControlloQualita(Login)
            Dim FunzMagazzino As New FunzioniLogistica(Login)
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim FunzElementi As New FunzioniElementi(Login)

            'controllo validità lista di partenza
            If ObjLista.Tipo <> TipoListaMovimentazione.CaricoMagazzino And ObjLista.Tipo <> TipoListaMovimentazione.CaricoTerzista And ObjLista.Tipo <> TipoListaMovimentazione.CaricoAcquisti Then
                ' Every type except the three load types (CaricoMagazzino, CaricoTerzista,
                ' CaricoAcquisti) needs an origin warehouse. A Nothing value is turned into ""
                ' first, so Nothing, empty and blank all fail.
                If If(ObjLista.MagazzinoOrigine, "").Trim = "" Then Throw New Exception("er_magazzinooriginevuoto")
            End If
            If ObjLista.Tipo = TipoListaMovimentazione.CaricoMagazzino And ObjLista.Tipo = TipoListaMovimentazione.CaricoTerzista And ObjLista.Tipo = TipoListaMovimentazione.PrelievoAllVen Then
                If If(ObjLista.Entita, "").Trim = "" Then Throw New Exception("er_entita_vuoto")
            End If
            ' A movement date of zero or below counts as missing.
            If ObjLista.DataMovimenti <= 0 Then Throw New Exception("er_DataMovimenti_vuota")

            'recupero l'elenco delle listefiglie presenti
            Dim ListeFiglie As ArrayList = RecuperaListeDerivate(DBdata, DBdataTran, ObjLista.Chiave)
            ' Nothing from the lookup means the lookup failed. An empty list means there are no
            ' children and the check below is skipped.
            If ListeFiglie Is Nothing Then Throw New Exception("er_RecuperaListeDerivate_" & ObjLista.Chiave)
            If ListeFiglie.Count > 0 Then
                Dim ListaFiglia As ListaMovimentazione

                'controllo che tutte le listefiglie siano chiuse
                For Each ListaFiglia In ListeFiglie
                    ' A single child in any state other than Chiusa stops the whole confirmation.
                    ' For example, child 7 of list 3 still open gives "er_StatoListaFiglia_7_3".
                    If ListaFiglia.StatoLista <> StatoListaMovimentazione.Chiusa Then Throw New Exception("er_StatoListaFiglia_" & ListaFiglia.Chiave & "_" & ObjLista.Chiave)
                Next
            End If

            'recupero l'elenco delle righe lista
            Dim ElencoRighe As ArrayList = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, False, "LISTACHIAVIRIGHEORIGINE", Nothing)
            ' The same failure convention applies here: Nothing aborts, and an empty row list is
            ' passed on to the type-specific steps.
            If ElencoRighe Is Nothing Then Throw New Exception("er_RecuperaRigheListaMovimentazione_" & ObjLista.Chiave)

            'effettuo le operazioni di conferma specifiche
            Select Case ObjLista.Tipo
                Case TipoListaMovimentazione.PrelievoAllVen
                    ' Each type-specific helper that returns False is turned into an exception, so
                    ' the list state is never changed after a failed step.
                    If Not ConfermaListaMovimentazione_AllVen(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe) Then Throw New Exception("er_ConfermaListaMovimentazione_AllVen_" & ObjLista.Chiave)

                Case TipoListaMovimentazione.PrelievoOrdPrz
                    ' This helper's return value is not tested, so only an exception raised inside
                    ' it stops the confirmation.
                    ConfermaListaMovimentazione_OrdPrz(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe)

                Case TipoListaMovimentazione.PrelievoOrdTer
                    ' The distinta progress is updated only when the list came from a
                    ' DistintaPrelievoTerzista and carries an origin key.
                    If ObjLista.TipoChiaviOrigine = TipoListaChiaviOrigine.DistintaPrelievoTerzista AndAlso If(ObjLista.ChiaviOrigine, "").Trim <> "" AndAlso ObjLista.ChiaviOrigine <> 0 Then FunzLogistica.SettaAvanzamentoPrelievoDistinta(DBdata, DBdataTran, ObjLista.ChiaviOrigine, AvanzPrelievo.ListaConfermata)

                Case TipoListaMovimentazione.CaricoMagazzino
                    ' Only load lists that come from a commercial return need the extra step.
                    ' Other CaricoMagazzino lists go straight to the state change.
                    If ObjLista.TipoChiaviOrigine = TipoListaChiaviOrigine.ResoCommerciale Then
                        If Not ConfermaListaMovimentazione_ResoComm(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe) Then Throw New Exception("er_ConfermaListaMovimentazione_ResoComm_" & ObjLista.Chiave)
                    End If

                Case TipoListaMovimentazione.Logistica
                    'aggiorno lo stato delle liste riferimento da cui è stata abilitata
                    If ObjLista.TipoChiaviOrigine = TipoListaChiaviOrigine.ListaRichiamo AndAlso If(ObjLista.ChiaviOrigine, "").Trim <> "" Then
                        ' ChiaviOrigine is a comma-separated list of recall-list keys. "12,15"
                        ' updates 12 and then 15. A part that is not numeric fails the Integer
                        ' conversion, which the Catch turns into False.
                        For Each id As Integer In ObjLista.ChiaviOrigine.Split(",")
                            If Not FunzMagazzino.SettaAvanzamentoListaRichiamo(DBdata, DBdataTran, id) Then Throw New Exception("er_SettaAvanzamentoListaRichiamo_" & id)
                        Next
                    End If

                Case TipoListaMovimentazione.CaricoSuCommessa
                    If Not ConfermaListaMovimentazione_CaricoCommesse(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe) Then Throw New Exception("er_ConfermaListaMovimentazione_CaricoCommesse_" & ObjLista.Chiave)

                Case TipoListaMovimentazione.PrelievoDaCommessa
                    If Not ConfermaListaMovimentazione_PrelievoCommesse(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe) Then Throw New Exception("er_ConfermaListaMovimentazione_CaricoCommesse_" & ObjLista.Chiave)

                Case TipoListaMovimentazione.ComponentiReclamo
                    If Not ConfermaListaMovimentazione_ComponentiReclamo(DBdataRead, DBdata, DBdataTran, ObjLista, ElencoRighe) Then Throw New Exception("er_ConfermaListaMovimentazione_ComponentiReclamo_" & ObjLista.Chiave)


            End Select

            'setto lo stato della lista corrente
            If Not SettaStatoListaMovimentazione(DBdata, DBdataTran, ObjLista.Chiave, StatoListaMovimentazione.InChiusura) Then Throw New Exception("er_SettaStatoListaMovimentazione_" & ObjLista.Chiave)

            'aggiorno l'avanzamento delle liste richiamo di origine
            If ObjLista.Tipo = TipoListaMovimentazione.Logistica Then
                ' The recall lists are updated again here, after the list has been set to
                ' InChiusura, so their progress is recalculated with the new state in place.
                If ObjLista.TipoChiaviOrigine = TipoListaChiaviOrigine.ListaRichiamo AndAlso If(ObjLista.ChiaviOrigine, "").Trim <> "" Then
                    For Each id As Integer In ObjLista.ChiaviOrigine.Split(",")
                        If Not FunzMagazzino.SettaAvanzamentoListaRichiamo(DBdata, DBdataTran, id) Then Throw New Exception("er_SettaAvanzamentoListaRichiamo_" & id)
                    Next
                End If
            End If

            ' ListaOrigine is used as a Boolean, so any nonzero parent key enters this block.
            If ObjLista.ListaOrigine Then
                Dim ListaPadre As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ObjLista.ListaOrigine)
                ' Only a parent that was found with a positive key is processed. Otherwise the
                ' method ends with True and leaves the parent unchanged.
                If ListaPadre.Chiave > 0 Then
                    Dim ConfigurazioneListaPadre As ListaMagazzinoDefault = RecuperaConfigurazioneListaDefault(DBdataRead, ListaPadre.CodiceConfigurazione)
                    ' A blank configuration code is treated as a failed lookup of the parent's
                    ' default configuration.
                    If If(ConfigurazioneListaPadre.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ListaPadre.CodiceConfigurazione)

                    'riporto le righe non movimentate delle liste figlie alla lista padre 
                    If ConfigurazioneListaPadre.RiportaRigheListeFiglie Then
                        ' This fetches the rows of this child that do not appear in the parent, so
                        ' that the parent gets them back to move later.
                        Dim RigheDaRiportare As List(Of RigaListaMovimentazione) = RecuperaRigheNonPresentiInListaOrigine(DBdata, DBdataTran, ListaPadre.Chiave, ObjLista.Chiave)
                        If RigheDaRiportare Is Nothing Then Throw New Exception("er_RecuperaRigheNonPresentiInListaOrigine_" & ListaPadre.Chiave & "_" & ObjLista.Chiave)

                        For Each riga As RigaListaMovimentazione In RigheDaRiportare
                            ' Each copied row keeps its product, unit of measure and quantity. It
                            ' takes the parent's type and origin warehouse, the source and
                            ' destination locations from the parent configuration, zero for the
                            ' numeric arguments and no origin keys. A result of zero or below
                            ' counts as a failed insert.
                            If InserisciRigaListaMovimentazione(DBdata, DBdataTran, ListaPadre.Chiave, riga.CodiceProdotto, riga.UM, riga.Quantita, ListaPadre.Tipo, 0, 0, 0, 0, False, ConfigurazioneListaPadre.UbicazioneOrigine, ConfigurazioneListaPadre.UbicazioneDestinazione, ListaPadre.MagazzinoOrigine, _
                                TipoListaChiaviOrigine.Nessuna) <= 0 Then Throw New Exception("er_InserisciRigaListaMovimentazione_RiportaRigheListeFiglie_" & riga.Chiave)
                        Next
                    End If

                    'controllo che tutte le liste figlie della lista padre siano chiuse per aggiornare lo stato della lista padre
                    If Not ControllaListaPadre(DBdata, DBdataTran, ListaPadre) Then Throw New Exception("er_ControllaListaPadre_" & ListaPadre.Chiave)
                End If
            End If


            ' True is reached only when every step above has succeeded.
            Return True

        Catch ex As Exception
            ' Each error is logged for the current user and not re-thrown, so callers must check
            ' the Boolean result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
