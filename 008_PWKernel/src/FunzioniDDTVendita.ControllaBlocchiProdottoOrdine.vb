' Checks the movement blocks for a sales DDT and files each finding in one of three Hashtables
' held by the caller's HashControlli, under the warning, processing-block and error categories.
' The first method checks the products on the DDT rows, and the second checks the header of each
' sales order those rows come from. Each finding is classed by the message from
' FunzioniPegasoWeb.ControllaBloccoMov: "be_" means error, "ba_" means processing block, and
' anything else means warning. Products are keyed "PR_" plus the code and orders "OD_" plus the
' order numbers. On any exception, both methods replace HashControlli with one that holds only a
' generic-error list.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

#Region " Funzioni "

    'Seleziona i blocchi da eseguire in base al prodotto o alle chiavi righe
    Public Sub ControllaBlocchi_ProdottoRigheDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, _
                                                 ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, _
                                                 Optional ByVal Elemento As String = "", Optional ByVal Causale As String = "", Optional ByVal Magazzino As String = "", Optional ByVal Valuta As String = "", Optional ByVal ListaChiaviRighe As String = "", Optional ByVal ChiaveTestata As Integer = 0)
        ' Only one source of products is used, picked in this order: a non-empty Prodotto, then
        ' ChiaveRiga > 0, then ListaChiaviRighe or all four of Elemento/Causale/Magazzino/Valuta,
        ' then ChiaveTestata > 0. If none applies, nothing is checked and the tables are written
        ' back unchanged.
        Try
            Dim oFunzioniPW As New FunzioniPegasoWeb(Login)
            ' HashControlli must already hold a Hashtable under each of these three keys; a
            ' missing one comes back as Nothing, the first ContainsKey call then throws, and the
            ' Catch turns that into the generic error.
            Dim HashAttenzioni As Hashtable = HashControlli(TipoBloccoMov.Attenzione)
            Dim HashErrors As Hashtable = HashControlli(TipoBloccoMov.Errore)
            Dim HashBloccoElab As Hashtable = HashControlli(TipoBloccoMov.BloccoElaborazione)
            ' One ResultBlk is reused for every product, so each stored entry is its Clone rather
            ' than this instance, whose fields are overwritten on the next check.
            Dim resControllo As New ResultBlk

            'cicla sui prodotti
            If Prodotto <> "" Then
                ' A product already in any of the three tables is neither checked again nor
                ' re-added. This also keeps Hashtable.Add from throwing on a duplicate "PR_" key.
                If Not HashAttenzioni.ContainsKey("PR_" & Prodotto) AndAlso Not HashBloccoElab.ContainsKey("PR_" & Prodotto) AndAlso Not HashErrors.ContainsKey("PR_" & Prodotto) Then
                    resControllo.Parametri = Prodotto
                    ' Only this branch looks up the description in an_prod and prefixes it with "
                    ' - "; the row-based branches copy the row's DescrizioneProdotto as it is.
                    If If(Prodotto, "").Trim <> "" Then resControllo.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", If(Prodotto, "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "") & ""
                    resControllo.Nota = ""
                    resControllo.Messaggi = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, resControllo.Parametri, resControllo.Nota)
                    ' "be_" is tested before "ba_", so a message holding both goes to errors; a
                    ' message with neither, empty included, goes to warnings.
                    If resControllo.Messaggi.Contains("be_") Then
                        Call HashErrors.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    ElseIf resControllo.Messaggi.Contains("ba_") Then
                        Call HashBloccoElab.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    Else
                        Call HashAttenzioni.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    End If
                End If
            ElseIf ChiaveRiga > 0 Then
                'carica i prodotti interessati
                If PosizioneRighe = PosizioneRiga.Transito Then
                    ' Loads the single in-transit row; its product is checked only after both
                    ' position branches have run.
                    Dim rigaDDTInTransito As RigaDDTInTransito = RecuperaRigaDDTVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' A key that loads no row (Chiave <= 0) raises an exception, which the Catch
                    ' turns into the generic error for the whole call.
                    If rigaDDTInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_InTransito_" & ChiaveRiga)
                    ' Rows that are not product rows leave Parametri empty, so the check below is
                    ' skipped.
                    If rigaDDTInTransito.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        'lo segna solo se non è già stato inserito in almeno una lista
                        If Not HashAttenzioni.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) _
                            AndAlso Not HashBloccoElab.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) _
                            AndAlso Not HashErrors.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) Then
                            resControllo.Parametri = rigaDDTInTransito.Prodotto
                            resControllo.Parametri2 = rigaDDTInTransito.DescrizioneProdotto
                        End If
                    End If
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    ' Same as the transit case, but the row is read from the stored DDT rows.
                    Dim rigaDDT As RigaDDT = RecuperaRigaDDTVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If rigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & ChiaveRiga)
                    If rigaDDT.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                        'lo segna solo se non è già stato inserito in almeno una lista
                        If Not HashAttenzioni.ContainsKey("PR_" & rigaDDT.Prodotto) _
                            AndAlso Not HashBloccoElab.ContainsKey("PR_" & rigaDDT.Prodotto) _
                            AndAlso Not HashErrors.ContainsKey("PR_" & rigaDDT.Prodotto) Then
                            resControllo.Parametri = rigaDDT.Prodotto
                            resControllo.Parametri2 = rigaDDT.DescrizioneProdotto
                        End If
                    End If
                End If

                ' Parametri stays unset when the row is not a product row or its product is
                ' already filed; VB compares Nothing equal to "", so an unset value also skips the
                ' check.
                If resControllo.Parametri <> "" Then
                    resControllo.Nota = ""
                    resControllo.Messaggi = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, resControllo.Parametri, resControllo.Nota)
                    If resControllo.Messaggi.Contains("be_") Then
                        Call HashErrors.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    ElseIf resControllo.Messaggi.Contains("ba_") Then
                        Call HashBloccoElab.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    Else
                        Call HashAttenzioni.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                    End If
                End If
            ElseIf ListaChiaviRighe <> "" OrElse (Elemento <> "" AndAlso Causale <> "" AndAlso Magazzino <> "" AndAlso Valuta <> "") Then
                'carica i prodotti interessati
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim righeDDTInTransito As New ArrayList
                    ' The key list takes precedence; the four filters are used only when no key
                    ' list is given.
                    If ListaChiaviRighe <> "" Then
                        righeDDTInTransito = RecuperaRigheDDTVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CStr(1))
                    ElseIf Elemento <> "" AndAlso Causale <> "" AndAlso Magazzino <> "" AndAlso Valuta <> "" Then
                        righeDDTInTransito = RecuperaRigheDDTVenditaInTransito(DBData, DBDataTran, Elemento, Causale, Magazzino, Valuta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CStr(1))
                    End If
                    ' The guard is re-evaluated on every row, so a product that repeats across
                    ' rows is checked once and later rows with it are skipped.
                    For Each rigaDDTInTransito As RigaDDTInTransito In righeDDTInTransito
                        If rigaDDTInTransito.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                            'lo segna solo se non è già stato inserito in almeno una lista
                            If Not HashAttenzioni.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) _
                                AndAlso Not HashBloccoElab.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) _
                                AndAlso Not HashErrors.ContainsKey("PR_" & rigaDDTInTransito.Prodotto) Then
                                resControllo.Parametri = rigaDDTInTransito.Prodotto
                                resControllo.Parametri2 = rigaDDTInTransito.DescrizioneProdotto

                                resControllo.Nota = ""
                                resControllo.Messaggi = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, resControllo.Parametri, resControllo.Nota)
                                If resControllo.Messaggi.Contains("be_") Then
                                    Call HashErrors.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                    ' Stops at the first error: products in later rows are not
                                    ' checked, while warnings and blocks already filed remain.
                                    Exit For
                                Else
                                    If resControllo.Messaggi.Contains("ba_") Then
                                        Call HashBloccoElab.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                    Else
                                        Call HashAttenzioni.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    ' Rows are fetched by ListaChiaviRighe in this position; every returned row is
                    ' checked, whatever its TipoRiga.
                    Dim righeDDT As ArrayList = RecuperaRigheDDTVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CStr(1))
                    For Each rigaDDT As RigaDDT In righeDDT
                        'lo segna solo se non è già stato inserito in almeno una lista
                        If Not HashAttenzioni.ContainsKey("PR_" & rigaDDT.Prodotto) _
                            AndAlso Not HashBloccoElab.ContainsKey("PR_" & rigaDDT.Prodotto) _
                            AndAlso Not HashErrors.ContainsKey("PR_" & rigaDDT.Prodotto) Then
                            resControllo.Parametri = rigaDDT.Prodotto
                            resControllo.Parametri2 = rigaDDT.DescrizioneProdotto

                            resControllo.Nota = ""
                            resControllo.Messaggi = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, resControllo.Parametri, resControllo.Nota)
                            If resControllo.Messaggi.Contains("be_") Then
                                Call HashErrors.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                ' As in the transit loop, the first error ends the scan.
                                Exit For
                            Else
                                If resControllo.Messaggi.Contains("ba_") Then
                                    Call HashBloccoElab.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                Else
                                    Call HashAttenzioni.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                                End If
                            End If
                        End If
                    Next
                End If
            ElseIf ChiaveTestata > 0 Then
                Dim righeDDT As New ArrayList
                ' Loads every row of the DDT header ChiaveTestata and checks each row's product in
                ' turn.
                righeDDT = RecuperaRigheDDTVendita(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CStr(1), 0, "")
                For Each rigaDDT As RigaDDT In righeDDT
                    'lo segna solo se non è già stato inserito in almeno una lista
                    If Not HashAttenzioni.ContainsKey("PR_" & rigaDDT.Prodotto) _
                        AndAlso Not HashBloccoElab.ContainsKey("PR_" & rigaDDT.Prodotto) _
                        AndAlso Not HashErrors.ContainsKey("PR_" & rigaDDT.Prodotto) Then
                        resControllo.Parametri = rigaDDT.Prodotto
                        resControllo.Parametri2 = rigaDDT.DescrizioneProdotto

                        resControllo.Nota = ""
                        resControllo.Messaggi = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, resControllo.Parametri, resControllo.Nota)
                        If resControllo.Messaggi.Contains("be_") Then
                            Call HashErrors.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                            ' The first error ends the scan here too.
                            Exit For
                        Else
                            If resControllo.Messaggi.Contains("ba_") Then
                                Call HashBloccoElab.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                            Else
                                Call HashAttenzioni.Add("PR_" & resControllo.Parametri, resControllo.Clone)
                            End If
                        End If
                    End If
                Next
            End If

            'rialloca gli hashtable
            HashControlli(TipoBloccoMov.Attenzione) = HashAttenzioni
            HashControlli(TipoBloccoMov.BloccoElaborazione) = HashBloccoElab
            HashControlli(TipoBloccoMov.Errore) = HashErrors

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' HashControlli is ByRef, so the caller's reference is replaced: the three category
            ' tables vanish from it and only ErroreGenerico remains. Its value is an ArrayList,
            ' not a Hashtable.
            HashControlli = New Hashtable 'imposta un blocco nel caso di un errore       
            Dim resControllo As New ResultBlk
            resControllo.Messaggi = "er_controllablocchi"
            Dim aList As New ArrayList
            Call aList.Add(resControllo)
            HashControlli(TipoBloccoMov.ErroreGenerico) = aList
        End Try
    End Sub

    'Seleziona i blocchi da eseguire rispetto agli ordini
    Public Sub ControllaBlocchi_OrdinDDT(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal PosizioneRighe As PosizioneRiga, _
                                         ByVal ListaChiaviRigheOrdine As String, ByVal ChiaveTestataOrdine As Integer, ByVal Elemento As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String, _
                                         Optional ByVal ChiaveTestata As Integer = 0, Optional ByVal ListaChiaviRigheAllestimento As String = "")
        ' Gathers rows from transit or the stored DDT, plus allestimento and order rows, and
        ' reduces them to distinct order keys. It checks each order header once with the
        ' EmissioneOrdine function. Afterwards it files one entry listing the order numbers.
        Try
            Dim oFunzioniPW As New FunzioniPegasoWeb(Login)
            Dim oFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)
            Dim oFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            Dim HashAttenzioni As Hashtable = HashControlli(TipoBloccoMov.Attenzione)
            Dim HashErrors As Hashtable = HashControlli(TipoBloccoMov.Errore)
            Dim HashBloccoElab As Hashtable = HashControlli(TipoBloccoMov.BloccoElaborazione)

            'in questi hashset memorizza solo gli errori/attenzioni/bloccielaborazione così la join risulta più veloce 
            Dim setListaTotOrdini As New HashSet(Of Integer) 'per verificare se c'è più di un ordine (nel caso venga generato più di un ordine in lista)
            ' Orders whose header check returned "be_" or "ba_" respectively; each order is
            ' checked once, so an order lands in at most one of these sets.
            Dim setErrors As New HashSet(Of Integer)
            Dim setBloccoElab As New HashSet(Of Integer)

            'mette in lista tutte le righe (solo bloccaordine+sia fatture che ddt, tanto a noi serve solo le testate degli ordini, non le righe)
            Dim listaTotRighe As New ArrayList
            ' In transit the rows are chosen by Elemento/Causale/Magazzino/Valuta, plus
            ' allestimento rows when a key list is given; in Testata position, by ChiaveTestata.
            ' Any other position adds no DDT rows.
            If PosizioneRighe = PosizioneRiga.Transito Then
                listaTotRighe.AddRange(RecuperaRigheDDTVenditaInTransito(DBData, DBDataTran, Elemento, Causale, Magazzino, Valuta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, ""))
                If ListaChiaviRigheAllestimento <> "" Then listaTotRighe.AddRange(oFunzioniAllestimentiVendita.RecuperaRigheAllestimentoVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRigheAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, ""))
            ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                listaTotRighe.AddRange(RecuperaRigheDDTVendita(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, ""))
            End If
            ' Order rows are added in either position, so orders named only by
            ' ListaChiaviRigheOrdine are also counted.
            If ListaChiaviRigheOrdine <> "" Then listaTotRighe.AddRange(oFunzioniOrdiniVendita.RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRigheOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, ""))

            'determina gli ordini interessati e li metto in progressivi diversi se sono diversi (al controllo ci vuole solo la testata dell'ordine, le righe non contano)
            For Each riga In listaTotRighe
                Dim chiaveOrdine As Integer = 0
                ' The type is compared exactly; a row of any other type keeps chiaveOrdine = 0 and
                ' is skipped below.
                Dim classeRiga As Type = riga.GetType
                If classeRiga Is GetType(RigaDDTInTransito) Then
                    chiaveOrdine = DirectCast(riga, RigaDDTInTransito).ChiaveOrdine
                ElseIf classeRiga Is GetType(RigaDDT) Then
                    chiaveOrdine = DirectCast(riga, RigaDDT).ChiaveOrdine
                ElseIf classeRiga Is GetType(FunzioniAllestimentiVendita.RigaAllestimento) Then
                    chiaveOrdine = DirectCast(riga, FunzioniAllestimentiVendita.RigaAllestimento).ChiaveOrdine
                ElseIf classeRiga Is GetType(FunzioniOrdiniVendita.RigaOrdine) Then
                    chiaveOrdine = DirectCast(riga, FunzioniOrdiniVendita.RigaOrdine).ChiaveOrdine
                End If
                ' Rows not linked to an order carry no key and are ignored.
                If chiaveOrdine <= 0 Then Continue For
                ' Each order is checked once however many rows point to it;
                ' setListaTotOrdini.Count is then the number of distinct orders.
                If setListaTotOrdini.Contains(chiaveOrdine) Then
                    Continue For
                Else
                    setListaTotOrdini.Add(chiaveOrdine)
                End If

                ' The order header is always checked for the EmissioneOrdine function, whatever
                ' the function this DDT operation is for.
                Dim messaggioBloccoOrd As String = oFunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Testata, FunzioniPegasoWeb.BloccoMov_Funzione.EmissioneOrdine, chiaveOrdine, "")
                If messaggioBloccoOrd.Contains("be_") Then
                    If Not setErrors.Contains(chiaveOrdine) Then setErrors.Add(chiaveOrdine)
                    If setBloccoElab.Contains(chiaveOrdine) Then setBloccoElab.Remove(chiaveOrdine)
                ElseIf messaggioBloccoOrd.Contains("ba_") Then
                    If Not setBloccoElab.Contains(chiaveOrdine) Then setBloccoElab.Add(chiaveOrdine)
                End If
            Next

            ' Example: orders 5 and 8, where only 5 returns "be_": setErrors = {5} and two
            ' distinct orders, so one error entry lists order 5 alone. If every row belonged to
            ' order 5, the count would be 1 and order 5 would be filed under the last branch
            ' instead.
            Dim resControllo As New ResultBlk
            Dim strElenco As String = ""
            ' An error or block is raised only when more than one distinct order is involved.
            ' With a single order, even one whose check returned "be_", the order is listed
            ' under warnings. With no orders at all, nothing is filed.
            If setErrors.Count > 0 AndAlso setListaTotOrdini.Count > 1 Then 'solo pù di un ordine
                resControllo.Messaggi = "be_ordinddt"

                'carica il numero degli ordini (solo testata)
                For Each chiaveOrd In setErrors
                    ' Only the header is loaded, to get its NumeroOrdine; a key that loads nothing
                    ' raises an exception, which the Catch turns into the generic error.
                    Dim testataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = oFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, chiaveOrd)
                    If testataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & chiaveOrd)
                    strElenco &= testataOrdine.NumeroOrdine & ","
                Next
                ' Example: numbers 15 and 27 give "15,27,", then "15,27" after TrimEnd, and "15,
                ' 27" after Replace.
                resControllo.Parametri = strElenco.TrimEnd(","c).Replace(",", ", ")
                ' The key is "OD_" plus the list, e.g. "OD_15, 27"; Hashtable.Add throws if that
                ' key is already in the table, and the Catch then reports the generic error.
                Call HashErrors.Add("OD_" & resControllo.Parametri, resControllo.Clone)
            ElseIf setBloccoElab.Count > 0 AndAlso setListaTotOrdini.Count > 1 Then 'solo pù di un ordine
                resControllo.Messaggi = "ba_ordinddt"

                'carica il numero degli ordini (solo testata)
                For Each chiaveOrd In setBloccoElab
                    Dim testataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = oFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, chiaveOrd)
                    If testataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & chiaveOrd)
                    strElenco &= testataOrdine.NumeroOrdine & ","
                Next
                resControllo.Parametri = strElenco.TrimEnd(","c).Replace(",", ", ")
                Call HashBloccoElab.Add("OD_" & resControllo.Parametri, resControllo.Clone)
            ElseIf setListaTotOrdini.Count > 0 Then
                'carica il numero degli ordini (solo testata)
                For Each chiaveOrd In setListaTotOrdini
                    Dim testataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = oFunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, chiaveOrd)
                    If testataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & chiaveOrd)
                    strElenco &= testataOrdine.NumeroOrdine & ","
                Next
                resControllo.Parametri = strElenco.TrimEnd(","c).Replace(",", ", ")
                Call HashAttenzioni.Add("OD_" & resControllo.Parametri, resControllo.Clone)
            End If

            'rialloca gli hashtable
            HashControlli(TipoBloccoMov.Attenzione) = HashAttenzioni
            ' As in the first method, the same table objects are written back.
            HashControlli(TipoBloccoMov.BloccoElaborazione) = HashBloccoElab
            HashControlli(TipoBloccoMov.Errore) = HashErrors

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Same handling as the first method: the caller loses the three tables and receives
            ' only the generic-error list.
            HashControlli = New Hashtable 'imposta un blocco nel caso di un errore       
            Dim resControllo As New ResultBlk
            resControllo.Messaggi = "er_controllablocchi"
            Dim aList As New ArrayList
            Call aList.Add(resControllo)
            HashControlli(TipoBloccoMov.ErroreGenerico) = aList
        End Try
    End Sub

#End Region

End Class
