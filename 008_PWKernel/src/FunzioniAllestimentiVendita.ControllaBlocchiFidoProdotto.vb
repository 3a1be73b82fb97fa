' Movement-block checks for sales fittings ("allestimenti vendita"): the credit-limit check of a
' customer element and the block check of products. Both methods take a shared HashControlli whose
' keys Accettabile, BloccoNonChiudibile and Bloccante each hold an inner Hashtable, and they file
' every result under "FE_" (credit) or "PR_" (product) plus a code. The caller must prepare those
' three inner tables before the call, since they are read with CType and used without a null
' check. Any exception replaces the caller's HashControlli with a table holding only key -1, so
' callers must check that key first.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Allestimenti Vendita Controllo Blocchi"
    ''' <summary>
    ''' Checks whether adding ValoreDaAggiungere to the element's real-time credit exposure goes
    ''' past its allowance (ValFranchigia), and records at most one "FE_" entry for the billing
    ''' customer. The element is taken from the first source that is set: Elemento, then the row in
    ''' ChiaveRiga (transit or sales row, per PosizioneRighe), then the header holder of
    ''' ChiaveTestata.
    ''' </summary>
    Public Sub ControllaBlocchi_ElementoFidoTR(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, _
                                               ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer, _
                                               ByVal ValoreDaAggiungere As Decimal, ByVal ControllaSempre As Boolean)
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzioniELE As New FunzioniElementi(Login)
            Dim BlkAcc As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Accettabile), Hashtable)
            Dim BlkBN As Hashtable = CType(HashControlli.Item(TipoBloccoMov.BloccoNonChiudibile), Hashtable)
            Dim BlkB As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Bloccante), Hashtable)
            Dim TipoBlkFidoTR As TipoBloccoMov

            ' Without ControllaSempre, a zero or negative amount cannot raise the exposure, so the
            ' method returns with the tables untouched.
            If Not (ControllaSempre OrElse ValoreDaAggiungere > 0) Then Exit Sub

            Dim Res As New ResultBlk


            If Elemento <> "" Then
                Res.Parametri = Elemento
            ElseIf ChiaveRiga > 0 Then ' Recupero il codice Elemento da controllare
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaTr As RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBData, DBDataTran, ChiaveRiga, False)
                    ' A key that loads no row is treated as an error and goes to the Catch, which
                    ' wipes HashControlli.
                    If RigaTr.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoInTransito_" & ChiaveRiga)
                    ' Only Normale rows carry an element to check; other row types leave
                    ' Res.Parametri empty and the check is skipped.
                    If RigaTr.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        Res.Parametri = RigaTr.CodiceElemento
                    End If
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    Dim RigaRP As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaRP.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & ChiaveRiga)
                    If RigaRP.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        Res.Parametri = RigaRP.CodiceElemento
                    End If
                End If
            ElseIf ChiaveTestata > 0 Then '  Analizzo la Testata
                Dim TestataPrev As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBData, DBDataTran, ChiaveTestata)
                If TestataPrev.Chiave <= 0 Then Throw New Exception("Er_RecuperaTestataAllestimentoVendita_" & ChiaveTestata)
                ' At header level the element checked is the document's holder (Intestatario).
                Res.Parametri = TestataPrev.Intestatario
            End If

            ' Res.Parametri is used here as a scratch holder for the element code until it is
            ' replaced with the billing code.
            If Res.Parametri <> "" Then
                Dim Ele As FunzioniElementi.AnagraficaElementi = FunzioniELE.PrelevaAnagraficaElementi(DBData, DBDataTran, Trim(Res.Parametri), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If Trim(Ele.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Trim(Res.Parametri))
                ' When the element bills to another customer, that customer's record is loaded
                ' instead, so the allowance and exposure checked are those of the billing account.
                If Trim(Ele.Codice) <> Trim(Ele.ClienteFatturazione) Then
                    Dim CodiceFatturazione As String = Trim(Ele.ClienteFatturazione)
                    Ele = FunzioniELE.PrelevaAnagraficaElementi(DBData, DBDataTran, CodiceFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If Trim(Ele.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceFatturazione)
                End If
                ' Eseguo il controllo sul fido solo se l'elemento ha un fido
                If Ele.AttributiFinanziari.Codice > 0 Then
                    TipoBlkFidoTR = FunzioniPW.RecuperaBlkDaControllareDaSoggettoFunzione(FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, Ele.AttributiFinanziari)
                    ' The value -1 from RecuperaBlkDaControllareDaSoggettoFunzione is raised as an
                    ' error; Res.Parametri still holds the starting code, so the message names the
                    ' element first received.
                    If TipoBlkFidoTR = -1 Then Throw New Exception("er_RecuperaBlkDaControllareDaSoggettoFunzione_Elemento_Funzione_" & FunzioneDaControllare & "_CodEle_" & Trim(Res.Parametri))
                    ' A zero allowance, or the value -2, ends the check with nothing recorded.
                    If Ele.AttributiFinanziari.ValFranchigia = 0 OrElse TipoBlkFidoTR = -2 Then Exit Sub
                    ' From here the entry is keyed and labelled with the billing element's code
                    ' and company name.
                    Res.Parametri = Ele.Codice
                    Res.Parametri2 = " - " & Ele.RagioneSociale
                    Dim tipobloccoutilizzato As TipoBloccoMov = 0
                    ' The returned string is spliced directly into the IN clause below. The Select
                    ' further down reads tipobloccoutilizzato after this call, and whatever value
                    ' it holds then picks the message.
                    Dim stringaTIPTR As String = FunzioniELE.CalcolaTipiDocFidoTempoReale(DBData, DBDataTran, FunzioneDaControllare, tipobloccoutilizzato)
                    Dim valoretr As Decimal = 0
                    ' Sums the VALORE of vl_fidi_calc rows for the element over the returned
                    ' document types; the element code is bound as a parameter.
                    Dim queryTR As String = "SELECT SUM(VALORE) from vl_fidi_calc WHERE ELEMENTO=? AND TIPODOC IN (" & stringaTIPTR & ")"
                    Dim VALTR As Object
                    Using cmdTR As New OdbcCommand(queryTR, DBData, DBDataTran)
                        cmdTR.Parameters.AddWithValue("ELEMENTO", Trim(Ele.Codice))
                        VALTR = cmdTR.ExecuteScalar()
                    End Using
                    ' SUM over no matching rows yields NULL, so the exposure then starts from 0.
                    If Not VALTR Is DBNull.Value AndAlso VALTR IsNot Nothing Then
                        valoretr = Decimal.Parse(CStr(VALTR))
                    End If
                    valoretr = valoretr + ValoreDaAggiungere
                    ' Strictly greater: exposure equal to the allowance is not a block. Example:
                    ' allowance 1000, stored sum 800, adding 300 gives 1100, which records an
                    ' entry; adding 150 gives 950 and records nothing.
                    If Ele.AttributiFinanziari.ValFranchigia < valoretr Then
                        'se non c'è già in una hashtable lo inserisce
                        If Not BlkAcc.ContainsKey("FE_" & Res.Parametri) AndAlso _
                            Not BlkBN.ContainsKey("FE_" & Res.Parametri) AndAlso _
                            Not BlkB.ContainsKey("FE_" & Res.Parametri) Then
                            ' The "FE_" prefix keeps credit entries apart from "PR_" product
                            ' entries held in the same three tables.
                            Res.Nota = "Val. Franchigia: " & Ele.AttributiFinanziari.ValFranchigia.ToString("N2")
                            Select Case tipobloccoutilizzato
                                Case TipoBloccoMov.BloccoNonChiudibile
                                    Res.Messaggi = "ba_fidotr"
                                Case TipoBloccoMov.Bloccante
                                    Res.Messaggi = "be_fidotr"
                                Case TipoBloccoMov.Accettabile
                                    Res.Messaggi = ""
                            End Select
                            ' The table is chosen from the message prefix: "be_" goes to
                            ' Bloccante, "ba_" to BloccoNonChiudibile, and anything else,
                            ' including the empty Accettabile message, to Accettabile.
                            If Res.Messaggi.Contains("be_") Then
                                BlkB.Add("FE_" & Res.Parametri, Res.Clone)
                            ElseIf Res.Messaggi.Contains("ba_") Then
                                BlkBN.Add("FE_" & Res.Parametri, Res.Clone)
                            Else
                                BlkAcc.Add("FE_" & Res.Parametri, Res.Clone)
                            End If
                        End If

                    End If
                End If
            End If


            ' Writes the inner tables back under their keys; they are the same objects read at the
            ' start.
            HashControlli.Item(TipoBloccoMov.Accettabile) = BlkAcc
            HashControlli.Item(TipoBloccoMov.BloccoNonChiudibile) = BlkBN
            HashControlli.Item(TipoBloccoMov.Bloccante) = BlkB

        Catch ex As Exception
            ' On any failure the error is logged and HashControlli, passed ByRef, is replaced: all
            ' earlier entries are dropped and key -1 holds an ArrayList (not a Hashtable) with one
            ' "er_controllablocchi" result.
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim ResErrore As New ResultBlk
            ResErrore.Messaggi = "er_controllablocchi"
            Dim ListaBlk As New ArrayList
            ListaBlk.Add(ResErrore)
            HashControlli.Item(CType(-1, TipoBloccoMov)) = ListaBlk
        End Try

    End Sub
    ''' <summary>
    ''' Runs the product block check for one product or for the rows of a document, filing each
    ''' product under "PR_" in the table matching its outcome. The source is the first one set:
    ''' Prodotto, then ChiaveRiga, then ListaChiaviRighe or Elemento, then ChiaveTestata.
    ''' </summary>
    Public Sub ControllaBlocchi_ProdottoRigheAllestimento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, _
                                                         ByVal PosizioneRighe As PosizioneRiga, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer, Optional ByVal Elemento As String = "")
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim BlkAcc As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Accettabile), Hashtable)
            Dim BlkBN As Hashtable = CType(HashControlli.Item(TipoBloccoMov.BloccoNonChiudibile), Hashtable)
            Dim BlkB As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Bloccante), Hashtable)
            Dim Res As New ResultBlk
            Dim RigaRP As RigaAllestimento

            If Prodotto <> "" Then
                ' An explicit product is checked even if it already has an entry.
                Res.Parametri = Prodotto
                If (Prodotto & "").Trim() <> "" Then
                    ' Fills the label with the product description read from an_prod by code.
                    Res.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", (Prodotto & "").Trim(), "CODICE", "DESCRIZIONE", True, Nothing, "") & ""
                End If
                Res.Nota = ""
                ' Res.Nota is cleared first and then passed along with the product code; the
                ' returned string decides which table receives the entry.
                Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                ' This branch has no ContainsKey guard: if "PR_" plus the code is already present,
                ' Hashtable.Add throws and the Catch replaces all tables with the error entry.
                If Res.Messaggi.Contains("be_") Then
                    BlkB.Add("PR_" & Res.Parametri, Res.Clone)
                ElseIf Res.Messaggi.Contains("ba_") Then
                    BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                Else
                    BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                End If

            ElseIf ChiaveRiga > 0 Then ' Recupero il codice Prodotto da controllare
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaTr As RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBData, DBDataTran, ChiaveRiga, False)
                    If RigaTr.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoInTransito_" & ChiaveRiga)
                    ' Non-Normale rows, and products that already have an entry in any table,
                    ' leave Res.Parametri empty, so no check runs at the test below.
                    If RigaTr.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso _
                       Not BlkAcc.ContainsKey("PR_" & RigaTr.Prodotto) AndAlso _
                       Not BlkBN.ContainsKey("PR_" & RigaTr.Prodotto) AndAlso _
                       Not BlkB.ContainsKey("PR_" & RigaTr.Prodotto) Then

                        Res.Parametri = RigaTr.Prodotto
                        Res.Parametri2 = RigaTr.DescrizioneProdotto
                    End If
                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    RigaRP = RecuperaRigaAllestimentoVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaRP.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & ChiaveRiga)
                    If RigaRP.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso _
                       Not BlkAcc.ContainsKey("PR_" & RigaRP.Prodotto) AndAlso _
                       Not BlkBN.ContainsKey("PR_" & RigaRP.Prodotto) AndAlso _
                       Not BlkB.ContainsKey("PR_" & RigaRP.Prodotto) Then

                        Res.Parametri = RigaRP.Prodotto
                        Res.Parametri2 = RigaRP.DescrizioneProdotto
                    End If
                End If
                ' One check serves both row kinds, since each branch above only fills the code and
                ' description.
                If Res.Parametri <> "" Then
                    Res.Nota = ""
                    Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                    If Res.Messaggi.Contains("be_") Then
                        BlkB.Add("PR_" & Res.Parametri, Res.Clone)
                    ElseIf Res.Messaggi.Contains("ba_") Then
                        BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                    Else
                        BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                    End If
                End If
            ElseIf ListaChiaviRighe <> "" OrElse Elemento <> "" Then
                ' On this branch only ListaChiaviRighe is used to load rows; Elemento plays no
                ' part.
                If PosizioneRighe = PosizioneRiga.Testata Then
                    Dim ListaRighe As ArrayList = RecuperaRigheAllestimentoVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                    If ListaRighe IsNot Nothing AndAlso Not ListaRighe Is DBNull.Value AndAlso ListaRighe.Count > 0 Then
                        For Each RigaIt As RigaAllestimento In ListaRighe
                            ' The ContainsKey guard also makes a product that repeats across rows
                            ' get checked once, because its entry is added on first sight.
                            If RigaIt.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso _
                               Not BlkAcc.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkBN.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkB.ContainsKey("PR_" & RigaIt.Prodotto) Then

                                Res.Parametri = RigaIt.Prodotto
                                Res.Parametri2 = RigaIt.DescrizioneProdotto
                                Res.Nota = ""
                                ' Res is reused for every row, which is why each table receives
                                ' Res.Clone rather than Res itself.
                                Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                                If Res.Messaggi.Contains("be_") Then
                                    BlkB.Add("PR_" & Res.Parametri, Res.Clone)
                                    ' The first Bloccante product ends the scan, so the remaining
                                    ' rows are not checked or recorded.
                                    Exit For
                                ElseIf Res.Messaggi.Contains("ba_") Then
                                    BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                                Else
                                    BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                                End If

                            End If
                        Next
                    End If
                ElseIf PosizioneRighe = PosizioneRiga.Transito Then
                    Dim ListaRigheConOrd As New ArrayList
                    Dim ListaRigheNoOrd As New ArrayList
                    ' A key list takes priority; only without it does Elemento load the element's
                    ' transit rows, both ordered and not ordered.
                    If ListaChiaviRighe <> "" Then
                        ListaRigheConOrd = RecuperaRigheAllestimentoInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False)
                    ElseIf Elemento <> "" Then
                        ListaRigheConOrd = RecuperaRigheAllestimentoInTransitoConOrd(DBData, DBDataTran, Elemento, 0)
                        ListaRigheNoOrd = RecuperaRigheAllestimentoInTransitoNoOrd(DBData, DBDataTran, Elemento, 0)
                    End If
                    ' The transit loops mirror the header loop: Normale rows only, one check per
                    ' product, stop at the first "be_".
                    If ListaRigheConOrd IsNot Nothing AndAlso Not ListaRigheConOrd Is DBNull.Value AndAlso ListaRigheConOrd.Count > 0 Then
                        For Each RigaIt As RigaAllestimentoInTransito In ListaRigheConOrd
                            If RigaIt.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso _
                               Not BlkAcc.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkBN.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkB.ContainsKey("PR_" & RigaIt.Prodotto) Then

                                Res.Parametri = RigaIt.Prodotto
                                Res.Parametri2 = RigaIt.DescrizioneProdotto
                                Res.Nota = ""
                                Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                                If Res.Messaggi.Contains("be_") Then
                                    BlkB.Add("PR_" & Res.Parametri, Res.Clone())
                                    Exit For
                                ElseIf Res.Messaggi.Contains("ba_") Then
                                    BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                                Else
                                    BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                                End If
                            End If
                        Next
                    End If
                    ' This second list is scanned even when the first loop stopped on a Bloccante
                    ' product; that product is skipped here because its key is already present.
                    If ListaRigheNoOrd IsNot Nothing AndAlso Not ListaRigheNoOrd Is DBNull.Value AndAlso ListaRigheNoOrd.Count > 0 Then
                        For Each RigaIt As RigaAllestimentoInTransito In ListaRigheNoOrd
                            If RigaIt.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso _
                               Not BlkAcc.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkBN.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                               Not BlkB.ContainsKey("PR_" & RigaIt.Prodotto) Then

                                Res.Parametri = RigaIt.Prodotto
                                Res.Parametri2 = RigaIt.DescrizioneProdotto
                                Res.Nota = ""
                                Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                                If Res.Messaggi.Contains("be_") Then
                                    BlkB.Add("PR_" & Res.Parametri, Res.Clone())
                                    Exit For
                                ElseIf Res.Messaggi.Contains("ba_") Then
                                    BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                                Else
                                    BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                                End If
                            End If
                        Next
                    End If

                End If
            ElseIf ChiaveTestata > 0 Then ' Recupero le righe della testata
                Dim ListaRP As New ArrayList
                ' Loads every row of the header with the fixed arguments shown.
                ListaRP = RecuperaRigheAllestimentoVendita(DBData, DBDataTran, ChiaveTestata, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 0, "1", False)
                If ListaRP IsNot Nothing AndAlso Not ListaRP Is DBNull.Value AndAlso ListaRP.Count > 0 Then
                    For Each RigaIt As RigaAllestimento In ListaRP
                        ' Unlike the other branches, this loop does not filter on TipoRiga
                        ' Normale: each row whose product has no entry yet is checked.
                        If Not BlkAcc.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                           Not BlkBN.ContainsKey("PR_" & RigaIt.Prodotto) AndAlso _
                           Not BlkB.ContainsKey("PR_" & RigaIt.Prodotto) Then

                            Res.Parametri = RigaIt.Prodotto
                            Res.Parametri2 = RigaIt.DescrizioneProdotto
                            Res.Nota = ""
                            Res.Messaggi = FunzioniPW.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Res.Parametri, Res.Nota)
                            If Res.Messaggi.Contains("be_") Then
                                BlkB.Add("PR_" & Res.Parametri, Res.Clone)
                                ' As elsewhere, the first Bloccante product stops the scan of the
                                ' header's rows.
                                Exit For
                            ElseIf Res.Messaggi.Contains("ba_") Then
                                BlkBN.Add("PR_" & Res.Parametri, Res.Clone)
                            Else
                                BlkAcc.Add("PR_" & Res.Parametri, Res.Clone)
                            End If

                        End If

                    Next
                End If

            End If

            ' Writes the same inner tables back under their keys for the caller.
            HashControlli.Item(TipoBloccoMov.Accettabile) = BlkAcc
            HashControlli.Item(TipoBloccoMov.BloccoNonChiudibile) = BlkBN
            HashControlli.Item(TipoBloccoMov.Bloccante) = BlkB

        Catch ex As Exception
            ' Same failure handling as the credit check: logged, then HashControlli is replaced by
            ' a table whose only key, -1, holds an ArrayList with an "er_controllablocchi" result.
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim ResErrore As New ResultBlk
            ResErrore.Messaggi = "er_controllablocchi"
            Dim ListaBlk As New ArrayList
            ListaBlk.Add(ResErrore)
            HashControlli.Item(CType(-1, TipoBloccoMov)) = ListaBlk
        End Try
    End Sub


#End Region

End Class
