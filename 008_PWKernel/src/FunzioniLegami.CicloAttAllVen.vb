' Rebuilds the rows of the dt_legami link table for sales-cycle documents, with one entry point
' per starting document: a sales order looking forward, an ALLESTIMENTOVENDITA document looking
' back to its offers and orders, and an ALLESTIMENTOVENDITA document looking forward to its
' delivery note and invoices. Each function runs the same sequence inside one ODBC transaction
' opened on the caller's connection. It reads the related documents and gathers their keys without
' duplicates, deletes the starting document's existing links for one relation type, then inserts
' one link per gathered key. Any failed read, delete or insert raises an exception, which is
' logged with the current user, rolls the whole transaction back and makes the function return
' False; only a complete pass commits and returns True. Because a transaction is opened here, the
' connection must be open and must not already carry a pending transaction.
Imports System.Data.Odbc
Imports System.Math
Partial Public Class FunzioniLegami

   
#Region "Ricalcola legami ciclo attivo: Ordini di vendita -forward"
    ''' <summary>
    ''' Ricalcola i legami partendo dall'ordine di vendita
    ''' al fine di tenerlo collegato in avanti con gli elementi del ciclo attivo.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RicalcolaLegamiCicloAtt_OrdVen_Forward(ByRef DBData As Odbc.OdbcConnection,
                                                            ByVal ChiaveOrdine As Integer) As Boolean
        ' Trans starts as Nothing and is assigned inside the Try, so if BeginTransaction itself
        ' fails the Catch block sees Nothing and skips the rollback.
        Dim Trans As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            ' Every read and write below receives this transaction, so the delete and all the
            ' inserts become visible together at the commit or are all undone by the rollback.
            Trans = DBData.BeginTransaction
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Me.Login)
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Me.Login)
            Dim FunzioniFattureProforma As New FunzioniFattureProforma(Me.Login)
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Me.Login)
            Dim FunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Me.Login)
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim FunzioniReclami As New FunzioniReclami(Me.Login, Nothing)
            ' Each ArrayList collects the distinct keys of one kind of document. They are all
            ' filled before any link is touched, so the delete and the inserts run only after
            ' every read has succeeded.
            Dim ColChiaveDDT As New System.Collections.ArrayList
            Dim ColChiaveFatture As New System.Collections.ArrayList
            Dim ColChiaveFattureProf As New System.Collections.ArrayList
            Dim ColChiaveAllVen As New System.Collections.ArrayList
            Dim ColChiaveOrdiniAcquisto As New System.Collections.ArrayList
            Dim ColChiaveOrdPrgOri As New System.Collections.ArrayList
            Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita
            Dim FunzioniAnagrafiche As FunzioniAnagrafiche
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita
            Dim RigheOrdVen As System.Collections.ArrayList
            Dim RigheDocCicloAttivocollegatoAOrd As System.Collections.ArrayList
            Dim ColDOPrgOri As System.Collections.ArrayList
            Dim Rig As FunzioniOrdiniVendita.RigaOrdine
            Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento
            Dim RigaDDT As FunzioniDDTVendita.RigaDDT
            Dim RigaFatt As FunzioniFattureVendita.RigaFattura
            Dim RigaFattProf As FunzioniFattureProforma.RigaFatturaProforma
            Dim Legame As FunzioniLegami.Legame
            Dim LegamePrgOri As FunzioniLegami.Legame
            Dim TrovatoLegameGiuntoOrdine As Boolean
            Dim ChiaveOrdPrgOri As Integer

            'Recupero Ordini di vendita PRG di origine (solo se la causale non e' un programma vendite)
            Testata = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, Trans, ChiaveOrdine)
            ' A header key of zero or less is taken to mean that the order was not found, and the
            ' exception aborts before any link is changed.
            If Testata.Chiave <= 0 Then Throw New Exception("Er_RecuperaTestataOrdineVendita" & "_" & ChiaveOrdine)

            FunzioniAnagrafiche = New FunzioniAnagrafiche(Me.Login)
            CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, Trans, Testata.Causale)
            ' The code is concatenated with an empty string so that a Nothing code and a blank
            ' code both count as a causale that was not found.
            If (CausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita" & "_" & Testata.Chiave)


            ' Source program orders are gathered only when this order's causale is not of type
            ' ProgrammaVendite. For a program order the list stays empty, and the loop that links
            ' program orders further down does nothing.
            If CausaleVendita.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                ' Only the ChiaveOrdPrgOri field of the returned rows is used here; the remaining
                ' filter arguments are passed as empty strings, False or zero.
                RigheOrdVen = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, Trans, ChiaveOrdine, "", False,
                                                                               FunzioniCommenti.ModalitaRestituzioneNota.Html,
                                                                               "", "", "", "", 0, 0)
                For Each Rig In RigheOrdVen
                    ' Rows with ChiaveOrdPrgOri of zero or less have no source program order. The
                    ' Contains check keeps each program order once even when several rows point to
                    ' it; for example, rows with 50, 50 and 0 leave the list as [50].
                    If Rig.ChiaveOrdPrgOri > 0 Then
                        If Not ColChiaveOrdPrgOri.Contains(Rig.ChiaveOrdPrgOri) Then ColChiaveOrdPrgOri.Add(Rig.ChiaveOrdPrgOri)
                    End If
                Next
            End If

            'Trovo i DDT Vendita a cui e' collegato tramite la riga
            RigheDocCicloAttivocollegatoAOrd = FunzioniDDTVendita.RecuperaRigheDDTVenditaDaChiaveOrdine(DBData, Trans, ChiaveOrdine)
            ' A Nothing result is treated as a failed read and aborts everything, while an empty
            ' list is normal and simply produces no DDTVENDITA links.
            If RigheDocCicloAttivocollegatoAOrd Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine" & "_" & ChiaveOrdine)
            For Each RigaDDT In RigheDocCicloAttivocollegatoAOrd
                ' Several rows of one DDT share its ChiaveDDT, so this check keeps one key per DDT
                ' and therefore one link per DDT.
                If Not ColChiaveDDT.Contains(RigaDDT.ChiaveDDT) Then ColChiaveDDT.Add(RigaDDT.ChiaveDDT)
            Next

            ' The same variable is reused for each kind of linked row. Each loop consumes the list
            ' before the next call replaces it.
            RigheDocCicloAttivocollegatoAOrd = FunzioniFattureVendita.RecuperaRigheFatturaVenditaDaChiaveOrdine(DBData,
                                                                                                                Trans,
                                                                                                                ChiaveOrdine)
            If RigheDocCicloAttivocollegatoAOrd Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine" & "_" & ChiaveOrdine)
            For Each RigaFatt In RigheDocCicloAttivocollegatoAOrd
                ' This keeps one key per invoice, however many of that invoice's rows come from
                ' this order.
                If Not ColChiaveFatture.Contains(RigaFatt.ChiaveFattura) Then ColChiaveFatture.Add(RigaFatt.ChiaveFattura)
            Next

            RigheDocCicloAttivocollegatoAOrd = FunzioniFattureProforma.RecuperaRigheFatturaProformaDaChiaveOrdine(DBData,
                                                                                                                Trans,
                                                                                                                ChiaveOrdine)
            If RigheDocCicloAttivocollegatoAOrd Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine" & "_" & ChiaveOrdine)
            For Each RigaFattProf In RigheDocCicloAttivocollegatoAOrd
                ' Pro forma invoices are kept in their own list because their links are written
                ' with the type FATTURAPROFORMA rather than FATTURAVENDITA.
                If Not ColChiaveFattureProf.Contains(RigaFattProf.ChiaveFattura) Then _
                    ColChiaveFattureProf.Add(RigaFattProf.ChiaveFattura)
            Next

            RigheDocCicloAttivocollegatoAOrd =
                FunzioniAllestimentiVendita.RecuperaRigheAllestimentoVenditaDaChiaveOrdine(DBData,
                                                                                           Trans,
                                                                                           ChiaveOrdine)

            ' As with the other reads, Nothing aborts the recalculation, and an empty list only
            ' means that no ALLESTIMENTOVENDITA links are written.
            If RigheDocCicloAttivocollegatoAOrd Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine" & "_" & ChiaveOrdine)
            For Each RigaAllestimento In RigheDocCicloAttivocollegatoAOrd
                If Not ColChiaveAllVen.Contains(RigaAllestimento.ChiaveAllestimento) Then _
                    ColChiaveAllVen.Add(RigaAllestimento.ChiaveAllestimento)
            Next

            'annullo tutti i legami padre 
            If EliminaLegame(DBData,
                             Trans,
                             "dt_legami",
                             ChiaveOrdine, 'chiave padre
                             "ORDINEVENDITA",
                             TipiLegami.Figlio,
                             "",
                             "",
                             FiltroLegame.Uguaglianza,
                             False) < 0 Then Throw New Exception("er_EliminaLegame_OrdineFiglio" & "_" & ChiaveOrdine)

            ' The delete just above runs only after all reads have succeeded. It passes this
            ' order's key with type ORDINEVENDITA, relation TipiLegami.Figlio and an equality
            ' filter, and a negative return aborts. The inserts below then recreate the current
            ' links, so stale ones disappear and current ones are written once. The three
            ' assignments here are only starting values.
            ColDOPrgOri = Nothing
            Legame = Nothing
            TrovatoLegameGiuntoOrdine = False
            ' The program orders' own links are not deleted above. For each program order, its
            ' existing links are therefore read first, and a new link is added only when none of
            ' them already points to this order; the flag is reset per program order.
            For Each ChiaveOrdPrgOri In ColChiaveOrdPrgOri
                TrovatoLegameGiuntoOrdine = False
                ColDOPrgOri = RecuperaLegame(DBData,
                                  Trans,
                                  "dt_legami",
                                 ChiaveOrdPrgOri,
                                 "ORDINEVENDITA",
                                 TipiLegami.Padre,
                                 FiltroLegame.Uguaglianza,
                                 "ORDINEVENDITA")
                ' Nothing aborts the recalculation, while an empty list leads straight to an
                ' insert for this program order.
                If ColDOPrgOri Is Nothing Then Throw New Exception("er_RecuperaLegame" & "_" & "ORDINEVENDITA_PRG " & ChiaveOrdPrgOri)
                For Each LegamePrgOri In ColDOPrgOri
                    Legame = LegamePrgOri
                    ' Codice is converted with CDbl before it is compared with the integer key.
                    ' For example, a link with relation Figlio and Codice "120" matches
                    ' ChiaveOrdine 120. A Codice that is not numeric makes CDbl throw, which rolls
                    ' everything back.
                    If Legame.Relazione = TipiLegami.Figlio AndAlso CDbl(Legame.Codice) = ChiaveOrdine Then
                        TrovatoLegameGiuntoOrdine = True
                        ' One match is enough to skip the insert, so the scan stops at the first
                        ' one.
                        Exit For
                    End If
                Next

                ' Example: if program order 50 has no Figlio link coded 120, one link is inserted
                ' with 50 as the first key and 120 as the second, both of type ORDINEVENDITA.
                If Not TrovatoLegameGiuntoOrdine Then
                    If Not InserisciLegame(DBData,
                                            Trans,
                                            "dt_legami",
                                            ChiaveOrdPrgOri,
                                            ChiaveOrdine,
                                            "ORDINEVENDITA",
                                            "ORDINEVENDITA",
                                            False) Then _
                        Throw New Exception("er_InserisciLegame ORDINEVENDITA_PRG:" & ChiaveOrdPrgOri & " ORDINEVENDITA:" & ChiaveOrdine & "")

                End If
            Next
            'inserisco tutti i legami figli DDT Vendita, Fatture Vendita, Fatture Proforma, Allestimenti Vendita, Reclami
            For Each ChiaveDDT In ColChiaveDDT
                ' The linked document's key and type come first and this order's key and type come
                ' second. The FATTURAVENDITA, FATTURAPROFORMA, ALLESTIMENTOVENDITA and RECLAMO
                ' links below use the same argument order.
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveDDT,
                                        ChiaveOrdine,
                                        "DDTVENDITA",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " DDTVENDITA:" & _
                                        ChiaveDDT & "")

            Next
            For Each ChiaveFattura In ColChiaveFatture
                ' One FATTURAVENDITA link is written per distinct invoice key gathered above.
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveFattura,
                                        ChiaveOrdine,
                                        "FATTURAVENDITA",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " FATTURAVENDITA:" & _
                                        ChiaveFattura & "")

            Next
            For Each ChiaveFattura In ColChiaveFattureProf
                ' Pro forma links mirror the invoice links and differ only in the type
                ' FATTURAPROFORMA.
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveFattura,
                                        ChiaveOrdine,
                                        "FATTURAPROFORMA",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " FATTURAPROFORMA:" & _
                                        ChiaveFattura & "")

            Next
            For Each ChiaveAllVen In ColChiaveAllVen
                ' Each ALLESTIMENTOVENDITA document whose rows refer to this order gets exactly
                ' one link, thanks to the earlier Contains check.
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveAllVen,
                                        ChiaveOrdine,
                                        "ALLESTIMENTOVENDITA",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " ALLESTIMENTOVENDITA:" & _
                                        ChiaveAllVen & "")
            Next

            For Each ChiaveOrdAcquisto In ColChiaveOrdiniAcquisto
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveOrdAcquisto,
                                        ChiaveOrdine,
                                        "ORDINEACQUISTO",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " ORDINEACQUISTO:" & _
                                        ChiaveOrdAcquisto & "")
            Next

            Dim ColChiaveReclami As System.Collections.ArrayList
            Dim Reclamo As FunzioniReclami.Reclamo
            'Inserisco i legami figlio Reclami collegati all'ordine di vendita.
            ColChiaveReclami = FunzioniReclami.RecuperaListaReclamiDaOrdVenSost(DBData, Trans, ChiaveOrdine)
            ' Unlike the earlier reads, a Nothing or empty result is not an error here; the order
            ' simply gets no RECLAMO links.
            If Not ColChiaveReclami Is Nothing AndAlso ColChiaveReclami.Count > 0 Then
                ' The items are iterated as Reclamo values, and only their Chiave is used as the
                ' linked key.
                For Each Reclamo In ColChiaveReclami
                    If Not InserisciLegame(DBData,
                                           Trans,
                                           "dt_legami",
                                           Reclamo.Chiave,
                                           ChiaveOrdine,
                                           "RECLAMO",
                                           "ORDINEVENDITA",
                                           False) Then Throw New Exception("er_InserisciLegame " & "" & " RECLAMO:" & Reclamo.Chiave & "ORDINEVENDITA:" & ChiaveOrdine & "")
                Next
            End If

            ' The commit comes only after every delete and insert has succeeded, so any earlier
            ' failure leaves dt_legami as it was before the call.
            Trans.Commit()
            Return True
        Catch ex As Exception
            ' The exception is logged with the current user before the rollback, and the caller
            ' receives only False, not the error text.
            Utility.LogRecord(ex, Login.Utente)
            ' This check covers a failure of BeginTransaction itself, when there is no transaction
            ' to roll back.
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        End Try
    End Function
#End Region

#Region "Ricalcola legami ciclo attivo: Allestimenti Vendita"
    ''' <summary>
    ''' Ricalcola i legami partendo dall'allestimento del ciclo attivo al fine di tenerlo collegato
    ''' alle offerte di vendita e agli ordini di vendita da cui deriva.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveAllestimento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RicalcolaLegamiCicloAtt_AllVen(ByRef DBData As Odbc.OdbcConnection,
                                                            ByVal ChiaveAllestimento As Integer) As Boolean
        ' This function uses the same transaction pattern as the order function: commit at the
        ' end, rollback and False on any exception.
        Dim Trans As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            Trans = DBData.BeginTransaction
            Dim FunzioniOrdiniVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Me.Login)
            Dim ColChiaveOffVen As New System.Collections.ArrayList
            Dim ColChiaveORDVen As New System.Collections.ArrayList
            ' The instance created here is replaced by each lookup below and is read only right
            ' after being assigned.
            Dim RigaOrdine As New FunzioniOrdiniVendita.RigaOrdine
            Dim RigheAllCicloAttivo As System.Collections.ArrayList
            Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento
            Dim ChiaveOffVen As Integer


            'Recupero Righe Allestimento del Ciclo Attivo 
            RigheAllCicloAttivo = FunzioniAllestimentiVendita.RecuperaRigheAllestimentoVendita(DBData,
                                                                                                Trans,
                                                                                                ChiaveAllestimento,
                                                                                                False,
                                                                                                FunzioniCommenti.ModalitaRestituzioneNota.Html,
                                                                                                0,
                                                                                                "",
                                                                                                False)
            ' The list is iterated without a Nothing check, so a Nothing result makes the For Each
            ' throw, and the Catch block then rolls back and returns False.
            For Each RigaAllestimento In RigheAllCicloAttivo
                ' Only an order key of zero is skipped; any other value, negative ones included,
                ' is collected once.
                If RigaAllestimento.ChiaveOrdine <> 0 Then
                    If Not ColChiaveORDVen.Contains(RigaAllestimento.ChiaveOrdine) Then _
                        ColChiaveORDVen.Add(RigaAllestimento.ChiaveOrdine)
                End If
                ' Only rows with a positive order-row key are followed back to an offer. A lookup
                ' is made for every such row, even when several rows share one order row.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    'Risalgo all'offerta vendita di ogni riga.
                    RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData,
                                                                                  Trans,
                                                                                  RigaAllestimento.ChiaveRigaOrdine,
                                                                                  False,
                                                                                  FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' Order rows with ChiaveOfferta of zero or less have no offer; the others add
                    ' their offer key once. For example, rows pointing to offers 7, 7 and 9 give
                    ' [7, 9].
                    If RigaOrdine.ChiaveOfferta > 0 Then
                        If Not ColChiaveOffVen.Contains(RigaOrdine.ChiaveOfferta) Then ColChiaveOffVen.Add(RigaOrdine.ChiaveOfferta)
                    End If
                End If
            Next


            'annullo tutti i legami padre dell'allestimento
            If EliminaLegame(DBData,
                             Trans,
                             "dt_legami",
                             ChiaveAllestimento, 'chiave padre
                             "ALLESTIMENTOVENDITA",
                             TipiLegami.Padre,
                             "",
                             "",
                             FiltroLegame.Uguaglianza,
                             False) < 0 Then _
                Throw New Exception("er_EliminaLegame_AllestimentoPadre" & "_" & ChiaveAllestimento)
            ' The delete above removes the links matched by this key, type ALLESTIMENTOVENDITA and
            ' relation TipiLegami.Padre. One OFFERTAVENDITA link is then inserted per collected
            ' offer, with the ALLESTIMENTOVENDITA key and type first.
            For Each ChiaveOffVen In ColChiaveOffVen
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveAllestimento,
                                        ChiaveOffVen,
                                        "ALLESTIMENTOVENDITA",
                                        "OFFERTAVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ALLESTIMENTOVENDITA:" & ChiaveAllestimento & " OFFERTAVENDITA:" & _
                                        ChiaveOffVen & "")
            Next
            ' ORDINEVENDITA links follow the same argument order. If no order or offer keys were
            ' collected, the delete still runs and no links are written back.
            For Each ChiaveORDVen As Integer In ColChiaveORDVen
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveAllestimento,
                                        ChiaveORDVen,
                                        "ALLESTIMENTOVENDITA",
                                        "ORDINEVENDITA",
                                        False) Then _
                    Throw New Exception("er_InserisciLegame ALLESTIMENTOVENDITA:" & ChiaveAllestimento & " ORDINEVENDITA:" & _
                                        ChiaveORDVen & "")
            Next
            ' The commit comes only after the delete and every insert have succeeded.
            Trans.Commit()
            Return True

        Catch ex As Exception
            ' The failure is logged with the current user, the changes are undone, and the caller
            ' receives False.
            Utility.LogRecord(ex, Login.Utente)
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        End Try
    End Function
