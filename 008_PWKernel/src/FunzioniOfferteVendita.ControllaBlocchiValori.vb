' Runs the block checks that a sales offer must pass on customer credit, on products and on order
' value, plus entry points for the automatic extra-charge calculation. Each ControllaBlocchi
' method shares one HashControlli table keyed by TipoBloccoMov. Its fisso, tempo_reale and
' tolleranza entries are Hashtables of ResultBlk keyed by a prefix plus a code ("FE_" credit,
' "PR_" product, "VA_" value). All three inner tables must already exist, because the code calls
' ContainsKey and Add on them directly. Messaggi containing "be_" routes a result to tempo_reale,
' "ba_" to tolleranza, and anything else to fisso; most paths skip a code already present in any
' of the three tables, so the methods can run one after another on the same table. On any
' exception a method logs it and replaces HashControlli with a new table holding only an errore
' entry.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.IO.Directory
Imports System.IO.FileStream

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Checks whether the customer's open exposure exceeds its franchise. The customer code comes
    ''' from Elemento, a line or the header. The exposure is summed from vl_fidi_calc over the
    ''' document types that CalcolaTipiDocFidoTempoReale returns, and an "FE_" entry is recorded
    ''' only when the franchise is exceeded.
    ''' </summary>
    Public Sub ControllaBlocchi_ElementoFidoTR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, PosizioneRighe As PosizioneRiga, Elemento As String, ChiaveRiga As Integer, ChiaveTestata As Integer)
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniElemento As New FunzioniElementi(Login)
            ' These are the same objects held in HashControlli, so every Add below is already
            ' visible to the caller before the write-back at the end.
            Dim HashBlocchi_O As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso)
            Dim HashBlocchi_TR As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale)
            Dim HashBlocchi_TL As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza)
            Dim Riga As New TelnoVan.TelnoVan.ResultBlk
            Dim TipoDoc As TelnoVan.TelnoVan.TipoBloccoMov

            ' Precedence is Elemento, then ChiaveRiga, then ChiaveTestata; only the first one that
            ' is set is used.
            If Elemento <> "" Then     'SE HO PASSATO IL PARAMETRO SE NO LO RECUPERO
                Riga.Parametri = Elemento
            Else
                ' PosizioneRighe chooses between the in-transit table and the saved offer lines;
                ' any other position leaves Parametri empty, so no check is done.
                If ChiaveRiga > 0 Then
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim _Riga As RigaOffertaInTransito = RecuperaRigaOffertaVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        ' A key of zero or less means the line could not be read. The exception
                        ' text is only logged, and the catch turns it into the generic error
                        ' result.
                        If _Riga.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOffertaVenditaInTransito_" & ChiaveRiga)
                        Else
                            ' Only product lines supply a customer code; other line types leave
                            ' Parametri empty and the method ends without adding anything.
                            If _Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                Riga.Parametri = _Riga.CodiceCliente
                            End If
                        End If
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim _Riga As RigaOfferta = RecuperaRigaOffertaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If _Riga.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOffertaVendita_" & ChiaveRiga)
                        Else
                            If _Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                Riga.Parametri = _Riga.CodiceCliente
                            End If
                        End If
                    End If
                ElseIf ChiaveTestata > 0 Then
                    Dim _Testata As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveTestata)
                    If _Testata.Chiave <= 0 Then
                        Throw New Exception("Er_RecuperaTestataOffertaVendita_" & ChiaveTestata)
                    Else
                        ' From the header the original account holder is used, not any billing
                        ' customer stored elsewhere.
                        Riga.Parametri = _Testata.IntestatarioOriginale
                    End If
                End If
            End If

            ' The "FE_" key is later built from DatiElemento.Codice, which may differ from this
            ' code once the billing customer replaces it.
            If Riga.Parametri <> "" Then
                Dim DatiElemento As FunzioniElementi.AnagraficaElementi = FunzioniElemento.PrelevaAnagraficaElementi(DBData, DBDataTran, If(Riga.Parametri, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If If(DatiElemento.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & If(Riga.Parametri, "").Trim)
                Else
                    'controllo se il cliente è una anagrafica accessoria in questo caso non ha l'anagrafica finanziaria compilata quindi here we go
                    If If(DatiElemento.ClienteFatturazione, "").Trim <> "" AndAlso
                       If(DatiElemento.Codice, "").Trim <> If(DatiElemento.ClienteFatturazione, "").Trim Then
                        ' An accessory record carries no financial data of its own, so the record
                        ' of its billing customer is loaded in its place and all later checks use
                        ' that customer.
                        DatiElemento = FunzioniElemento.PrelevaAnagraficaElementi(DBData, DBDataTran, If(DatiElemento.ClienteFatturazione, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If If(DatiElemento.Codice, "").Trim = "" Then
                            Throw New Exception("er_PrelevaAnagraficaElementi_" & If(DatiElemento.ClienteFatturazione, "").Trim)
                        End If
                    End If
                End If
                ' A financial attributes code of zero or less means the customer has no credit
                ' settings, and nothing is recorded for it.
                If DatiElemento.AttributiFinanziari.Codice > 0 Then
                    TipoDoc = FunzioniPW.RecuperaBlkDaControllareDaSoggettoFunzione(FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, DatiElemento.AttributiFinanziari)
                    ' errore ends the check through the catch, and the message carries the
                    ' function and the customer code to the log.
                    If TipoDoc = TelnoVan.TelnoVan.TipoBloccoMov.errore Then
                        Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & FunzioneDaControllare & "_CodEle_" & If(Riga.Parametri, "").Trim)
                    Else
                        ' This Return skips the write-back below, which is harmless because
                        ' nothing was added and the inner tables are the same references.
                        If DatiElemento.AttributiFinanziari.ValFranchigia = Decimal.Zero OrElse TipoDoc = TelnoVan.TelnoVan.TipoBloccoMov.ok Then
                            'SE LA FRANCHIGIA è A 0.0000 o se non ci sono tipodoc da controllare (ok) non faccio nulla
                            Return
                        Else
                            ' The key now uses the code whose financial data were read, so an
                            ' accessory record and its billing customer share one "FE_" entry.
                            Riga.Parametri = DatiElemento.Codice
                            Riga.Parametri2 = " - " & DatiElemento.RagioneSociale
                            Dim TipoDoc2 As TelnoVan.TelnoVan.TipoBloccoMov
                            ' The returned string is placed as text inside the IN list, while the
                            ' customer code is an ODBC parameter. TipoDoc2 is read afterwards to
                            ' choose which table the result goes to.
                            Dim TipoDoc_Percorso As String = FunzioniElemento.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, FunzioneDaControllare, TipoDoc2)
                            Dim Valore As Decimal = 0
                            Dim Sql As String = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & TipoDoc_Percorso & ")"
                            Dim Comm = New OdbcCommand(Sql, DBData, DBDataTran)
                            Comm.Parameters.AddWithValue("@ELEMENTO", If(DatiElemento.Codice, "").Trim)
                            Dim ris As Object = Comm.ExecuteScalar
                            ' No matching rows give DBNull, which leaves the exposure at 0, so the
                            ' franchise can never be exceeded in that case.
                            If Not ris Is DBNull.Value AndAlso Not ris Is Nothing Then
                                Valore = Decimal.Parse(ris)
                            End If

                            ' Example: a franchise of 1000 and a summed value of 1250.50 give 1000
                            ' < 1250.50, so a note "Val. Franchigia: " plus 1000 in N2 format for
                            ' the current culture is recorded. Equality does not block.
                            If DatiElemento.AttributiFinanziari.ValFranchigia < Valore Then
                                ' The result is recorded only if no earlier check placed the same
                                ' "FE_" code in any of the three tables, which also keeps Add from
                                ' raising on a duplicate key.
                                If Not HashBlocchi_O.ContainsKey("FE_" & Riga.Parametri) AndAlso Not HashBlocchi_TL.ContainsKey("FE_" & Riga.Parametri) AndAlso Not HashBlocchi_TR.ContainsKey("FE_" & Riga.Parametri) Then
                                    Riga.Nota = "Val. Franchigia: " & DatiElemento.AttributiFinanziari.ValFranchigia.ToString("N2")
                                    ' tolleranza gives a "ba_" message, tempo_reale a "be_" one,
                                    ' and fisso an empty message, which the routing below sends to
                                    ' the fisso table.
                                    If TipoDoc2 = TelnoVan.TelnoVan.TipoBloccoMov.tolleranza Then
                                        Riga.Messaggi = "ba_fidotr"
                                    ElseIf TipoDoc2 = TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale Then
                                        Riga.Messaggi = "be_fidotr"
                                    ElseIf TipoDoc2 = TelnoVan.TelnoVan.TipoBloccoMov.fisso Then
                                        Riga.Messaggi = ""
                                    End If

                                    If Riga.Messaggi.Contains("be_") Then
                                        ' A clone is stored so the table keeps its own copy of
                                        ' Riga's values.
                                        HashBlocchi_TR.Add("FE_" & Riga.Parametri, Riga.Clone)
                                    ElseIf Riga.Messaggi.Contains("ba_") Then
                                        HashBlocchi_TL.Add("FE_" & Riga.Parametri, Riga.Clone)
                                    Else
                                        HashBlocchi_O.Add("FE_" & Riga.Parametri, Riga.Clone)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'Ritorno valori
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso) = HashBlocchi_O
            ' The write-back stores the same three references again, so HashControlli keeps its
            ' three keys even if the caller handed in a table rebuilt elsewhere.
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza) = HashBlocchi_TL
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale) = HashBlocchi_TR

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' HashControlli is ByRef, so the caller's table is replaced outright. After an error
            ' it has no fisso, tolleranza or tempo_reale keys, only errore.
            HashControlli = New Hashtable
            Dim M As New TelnoVan.TelnoVan.ResultBlk
            M.Messaggi = "er_controllablocchi"
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.errore) = New ArrayList From {M}
        End Try
    End Sub

    ''' <summary>
    ''' Runs the product block check (ControllaBloccoMov) for one product, one line, a list of
    ''' in-transit lines, or every line of an offer. Each checked product is recorded as "PR_" in
    ''' the table chosen by its message, including the fisso table when it is not blocked.
    ''' </summary>
    Public Sub ControllaBlocchi_ProdottoRigheOfferta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, PosizioneRighe As PosizioneRiga, Prodotto As String, ChiaveRiga As Integer, ListaChiaviRighe As String, ChiaveTestata As Integer, ProdottiObsoletiDaSostituire As String, DataOfferta As Integer)

        ' This second connection is opened outside DBDataTran and is used only to read substitute
        ' product descriptions. The Finally closes it on every path.
        Dim DBDataRead As New OdbcConnection
        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim HashBlocchi_O As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso)
            Dim HashBlocchi_TR As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale)
            Dim HashBlocchi_TL As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza)
            Dim Riga As New TelnoVan.TelnoVan.ResultBlk

            ' Precedence is Prodotto, ChiaveRiga, ListaChiaviRighe, then ChiaveTestata; only the
            ' first one that is set is checked.
            If Prodotto <> "" Then     'SE HO PASSATO IL PARAMETRO SE NO LO RECUPERO
                Riga.Parametri = Prodotto
                If If(Prodotto, "").Trim <> "" Then
                    ' The description is read through the connection string rather than the open
                    ' transaction.
                    Riga.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", If(Prodotto, "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "") & ""
                End If
                Riga.Nota = ""
                ' ControllaBloccoMov returns the message code that drives the routing below and
                ' fills Riga.Nota.
                Riga.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Riga.Parametri, Riga.Nota)
                If Riga.Messaggi.Contains("be_") Then
                    HashBlocchi_TR.Add("PR_" & Riga.Parametri, Riga.Clone)
                ElseIf Riga.Messaggi.Contains("ba_") Then
                    HashBlocchi_TL.Add("PR_" & Riga.Parametri, Riga.Clone)
                Else
                    HashBlocchi_O.Add("PR_" & Riga.Parametri, Riga.Clone)
                End If

            Else
                If ChiaveRiga > 0 Then

                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim _Riga As RigaOffertaInTransito = RecuperaRigaOffertaVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If _Riga.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOffertaVenditaInTransito_" & ChiaveRiga)
                        Else
                            If _Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                ' A product already recorded under "PR_" in any table is not set
                                ' here, so Parametri stays empty and the check below is skipped.
                                If Not HashBlocchi_O.ContainsKey("PR_" & _Riga.Prodotto) AndAlso Not HashBlocchi_TL.ContainsKey("PR_" & _Riga.Prodotto) AndAlso Not HashBlocchi_TR.ContainsKey("PR_" & _Riga.Prodotto) Then
                                    Riga.Parametri = _Riga.Prodotto
                                    Riga.Parametri2 = " - " & _Riga.DescrizioneProdotto
                                End If
                            End If
                        End If
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        Dim _Riga As RigaOfferta = RecuperaRigaOffertaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If _Riga.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOffertaVendita_" & ChiaveRiga)
                        Else
                            If _Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                If Not HashBlocchi_O.ContainsKey("PR_" & _Riga.Prodotto) AndAlso Not HashBlocchi_TL.ContainsKey("PR_" & _Riga.Prodotto) AndAlso Not HashBlocchi_TR.ContainsKey("PR_" & _Riga.Prodotto) Then
                                    Riga.Parametri = _Riga.Prodotto
                                    Riga.Parametri2 = " - " & _Riga.DescrizioneProdotto
                                End If
                            End If
                        End If
                    End If

                    ' Parametri is still empty when the line is not a product or its product was
                    ' already checked.
                    If Riga.Parametri <> "" Then
                        Riga.Nota = ""
                        Riga.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Riga.Parametri, Riga.Nota)
                        If Riga.Messaggi.Contains("be_") Then
                            HashBlocchi_TR.Add("PR_" & Riga.Parametri, Riga.Clone)
                        ElseIf Riga.Messaggi.Contains("ba_") Then
                            HashBlocchi_TL.Add("PR_" & Riga.Parametri, Riga.Clone)
                        Else
                            HashBlocchi_O.Add("PR_" & Riga.Parametri, Riga.Clone)
                        End If
                    End If

                ElseIf ListaChiaviRighe <> "" Then     'ZOOM MULTIPLO IMPORTAZIONE RIGHE
                    ' Lines are read from the in-transit table whatever PosizioneRighe says.
                    Dim listaRighe As ArrayList = RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    For Each rigaTransito As RigaOffertaInTransito In listaRighe
                        ' Riga is reused for every line, which is why each table receives a clone
                        ' rather than Riga itself.
                        If rigaTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                            If Not HashBlocchi_O.ContainsKey("PR_" & rigaTransito.Prodotto) AndAlso Not HashBlocchi_TL.ContainsKey("PR_" & rigaTransito.Prodotto) AndAlso Not HashBlocchi_TR.ContainsKey("PR_" & rigaTransito.Prodotto) Then
                                Riga.Parametri = rigaTransito.Prodotto
                                Riga.Parametri2 = " - " & rigaTransito.DescrizioneProdotto
                                Riga.Nota = ""
                                Riga.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Riga.Parametri, Riga.Nota)
                                If Riga.Messaggi.Contains("be_") Then
                                    HashBlocchi_TR.Add("PR_" & Riga.Parametri, Riga.Clone)
                                    ' The first product with a "be_" block ends the loop, so later
                                    ' lines are not checked in this call.
                                    Exit For
                                ElseIf Riga.Messaggi.Contains("ba_") Then
                                    HashBlocchi_TL.Add("PR_" & Riga.Parametri, Riga.Clone)
                                Else
                                    HashBlocchi_O.Add("PR_" & Riga.Parametri, Riga.Clone)
                                End If
                            End If
                        End If
                    Next

                ElseIf ChiaveTestata > 0 Then     'SELEZIONE DI TUTTE LE RIGHE OFFERTA
                    Dim listaRighe As New ArrayList
                    listaRighe = RecuperaRigheOffertaVendita(DBData, DBDataTran, ChiaveTestata, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
                    For Each rigaOfferta As RigaOfferta In listaRighe
                        Dim prodottoDaControllare = rigaOfferta.Prodotto
                        Dim desProdottoDaControllare = rigaOfferta.DescrizioneProdotto
                        ' When the line's product appears in the comma-separated list of obsolete
                        ' codes, its substitute is checked instead of it.
                        If ProdottiObsoletiDaSostituire.ListContains(rigaOfferta.Prodotto, ",") Then
                            ' The substitute is looked up at the offer date, or at today in
                            ' yyyyMMdd form when DataOfferta is zero or less.
                            Dim prodSostituto As String = FunzioniProdotti.RecuperaProdottoSostitutivo(DBData, DBDataTran, rigaOfferta.Prodotto, If(DataOfferta > 0, DataOfferta, Date.Now.ToString("yyyyMMdd")))
                            ' An empty substitute keeps the original product and its description.
                            If prodSostituto.IsNotEmpty Then
                                prodottoDaControllare = prodSostituto
                                ' The substitute's description is read through DBDataRead, outside
                                ' the transaction.
                                desProdottoDaControllare = Utility.GetCodeValue(DBDataRead, "an_prod", prodottoDaControllare, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                            End If
                        End If
                        ' The dedupe key is the product actually checked, so a substitute that
                        ' serves several obsolete lines is checked once.
                        If Not HashBlocchi_O.ContainsKey("PR_" & prodottoDaControllare) AndAlso Not HashBlocchi_TL.ContainsKey("PR_" & prodottoDaControllare) AndAlso Not HashBlocchi_TR.ContainsKey("PR_" & prodottoDaControllare) Then
                            Riga.Parametri = prodottoDaControllare
                            Riga.Parametri2 = " - " & desProdottoDaControllare
                            Riga.Nota = ""
                            Riga.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Riga.Parametri, Riga.Nota)
                            If Riga.Messaggi.Contains("be_") Then
                                HashBlocchi_TR.Add("PR_" & Riga.Parametri, Riga.Clone)
                                ' As in the multiple-import branch, a "be_" result stops the scan
                                ' of the remaining offer lines.
                                Exit For
                            ElseIf Riga.Messaggi.Contains("ba_") Then
                                HashBlocchi_TL.Add("PR_" & Riga.Parametri, Riga.Clone)
                            Else
                                HashBlocchi_O.Add("PR_" & Riga.Parametri, Riga.Clone)
                            End If
                        End If
                    Next

                End If
            End If

            'Ritorno valori
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso) = HashBlocchi_O
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza) = HashBlocchi_TL
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale) = HashBlocchi_TR


            ' The read connection is closed here on success; the Finally closes it if an exception
            ' skipped this line.
            DBDataRead.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Same error contract as the other checks: only an errore key remains in the caller's
            ' table.
            HashControlli = New Hashtable
            Dim M As New TelnoVan.TelnoVan.ResultBlk
            M.Messaggi = "er_controllablocchi"
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.errore) = New ArrayList From {M}
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Checks the offer's total value against the customer's minimum and maximum order values and
    ''' records "VA_" plus the customer code. It then repeats the check for the billing customer
    ''' when the record points to a different one.
    ''' </summary>
    Public Sub ControllaBlocchi_Valori(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, PosizioneRighe As PosizioneRiga, Elemento As String, Causale As String, ChiaveRiga As Integer, ListaChiaviRighe As String, ChiaveTestata As Integer, DataOfferta As Integer)
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniElemento As New FunzioniElementi(Login)
            ' These are the configuration values for offer handling; only CONTROLLOVALOREBLOCCANTE
            ' is read below.
            Dim Parametri = Utility.GetFunctions("GestioneOffertevendita", "", True, False)
            Dim HashBlocchi_O As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso)
            Dim HashBlocchi_TR As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale)
            Dim HashBlocchi_TL As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza)
            Dim Riga As New TelnoVan.TelnoVan.ResultBlk
            Dim _Testata As TestataOffertaVendita
            ' The header is needed both for the default customer and for the total used with
            ' PosizioneRiga.Testata.
            If ChiaveTestata > 0 Then
                _Testata = RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveTestata)
                If _Testata.Chiave <= 0 Then
                    Throw New Exception("er_ChiaveTestataOfferta_" & ChiaveTestata)
                Else
                    If Elemento = "" Then
                        Elemento = _Testata.IntestatarioOriginale
                    End If
                End If
            End If

            ' A customer already recorded under "VA_" in any table is not checked again.
            If Elemento <> "" AndAlso Not HashBlocchi_O.ContainsKey("VA_" & Elemento) AndAlso Not HashBlocchi_TL.ContainsKey("VA_" & Elemento) AndAlso Not HashBlocchi_TR.ContainsKey("VA_" & Elemento) Then
                Dim LimitiFinanziariOfferte = FunzioniElemento.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Elemento)
                ' With both limits at zero or less the customer has no value limits, and nothing
                ' is recorded.
                If LimitiFinanziariOfferte.ValMinOrd > 0 OrElse LimitiFinanziariOfferte.ValMaxOrd > 0 Then
                    Riga.Parametri = Elemento
                    If If(Elemento, "").Trim <> "" Then
                        Riga.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Elemento, "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If
                    Riga.Nota = ""
                    Riga.Messaggi = ""
                    Dim valoreRighe As Decimal = 0
                    ' Transito sums the in-transit lines named in ListaChiaviRighe; Testata takes
                    ' the header total. Any other position leaves the value at 0.
                    If PosizioneRighe = PosizioneRiga.Transito Then
                        Dim listaRighe As New ArrayList
                        listaRighe = RecuperaRigheOffertaVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        For Each rigaTransito As RigaOffertaInTransito In listaRighe
                            ' Despite its name, this holds the discounted unit price of the line,
                            ' which is then converted and multiplied by the quantity.
                            Dim ScontoTotale As Decimal = CalcolaPrezzoScontatoRigaOffertaInTransito(rigaTransito)
                            Dim Cambio As Decimal = 1
                            Dim PrezzoConvertitoInValutaAzienda = ScontoTotale
                            If Login.ValutaAzienda <> rigaTransito.Valuta Then
                                ' An invalid date is replaced by today. DataOfferta is a by-value
                                ' parameter, so the new date stays for the later lines and the
                                ' recursive call but never reaches the caller.
                                If Not Utility.IsDate(DataOfferta) Then DataOfferta = Integer.Parse(Date.Now.ToString("yyyyMMdd"))
                                PrezzoConvertitoInValutaAzienda = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, rigaTransito.Valuta, DataOfferta, ScontoTotale, Cambio)
                            End If
                            ' Each line is rounded before it is summed. Example: price 12.345 and
                            ' quantity 3 give 37.035, which rounds away from zero to 37.04.
                            Dim ValoreRiga As Decimal = Math.Round(PrezzoConvertitoInValutaAzienda * rigaTransito.Quantita, 2, MidpointRounding.AwayFromZero)
                            valoreRighe += ValoreRiga
                        Next
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        If ChiaveTestata > 0 Then
                            ' With no header key the value stays 0, which fails any minimum above
                            ' 0.
                            valoreRighe = _Testata.TotaleOffertaVA
                        End If
                    End If
                    ' Only a limit above zero is checked. Example: ValMinOrd 500, ValMaxOrd 0 and
                    ' a total of 420 give 420 < 500, so the offer is out of range.
                    If (LimitiFinanziariOfferte.ValMinOrd > 0 AndAlso valoreRighe < LimitiFinanziariOfferte.ValMinOrd) OrElse (LimitiFinanziariOfferte.ValMaxOrd > 0 AndAlso valoreRighe > LimitiFinanziariOfferte.ValMaxOrd) Then
                        Riga.Messaggi = "ba_valoriord"
                        Riga.Nota = LimitiFinanziariOfferte.NotaImp
                        ' A parameter set to true makes the value check blocking. Boolean.Parse
                        ' raises on text other than true or false, and the catch then turns that
                        ' into the error result.
                        If Parametri.ContainsKey("CONTROLLOVALOREBLOCCANTE") AndAlso Boolean.Parse(If(Parametri("CONTROLLOVALOREBLOCCANTE"), "").Trim) Then
                            Riga.Messaggi = "be_valoriord"
                            HashBlocchi_TR.Add("VA_" & Riga.Parametri, Riga.Clone)
                        Else
                            HashBlocchi_TL.Add("VA_" & Riga.Parametri, Riga.Clone)
                        End If
                    Else
                        ' An offer within range is still recorded, in the fisso table, so the
                        ' customer is not checked again.
                        HashBlocchi_O.Add("VA_" & Riga.Parametri, Riga.Clone)
                    End If
                End If
            End If

            'Ritorno valori
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.fisso) = HashBlocchi_O
            ' The write-back happens before the accessory check, because the recursive call below
            ' works on the same HashControlli.
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tolleranza) = HashBlocchi_TL
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.tempo_reale) = HashBlocchi_TR


            'controllo indirizzi accessori
            If If(Elemento, "").Trim <> "" Then
                ' This lookup uses DBData without the transaction argument.
                Dim DatiElemento As FunzioniElementi.AnagraficaElementi = FunzioniElemento.PrelevaAnagraficaElementi(DBData, If(Elemento, "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If If(DatiElemento.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & If(Elemento, "").Trim)
                Else
                    'controllo se il cliente è una anagrafica accessoria in questo caso non ha l'anagrafica finanziaria compilata quindi here we go
                    If If(DatiElemento.Codice, "").Trim <> If(DatiElemento.ClienteFatturazione, "").Trim Then
                        ' The recursion runs whenever Codice differs from ClienteFatturazione, and
                        ' an empty billing code also differs. Because HashControlli is ByRef, an
                        ' error in the recursive call replaces the caller's table as well.
                        ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRighe, If(DatiElemento.ClienteFatturazione, "").Trim, Causale, ChiaveRiga, ListaChiaviRighe, ChiaveTestata, DataOfferta)
                    End If
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The errore entry replaces all results gathered so far, including those added before
            ' a recursive call failed.
            HashControlli = New Hashtable
            Dim M As New TelnoVan.TelnoVan.ResultBlk
            M.Messaggi = "er_controllablocchi"
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.errore) = New ArrayList From {M}
        End Try
    End Sub

    ''' <summary>
    ''' Self-contained overload that opens its own connection and transaction, commits on success,
    ''' and rolls back and returns -1 on any failure or negative result.
    ''' </summary>
    Public Function CalcolaSpeseAggAuto(kOfferta As Integer) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' This calls the overload that takes a connection, a transaction and the offer key.
            Dim Risultato As Integer = CalcolaSpeseAggAuto(DBData, DBDataTran, kOfferta)
            ' A negative result is treated as failure, so the transaction is rolled back instead
            ' of committed.
            If Risultato < 0 Then Throw New Exception("er_CalcolaSpeseAggAuto_" & kOfferta)
            DBDataTran.Commit()
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction, for
            ' example while opening the connection.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's open connection without a transaction. It neither closes the
    ''' connection nor commits anything, and returns -1 when the header is missing or the
    ''' calculation fails.
    ''' </summary>
    Public Function CalcolaSpeseAggAuto(ByRef DBdata As OdbcConnection, kOfferta As Integer) As Integer
        Try
            Dim Testata As TestataOffertaVendita
            Dim SpeseAgg As Integer
            ' Nothing is passed as the transaction, so the header read is not part of any
            ' transaction the caller may have open.
            Testata = RecuperaTestataOffertaVendita(DBdata, Nothing, kOfferta)
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOffertaVendita_" & kOfferta)
            ' The overload taking the loaded header does the calculation; a negative result is
            ' turned into an exception and reported as -1.
            SpeseAgg = CalcolaSpeseAggAuto(DBdata, Nothing, Testata)
            If SpeseAgg < 0 Then Throw New Exception("er_CalcolaSpeseAggAuto_" & Testata.Chiave)
            Return SpeseAgg
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
