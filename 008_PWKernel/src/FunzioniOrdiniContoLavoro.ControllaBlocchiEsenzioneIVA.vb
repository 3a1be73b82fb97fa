' Checks movement blocks for a conto lavoro order and files each outcome in a caller-owned
' HashControlli, which must already hold three nested hashtables under TipoBloccoMov.Variabile,
' Warning and Bloccante. The supplier check stores keys prefixed "EL_", the product check "PR_"
' and the order-value check "VA_", so one HashControlli can pass through all three routines. A
' subject already present in any of the three tables is not checked again. On any exception a
' routine logs it and replaces the caller's HashControlli with a table holding only an error list.
' RicalcolaEsenzioneIVA separately gives an order header its first available VAT exemption
' declaration when none is set yet.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Controlli Righe"
    ''' <summary>
    ''' Resolves one supplier code, checks it once with ControllaBloccoMov and files the result
    ''' under "EL_" plus the code. The code comes from the first source given, in this order:
    ''' Elemento, then the row ChiaveRiga read from transit or saved rows according to
    ''' PosizioneRighe, then the header ChiaveTestata. For rows, only TipoRiga Normale yields a
    ''' supplier. Any other row type leaves Parametri empty, so nothing is checked.
    ''' </summary>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal ChiaveRiga As Integer, ByVal ChiaveTestata As Integer)


        Try

            ' Supplies ControllaBloccoMov, which returns the message codes used below to pick the
            ' table.
            Dim objPWUtFunzioni As New FunzioniPegasoWeb(Login)

            ' The indexer returns Object, and a missing nested table gives Nothing, so the first
            ' ContainsKey below throws and the catch builds the error table.
            Dim HashControlliVariabile As Hashtable = HashControlli(TipoBloccoMov.Variabile)
            Dim HashControlliErrore As Hashtable = HashControlli(TipoBloccoMov.Bloccante)
            Dim HashControlliWarning As Hashtable = HashControlli(TipoBloccoMov.Warning)
            Dim RisultatoBlock As New ResultBlk

            ' VB compares a Nothing string as equal to "", so a Nothing Elemento falls through to
            ' the row and header branches.
            If Elemento <> "" Then

                RisultatoBlock.Parametri = Elemento
                If (Elemento Is Nothing) OrElse Elemento.Trim = "" Then
                Else
                    ' Looks up the RAGIONE column for this CODICE in an_enti. The " - " prefix
                    ' lets Parametri2 be appended after the code for display.
                    RisultatoBlock.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Elemento.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                End If

            ElseIf ChiaveRiga > 0 Then

                ' Transit rows expose the supplier as CodiceFornitore and saved rows as Fornitore.
                ' Any other PosizioneRighe value leaves Parametri empty.
                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineContoLavoroInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' A key that is not positive means no row was found. Throwing sends control to
                    ' the catch, which discards the caller's tables.
                    If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoroInTransito_" & ChiaveRiga)

                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        RisultatoBlock.Parametri = RigaOrdine.CodiceFornitore
                        If (RigaOrdine.CodiceFornitore Is Nothing) OrElse RigaOrdine.CodiceFornitore.Trim = "" Then
                        Else
                            RisultatoBlock.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaOrdine.CodiceFornitore.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                        End If

                    End If

                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    Dim RigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveRiga, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRiga)

                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then
                        RisultatoBlock.Parametri = RigaOrdine.Fornitore
                        If (RigaOrdine.Fornitore Is Nothing) OrElse RigaOrdine.Fornitore.Trim = "" Then
                        Else
                            RisultatoBlock.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", RigaOrdine.Fornitore.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                        End If
                    End If
                End If

            ElseIf ChiaveTestata > 0 Then

                ' Header branch, reached only when Elemento is empty and ChiaveRiga is not
                ' positive.
                Dim TestataOrdine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveTestata)
                If Not TestataOrdine.Chiave > 0 Then Throw New Exception("Er_RecuperaTestataOrdineContoLavoro_" & ChiaveTestata)

                RisultatoBlock.Parametri = TestataOrdine.Fornitore
                If (TestataOrdine.Fornitore Is Nothing) OrElse TestataOrdine.Fornitore.Trim = "" Then
                Else
                    RisultatoBlock.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", TestataOrdine.Fornitore.Trim, "CODICE", "RAGIONE", True, Nothing, "")
                End If


            End If


            ' An empty Parametri means no supplier was found, so the three tables are written back
            ' unchanged.
            If RisultatoBlock.Parametri <> "" Then


                ' The same "EL_" key is looked up in all three tables, so a supplier already filed
                ' as variable, warning or blocking is not checked again.
                If Not HashControlliVariabile.ContainsKey("EL_" & RisultatoBlock.Parametri) AndAlso Not HashControlliWarning.ContainsKey("EL_" & RisultatoBlock.Parametri) AndAlso Not HashControlliErrore.ContainsKey("EL_" & RisultatoBlock.Parametri) Then

                    ' Nota is cleared before each call, so a note from an earlier use of
                    ' RisultatoBlock does not carry over.
                    RisultatoBlock.Nota = ""
                    RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                    ' The "be_" test runs first. A message containing both "be_" and "ba_", such
                    ' as "ba_x be_y", is filed as blocking, and a message with neither goes to
                    ' Variabile.
                    If RisultatoBlock.Messaggi.Contains("be_") Then
                        HashControlliErrore.Add("EL_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                        HashControlliWarning.Add("EL_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    Else
                        HashControlliVariabile.Add("EL_" & RisultatoBlock.Parametri, RisultatoBlock.Clone) ''le informazioni ritornate 
                    End If

                End If

            End If

            ' Writes back the nested tables under their TipoBloccoMov keys, after the entries were
            ' added to them above.
            HashControlli.Item(TipoBloccoMov.Variabile) = HashControlliVariabile
            HashControlli.Item(TipoBloccoMov.Warning) = HashControlliWarning
            HashControlli.Item(TipoBloccoMov.Bloccante) = HashControlliErrore

        Catch ex As Exception
            ' Assigning a new Hashtable to the ByRef parameter means the caller no longer holds
            ' the three nested tables. It gets a single entry keyed by -1 cast to TipoBloccoMov,
            ' holding an ArrayList with one ResultBlk whose Messaggi is "er_controllablocchi".
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim RisultatoBlock As New ResultBlk
            RisultatoBlock.Messaggi = "er_controllablocchi"
            Dim ListaRisultati As New ArrayList
            ListaRisultati.Add(RisultatoBlock)
            HashControlli.Item(CType(-1, TipoBloccoMov)) = ListaRisultati

        End Try
    End Sub
    ''' <summary>
    ''' Checks product blocks, filing each result under "PR_" plus the product code. It uses the
    ''' first source given, in this order: Prodotto, one row ChiaveRiga, the row keys in
    ''' ListaChiaviRighe, then every row of the header ChiaveTestata. The list and header branches
    ''' stop at the first product that returns a blocking message.
    ''' </summary>
    Public Sub ControllaBlocchi_ProdottoRigheOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer)


        Try

            Dim objPWUtFunzioni As New FunzioniPegasoWeb(Login)

            Dim HashControlliVariabile As Hashtable = HashControlli(TipoBloccoMov.Variabile)
            Dim HashControlliErrore As Hashtable = HashControlli(TipoBloccoMov.Bloccante)
            Dim HashControlliWarning As Hashtable = HashControlli(TipoBloccoMov.Warning)
            Dim RisultatoBlock As New ResultBlk

            ' A product passed directly is checked at once, with no row lookup.
            If Prodotto <> "" Then

                RisultatoBlock.Parametri = Prodotto
                If Not HashControlliVariabile.ContainsKey("PR_" & Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & Prodotto) Then
                    RisultatoBlock.Nota = ""
                    RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                    If RisultatoBlock.Messaggi.Contains("be_") Then
                        HashControlliErrore.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                        HashControlliWarning.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    Else
                        HashControlliVariabile.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone) ''le informazioni ritornate 
                    End If
                End If

            ElseIf ChiaveRiga > 0 Then

                If PosizioneRighe = PosizioneRiga.Transito Then
                    Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineContoLavoroInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoroInTransito_" & ChiaveRiga)

                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then

                        ' Here the duplicate test runs before Parametri is set. A product already
                        ' filed leaves Parametri empty, so the check at the end of this branch is
                        ' skipped.
                        If Not HashControlliVariabile.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                            RisultatoBlock.Parametri = RigaOrdine.Prodotto
                        End If


                    End If

                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    Dim RigaOrdine As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBData, DBDataTran, ChiaveRiga, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If Not RigaOrdine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRiga)

                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then

                        If Not HashControlliVariabile.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                            RisultatoBlock.Parametri = RigaOrdine.Prodotto
                        End If

                    End If
                End If

                ' This check belongs to the single-row branch only. The list and header branches
                ' call ControllaBloccoMov inside their loops instead.
                If RisultatoBlock.Parametri <> "" Then
                    RisultatoBlock.Nota = ""
                    RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                    If RisultatoBlock.Messaggi.Contains("be_") Then
                        HashControlliErrore.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                        HashControlliWarning.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    Else
                        HashControlliVariabile.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                        ''le informazioni ritornate 
                    End If
                End If


            ElseIf ListaChiaviRighe <> "" Then

                If PosizioneRighe = PosizioneRiga.Transito Then
                    ' Transit rows are fetched in one call for the whole key list. An empty result
                    ' runs no iterations and adds nothing.
                    Dim ListaRighe As ArrayList = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    For Each RigaOrdine As RigaOrdineInTransito In ListaRighe

                        If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then

                            If Not HashControlliVariabile.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                                ' RisultatoBlock is reused on each pass, and Parametri, Nota and
                                ' Messaggi are overwritten for every product checked.
                                RisultatoBlock.Parametri = RigaOrdine.Prodotto

                                RisultatoBlock.Nota = ""
                                RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                                If RisultatoBlock.Messaggi.Contains("be_") Then
                                    HashControlliErrore.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                                    ' Exit For stops at the first blocking product, while warnings
                                    ' and free products let the loop continue. For rows A (free),
                                    ' B (blocked) and C, A goes to Variabile, B goes to Bloccante,
                                    ' and C is never checked.
                                    Exit For
                                ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                                    HashControlliWarning.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                                Else
                                    HashControlliVariabile.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone) ''le informazioni ritornate 
                                End If

                            End If


                        End If
                    Next

                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    ' Saved rows for the key list are handled the same way as the transit branch
                    ' above, including the stop at the first blocking product.
                    Dim ListaRighe As ArrayList = RecuperaRigheOrdineContoLavoroDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    For Each RigaOrdine As RigaOrdineContoLavoro In ListaRighe

                        If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale Then

                            If Not HashControlliVariabile.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                                RisultatoBlock.Parametri = RigaOrdine.Prodotto


                                RisultatoBlock.Nota = ""
                                RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                                If RisultatoBlock.Messaggi.Contains("be_") Then
                                    HashControlliErrore.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                                    Exit For
                                ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                                    HashControlliWarning.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                                Else
                                    HashControlliVariabile.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone) ''le informazioni ritornate 
                                End If

                            End If


                        End If
                    Next
                End If

            ElseIf ChiaveTestata > 0 Then

                Dim RigheOrdine As New ArrayList
                ' Unlike the other row paths, this loop does not filter on TipoRiga Normale, so
                ' the product of every returned row is checked.
                RigheOrdine = RecuperaRigheOrdineContoLavoro(DBData, DBDataTran, ChiaveTestata, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)

                For Each RigaOrdine As RigaOrdineContoLavoro In RigheOrdine

                    If Not HashControlliVariabile.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliWarning.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashControlliErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                        RisultatoBlock.Parametri = RigaOrdine.Prodotto


                        RisultatoBlock.Nota = ""
                        RisultatoBlock.Messaggi = objPWUtFunzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, RisultatoBlock.Parametri, RisultatoBlock.Nota)
                        If RisultatoBlock.Messaggi.Contains("be_") Then
                            HashControlliErrore.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                            ' As in the list branches, the first blocking product ends the scan of
                            ' the header's rows.
                            Exit For
                        ElseIf RisultatoBlock.Messaggi.Contains("ba_") Then
                            HashControlliWarning.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                        Else
                            HashControlliVariabile.Add("PR_" & RisultatoBlock.Parametri, RisultatoBlock.Clone) ''le informazioni ritornate 
                        End If

                    End If
                Next
            End If


            HashControlli.Item(TipoBloccoMov.Variabile) = HashControlliVariabile
            HashControlli.Item(TipoBloccoMov.Warning) = HashControlliWarning
            HashControlli.Item(TipoBloccoMov.Bloccante) = HashControlliErrore


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim RisultatoBlock As New ResultBlk
            RisultatoBlock.Messaggi = "er_controllablocchi"
            Dim ListaRisultati As New ArrayList
            ListaRisultati.Add(RisultatoBlock)
            HashControlli.Item(CType(-1, TipoBloccoMov)) = ListaRisultati

        End Try
    End Sub

    ''' <summary>
    ''' Compares an order's total value with the supplier's ValMinOrd and ValMaxOrd and files the
    ''' outcome under "VA_" plus the supplier code. Out of range goes to Warning as "ba_valoriord"
    ''' with the supplier's NotaImp, and in range goes to Variabile. This routine never adds
    ''' anything to Bloccante.
    ''' </summary>
    Public Sub ControllaBlocchi_Valori(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal DataOrdine As Integer, ByVal ChiaveTestataOrdine As Integer, ByVal ListaChiaviRighe As String, ByVal PrezzoScontato As Decimal, ByVal AggiungiRigheTransito As String)


        Try

            Dim objPWUtFunzioni As New FunzioniPegasoWeb(Login)

            Dim HashControlliVariabile As Hashtable = HashControlli(TipoBloccoMov.Variabile)
            Dim HashControlliErrore As Hashtable = HashControlli(TipoBloccoMov.Bloccante)
            Dim HashControlliWarning As Hashtable = HashControlli(TipoBloccoMov.Warning)
            Dim RisultatoBlock As New ResultBlk


            Dim TestataOrdine As New TestataOrdineContoLavoro
            ' The header is loaded only when a key is given. It supplies the supplier when
            ' Elemento is empty and, in the Testata position, the order total, currency and date.
            If ChiaveTestataOrdine > 0 Then
                TestataOrdine = RecuperaTestataOrdineContoLavoro(DBData, DBDataTran, ChiaveTestataOrdine)
                If Not TestataOrdine.Chiave > 0 Then
                    Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveTestataOrdine)
                Else
                    If Elemento = "" Then Elemento = TestataOrdine.Fornitore
                End If
            End If

            ' The duplicate test covers all three tables, so a supplier already valued in this
            ' HashControlli is skipped.
            If Elemento <> "" AndAlso Not HashControlliVariabile.ContainsKey("VA_" & Elemento) AndAlso Not HashControlliWarning.ContainsKey("VA_" & Elemento) AndAlso Not HashControlliErrore.ContainsKey("VA_" & Elemento) Then

                Dim objElementi As New FunzioniElementi(Login)
                Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = objElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                ' An empty Codice in the returned record is treated as an unknown supplier and
                ' handled by the catch.
                If AnagraficaElemento.Codice = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)
                End If

                Dim AttributiFinanziari As FunzioniElementi.ParametriFinanziari = AnagraficaElemento.AttributiFinanziari

                ' A limit that is not positive disables that side of the range. With both limits
                ' not positive nothing is filed, so a later call checks the same supplier again.
                If AttributiFinanziari.ValMinOrd > 0 OrElse AttributiFinanziari.ValMaxOrd > 0 Then

                    RisultatoBlock.Parametri = Elemento
                    RisultatoBlock.Nota = ""
                    RisultatoBlock.Messaggi = ""

                    Dim ValoreTotaleOrdine As Decimal = 0

                    ' In transit position the total covers the rows in ListaChiaviRighe. If that
                    ' list is empty, it covers all transit rows returned for this supplier's Tipo
                    ' and code.
                    If PosizioneRighe = PosizioneRiga.Transito Then

                        Dim ListaRighe As New ArrayList
                        If ListaChiaviRighe <> "" Then
                            ListaRighe = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        Else
                            ListaRighe = RecuperaRigheOrdineContoLavoroInTransito(DBData, DBDataTran, AnagraficaElemento.Tipo, Elemento, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Nothing)
                        End If

                        For Each Riga As RigaOrdineInTransito In ListaRighe

                            ' Each row's discounted price goes through CambioValuta only when the
                            ' row currency differs from the company currency. The date used is the
                            ' DataOrdine parameter, not a header date.
                            Dim PrezzoOrdine As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(Riga)
                            Dim TassoConversione As Decimal = 1
                            Dim PrezzoDivisa As Decimal = PrezzoOrdine
                            If Login.ValutaAzienda <> Riga.Valuta Then
                                PrezzoDivisa = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, Riga.Valuta, DataOrdine, PrezzoOrdine, TassoConversione)
                            End If
                            ' For example, a price of 10 with Quantita 3 in the company currency
                            ' adds 30 to the total.
                            Dim ValoreRigaOrdine As Decimal = PrezzoDivisa * Riga.Quantita
                            ValoreTotaleOrdine += ValoreRigaOrdine

                        Next

                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then

                        ' In header position the saved order total is the starting value. Without
                        ' a header key it starts at zero.
                        If ChiaveTestataOrdine > 0 Then

                            Dim TassoConversione As Decimal = 1
                            Dim PrezzoDivisa As Decimal = TestataOrdine.TotaleOrdine

                            If Login.ValutaAzienda <> TestataOrdine.Valuta Then
                                PrezzoDivisa = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, TestataOrdine.Valuta, TestataOrdine.DataOrdine, TestataOrdine.TotaleOrdine, TassoConversione)
                            End If

                            Dim CacoloValoreOrdine As Decimal = PrezzoDivisa
                            ValoreTotaleOrdine = CacoloValoreOrdine

                        End If

                        ' Extra transit rows are converted with the header's currency and date
                        ' rather than each row's own Valuta, because they are valued as part of
                        ' this order.
                        If AggiungiRigheTransito <> "" Then
                            Dim ListaRighe As ArrayList = RecuperaRigheOrdineContoLavoroInTransitoDaChiaviRighe(DBData, DBDataTran, AggiungiRigheTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                            For Each Riga As RigaOrdineInTransito In ListaRighe

                                Dim PrezzoOrdine As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(Riga)
                                Dim TassoConversione As Decimal = 1
                                Dim PrezzoDivisa As Decimal = PrezzoOrdine
                                If Login.ValutaAzienda <> TestataOrdine.Valuta Then
                                    PrezzoDivisa = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, TestataOrdine.Valuta, TestataOrdine.DataOrdine, PrezzoOrdine, TassoConversione)
                                End If


                                Dim ValoreRigaOrdine As Decimal = PrezzoDivisa * Riga.Quantita
                                ValoreTotaleOrdine += ValoreRigaOrdine

                            Next


                        End If

                        ' PrezzoScontato is added only in the header position. For example, a
                        ' header total of 800 plus extra rows worth 150 plus PrezzoScontato 100
                        ' gives 1050.
                        ValoreTotaleOrdine += PrezzoScontato


                    End If

                    ' Each bound applies only when it is positive. With ValMinOrd 500 and
                    ' ValMaxOrd 0, a total of 450 is a warning and a total of 600 goes to
                    ' Variabile. With ValMaxOrd 1000, the total of 1050 above is a warning.
                    If (AttributiFinanziari.ValMinOrd > 0 AndAlso ValoreTotaleOrdine < AttributiFinanziari.ValMinOrd) OrElse (AttributiFinanziari.ValMaxOrd > 0 AndAlso ValoreTotaleOrdine > AttributiFinanziari.ValMaxOrd) Then

                        RisultatoBlock.Messaggi = "ba_valoriord"
                        RisultatoBlock.Nota = AttributiFinanziari.NotaImp
                        HashControlliWarning.Add("VA_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)

                    Else
                        HashControlliVariabile.Add("VA_" & RisultatoBlock.Parametri, RisultatoBlock.Clone)
                    End If


                End If

            End If


            HashControlli.Item(TipoBloccoMov.Variabile) = HashControlliVariabile
            HashControlli.Item(TipoBloccoMov.Warning) = HashControlliWarning
            HashControlli.Item(TipoBloccoMov.Bloccante) = HashControlliErrore


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            HashControlli = New Hashtable
            Dim RisultatoBlock As New ResultBlk
            RisultatoBlock.Messaggi = "er_controllablocchi"
            Dim ListaRisultati As New ArrayList
            ListaRisultati.Add(RisultatoBlock)
            HashControlli.Item(CType(-1, TipoBloccoMov)) = ListaRisultati

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Gives the order header the first exemption declaration that
    ''' RecuperaDichiarazioniEsenzioniDisponibili returns for its supplier, date, total and causale
    ''' as a purchase. The function returns True whether or not the header changed, and False only
    ''' after logging an exception.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            Dim objElementi As New FunzioniElementi(Login)

            Dim Ordine As TestataOrdineContoLavoro = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)

            Dim ChiaveEsenzione As Integer = 0
            Dim DichiarazioneEsenzioneIva As ArrayList = objElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBdata, DBdataTran, Ordine.Fornitore, Ordine.DataOrdine, Ordine.TotaleOrdine, Ordine.Causale, FunzioniAnagrafiche.TipoCausale.Acquisto)
            ' The loop exits after its first element, so only the first declaration is used. An
            ' empty list leaves ChiaveEsenzione at 0, and the header is not modified.
            For Each Esenzione As FunzioniElementi.DichiarazioneEsenzione In DichiarazioneEsenzioneIva
                ChiaveEsenzione = Esenzione.Codice
                Exit For
            Next

            ' Only an EsenzioneIVA of zero (none chosen yet) is set to the first available
            ' declaration. A value already set, or a negative one, keeps the header as it is. Every
            ' other header field is passed back as loaded, so only the exemption changes.
            If ChiaveEsenzione > 0 AndAlso Ordine.EsenzioneIVA = 0 Then
                'Se ancora non è stata scelta una esenzione iva e se non ho già chiesto di mantenere questo stato
                If Not ModificaTestataOrdineContoLavoro(DBdata, DBdataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Causale, Ordine.ModalitaConsegna, Ordine.ModalitaSpedizione, Ordine.ModalitaPagamento, Ordine.Vettore, Ordine.Vettore2, Ordine.IndirizzoPartenza, Ordine.IndirizzoAltElementoAssociato, Ordine.IndirizzoAltIndirizzoAssociato, Ordine.FaseLavorazione, Ordine.Valuta, Ordine.Banca, Ordine.DataConsegnaRichiesta, Ordine.DataConsegnaConfermata, Ordine.ContattoRifFornitore, Ordine.ContattoRiFSpedizione, Ordine.Imballi, ChiaveEsenzione, Ordine.Riferimenti, Ordine.ContrattoRiferimento, Ordine.DataDecorrenzaPagamento) Then Throw New Exception("er_ModificaTestataOrdineContoLavoro_" & Ordine.Chiave)
            Else
                'POssono esserci 3 casi: 
                ' 1) Non è mai stata scelta un'esenzione iva ma sinora tutte le aliquote erano imponibili e quindi non ho bisogno di usarne nessuna
                '2) Non è mai stata scelta un'esenzione iva e CONSAPEVOLMENTE non la voglio selezionare per uno specifico ordine
                '3) E' stata scelta un'esenzione IVA ed è corretto lasciarla anche se ora non risulta uea applicabile 
            End If


            ' Reached both after an update and when the header is left as it is.
            Return True

        Catch ex As Exception
            ' A failed header update throws inside the Try, so it ends here and returns False.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


End Class