#End Region


#Region "Ricalcola legami ciclo attivo: Allestimenti Vendita -forward"
    ''' <summary>
    ''' Ricalcola i legami partendo dall'allestimento del ciclo attivo al fine di
    ''' tenerlo collegato alla bolla di consegna in Forward.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveAllestimento"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RicalcolaLegamiCicloAtt_AllVen_Forward(ByRef DBData As Odbc.OdbcConnection,
                                                            ByVal ChiaveAllestimento As Integer) As Boolean
        ' This function uses the same transaction pattern as the two above: commit at the end,
        ' rollback and False on any exception.
        Dim Trans As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            Trans = DBData.BeginTransaction
            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Me.Login)
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Me.Login)
            Dim FunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Me.Login)

            Dim ColChiaveFatVEn As New System.Collections.ArrayList
            Dim ColChiaveDDTVen As New System.Collections.ArrayList
            Dim TestataAllestimentoVendita As FunzioniAllestimentiVendita.TestataAllestimentoVendita
            Dim RigheDocCicloAttivocollegatoAOrd As System.Collections.ArrayList
            Dim RigaFatt As FunzioniFattureVendita.RigaFattura

            ' The header is read with the key alone, without the connection or transaction that
            ' the rest of this function uses.
            TestataAllestimentoVendita = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(ChiaveAllestimento)
            ' A ChiaveDDT of zero or less means there is no delivery document, so neither DDT nor
            ' invoice keys are gathered. The delete below still runs, and the ALLESTIMENTOVENDITA
            ' document ends with no Figlio links for its key.
            If TestataAllestimentoVendita.ChiaveDDT > 0 Then
                ' The header holds a single DDT key, so this list needs no duplicate check.
                ColChiaveDDTVen.Add(TestataAllestimentoVendita.ChiaveDDT)

                'recupero le fatture generate dal ddt di vendita
                RigheDocCicloAttivocollegatoAOrd = FunzioniFattureVendita.RecuperaRigheFatturaVenditaDaChiaveDDT(TestataAllestimentoVendita.ChiaveDDT)
                ' Invoices are reached through the DDT rather than through the ALLESTIMENTOVENDITA
                ' document. Nothing aborts the recalculation, and an empty list means no invoice
                ' links.
                If RigheDocCicloAttivocollegatoAOrd Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVenditaDaChiaveDDT" & "_" & TestataAllestimentoVendita.ChiaveDDT)
                For Each RigaFatt In RigheDocCicloAttivocollegatoAOrd
                    ' Rows with ChiaveFattura zero are skipped, and several rows of one invoice
                    ' collapse to one key; for example, 31, 31 and 0 give [31].
                    If RigaFatt.ChiaveFattura <> 0 Then
                        If Not ColChiaveFatVEn.Contains(RigaFatt.ChiaveFattura) Then ColChiaveFatVEn.Add(RigaFatt.ChiaveFattura)
                    End If
                Next
            End If


            'annullo tutti i legami figlio dell'allestimento
            If EliminaLegame(DBData,
                             Trans,
                             "dt_legami",
                             ChiaveAllestimento, 'chiave padre
                             "ALLESTIMENTOVENDITA",
                             TipiLegami.Figlio,
                             "",
                             "",
                             FiltroLegame.Uguaglianza,
                             False) < 0 Then _
                Throw New Exception("er_EliminaLegame_AllestimentoFiglio" & "_" & ChiaveAllestimento)
            ' The delete above uses relation TipiLegami.Figlio with this key and type
            ' ALLESTIMENTOVENDITA. Each DDT link is then written with the DDT key and type first
            ' and the ALLESTIMENTOVENDITA key and type second.
            For Each ChiaveDDTVen In ColChiaveDDTVen
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                        ChiaveDDTVen,
                                        ChiaveAllestimento,
                                     "DDTVENDITA",
                                    "ALLESTIMENTOVENDITA",
                                    False) Then _
        Throw New Exception("er_InserisciLegame ALLESTIMENTOVENDITA:" & ChiaveAllestimento & "DDTVENDITA:" & ChiaveDDTVen & "")
            Next
            ' Invoice links use the same argument order, so invoices reached through the DDT are
            ' also linked directly to this ALLESTIMENTOVENDITA document.
            For Each ChiaveFatVen In ColChiaveFatVEn
                If Not InserisciLegame(DBData,
                                        Trans,
                                        "dt_legami",
                                     ChiaveFatVen,
                                     ChiaveAllestimento,
                                     "FATTURAVENDITA",
                                     "ALLESTIMENTOVENDITA",
                                     False) Then _
                    Throw New Exception("er_InserisciLegame ALLESTIMENTOVENDITA:" & ChiaveAllestimento & "FATTURAVENDITA:" & ChiaveFatVen & "")
            Next
            ' The commit comes only after the delete and every insert have succeeded, so a failure
            ' part way leaves the earlier links in place.
            Trans.Commit()
            Return True

        Catch ex As Exception
            ' The exception is logged with the current user, the transaction is rolled back if it
            ' was opened, and False is returned.
            Utility.LogRecord(ex, Login.Utente)
            If Trans IsNot Nothing Then Trans.Rollback()
            Return False
        End Try
    End Function
#End Region


End Class
