' Rebuilds the stored links of one sales DDT inside a single ODBC transaction on the passed
' connection. The first function reads the DDT rows to collect distinct order keys and, through
' each referenced order line, distinct offer keys. It also looks up the set-up header, packing
' list and complaints tied to the DDT, deletes the DDT's Padre-filtered links and writes one link
' per collected key with the DDT key first. The second function collects the distinct invoices
' whose rows reference the DDT, deletes its Figlio-filtered links and writes one link per invoice
' with the invoice key first. Both commit only when every step succeeds; otherwise they log, roll
' back and return False.
Imports System.Data.Odbc

Partial Public Class FunzioniLegami

#Region " Variabili "

#End Region

    ''' <summary>
    ''' Returns True only after commit. Any exception, including those thrown here for a failed
    ''' delete or insert, ends in rollback and False, so callers get no detail beyond the log.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_DDTVen(ByRef DBData As OdbcConnection, ChiaveDDT As Integer) As Boolean
        '***************************************
        'Funzione che ricalcola i legami DDT Vendita verso ordini (padri) e ai documenti che fanno parte del ciclo come legami figli (Allestimento)
        '***************************************
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBTransaction = DBData.BeginTransaction()

            Dim objLo_FOV As New FunzioniOrdiniVendita(Login), objLo_FAV As New FunzioniAllestimentiVendita(Login), objLo_FPL As New FunzioniPackingList(Login), objLo_FDV As New FunzioniDDTVendita(Login), objLo_FR As New FunzioniReclami(Login, Nothing)
            Dim ListaChiaviOfferte As New ArrayList, ListaChiaviOrdini As New ArrayList, ListaChiaviRigheOrdine As New ArrayList, ListaChiaviBolle As New ArrayList
            ' Only a placeholder: it is replaced by the row read for each DDT line that has a
            ' positive order-line key.
            Dim objLo_RigaOrdine As New FunzioniOrdiniVendita.RigaOrdine
            'Recupero le righe del DDT
            Dim objLoo_ListaRighe As ArrayList = objLo_FDV.RecuperaRigheDDTVendita(DBData, DBTransaction, ChiaveDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", 0, "")
            ' Keys are deduplicated with Contains, so a DDT whose three rows come from orders 10,
            ' 10 and 12 yields ListaChiaviOrdini {10, 12} and two order links.
            For Each objLo_RigaBolla As FunzioniDDTVendita.RigaDDT In objLoo_ListaRighe

                'Inserimento Padre DDT/Ordini
                If objLo_RigaBolla.ChiaveOrdine <> 0 Then
                    If Not ListaChiaviOrdini.Contains(objLo_RigaBolla.ChiaveOrdine) Then
                        ListaChiaviOrdini.Add(objLo_RigaBolla.ChiaveOrdine)
                    End If
                End If
                ' An order key counts when nonzero, but the order line is read only for a positive
                ' key. The read happens once per DDT row, even when rows share an order line,
                ' while each offer key is still collected once.
                If objLo_RigaBolla.ChiaveRigaOrdine > 0 Then
                    objLo_RigaOrdine = objLo_FOV.RecuperaRigaOrdineVendita(DBData, DBTransaction, objLo_RigaBolla.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If objLo_RigaOrdine.ChiaveOfferta > 0 Then
                        If Not ListaChiaviOfferte.Contains(objLo_RigaOrdine.ChiaveOfferta) Then
                            ListaChiaviOfferte.Add(objLo_RigaOrdine.ChiaveOfferta)
                        End If
                    End If
                End If
            Next
            ' A header whose Chiave is 0 or less leaves the key at 0, which skips the matching
            ' child link below; the packing list key follows the same rule.
            Dim IntChiaveAllestimento As Integer = 0
            Dim objLo_TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = objLo_FAV.RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBData, DBTransaction, ChiaveDDT)
            If objLo_TestataAllestimento.Chiave > 0 Then IntChiaveAllestimento = objLo_TestataAllestimento.Chiave

            Dim IntChiavePackingList As Integer = 0
            Dim objLo_TestataPackingList As FunzioniPackingList.TestataPackingList = objLo_FPL.RecuperaPackingListDaChiaveDDT(DBData, DBTransaction, ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DdtVendita)
            If objLo_TestataPackingList.Chiave > 0 Then IntChiavePackingList = objLo_TestataPackingList.Chiave


            'ELIMINO I LEGAMI 
            If (EliminaLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, "DDTVENDITA", TipiLegami.Padre, "", "", FiltroLegame.Uguaglianza, False) < 0) Then
                Throw New Exception("er_EliminaLegame_DDTPadre_" & ChiaveDDT)
            End If

            'INSERISCO I LEGAMI PADRE DDT
            For Each intPadre As Integer In ListaChiaviOfferte
                If (Not InserisciLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, intPadre, "DDTVENDITA", "OFFERTAVENDITA", False)) Then
                    Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " OFFERTAVENDITA:" & intPadre & "")
                End If
            Next
            For Each intPadre As Integer In ListaChiaviOrdini
                If (Not InserisciLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, intPadre, "DDTVENDITA", "ORDINEVENDITA", False)) Then
                    Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " ORDINEVENDITA:" & intPadre & "")
                End If
            Next


            'INSERISCO I LEGAMI FIGLIO ALLESTIMENTO E PACKINGLIST
            If (IntChiavePackingList > 0) Then
                'figlio packing
                If Not InserisciLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, IntChiavePackingList, "DDTVENDITA", "PACKINGLIST", False) Then
                    Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " PACKINGLIST:" & IntChiavePackingList & "")
                End If
            End If
            If (IntChiaveAllestimento > 0) Then
                'figlio Allestimento
                If Not InserisciLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, IntChiaveAllestimento, "DDTVENDITA", "ALLESTIMENTOVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " ALLESTIMENTOVENDITA:" & IntChiaveAllestimento & "")
                End If
            End If


            'PADRI RECLAMI - per la creazione di legami PADRE su RECLAMO aperto in Ordine/Offerta
            Dim ListaReclami As ArrayList = objLo_FR.RecuperaListaReclamiDaDDTVen(DBData, DBTransaction, ChiaveDDT)
            ' A Nothing or empty complaint list simply adds no links.
            If ListaReclami IsNot Nothing AndAlso ListaReclami.Count > 0 Then
                For Each Reclamo As FunzioniReclami.Reclamo In ListaReclami
                    If Not InserisciLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, Reclamo.Chiave, "DDTVENDITA", "RECLAMO", False) Then
                        Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " RECLAMO:" & Reclamo.Chiave & "")
                    End If
                Next
            End If

            ' Commit runs only after every link is written, so the DDT never keeps a partial set.
            DBTransaction.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTransaction IsNot Nothing Then
                DBTransaction.Rollback()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same True/False and rollback contract as the function above, applied to the invoice side of
    ''' the DDT.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_DDTVen_Forward(ByRef DBData As OdbcConnection, ChiaveDDT As Integer) As Boolean
        '***************************************
        'Funzione che ricalcola i legami DDT Vendita verso fatture (figlio) e verso tutti i documenti che fanno parte della filiera dalla fattura al documento iniziale (PADRI)
        '***************************************
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBTransaction = DBData.BeginTransaction()

            Dim objLo_FATV As New FunzioniFattureVendita(Login)
            Dim ListaChiaviDoc As New ArrayList

            ' This read takes only the DDT key, not DBData or DBTransaction.
            Dim ListaRigheFattura As ArrayList = objLo_FATV.RecuperaRigheFatturaVenditaDaChiaveDDT(ChiaveDDT)
            ' Nothing counts as failure, but an empty list does not: a DDT with no invoice rows
            ' has its Figlio-filtered links deleted and none rewritten.
            If ListaRigheFattura Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVenditaDaChiaveDDT_" & ChiaveDDT)
            For Each objLo_RigaFattura As FunzioniFattureVendita.RigaFattura In ListaRigheFattura
                If objLo_RigaFattura.ChiaveFattura <> 0 Then
                    If Not ListaChiaviDoc.Contains(objLo_RigaFattura.ChiaveFattura) Then
                        ListaChiaviDoc.Add(objLo_RigaFattura.ChiaveFattura)
                    End If
                End If
            Next

            'Elimino legami
            If (EliminaLegame(DBData, DBTransaction, "dt_legami", ChiaveDDT, "DDTVENDITA", TipiLegami.Figlio, "", "", FiltroLegame.Uguaglianza, False) < 0) Then
                Throw New Exception("er_EliminaLegame_DDTFiglio_" & ChiaveDDT)
            End If

            'Inserisco legami figli
            For Each intPadre As Integer In ListaChiaviDoc
                ' The invoice key is passed first and the DDT key second, the reverse of the order
                ' used in the function above.
                If (Not InserisciLegame(DBData, DBTransaction, "dt_legami", intPadre, ChiaveDDT, "FATTURAVENDITA", "DDTVENDITA", False)) Then
                    Throw New Exception("er_InserisciLegame DDTVENDITA:" & ChiaveDDT & " FATTURAVENDITA:" & intPadre & "")
                End If
            Next

            DBTransaction.Commit()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTransaction IsNot Nothing Then
                DBTransaction.Rollback()
            End If
            Return False
        End Try

    End Function

End Class
