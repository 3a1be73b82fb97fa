' Runs the movement-block checks needed before an action on allestimento records, and gathers the
' results by block type in one Hashtable that every check method shares and fills.
' ControllaBlocchi uses the action string to pick which checks run and in what order: customer
' blocks through ControllaBlocchi_Elemento, then ControllaBlocchi_ElementoFidoTR, then product
' checks on order or allestimento rows and DDT checks. After most steps, a non-empty
' ProdottoQuantita or Errore table ends the sequence early, so later checks run only when nothing
' blocking was found. ControllaBlocchi_Elemento works out the customer code from an explicit code,
' a row or a header, sorts the block message into a table, and recurses on the billing customer.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Controllo blocchi movimentazione"
    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal Azione As String, ByVal Elemento As String, ByVal Prodotto As String, _
                                     ByVal ChiaveRigaOrdine As String, ByVal ChiaviRigheOrdini As String, _
                                     ByVal ChiaveRigaAllestimento As Integer, ByVal ChiaveTestataAllestimento As Integer, _
                                     ByVal ReqTipoRiga As String, ByVal Quantita As Decimal, ByVal ValoreDaAggiungere As Decimal, _
                                     ByVal HashElementiValore As Generic.Dictionary(Of String, Decimal), ByVal ListaChiaviTestateAllestimenti As String) As Hashtable
        Dim HashControlli As New Hashtable
        Try
            Dim FunzionePW As New FunzioniPegasoWeb(Login)
            Dim FunzioniOV As New FunzioniOrdiniVendita(Login)

            ' Each check looks up these tables by TipoBloccoMov key and adds entries to them, so
            ' all four must exist before the first call; Errore starts as an empty Hashtable and
            ' only its Count is read here.
            HashControlli.Add(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafond, New Hashtable)
            HashControlli.Add(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafondFido, New Hashtable)
            HashControlli.Add(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita, New Hashtable)
            HashControlli.Add(TelnoVan.TelnoVan.TipoBloccoMov.Errore, New Hashtable)

            Select Case Azione
                Case "crearigaallestimento"
                    ' With an empty Elemento and a zero row key, ControllaBlocchi_Elemento falls
                    ' through to the header key, so the customer checked is the header's
                    ' Intestatario.
                    Me.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, ChiaveTestataAllestimento)
                    ' Only a ProdottoQuantita entry (a be_ message) or an error stops here;
                    ' entries in ElementoPlafond or ElementoPlafondFido are kept and the checks go
                    ' on.
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    'controllo il fido 
                    Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, ChiaveTestataAllestimento, ValoreDaAggiungere, False)

                    'controllo delle righe ordine associate all'allestimento
                    If ChiaveRigaOrdine <> "" Then
                        ' The FunzioniOrdiniVendita check looks at the single order row
                        ' ChiaveRigaOrdine; the DDT check below runs only if this check added
                        ' nothing blocking.
                        FunzioniOV.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ChiaveRigaOrdine, 0, "")
                        If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                            Return HashControlli
                        End If
                        'Controllo prodotti (per confronto partite) e ddt 
                        Me.ControllaBlocchi_OrdInDDT(DBData, DBDataTran, HashControlli, "", ChiaveRigaOrdine, ChiaveTestataAllestimento)
                    End If
                Case "crearigaallestimentointransito"
                    ' No header key is passed, so the customer comes from Elemento; nested Ifs
                    ' take the place of early returns, and this case ends without a DDT check.
                    Me.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count = 0 AndAlso HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count = 0 Then
                        'controllo il fido 
                        Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, 0, 0, True)
                        If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count = 0 AndAlso HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count = 0 Then
                            If ChiaveRigaOrdine <> "" Then
                                FunzioniOV.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ChiaveRigaOrdine, 0, "")
                            End If
                        End If
                    End If
                Case "creaallestimenti"
                    Me.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    ' The fido check runs only for a positive amount; with ValoreDaAggiungere 0
                    ' the flow goes straight from the customer check to the allestimento-row
                    ' product check.
                    If ValoreDaAggiungere > 0 Then
                        'controllo il fido 
                        Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, 0, ValoreDaAggiungere, True)
                    End If
                    ' Repeated after the optional fido check; when that check was skipped, this
                    ' simply re-tests the customer result.
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    ' Product check on rows in the Transito position, selected by the Elemento
                    ' code rather than by a row or header key.
                    Me.ControllaBlocchi_ProdottoRigheAllestimento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Transito, "", 0, "", 0, Elemento)
                Case "creaallestimentidarigheordine"
                    ' Every order in the key list ChiaviRigheOrdini is checked first; any blocking
                    ' result ends the action before any customer is checked.
                    FunzioniOV.ControllaBlocchi_Ordini(DBData, DBDataTran, HashControlli, "", "", ChiaviRigheOrdini)
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    ' Each customer key maps to the amount it would add, and the customer and its
                    ' fido are checked with that amount; the first blocking customer ends the
                    ' loop. Example: with entries A→100 and B→50, a be_ result for A returns
                    ' without ever checking B.
                    For Each EleValore As KeyValuePair(Of String, Decimal) In HashElementiValore
                        FunzioniOV.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, EleValore.Key, 0, 0)
                        If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                            Return HashControlli
                        End If
                        FunzioniOV.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, EleValore.Key, 0, 0, EleValore.Value, True)
                        If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                            Return HashControlli
                        End If
                    Next
                    ' Product check across all order rows in ChiaviRigheOrdini, reached only when
                    ' no customer blocked.
                    FunzioniOV.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, "", 0, ChiaviRigheOrdini)
                Case "modificarigaallestimento", "modificatestata"
                    'controllo il fido 
                    Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", ChiaveRigaAllestimento, ChiaveTestataAllestimento, ValoreDaAggiungere, False)
                Case "copiaallestimento"
                    ' Both Elemento and the header key are passed; ControllaBlocchi_Elemento tests
                    ' Elemento first, so a non-empty Elemento wins and the header's Intestatario
                    ' is used only when Elemento is empty.
                    Me.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, ChiaveTestataAllestimento)
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    If ValoreDaAggiungere > 0 Then
                        'controllo il fido 
                        Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, Elemento, 0, ChiaveTestataAllestimento, ValoreDaAggiungere, True)
                    End If
                    If HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita).Count > 0 OrElse HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 Then
                        Return HashControlli
                    End If
                    'controllo le righe allestimento
                    Me.ControllaBlocchi_ProdottoRigheAllestimento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, "", ChiaveTestataAllestimento, "")
                Case "anteprimapdf", "archiviapdf"
                    'controllo il fido 
                    Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, ChiaveTestataAllestimento, 0, True)
                Case "unisciallestimenti"
                    'Controllo prodotti (per confronto partite) e ddt 
                    Me.ControllaBlocchi_OrdInDDT(DBData, DBDataTran, HashControlli, ListaChiaviTestateAllestimenti, ChiaveRigaOrdine, 0)
            End Select
            Return HashControlli
        Catch ex As Exception
            ' Any exception, including one raised inside a check, replaces the whole result with a
            ' table that holds only the Errore key: an ArrayList with one ResultBlk whose Messaggi
            ' is er_controllablocchi. The other three keys are absent from it.
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim ArrayWarning As New ArrayList
            ArrayWarning.Add(New TelnoVan.TelnoVan.ResultBlk With {.Messaggi = "er_controllablocchi"})
            HashControlli.Add(TelnoVan.TelnoVan.TipoBloccoMov.Errore, ArrayWarning)
            Return HashControlli
        End Try
    End Function

    ''' <summary>
    ''' Checks the movement block of one customer, files the result in HashControlli under EL_ plus
    ''' the code, then follows the customer's billing customer; HashControlli is ByRef so that the
    ''' error path can replace it.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As FunzioniAllestimentiVendita.PosizioneRiga, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)
        Try
            Dim FunzionePW As New FunzioniPegasoWeb(Login)
            Dim FunzioniEle As New FunzioniElementi(Login)

            ' These are references to the tables inside HashControlli, so adding to them updates
            ' HashControlli directly.
            Dim HashControlliPlafond As Hashtable = HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafond)
            Dim HashControlliPlafondBloccante As Hashtable = HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita)
            Dim HashControlliFido As Hashtable = HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafondFido)
            ' Parametri holds the code being checked, and Parametri2 holds a " - " suffix with the
            ' RAGIONE column read from an_enti for that CODICE.
            Dim ArrayControlli As New TelnoVan.TelnoVan.ResultBlk

            ' The code comes from sources tried in fixed order: an explicit Elemento, then the row
            ' key, then the header key; with none of them Parametri stays empty and nothing is
            ' checked.
            If Elemento <> "" Then
                ArrayControlli.Parametri = Elemento
                If (Elemento & "").Trim <> "" Then
                    ArrayControlli.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", (Elemento & "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                End If
            ElseIf ChiaveRiga > 0 Then
                ' The row is read with RecuperaRigaAllestimentoInTransito for Transito and with
                ' RecuperaRigaAllestimentoVendita for Testata; any other position leaves the code
                ' empty.
                If PosizioneRighe = FunzioniAllestimentiVendita.PosizioneRiga.Transito Then
                    Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBData, DBDataTran, ChiaveRiga, False)
                    ' A row that is not found comes back with Chiave 0; the exception, for example
                    ' er_RecuperaRigaAllestimentoInTransito_57 for key 57, is caught below and
                    ' becomes an error result.
                    If Not (RigaAllestimento.Chiave > 0) Then
                        Throw New Exception("er_RecuperaRigaAllestimentoInTransito_" & ChiaveRiga)
                    End If
                    ' Only Prodotto rows carry a code to check; for any other row type Parametri
                    ' stays empty, so both the block check and the billing-customer step are
                    ' skipped.
                    If RigaAllestimento.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        ArrayControlli.Parametri = RigaAllestimento.CodiceElemento
                        If (RigaAllestimento.CodiceElemento & "").Trim <> "" Then
                            ArrayControlli.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", (RigaAllestimento.CodiceElemento & "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                        End If
                    End If
                ElseIf PosizioneRighe = FunzioniAllestimentiVendita.PosizioneRiga.Testata Then
                    Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento = RecuperaRigaAllestimentoVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Not (RigaAllestimento.Chiave > 0) Then
                        Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & ChiaveRiga)
                    End If
                    If RigaAllestimento.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        ArrayControlli.Parametri = RigaAllestimento.CodiceElemento
                        If (RigaAllestimento.CodiceElemento & "").Trim <> "" Then
                            ArrayControlli.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", (RigaAllestimento.CodiceElemento & "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                        End If
                    End If
                End If
            ElseIf ChiaveTestata > 0 Then
                Dim TestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveTestata)
                ' A header that is not found has Chiave 0 and ends in the error result, just like
                ' a missing row.
                If Not (TestataAllestimento.Chiave > 0) Then
                    Throw New Exception("Er_RecuperaTestataAllestimentoVendita_" & ChiaveTestata)
                End If
                ArrayControlli.Parametri = TestataAllestimento.Intestatario
                If (TestataAllestimento.Intestatario & "").Trim <> "" Then
                    ArrayControlli.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", (TestataAllestimento.Intestatario & "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                End If
            End If

            'controllo il cliente
            If ArrayControlli.Parametri <> "" Then
                'Se è stato già controllato salto. 
                If HashControlliPlafond.ContainsKey("EL_" & ArrayControlli.Parametri) = False AndAlso HashControlliFido.ContainsKey("EL_" & ArrayControlli.Parametri) = False AndAlso HashControlliPlafondBloccante.ContainsKey("EL_" & ArrayControlli.Parametri) = False Then
                    ArrayControlli.Nota = ""
                    ' ControllaBloccoMov returns the message for this customer and the function
                    ' being checked; the result is then sorted by substring.
                    ArrayControlli.Messaggi = FunzionePW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, ArrayControlli.Parametri, ArrayControlli.Nota)
                    ' be_ is tested before ba_, so a message that contains both goes to
                    ' ProdottoQuantita, the table that stops ControllaBlocchi. Example: code C01
                    ' with a be_ message is stored as ProdottoQuantita entry EL_C01.
                    If ArrayControlli.Messaggi.Contains("be_") = True Then
                        HashControlliPlafondBloccante.Add("EL_" & ArrayControlli.Parametri, ArrayControlli.Clone)
                    ElseIf ArrayControlli.Messaggi.Contains("ba_") = True Then
                        HashControlliFido.Add("EL_" & ArrayControlli.Parametri, ArrayControlli.Clone)
                    Else
                        ' Any other message, including one with neither prefix, lands in
                        ' ElementoPlafond, so that table also marks the code as already checked.
                        HashControlliPlafond.Add("EL_" & ArrayControlli.Parametri, ArrayControlli.Clone)
                    End If
                End If
            End If
            HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafond) = HashControlliPlafond
            HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ElementoPlafondFido) = HashControlliFido
            HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.ProdottoQuantita) = HashControlliPlafondBloccante
            If ArrayControlli.Parametri <> "" Then
                ' The customer record is read without addresses and is used here only for its
                ' billing customer; a record with an empty Codice is treated as an error.
                Dim AnagraficaCliente As FunzioniElementi.AnagraficaElementi = FunzioniEle.PrelevaAnagraficaElementi(DBData, DBDataTran, (ArrayControlli.Parametri & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If (AnagraficaCliente.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & (ArrayControlli.Parametri & "").Trim)
                Else
                    ' When the billing customer differs from the customer, it is checked with the
                    ' same rules and gets its own "EL_" entry. A customer that is its own billing
                    ' customer, has none or was already checked ends the recursion.
                    Dim Fatt As String = (AnagraficaCliente.ClienteFatturazione & "").Trim
                    If (AnagraficaCliente.Codice & "").Trim <> Fatt AndAlso Fatt <> "" AndAlso Not HashControlliPlafond.ContainsKey("EL_" & Fatt) AndAlso Not HashControlliFido.ContainsKey("EL_" & Fatt) AndAlso Not HashControlliPlafondBloccante.ContainsKey("EL_" & Fatt) Then
                        ' The billing code is passed as Elemento, which the first branch takes
                        ' ahead of the unchanged row and header keys, so the recursion checks that
                        ' code.
                        Me.ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioneDaControllare, PosizioneRighe, (AnagraficaCliente.ClienteFatturazione & "").Trim, ChiaveRiga, ChiaveTestata)
                    End If
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The ByRef HashControlli is replaced with a table that holds only Errore, so the
            ' caller also loses the entries gathered so far, and any later read of the other three
            ' keys returns Nothing.
            HashControlli = New Hashtable
            Dim ArrayWarning As New ArrayList
            ArrayWarning.Add(New TelnoVan.TelnoVan.ResultBlk With {.Messaggi = "er_controllablocchi"})
            HashControlli.Item(TelnoVan.TelnoVan.TipoBloccoMov.Errore) = ArrayWarning
        End Try
    End Sub

#End Region

End Class
