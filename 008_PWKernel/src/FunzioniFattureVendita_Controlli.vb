' Runs the movement-block checks for a sales invoice on three subjects: the customer entity, the
' entity's real-time credit limit, and the products on invoice rows. Each method reads a shared
' HashControlli table whose Blocca, Avverto and AvvertoBlocco entries must already hold inner
' Hashtables. Results build up across calls under keys prefixed "EL_", "FE_" or "PR_", so a
' subject already recorded in any of the three tables is not checked again. The subject code comes
' from an explicit code, a row key (in-transit or stored rows, chosen by PosizioneRighe) or an
' invoice header key. On any exception the error is logged and HashControlli is replaced by a
' fresh table holding only a Tutti entry, and all earlier results are lost.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

#Region "Blocchi"

    ''' <summary>
    ''' Checks the block on the customer entity. The entity code comes from Elemento, or the POS row
    ''' holder, or the header's original holder. The outcome is filed in one of the three inner
    ''' tables under "EL_" plus the code.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, _
                                         ByVal FunzioneDaControllare As PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione, _
                                         ByVal PosizioneRighe As PosizioneRiga, _
                                         ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)
        Try
            Dim FunPW As New PWKernel.FunzioniPegasoWeb(Login)
            ' The three inner tables are taken by reference, so adding to them changes the tables
            ' held in HashControlli. If an entry is absent, the cast yields Nothing and the first
            ' ContainsKey call fails into the catch.
            Dim HashBloccanoElemento As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Blocca), Hashtable)
            Dim HashAvvertono_BloccanoElemento As Hashtable = CType(HashControlli.Item(TipoBloccoMov.AvvertoBlocco), Hashtable)
            Dim HashAvvertonoElemento As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Avverto), Hashtable)

            Dim ResultBlk_Elemento As New ResultBlk

            ' The sources are tried in priority order: an explicit code wins over ChiaveRiga, and
            ' ChiaveRiga wins over ChiaveTestata. If none is given, Parametri stays empty and
            ' nothing is checked.
            If Elemento <> "" Then
                ResultBlk_Elemento.Parametri = Elemento
                If Trim(ResultBlk_Elemento.Parametri) <> "" Then
                    ' Parametri2 is only display text: " - " followed by the RAGIONE value looked
                    ' up from an_enti by CODICE.
                    ResultBlk_Elemento.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(ResultBlk_Elemento.Parametri), "CODICE", "RAGIONE", True, Nothing, "") & ""
                End If
            ElseIf ChiaveRiga > 0 Then
                ' Transito reads the in-transit row and Testata reads the stored row. Any other
                ' PosizioneRighe value leaves Parametri empty.
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaFatVen As RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' A non-positive Chiave means the row was not found. The exception carries the
                    ' key in its message and ends in the catch below.
                    If RigaFatVen.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & ChiaveRiga)
                    Else
                        ' Only POS rows supply a holder code. Other row types leave Parametri
                        ' empty, so the method records nothing for them.
                        If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS Then
                            ResultBlk_Elemento.Parametri = RigaFatVen.CodiceIntestatario
                            If Trim(ResultBlk_Elemento.Parametri) <> "" Then
                                ResultBlk_Elemento.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(ResultBlk_Elemento.Parametri), "CODICE", "RAGIONE", True, Nothing, "") & ""
                            End If
                        End If
                    End If
                Else
                    If PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaFatVen As RigaFattura = RecuperaRigaFatturaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaFatVen.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveRiga)
                        Else
                            If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS Then
                                ResultBlk_Elemento.Parametri = RigaFatVen.CodiceIntestatario
                                If Trim(ResultBlk_Elemento.Parametri) <> "" Then
                                    ResultBlk_Elemento.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(ResultBlk_Elemento.Parametri), "CODICE", "RAGIONE", True, Nothing, "") & ""
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf ChiaveTestata > 0 Then
                Dim FatVen As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveTestata)
                If FatVen.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaTestataOrdineVendita_" & ChiaveTestata)
                Else
                    ' IntestatarioOriginale is used here, not any other holder field of the
                    ' header.
                    ResultBlk_Elemento.Parametri = FatVen.IntestatarioOriginale
                    If Trim(ResultBlk_Elemento.Parametri) <> "" Then
                        ResultBlk_Elemento.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Trim(ResultBlk_Elemento.Parametri), "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If
                End If
            End If

            If ResultBlk_Elemento.Parametri <> "" Then
                ' Skips the query when the code is already in any of the three tables, so each
                ' entity is checked at most once per HashControlli.
                If Not HashBloccanoElemento.ContainsKey("EL_" & ResultBlk_Elemento.Parametri) AndAlso _
                    Not HashAvvertonoElemento.ContainsKey("EL_" & ResultBlk_Elemento.Parametri) AndAlso _
                    Not HashAvvertono_BloccanoElemento.ContainsKey("EL_" & ResultBlk_Elemento.Parametri) Then
                    ResultBlk_Elemento.Nota = ""
                    ' Nota is reset first because it is passed along with the code to
                    ' ControllaBloccoMov. The returned message code alone decides which table
                    ' receives the entry.
                    ResultBlk_Elemento.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, _
                                                                           FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, _
                                                                           FunzioneDaControllare, _
                                                                           ResultBlk_Elemento.Parametri, _
                                                                           ResultBlk_Elemento.Nota)
                    ' Routing rule shared by all three methods: a message containing "be_" goes to
                    ' AvvertoBlocco, one containing "ba_" goes to Avverto, and anything else goes
                    ' to Blocca, an empty message included.
                    If ResultBlk_Elemento.Messaggi.Contains("be_") Then
                        HashAvvertono_BloccanoElemento.Add("EL_" & ResultBlk_Elemento.Parametri, ResultBlk_Elemento.Clone)
                    ElseIf ResultBlk_Elemento.Messaggi.Contains("ba_") Then
                        HashAvvertonoElemento.Add("EL_" & ResultBlk_Elemento.Parametri, ResultBlk_Elemento.Clone)
                    Else
                        HashBloccanoElemento.Add("EL_" & ResultBlk_Elemento.Parametri, ResultBlk_Elemento.Clone)
                    End If
                End If
            End If

            ' Writes the same references back, so the three entries keep pointing at the updated
            ' inner tables.
            HashControlli.Item(TipoBloccoMov.Blocca) = HashBloccanoElemento
            HashControlli.Item(TipoBloccoMov.Avverto) = HashAvvertonoElemento
            HashControlli.Item(TipoBloccoMov.AvvertoBlocco) = HashAvvertono_BloccanoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' HashControlli is ByRef, so the caller receives this new table. Results gathered
            ' before the failure are dropped and only the Tutti error list remains.
            HashControlli = New Hashtable
            Dim ResultBlk_Errore As New ResultBlk
            ResultBlk_Errore.Messaggi = "er_controllablocchi"
            Dim Ritorno As New ArrayList
            Ritorno.Add(ResultBlk_Errore)
            HashControlli.Item(TipoBloccoMov.Tutti) = Ritorno
        End Try
    End Sub

    ''' <summary>
    ''' Checks the entity's real-time credit limit. The method sums the stored values of the
    ''' relevant document types, adds ValoreDaAggiungere, and records a "FE_" entry when the total
    ''' exceeds the entity's ValFranchigia.
    ''' </summary>
    Public Sub ControllaBlocchi_ElementoFidoTR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, _
                                                ByVal FunzioneDaControllare As PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione, _
                                                ByVal PosizioneRighe As PosizioneRiga, _
                                                ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer, _
                                                ByVal ValoreDaAggiungere As Decimal, ByVal ControllaSempre As Boolean)
        Try
            Dim FunPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim FunEle As New FunzioniElementi(Login)

            Dim HashBloccano_Fido As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Blocca), Hashtable)
            Dim HashAvvertono_BloccanoFido As Hashtable = CType(HashControlli.Item(TipoBloccoMov.AvvertoBlocco), Hashtable)
            Dim HashAvvertono_Fido As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Avverto), Hashtable)

            ' Returns early, without touching HashControlli, unless ControllaSempre is set or the
            ' amount to add is positive. For example, adding 0 with ControllaSempre False checks
            ' nothing.
            If Not (ControllaSempre OrElse ValoreDaAggiungere > 0) Then
                Exit Sub
            End If

            Dim EleControllare As New ResultBlk
            ' The entity is resolved in the same order as in ControllaBlocchi_Elemento, but no
            ' company name is looked up at this stage.
            If Elemento <> "" Then
                EleControllare.Parametri = Elemento
            ElseIf ChiaveRiga > 0 Then
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaFatVen As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaFatVen.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & ChiaveRiga)
                    Else
                        If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS Then
                            EleControllare.Parametri = RigaFatVen.CodiceIntestatario
                        End If
                    End If
                Else
                    If PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaFatVen As PWKernel.FunzioniFattureVendita.RigaFattura = RecuperaRigaFatturaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaFatVen.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveRiga)
                        Else
                            If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS Then
                                EleControllare.Parametri = RigaFatVen.CodiceIntestatario
                            End If
                        End If
                    End If
                End If
            ElseIf ChiaveTestata > 0 Then
                Dim FatVen As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveTestata)
                If FatVen.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaTestataOrdineVendita_" & ChiaveTestata)
                Else
                    EleControllare.Parametri = FatVen.IntestatarioOriginale
                End If
            End If

            If EleControllare.Parametri <> "" Then
                ' Loads the entity record, whose Codice, RagioneSociale and AttributiFinanziari
                ' drive the rest of the check. An empty returned Codice is treated as not found
                ' and raises.
                Dim Anagr As FunzioniElementi.AnagraficaElementi = FunEle.PrelevaAnagraficaElementi(DBData, DBDataTran, Trim(EleControllare.Parametri), _
                                                                                   FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, _
                                                                                   True, False, False, False)

                If Trim(Anagr.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(EleControllare.Parametri))
                Else
                    ' An entity whose AttributiFinanziari.Codice is not positive gets no credit
                    ' check, and the tables are written back unchanged.
                    If Anagr.AttributiFinanziari.Codice > 0 Then
                        ' Asks which block type applies to this entity and function. Tutti is
                        ' treated as a lookup failure and raises.
                        Dim TipoBloccoControllare As TipoBloccoMov = FunPW.RecuperaBlkDaControllareDaSoggettoFunzione(FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, _
                                                                                                                                 FunzioneDaControllare, _
                                                                                                                                 Anagr.AttributiFinanziari)
                        If TipoBloccoControllare = TipoBloccoMov.Tutti Then
                            Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & FunzioneDaControllare & "_CodEle_" & Trim(EleControllare.Parametri))
                        ElseIf Anagr.AttributiFinanziari.ValFranchigia = 0 OrElse TipoBloccoControllare = TipoBloccoMov.Nessuno Then
                            Exit Sub
                        Else
                            ' From here on the key and display text use the code and name from the
                            ' loaded record rather than the caller's input.
                            EleControllare.Parametri = Anagr.Codice
                            EleControllare.Parametri2 = " - " & Anagr.RagioneSociale
                            ' TipoBlk starts as Blocca and is passed to
                            ' CalcolaTipiDocFidoTempoReale. The branches below read it after that
                            ' call, so the message depends on whatever value it holds then.
                            Dim TipoBlk As TipoBloccoMov = TipoBloccoMov.Blocca
                            Dim TipoDoc As String = FunEle.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, FunzioneDaControllare, TipoBlk)

                            Dim ValoreAttuale As Decimal = 0
                            ' TipoDoc is spliced straight into the IN clause, so it must already
                            ' be a valid SQL value list. Only the entity code goes in as an ODBC
                            ' parameter.
                            Dim Sql1 As String = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & TipoDoc & ")"
                            Dim Cmd As New OdbcCommand(Sql1, DBData, DBDataTran)
                            Cmd.Parameters.AddWithValue("@ELEMENTO", Trim(Anagr.Codice))
                            ' SUM returns NULL when no rows match. In that case ValoreAttuale
                            ' stays 0 and the check rests on ValoreDaAggiungere alone.
                            Dim sommaVL As Object = Cmd.ExecuteScalar
                            If Not sommaVL Is DBNull.Value AndAlso sommaVL IsNot Nothing Then
                                ValoreAttuale = Decimal.Parse(CStr(sommaVL))
                            End If

                            ' Worked example: stored sum 8000 plus 1500 to add gives 9500. A
                            ' ValFranchigia of 9000 is below 9500, so an entry is recorded. A
                            ' ValFranchigia of 10000 records nothing.
                            ValoreAttuale += ValoreDaAggiungere
                            If Anagr.AttributiFinanziari.ValFranchigia < ValoreAttuale _
                                AndAlso Not HashBloccano_Fido.ContainsKey("FE_" & EleControllare.Parametri) _
                                AndAlso Not HashAvvertono_Fido.ContainsKey("FE_" & EleControllare.Parametri) _
                                AndAlso Not HashAvvertono_BloccanoFido.ContainsKey("FE_" & EleControllare.Parametri) Then
                                ' The note shows the limit with two decimals, in the format of the
                                ' current culture.
                                EleControllare.Nota = "Val. Franchigia: " & Anagr.AttributiFinanziari.ValFranchigia.ToString("N2")
                                ' Blocca produces an empty message, which the routing below files
                                ' in the Blocca table. Avverto and AvvertoBlocco produce the "ba_"
                                ' and "be_" codes.
                                If TipoBlk = TipoBloccoMov.Avverto Then
                                    EleControllare.Messaggi = "ba_fidotr"
                                ElseIf TipoBlk = TipoBloccoMov.AvvertoBlocco Then
                                    EleControllare.Messaggi = "be_fidotr"
                                ElseIf TipoBlk = TipoBloccoMov.Blocca Then
                                    EleControllare.Messaggi = ""
                                End If
                                If EleControllare.Messaggi.Contains("be_") Then
                                    HashAvvertono_BloccanoFido.Add("FE_" & EleControllare.Parametri, EleControllare.Clone)
                                ElseIf EleControllare.Messaggi.Contains("ba_") Then
                                    HashAvvertono_Fido.Add("FE_" & EleControllare.Parametri, EleControllare.Clone)
                                Else
                                    HashBloccano_Fido.Add("FE_" & EleControllare.Parametri, EleControllare.Clone)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Written back on every path that reaches here, including when no entity was resolved.
            HashControlli.Item(TipoBloccoMov.Blocca) = HashBloccano_Fido
            HashControlli.Item(TipoBloccoMov.Avverto) = HashAvvertono_Fido
            HashControlli.Item(TipoBloccoMov.AvvertoBlocco) = HashAvvertono_BloccanoFido
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim ResultBlk_Errore As New ResultBlk
            ResultBlk_Errore.Messaggi = "er_controllablocchi"
            Dim Ritorno As New ArrayList
            Ritorno.Add(ResultBlk_Errore)
            HashControlli.Item(TipoBloccoMov.Tutti) = Ritorno
        End Try
    End Sub

    ''' <summary>
    ''' Checks the block on products. A product comes from the Prodotto code, a single row, a list
    ''' of row keys, an entity/causale pair for in-transit rows, or all POS rows of an invoice. Each
    ''' outcome is filed under "PR_" plus the product code.
    ''' </summary>
    Public Sub ControllaBlocchi_ProdottoRigheFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, _
                               ByVal FunzioneDaControllare As PWKernel.FunzioniPegasoWeb.BloccoMov_Funzione, _
                               ByVal PosizioneRighe As PosizioneRiga, _
                               ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal Elemento As String, ByVal Causale As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer)
        Try
            Dim FunPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim HashBloccanoProdotto As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Blocca), Hashtable)
            Dim HasBlkAvvProd As Hashtable = CType(HashControlli.Item(TipoBloccoMov.AvvertoBlocco), Hashtable)
            Dim HashAvvertonoProdotto As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Avverto), Hashtable)
            Dim ResultBlk_Prodotto As New ResultBlk

            ' With an explicit Prodotto the check runs without first looking in the tables. A code
            ' already present makes Add raise, and the catch then replaces HashControlli with the
            ' error entry.
            If Prodotto <> "" Then
                ResultBlk_Prodotto.Parametri = Prodotto
                ResultBlk_Prodotto.Nota = ""
                ResultBlk_Prodotto.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Nota)
                If ResultBlk_Prodotto.Messaggi.Contains("be_") Then
                    HasBlkAvvProd.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                ElseIf ResultBlk_Prodotto.Messaggi.Contains("ba_") Then
                    HashAvvertonoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                Else
                    HashBloccanoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                End If
            ElseIf ChiaveRiga > 0 Then
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaFatVen As RigaFatturaInTransito = RecuperaRigaFatturaVendita_InTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaFatVen.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito_" & ChiaveRiga)
                    Else
                        ' For a single row, the duplicate test is folded into this condition. A
                        ' product that is already recorded, or a non-POS row, leaves Parametri
                        ' empty and skips the query below.
                        If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS AndAlso _
                            Not HashBloccanoProdotto.ContainsKey("PR_" & RigaFatVen.Prodotto) AndAlso _
                            Not HashAvvertonoProdotto.ContainsKey("PR_" & RigaFatVen.Prodotto) AndAlso _
                            Not HasBlkAvvProd.ContainsKey("PR_" & RigaFatVen.Prodotto) Then

                            ResultBlk_Prodotto.Parametri = RigaFatVen.Prodotto
                        End If
                    End If
                Else
                    If PosizioneRighe = PosizioneRiga.Testata Then
                        Dim RigaFatVen As RigaFattura = RecuperaRigaFatturaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaFatVen.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveRiga)
                        Else
                            If RigaFatVen.TipoRiga = TipoRigaCicloAttivo.POS AndAlso _
                                Not HashBloccanoProdotto.ContainsKey("PR_" & RigaFatVen.Prodotto) AndAlso _
                                Not HashAvvertonoProdotto.ContainsKey("PR_" & RigaFatVen.Prodotto) AndAlso _
                                Not HasBlkAvvProd.ContainsKey("PR_" & RigaFatVen.Prodotto) Then

                                ResultBlk_Prodotto.Parametri = RigaFatVen.Prodotto
                            End If
                        End If
                    End If
                End If

                ' Shared by both single-row branches, and reached only when a new POS product was
                ' found.
                If ResultBlk_Prodotto.Parametri <> "" Then
                    ResultBlk_Prodotto.Nota = ""
                    ResultBlk_Prodotto.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Nota)
                    If ResultBlk_Prodotto.Messaggi.Contains("be_") Then
                        HasBlkAvvProd.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                    ElseIf ResultBlk_Prodotto.Messaggi.Contains("ba_") Then
                        HashAvvertonoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                    Else
                        HashBloccanoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                    End If
                End If
            ElseIf ListaChiaviRighe <> "" OrElse (Elemento <> "" AndAlso Causale <> "") Then
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim Righe As New ArrayList
                    ' When both are given, the key list takes precedence over the entity/causale
                    ' pair.
                    If ListaChiaviRighe <> "" Then
                        Righe = RecuperaRigheFattureVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, _
                                                                                                ListaChiaviRighe, False, _
                                                                                                FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRigaCicloAttivo.POS)

                    ElseIf Elemento <> "" AndAlso Causale <> "" Then

                        Righe = RecuperaRigheFattureVenditaInTransito(DBData, DBDataTran, _
                                                                          Elemento, Causale, _
                                                                          False, _
                                                                          FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRigaCicloAttivo.POS)

                    End If
                    For Each riga As RigaFatturaInTransito In Righe
                        ' POS type is tested again per row, and products already recorded are
                        ' skipped. This also covers the same product on several rows in this call,
                        ' because the first occurrence is added to a table before the next row is
                        ' seen.
                        If riga.TipoRiga = TipoRigaCicloAttivo.POS AndAlso _
                             Not HashBloccanoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                             Not HashAvvertonoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                             Not HasBlkAvvProd.ContainsKey("PR_" & riga.Prodotto) Then


                            ' One ResultBlk is reused for every row, which is why a Clone is
                            ' stored rather than the object itself.
                            ResultBlk_Prodotto.Parametri = riga.Prodotto

                            ResultBlk_Prodotto.Nota = ""
                            ResultBlk_Prodotto.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Nota)
                            If ResultBlk_Prodotto.Messaggi.Contains("be_") Then
                                HasBlkAvvProd.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                                ' The first "be_" result ends the loop, so later rows stay
                                ' unchecked. "ba_" and other results let the loop continue.
                                Exit For
                            ElseIf ResultBlk_Prodotto.Messaggi.Contains("ba_") Then
                                HashAvvertonoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                            Else
                                HashBloccanoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                            End If
                        End If
                    Next
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then

                    ' Stored rows are fetched by key list alone, with an empty type filter, so POS
                    ' rows are picked out in the loop condition.
                    Dim Righe As ArrayList = RecuperaRigheFatturaVenditaDaChiaviRighe(DBData, DBDataTran, _
                                                                                                   ListaChiaviRighe, False, _
                                                                                                   FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")

                    For Each riga As RigaFattura In Righe
                        If riga.TipoRiga = TipoRigaCicloAttivo.POS AndAlso _
                             Not HashBloccanoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                             Not HashAvvertonoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                             Not HasBlkAvvProd.ContainsKey("PR_" & riga.Prodotto) Then

                            ResultBlk_Prodotto.Parametri = riga.Prodotto

                            ResultBlk_Prodotto.Nota = ""
                            ResultBlk_Prodotto.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Nota)
                            If ResultBlk_Prodotto.Messaggi.Contains("be_") Then
                                HasBlkAvvProd.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                                ' As in the in-transit loop, a "be_" result stops scanning the
                                ' remaining rows.
                                Exit For
                            ElseIf ResultBlk_Prodotto.Messaggi.Contains("ba_") Then
                                HashAvvertonoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                            Else
                                HashBloccanoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                            End If
                        End If
                    Next
                End If

            ElseIf ChiaveTestata > 0 Then

                Dim RigheFat As New ArrayList

                ' Loads the invoice's rows, requesting the POS type. The loop therefore tests only
                ' for products already recorded.
                RigheFat = RecuperaRigheFatturaVendita(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRigaCicloAttivo.POS, "")

                For Each riga As RigaFattura In RigheFat
                    If Not HashBloccanoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                        Not HashAvvertonoProdotto.ContainsKey("PR_" & riga.Prodotto) AndAlso _
                        Not HasBlkAvvProd.ContainsKey("PR_" & riga.Prodotto) Then

                        ResultBlk_Prodotto.Parametri = riga.Prodotto

                        ResultBlk_Prodotto.Nota = ""
                        ResultBlk_Prodotto.Messaggi = FunPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Nota)
                        ' Stops at the first "be_" result. Earlier rows already added to the
                        ' tables remain there.
                        If ResultBlk_Prodotto.Messaggi.Contains("be_") Then
                            HasBlkAvvProd.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                            Exit For
                        ElseIf ResultBlk_Prodotto.Messaggi.Contains("ba_") Then
                            HashAvvertonoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                        Else
                            HashBloccanoProdotto.Add("PR_" & ResultBlk_Prodotto.Parametri, ResultBlk_Prodotto.Clone)
                        End If
                    End If
                Next
            End If


            ' Stores the inner tables back under their keys after any of the branches, including
            ' when none applied.
            HashControlli.Item(TipoBloccoMov.Blocca) = HashBloccanoProdotto
            HashControlli.Item(TipoBloccoMov.Avverto) = HashAvvertonoProdotto
            HashControlli.Item(TipoBloccoMov.AvvertoBlocco) = HasBlkAvvProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure, every product result gathered so far is replaced by the single Tutti
            ' error list seen by the caller.
            HashControlli = New Hashtable
            Dim ResultBlk_Errore As New ResultBlk
            ResultBlk_Errore.Messaggi = "er_controllablocchi"
            Dim Ritorno As New ArrayList
            Ritorno.Add(ResultBlk_Errore)
            HashControlli.Item(TipoBloccoMov.Tutti) = Ritorno
        End Try
    End Sub

#End Region

End Class 'end part FunzioniFattureVendita
